' Wraps the native MAPI address book interface on top of the IMAPIProp wrapper. SetDelegates binds
' one typed delegate per native method, in interface order, after the base class's methods. The
' public functions convert managed EntryID objects into MAPI buffers and call the matching
' delegate with the wrapper as the this argument. They free those buffers in Finally blocks and
' turn native output pointers back into managed values only when the call succeeds. Some
' delegates, such as OpenEntry, ResolveName and Address, are bound here without a public wrapper.
' They can only be reached from inside the class.
Imports System.Runtime.InteropServices
Imports Mapi.NET.Enums
Imports Mapi.NET.EIDs
Imports Mapi.NET.Flags
Imports Mapi.NET.MapiGuids
Imports Mapi.NET.Structs
Imports Mapi.NET.Tables
Imports Mapi.NET.Utils

Namespace COM
    Public Class IAddrBook
        Inherits IMAPIProp

        ''' <summary>
        ''' The protected constructors take an explicit interface ID for derived wrappers. The
        ''' public ones always pass IID_IAddrBook.
        ''' </summary>
        Protected Sub New(Unk As IUnknown, iid As Guid)
            MyBase.New(Unk, iid)

        End Sub
        Public Sub New(Unk As IUnknown)
            MyBase.New(Unk, Guids.IID_IAddrBook)

        End Sub
        Protected Sub New(unk As IntPtr, IID As Guid)
            MyBase.New(unk, IID)

        End Sub
        Public Sub New(unk As IntPtr)
            MyBase.New(unk, Guids.IID_IAddrBook)

        End Sub

        ''' <summary>
        ''' Order matters here. MyBase.SetDelegates must consume the IMAPIProp slots first, and each
        ''' NextMethodPtr call then yields the following function pointer. Inserting, removing or
        ''' reordering a line shifts every later delegate onto the wrong native method.
        ''' </summary>
        Protected Overrides Sub SetDelegates()
            MyBase.SetDelegates()
            __OpenEntry = Marshal.GetDelegateForFunctionPointer(NextMethodPtr, GetType(D_OpenEntry))
            __CompareEntryIDs = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_CompareEntryIDs))
            __Advise = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_Advise))
            __Unadvise = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_Unadvise))
            __CreateOneOff = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_CreateOneOff))
            __NewEntry = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_NewEntry))
            __ResolveName = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_ResolveName))
            __Address = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_Address))
            __Details = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_Details))
            __RecipOptions = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_RecipOptions))
            __QueryDefaultRecipOpt = Marshal.GetDelegateForFunctionPointer(NextMethodPtr, GetType(D_QueryDefaultRecipOpt))
            __GetPAB = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_GetPAB))
            __SetPAB = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_SetPAB))
            __GetDefaultDir = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_GetDefaultDir))
            __SetDefaultDir = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_SetDefaultDir))
            __GetSearchPath = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_GetSearchPath))
            __SetSearchPath = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_SetSearchPath))
            __PrepareRecips = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_PrepareRecips))
        End Sub

#Region "IAddrBook functions"


        Private __OpenEntry As D_OpenEntry

        ''' <summary>
        ''' The entry ID travels as a length plus a raw pointer. The object type comes back through
        ''' ObjType, and the opened object is returned as an unmanaged pointer that the caller must
        ''' wrap.
        ''' </summary>
        Private Delegate Function D_OpenEntry(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown, EntryIDLength As Integer, EntryID As IntPtr, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of Guid)))> InterfaceID As MarshalledGuid, OpenFlags As AddrBookOpenEntryFlags, ByRef ObjType As PR_OBJECT_TYPE, <Out> ByRef obj As IntPtr) As HResult


        Private __CompareEntryIDs As D_CompareEntryIDs

        ''' <summary>
        ''' The two IDs are passed as separate length and pointer pairs, and the comparison outcome
        ''' is written into result rather than the return code.
        ''' </summary>
        Private Delegate Function D_CompareEntryIDs(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown, EntryID1Len As Integer, EntryID1 As IntPtr, EntryID2Len As Integer, EntryID2 As IntPtr, Flags As CompareEntryIDFlags, ByRef result As Boolean) As HResult

        ''' <summary>
        ''' Copies both IDs into MAPI buffers, lets the native side compare them, and frees both
        ''' buffers afterwards.
        ''' </summary>
        Public Function CompareEntryIDs(EntryID1 As EntryID, EntryID2 As EntryID, Flags As CompareEntryIDFlags, ByRef result As Boolean) As HResult
            ' If either ID is Nothing or has zero length, the function returns 0 without calling
            ' native code and leaves result at whatever value the caller passed in.
            If EntryID1 Is Nothing OrElse EntryID1.Length = 0 Then Return 0
            If EntryID2 Is Nothing OrElse EntryID2.Length = 0 Then Return 0
            Dim buff1 As IntPtr = EntryID1.ToMapiBuffer
            Dim buff2 As IntPtr = EntryID2.ToMapiBuffer
            ' The Finally block frees both buffers even if the delegate call throws. Without it,
            ' each failed comparison would leak two MAPI allocations.
            Try
                Return __CompareEntryIDs(Me, EntryID1.Length, buff1, EntryID2.Length, buff2, Flags, result)
            Finally
                Unmanaged.__.MapiFreeBuffer(buff1)
                Unmanaged.__.MapiFreeBuffer(buff2)
            End Try
        End Function


        Private __Advise As D_Advise

        Private Delegate Function D_Advise(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown, ulEventMask As AdviseFlags, lpAdviseSink As IMAPIAdviseSink, <Out> ByRef ulConnection As Integer) As HResult

        ''' <summary>
        ''' The connection number written to ulConnection is the value Unadvise later needs to
        ''' cancel this registration.
        ''' </summary>
        Public Function Advise(ulEventMask As AdviseFlags, lpAdviseSink As Wrappers.AdviseSink, <Out> ByRef ulConnection As Integer) As HResult
            Return __Advise(Me, ulEventMask, lpAdviseSink, ulConnection)

        End Function


        Private __Unadvise As D_Unadvise

        Private Delegate Function D_Unadvise(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown, ulConnection As Integer) As HResult

        ''' <summary>
        ''' Ends a notification registration, using the connection number that Advise returned.
        ''' </summary>
        Public Function Unadvise(ulConnection As Integer) As HResult
            Return __Unadvise(Me, ulConnection)
        End Function


        Private __CreateOneOff As D_CreateOneOff

        Private Delegate Function D_CreateOneOff(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of String)))> Name As String, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of String)))> AddrType As String, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of String)))> Address As String, Flags As CreateOneOffFlags, ByRef EntryIDLen As Integer, ByRef EntryID As IntPtr) As HResult

        ''' <summary>
        ''' On success, the native call returns the new one-off entry ID as a length and a pointer,
        ''' which EntryID.FromPointer turns into a managed EntryID. On failure, the caller's EntryID
        ''' is left unchanged and only the HResult reports the problem.
        ''' </summary>
        Public Function CreateOneOff(Name As String, AddrType As String, Address As String, Flags As CreateOneOffFlags, ByRef EntryID As EntryID) As HResult
            Dim EntryIDLen As Integer
            Dim EntryID_Ptr As IntPtr
            Dim result As HResult = __CreateOneOff(Me, Name, AddrType, Address, Flags, EntryIDLen, EntryID_Ptr)
            If result.Success Then EntryID = Mapi.NET.EntryID.FromPointer(EntryID_Ptr, EntryIDLen, True)
            Return result
        End Function


        Private __NewEntry As D_NewEntry

        Private Delegate Function D_NewEntry(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown, ParentWindowHandle As IntPtr, Flags As NewEntryFlags, ContainerEntryIDLen As Integer, ContainerEntryID As IntPtr, TemplateEntryIDLen As Integer, TemplateEntryID As IntPtr, ByRef NewEntryIDLen As Integer, ByRef NewEntryID As IntPtr) As HResult


        Public Function NewEntry(ParentWindowHandle As IntPtr, Flags As NewEntryFlags, ContainerEntryID As EntryID, TemplateEntryID As EntryID, ByRef NewEntryID As EntryID) As HResult
            ' A missing container or template ID is replaced by EntryID.Null before conversion.
            ' This way ToMapiBuffer and Length are never called on Nothing.
            If TemplateEntryID Is Nothing Then TemplateEntryID = EntryID.Null
            If ContainerEntryID Is Nothing Then ContainerEntryID = EntryID.Null
            Dim resultID = 0
            Dim resultPtr As IntPtr

            ' Both IDs are copied into MAPI buffers before the Try block. The Finally block
            ' releases them whether or not the native call succeeds.
            Dim ceid = ContainerEntryID.ToMapiBuffer
            Dim teid As IntPtr? = TemplateEntryID?.ToMapiBuffer
            Try
                Dim result = __NewEntry(Me, ParentWindowHandle, Flags, ContainerEntryID.Length, ceid, TemplateEntryID?.Length, teid, resultID, resultPtr)
                ' NewEntryID is set only on success. On failure, the caller's value stays as it
                ' was.
                If result.Success Then NewEntryID = EntryID.FromPointer(resultPtr, resultID, True)
                Return result
            Finally
                Unmanaged.__.MapiFreeBuffer(ceid)
                Unmanaged.__.MapiFreeBuffer(teid)
            End Try

        End Function


        Private __ResolveName As D_ResolveName

        Private Delegate Function D_ResolveName(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown, ParentWindowsHandle As IntPtr, Flags As ResolveNameFlags, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of String)))> NewEntryTitle As String, <Out> addrList As IntPtr) As HResult


        Private __Address As D_Address

        Private Delegate Function D_Address(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown, ByRef ParentWindowHandle As IntPtr, ByRef AddrParams As ADRParam, ByRef List As LPADRList) As HResult


        Private __Details As D_Details

        Private Delegate Function D_Details(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown, ByRef ParentWindowsHandle As IntPtr, DismissDelegate As IntPtr, DismissContextDelegate As IntPtr, EntryIDLen As Integer, EntryID As IntPtr, CustomButtonDelegate As IntPtr, CustomButtonContext As IntPtr, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of String)))> CustomButtonText As String, Flags As DetailsFlags) As HResult


        ''' <summary>
        ''' EntryID is dereferenced without a Nothing check, so the caller must supply an entry ID.
        ''' The callback and context arguments are passed straight through as raw pointers.
        ''' </summary>
        Public Function Details(ByRef ParentWindowsHandle As IntPtr, DismissDelegate As IntPtr, DismissContextDelegate As IntPtr, EntryID As EntryID, CustomButtonDelegate As IntPtr, CustomButtonContext As IntPtr, CustomButtonText As String, Flags As DetailsFlags) As HResult
            Dim eid = EntryID.ToMapiBuffer
            Try
                Return __Details(Me, ParentWindowsHandle, DismissDelegate, DismissContextDelegate, EntryID.Length, eid, CustomButtonDelegate, CustomButtonContext, CustomButtonText, Flags)
            Finally
                Unmanaged.__.MapiFreeBuffer(eid)
            End Try

        End Function


        Private __RecipOptions As D_RecipOptions

        Private Delegate Function D_RecipOptions(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown, ParentWindowsHandle As IntPtr, Flags As RecipOptionsFlags, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of ADREntry)))> ByRef Recip As Recipient) As HResult

        ''' <summary>
        ''' The Recip value is marshalled through the MapiMarshaller for ADREntry in both
        ''' directions, so changes made by the native side come back in Recip.
        ''' </summary>
        Public Function RecipOptions(ParentWindowsHandle As IntPtr, Flags As RecipOptionsFlags, ByRef Recip As Recipient) As HResult
            Return __RecipOptions(Me, ParentWindowsHandle, Flags, Recip)
        End Function


        Private __QueryDefaultRecipOpt As D_QueryDefaultRecipOpt

        Private Delegate Function D_QueryDefaultRecipOpt(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of String)))> AddrType As String, ZeroFlags As Integer, ByRef count As Integer, ByRef values As IntPtr) As HResult


        ''' <summary>
        ''' The reserved flags argument is always 0. The native side returns a count and a pointer
        ''' to that many property values.
        ''' </summary>
        Public Function QueryDefaultRecipOpt(AddrType As String, ByRef values As Wrappers.PropValue()) As HResult
            Dim count As Integer = 0
            Dim ptr As IntPtr = IntPtr.Zero
            Dim hr = __QueryDefaultRecipOpt(Me, AddrType, 0, count, ptr)
            ' The values are read whenever a pointer came back, regardless of hr. For example, a
            ' count of 3 reads three PropValue entries, and the buffer is then freed. If no
            ' pointer came back, values keeps its incoming content.
            If ptr <> IntPtr.Zero Then
                Try
                    values = ReadProps(ptr, count)
                Finally
                    Unmanaged.__.MapiFreeBuffer(ptr)
                End Try
            End If
            Return hr
        End Function


        Private __GetPAB As D_GetPAB

        Private Delegate Function D_GetPAB(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown, <Out> ByRef EntryIDLen As Integer, <Out> ByRef EntryID As IntPtr) As HResult

        ''' <summary>
        ''' Same pattern as CreateOneOff: length and pointer outputs become a managed EntryID only
        ''' when the call succeeds.
        ''' </summary>
        Public Function GetPAB(ByRef EntryID As EntryID) As HResult
            Dim EntryIDLen As Integer = 0
            Dim EntryID_Ptr As IntPtr
            Dim result As HResult = __GetPAB(Me, EntryIDLen, EntryID_Ptr)
            If result.Success Then EntryID = Mapi.NET.EntryID.FromPointer(EntryID_Ptr, EntryIDLen, True)
            Return result
        End Function


        Private __SetPAB As D_SetPAB

        Private Delegate Function D_SetPAB(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown, EntryIDLen As Integer, EntryID As IntPtr) As HResult


        ''' <summary>
        ''' Copies the ID into a temporary MAPI buffer, passes its length and pointer, and frees the
        ''' buffer once the call returns or throws.
        ''' </summary>
        Public Function SetPAB(EntryID As EntryID) As HResult
            Dim eid = EntryID.ToMapiBuffer
            Try
                Return __SetPAB(Me, EntryID.Length, eid)
            Finally
                Unmanaged.__.MapiFreeBuffer(eid)
            End Try
        End Function


        Private __GetDefaultDir As D_GetDefaultDir

        Private Delegate Function D_GetDefaultDir(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown, <Out> ByRef EntryIDLen As Integer, <Out> ByRef EntryID As IntPtr) As HResult


        Private __SetDefaultDir As D_SetDefaultDir

        Private Delegate Function D_SetDefaultDir(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown, EntryIDLen As Integer, EntryID As IntPtr) As HResult


        ''' <summary>
        ''' Same buffer handling as SetPAB, but for the default directory. No public wrapper for
        ''' GetDefaultDir is defined here.
        ''' </summary>
        Public Function SetDefaultDir(EntryID As EntryID) As HResult
            Dim eid = EntryID.ToMapiBuffer
            Try
                Return __SetDefaultDir(Me, EntryID.Length, eid)
            Finally
                Unmanaged.__.MapiFreeBuffer(eid)
            End Try
        End Function


        Private __GetSearchPath As D_GetSearchPath

        Private Delegate Function D_GetSearchPath(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown, Flags As GetSearchPathFlags, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of Wrappers.TableRow())))> ByRef SearchPath() As Wrappers.TableRow) As HResult


        ''' <summary>
        ''' The custom marshaller on the delegate converts the native row set into the
        ''' Wrappers.TableRow array, so no manual buffer handling is needed here.
        ''' </summary>
        Public Function GetSearchPath(Flags As GetSearchPathFlags, ByRef SearchPath() As Wrappers.TableRow) As HResult
            Return __GetSearchPath(Me, Flags, SearchPath)
        End Function


        Private __SetSearchPath As D_SetSearchPath

        Private Delegate Function D_SetSearchPath(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown, ZeroFlags As Integer, ByRef SearchPath As SRowSet) As HResult


        ''' <summary>
        ''' The reserved flags argument is fixed at 0, and the row set is passed by reference to the
        ''' native call.
        ''' </summary>
        Public Function SetSearchPath(ByRef SearchPath As SRowSet) As HResult
            Return __SetSearchPath(Me, 0, SearchPath)
        End Function


        Private __PrepareRecips As D_PrepareRecips

        Private Delegate Function D_PrepareRecips(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown, Flags As PrepareRecipsFlags, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of Tags())))> Tags() As Tags, ByRef RecipList As ADRList) As HResult


        ''' <summary>
        ''' Materialises the enumerable into an array and forwards it to the array overload below.
        ''' </summary>
        Public Function PrepareRecips(Flags As PrepareRecipsFlags, Tags As IEnumerable(Of Tags), ByRef RecipList As ADRList) As HResult
            Return PrepareRecips(Flags, Tags.ToArray, RecipList)
        End Function
        ''' <summary>
        ''' The tag array is marshalled through MapiMarshaller for Tags(), and RecipList is passed
        ''' by reference so the native side can update the recipient list in place.
        ''' </summary>
        Public Function PrepareRecips(Flags As PrepareRecipsFlags, Tags() As Tags, ByRef RecipList As ADRList) As HResult
            Return __PrepareRecips(Me, Flags, Tags, RecipList)

        End Function

#End Region

    End Class


End Namespace
