' Wraps the MAPI folder interface, extending the container wrapper with delegates for the eleven
' folder slots that follow the container's slots. SetDelegates calls the base first and then reads
' each slot in native order; the CreateFolder slot is read once and bound to two delegates that
' differ only in string marshalling. A widening conversion turns a runtime COM object into a
' folder wrapper built from its IUnknown pointer. Public calls update lastUse before invoking the
' native delegate with the wrapper as "this".
Imports System.Runtime.InteropServices
Imports Mapi.NET.EIDs
Imports Mapi.NET.Enums
Imports Mapi.NET.Extensions
Imports Mapi.NET.Flags
Imports Mapi.NET.MapiGuids
Imports Mapi.NET.Structs
Imports Mapi.NET.Utils

Namespace COM
Public Class IMAPIFolder
    Inherits IMAPIContainer

#Region "Delegates"
    ''' <summary>
    ''' Delegate fields for the folder's own slots, filled once by SetDelegates.
    ''' </summary>
    Private __CreateMessage As D_CreateMessage
    Private __CopyMessages As D_CopyMessages
    Private __DeleteMessages As D_DeleteMessages
    Private __CreateFolder As D_CreateFolder
    ''' <summary>
    ''' Shares CreateFolder's slot. It marshals the name and comment with the "Unicode" cookie
    ''' instead of the default.
    ''' </summary>
    Private __CreateFolderUni As D_CreateFolderUni
    Private __CopyFolder As D_CopyFolder
    Private __DeleteFolder As D_DeleteFolder
    Private __SetReadFlags As D_SetReadFlags
    Private __GetMessageStatus As D_GetMessageStatus
    Private __SetMessageStatus As D_SetMessageStatus
    Private __SaveContentsSort As D_SaveContentsSort
    Private __EmptyFolder As D_EmptyFolder
#End Region

#Region "Constructors"
    ''' <summary>
    ''' As in the container, overloads that take an IID let derived wrappers request their own
    ''' interface. The public ones request the folder interface.
    ''' </summary>
    Protected Sub New(prop As IntPtr, IID As Guid)
        MyBase.New(prop, IID)
    End Sub

    Public Sub New(prop As IntPtr)
        MyBase.New(prop, Guids.IID_IMAPIFolder)
    End Sub

    Protected Sub New(Unk As IUnknown, iid As Guid)
        MyBase.New(Unk, iid)
    End Sub

    Public Sub New(Unk As IUnknown)
        MyBase.New(Unk, Guids.IID_IMAPIFolder)
    End Sub

#End Region

#Region "Functions"

    ''' <summary> Doesn't check the interface, only the type of var </summary>
    Public Shared Widening Operator CType(var As MarshalByRefObject) As IMAPIFolder
        ' The conversion only accepts generic runtime COM wrappers, whose type name is
        ' "__ComObject". It does not check that the object actually supports the folder interface.
        If var.GetType().Name.Equals("__ComObject", StringComparison.OrdinalIgnoreCase) Then
            ' GetIUnknownForObject returns an IUnknown pointer for the object, and the wrapper is
            ' built from that pointer using the folder interface ID.
            Dim ifolder = New IMAPIFolder(Marshal.GetIUnknownForObject(var))
            ' The new wrapper's IncrementManagedRef is called before it is returned.
            ifolder.IncrementManagedRef()
            Return ifolder
        Else

            ' Any object whose runtime type name is not __ComObject converts to Nothing rather
            ' than throwing.
            Return Nothing
        End If
    End Operator

    ''' <summary>
    ''' Set the Delegates for the methods of this class and all
    ''' the inherited methods
    ''' </summary>
    Protected Overrides Sub SetDelegates()
        ' The base must bind the IUnknown, property and container slots first so that the cursor
        ' sits at the first folder slot.
        MyBase.SetDelegates()

        ' The native order is CreateMessage, CopyMessages, DeleteMessages, CreateFolder,
        ' CopyFolder, DeleteFolder, SetReadFlags, GetMessageStatus, SetMessageStatus,
        ' SaveContentsSort, EmptyFolder. A wrong position binds a delegate to a different native
        ' method.
        __CreateMessage = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_CreateMessage))
        __CopyMessages = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_CopyMessages))
        __DeleteMessages = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_DeleteMessages))
        ' The pointer is read into a local once. Calling NextMethodPtr again for the Unicode
        ' delegate would push CopyFolder and every later delegate one slot too far.
        Dim CreateFolderPtr = NextMethodPtr()
        __CreateFolder = Marshal.GetDelegateForFunctionPointer(CreateFolderPtr, GetType(D_CreateFolder))
        __CreateFolderUni = Marshal.GetDelegateForFunctionPointer(CreateFolderPtr, GetType(D_CreateFolderUni))
        __CopyFolder = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_CopyFolder))
        __DeleteFolder = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_DeleteFolder))
        __SetReadFlags = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_SetReadFlags))
        __GetMessageStatus = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_GetMessageStatus))
        __SetMessageStatus = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_SetMessageStatus))
        __SaveContentsSort = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_SaveContentsSort))
        ' EmptyFolder is the last slot read, so any wrapper derived from the folder would continue
        ' after it.
        __EmptyFolder = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_EmptyFolder))
    End Sub

    Public Function SaveContentsSort(ByRef SortCriteria As SSortOrderSet, Flags As SaveContentsSortFlags) As HResult
        ' lastUse is stamped before the call, whether or not the native call succeeds.
        lastUse = Date.Now
        ' SortCriteria is ByRef, so the native method receives a pointer to the caller's
        ' structure.
        Return __SaveContentsSort(Me, SortCriteria, Flags)
    End Function

#End Region

#Region "Delegate definitions"
    ''' <summary>
    ''' The folder to copy is identified by an entry ID given as byte length plus pointer, and the
    ''' destination parent is a raw interface pointer. The new name uses the default string
    ''' marshalling cookie.
    ''' </summary>
    Private Delegate Function D_CopyFolder(
            <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> this As IUnknown,
            EntryIDLen As Integer,
            EntryIDOfFolderToCopy As IntPtr,
            <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[[System.Guid, mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089]]")> [Interface] As MarshalledGuid,
            DestinationParent As IntPtr,
            <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[[System.String, mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089]]")> NewFolderName As String,
                ParentWindowHandle As IntPtr,
            <MarshalAs(UnmanagedType.Interface)> Progress As IMAPIProgress,
                Flags As CopyFolderFlags) As HResult
    ''' <summary>
    ''' Entry IDs travel as one list through the LPEntryIDList marshaller. The destination folder is
    ''' a raw pointer, and progress goes through standard COM interface marshalling.
    ''' </summary>
    Private Delegate Function D_CopyMessages(
            <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> this As IUnknown,
            <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.EIDs.LPEntryIDList]")> EntryIDs As LPEntryIDList,
            <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[[System.Guid, mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089]]")> [Interface] As MarshalledGuid,
            DestFolder As IntPtr,
            ParentWindowHandle As IntPtr,
            <MarshalAs(UnmanagedType.Interface)> Progress As IMAPIProgress,
                Flags As CopyMessagesFlags) As HResult
    ''' <summary>
    ''' Name and comment use the default string cookie. The created folder comes back through the
    ''' IMAPIFolder custom marshaller as a managed wrapper.
    ''' </summary>
    Private Delegate Function D_CreateFolder(
            <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> this As IUnknown,
                FolderType As FolderTypes,
            <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[[System.String, mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089]]")> Foldername As String,
            <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[[System.String, mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089]]")> FolderComment As String,
            <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[[System.Guid, mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089]]")> [Interface] As MarshalledGuid,
            Flags As CreateFolderFlags,
            <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IMAPIFolder]")> ByRef folder As IMAPIFolder) As HResult


    ''' <summary>
    ''' Identical to D_CreateFolder apart from the Unicode cookie on both strings. The Flags passed
    ''' should describe the same string encoding the delegate marshals.
    ''' </summary>
    Private Delegate Function D_CreateFolderUni(
            <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> this As IUnknown,
                FolderType As FolderTypes,
            <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[[System.String, mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089]]", MarshalCookie:="Unicode")> Foldername As String,
            <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[[System.String, mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089]]", MarshalCookie:="Unicode")> FolderComment As String,
            <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[[System.Guid, mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089]]")> [Interface] As MarshalledGuid,
            Flags As CreateFolderFlags,
            <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IMAPIFolder]")> ByRef folder As IMAPIFolder) As HResult

    ''' <summary>
    ''' The new message comes back as an IMessage wrapper through its custom marshaller.
    ''' </summary>
    Private Delegate Function D_CreateMessage(
            <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> this As IUnknown,
            <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[[System.Guid, mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089]]")> [Interface] As MarshalledGuid,
            Flags As CreateMessageFlags,
            <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IMessage]")> ByRef msg As IMessage) As HResult
    ''' <summary>
    ''' Like CopyFolder, the target is named by entry ID length plus pointer.
    ''' </summary>
    Private Delegate Function D_DeleteFolder(
            <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> this As IUnknown,
                EntryIDLen As Integer,
                EntryIDToDelete As IntPtr,
                ParentWindowHandle As IntPtr,
            <MarshalAs(UnmanagedType.Interface)> Progress As IMAPIProgress,
                Flags As DeleteFolderFlags) As HResult
    ''' <summary>
    ''' Shares the entry-ID list, window handle and progress layout with SetReadFlags.
    ''' </summary>
    Private Delegate Function D_DeleteMessages(
            <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> this As IUnknown,
            <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.EIDs.LPEntryIDList]")> EntryIDs As LPEntryIDList,
                ParentWindowHandle As IntPtr,
            <MarshalAs(UnmanagedType.Interface)> Progress As IMAPIProgress,
                Flags As DeleteMsgFlags) As HResult
    ''' <summary>
    ''' Acts on the folder itself, so no entry IDs are passed, only a window handle, progress and
    ''' flags.
    ''' </summary>
    Private Delegate Function D_EmptyFolder(
            <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> this As IUnknown,
                ParentWindowHandle As IntPtr,
            <MarshalAs(UnmanagedType.Interface)> Progress As IMAPIProgress,
                Flags As EmptyFolderFlags) As HResult
    ''' <summary>
    ''' The message is named by entry ID length plus pointer, and its status bits are returned
    ''' through the ByRef parameter.
    ''' </summary>
    Private Delegate Function D_GetMessageStatus(
            <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> this As IUnknown,
                EntryIDLen As Integer,
                EntryID As IntPtr,
                ZeroFlags As Integer,
            ByRef Status As MessageStatus) As HResult
    Private Delegate Function D_SaveContentsSort(
            <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> this As IUnknown,
            ByRef SortCriteria As SSortOrderSet,
                Flags As SaveContentsSortFlags) As HResult

    ''' <summary>
    ''' Only the bits set in NewStatusMask change. For example, with a mask of one bit and NewStatus
    ''' holding that bit, only that bit is set. OldStatus returns the bits as they were before the
    ''' change.
    ''' </summary>
    Private Delegate Function D_SetMessageStatus(
            <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> this As IUnknown,
                EntryIDLen As Integer,
                EntryID As IntPtr,
                NewStatus As Integer,
                NewStatusMask As MessageStatus,
            ByRef OldStatus As MessageStatus) As HResult
    ''' <summary>
    ''' The entry-ID list names the messages whose read state changes, and Flags chooses how.
    ''' </summary>
    Private Delegate Function D_SetReadFlags(
            <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> this As IUnknown,
            <MarshalAs(UnmanagedType.CustomMarshaler, MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.EIDs.LPEntryIDList]")> EntryIDs As LPEntryIDList,
                ParentWindowHandle As IntPtr,
            <MarshalAs(UnmanagedType.Interface)> Progress As IMAPIProgress,
                Flags As ReadFlags) As HResult

#End Region

End Class
End Namespace
