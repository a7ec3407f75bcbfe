' Wraps the native MAPI address book container interface on top of the IMAPIContainer wrapper and
' binds the four native methods that follow the container's own methods. Each constructor hands
' either a raw interface pointer or an IUnknown, plus an interface ID, to the base class.
' SetDelegates then turns the next function pointers into typed delegates. Every delegate takes
' the wrapper itself as its first argument, so calls go through the wrapped native object.
Imports System.Runtime.InteropServices
Imports Mapi.NET.EIDs
Imports Mapi.NET.Enums
Imports Mapi.NET.Flags
Imports Mapi.NET.Structs
Imports Mapi.NET.Utils

Namespace COM
    Public Class IABContainer : Inherits IMAPIContainer

        ''' <summary>
        ''' The protected overloads let derived wrappers pass their own interface ID. The public
        ''' overloads always use IID_IABContainer.
        ''' </summary>
        Protected Sub New(prop As IntPtr, IID As Guid)
            MyBase.New(prop, IID)
        End Sub

        Public Sub New(prop As IntPtr)
            MyBase.New(prop, MapiGuids.Guids.IID_IABContainer)
        End Sub

        Protected Sub New(Unk As IUnknown, iid As Guid)
            MyBase.New(Unk, iid)
        End Sub

        Public Sub New(Unk As IUnknown)
            MyBase.New(Unk, MapiGuids.Guids.IID_IABContainer)
        End Sub

#Region "IABContainer functions"

        ''' <summary>
        ''' The base class binds its slots first, and then each NextMethodPtr call takes the next
        ''' pointer in sequence. The four assignments must therefore stay in the interface's method
        ''' order. Swapping two of them would bind a delegate to the wrong native function with a
        ''' mismatched signature.
        ''' </summary>
        Protected Overrides Sub SetDelegates()
            MyBase.SetDelegates()
            __CreateEntry = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_CreateEntry))
            __CopyEntries = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_CopyEntries))
            __DeleteEntries = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_DeleteEntries))
            __ResolveNames = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_ResolveNames))
        End Sub

        Private __CreateEntry As D_CreateEntry

        ''' <summary>
        ''' The first parameter is marshalled through MapiMarshaller so that the managed wrapper
        ''' reaches native code as the interface's this pointer. The same pattern is used in every
        ''' delegate below.
        ''' </summary>
        Private Delegate Function D_CreateEntry(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown, EntryIDLen As Integer, EntryID As EntryID, CreateFlags As CreateABEntryFlags, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IMAPIProp)))> ByRef props As IMAPIProp) As HResult


        Private __CopyEntries As D_CopyEntries

        Private Delegate Function D_CopyEntries(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown, ByRef EntryLIst As EntryIDList, ParentWindowHandle As IntPtr, <MarshalAs(UnmanagedType.Interface)> Progress As IMAPIProgress, Flags As CopyABEntryFlags) As HResult

        Private __DeleteEntries As D_DeleteEntries

        Private Delegate Function D_DeleteEntries(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown, ByRef EntryList As EntryIDList, MustBeZero As Integer) As HResult


        Private __ResolveNames As D_ResolveNames

        Private Delegate Function D_ResolveNames(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of Tags())))> Props As Tags(), Flags As ABResolveNamesFlags, <Out> Addresses As IntPtr, <[In](), Out()> AddressResolveResults As IntPtr) As HResult


#End Region

    End Class
End Namespace
