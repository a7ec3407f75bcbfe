' Wraps a native MAPI table object so managed code can call its methods. SetDelegates turns the
' object's function pointers into typed delegates, stored in private fields. The public methods
' forward through those delegates, always passing the object itself as the first argument. Methods
' that take an instance key pin the byte array for the length of the native call and pass its size
' and address separately. The As... properties hand this object to MapiTable(Of T).FromIMAPITable
' to get typed row readers, and the stores view first widens the column list.
Imports Mapi.NET.COM
Imports Mapi.NET.Enums
Imports Mapi.NET.Flags
Imports Mapi.NET.MapiGuids
Imports Mapi.NET.Structs
Imports Mapi.NET.Utils
Imports Mapi.NET.Wrappers
Imports System.Runtime.InteropServices

Namespace COM
Partial Public Class IMAPITable
    Inherits IUnknown

    ''' <summary>
    ''' The protected constructors take an interface ID so derived wrappers can reuse this slot
    ''' layout under their own ID, while the public ones fix the ID to IID_IMAPITable.
    ''' </summary>
    Protected Sub New(prop As IntPtr, IID As Guid)
        MyBase.New(prop, IID)
    End Sub

    Public Sub New(prop As IntPtr)
        MyBase.New(prop, Guids.IID_IMAPITable)
    End Sub

    ''' <summary>
    ''' Same pairing as the pointer constructors, but the source here is an existing IUnknown
    ''' wrapper rather than a raw pointer.
    ''' </summary>
    Protected Sub New(Unk As IUnknown, iid As Guid)
        MyBase.New(Unk, iid)
    End Sub

    Public Sub New(Unk As IUnknown)
        MyBase.New(Unk, Guids.IID_IMAPITable)
    End Sub

    ''' <summary>
    ''' There is one delegate per native table method, all filled by SetDelegates, and both
    ''' GETLASTERROR fields are bound to the same native slot.
    ''' </summary>
    Private __GETLASTERROR_UNI As D_GETLASTERROR_UNI
    Private __GETLASTERROR_ANSI As D_GETLASTERROR_ANSI
    Private __Advise As D_Advise
    Private __Unadvise As D_Unadvise
    Private __GetStatus As D_GetStatus
    Private __SetColumns As D_SetColumns
    Private __QueryColumns As D_QueryColumns
    Private __GetRowCount As D_GetRowCount
    Private __SeekRow As D_SeekRow
    Private __SeekRowApprox As D_SeekRowApprox
    Private __QueryPosition As D_QueryPosition
    Private __FindRow As D_FindRow
    Private __Restrict As D_Restrict
    Private __CreateBookmark As D_CreateBookmark
    Private __FreeBookmark As D_FreeBookmark
    Private __SortTable As D_SortTable
    Private __QuerySortOrder As D_QuerySortOrder
    Private __QueryRows As D_QueryRows
    Private __Abort As D_Abort
    Private __ExpandRow As D_ExpandRow
    Private __CollapseRow As D_CollapseRow
    Private __WaitForCompletion As D_WaitForCompletion
    Private __GetCollapseState As D_GetCollapseState
    Private __SetCollapseState As D_SetCollapseState

    Protected Overrides Sub SetDelegates()
        ' The base slots come first, so the base call must run before this method reads the
        ' pointers for the table methods.
        MyBase.SetDelegates()
        ' One pointer feeds both GETLASTERROR delegates because it is the same native method; only
        ' the marshalling of the returned MapiError differs, through the UNI or ANSI cookie.
        Dim ptr = NextMethodPtr()
        __GETLASTERROR_UNI = Marshal.GetDelegateForFunctionPointer(Of D_GETLASTERROR_UNI)(ptr)
        __GETLASTERROR_ANSI = Marshal.GetDelegateForFunctionPointer(Of D_GETLASTERROR_ANSI)(ptr)
        ' Each remaining delegate is bound to whatever the next NextMethodPtr call returns, so
        ' these lines must follow the native method order. Swapping two would send calls to the
        ' wrong function with a mismatched signature.
        __Advise = Marshal.GetDelegateForFunctionPointer(Of D_Advise)(NextMethodPtr())
        __Unadvise = Marshal.GetDelegateForFunctionPointer(Of D_Unadvise)(NextMethodPtr())
        __GetStatus = Marshal.GetDelegateForFunctionPointer(Of D_GetStatus)(NextMethodPtr())
        __SetColumns = Marshal.GetDelegateForFunctionPointer(Of D_SetColumns)(NextMethodPtr())
        __QueryColumns = Marshal.GetDelegateForFunctionPointer(Of D_QueryColumns)(NextMethodPtr())
        __GetRowCount = Marshal.GetDelegateForFunctionPointer(Of D_GetRowCount)(NextMethodPtr())
        __SeekRow = Marshal.GetDelegateForFunctionPointer(Of D_SeekRow)(NextMethodPtr())
        __SeekRowApprox = Marshal.GetDelegateForFunctionPointer(Of D_SeekRowApprox)(NextMethodPtr())
        __QueryPosition = Marshal.GetDelegateForFunctionPointer(Of D_QueryPosition)(NextMethodPtr())
        __FindRow = Marshal.GetDelegateForFunctionPointer(Of D_FindRow)(NextMethodPtr())
        __Restrict = Marshal.GetDelegateForFunctionPointer(Of D_Restrict)(NextMethodPtr())
        __CreateBookmark = Marshal.GetDelegateForFunctionPointer(Of D_CreateBookmark)(NextMethodPtr())
        __FreeBookmark = Marshal.GetDelegateForFunctionPointer(Of D_FreeBookmark)(NextMethodPtr())
        __SortTable = Marshal.GetDelegateForFunctionPointer(Of D_SortTable)(NextMethodPtr())
        __QuerySortOrder = Marshal.GetDelegateForFunctionPointer(Of D_QuerySortOrder)(NextMethodPtr())
        __QueryRows = Marshal.GetDelegateForFunctionPointer(Of D_QueryRows)(NextMethodPtr())
        __Abort = Marshal.GetDelegateForFunctionPointer(Of D_Abort)(NextMethodPtr())
        __ExpandRow = Marshal.GetDelegateForFunctionPointer(Of D_ExpandRow)(NextMethodPtr())
        __CollapseRow = Marshal.GetDelegateForFunctionPointer(Of D_CollapseRow)(NextMethodPtr())
        __WaitForCompletion = Marshal.GetDelegateForFunctionPointer(Of D_WaitForCompletion)(NextMethodPtr())
        __GetCollapseState = Marshal.GetDelegateForFunctionPointer(Of D_GetCollapseState)(NextMethodPtr())
        __SetCollapseState = Marshal.GetDelegateForFunctionPointer(Of D_SetCollapseState)(NextMethodPtr())
    End Sub

    ''' <summary>
    ''' Each As... view passes Me and RowRequestCount (default 20) straight to FromIMAPITable.
    ''' Unlike the stores view, it gives Nothing as the column list.
    ''' </summary>
    Public ReadOnly Property AsMapiTable(Optional RowRequestCount As Integer = 20) As MapiTable(Of TableRow)
        Get
            Return MapiTable(Of TableRow).FromIMAPITable(Me, Nothing, RowRequestCount)
        End Get
    End Property

    Public ReadOnly Property AsMapiContentsTable(Optional RowRequestCount As Integer = 20) As MapiTable(Of MessageRow)
        Get
            Return MapiTable(Of MessageRow).FromIMAPITable(Me, Nothing, RowRequestCount)
        End Get
    End Property

    Public ReadOnly Property AsMapiFolderTable(Optional RowRequestCount As Integer = 20) As MapiTable(Of FolderRow)
        Get
            Return MapiTable(Of FolderRow).FromIMAPITable(Me, Nothing, RowRequestCount)
        End Get
    End Property

    Public ReadOnly Property AsMapiStoresTable(Optional RowRequestCount As Integer = 20) As MapiTable(Of StoreRow)
        Get
            Dim he As HResult
            Dim cols() As Tags
            ' Reads the table's current column tags through QueryColumns with flag value 1, and
            ' the resulting array becomes the starting column list.
            he = QueryColumns(1, cols)
            Dim colList = cols.ToList()
            ' Two fixed tags are appended only when they are absent, so a table that already
            ' returns them gets no duplicate columns. For example, if cols already holds the first
            ' tag, the list grows by exactly one.
            If Not colList.Contains(CType(&H3D0C0102UI, Tags)) Then colList.Add(CType(&H3D0C0102UI, Tags))
            If Not colList.Contains(CType(&H300C0102UI, Tags)) Then colList.Add(CType(&H300C0102UI, Tags))
            ' The widened list is passed instead of Nothing, so the StoreRow table is built over
            ' these columns.
            Return MapiTable(Of StoreRow).FromIMAPITable(Me, colList, RowRequestCount)
        End Get
    End Property

    Public ReadOnly Property AsMapiAttachmentTable(Optional RowRequestCount As Integer = 20) As MapiTable(Of AttachmentRow)
        Get
            Return MapiTable(Of AttachmentRow).FromIMAPITable(Me, Nothing, RowRequestCount)
        End Get
    End Property

    ''' <summary>
    ''' The delegate is chosen by the high bit of ulFlags, which is widened to Long for the mask.
    ''' With ulFlags = &amp;H80000000 the masked value is 2147483648, so the UNI variant runs. With
    ''' ulFlags = 0 the mask gives 0, so the ANSI variant runs. ulFlags itself is forwarded
    ''' unchanged either way.
    ''' </summary>
    Public Function GETLASTERROR(hResult As HResult, ulFlags As Integer, ByRef er As MapiError) As HResult
        If (ulFlags And 2147483648L) = 2147483648L Then
            Return Me.__GETLASTERROR_UNI(Me, hResult, ulFlags, er)
        Else
            Return Me.__GETLASTERROR_ANSI(Me, hResult, ulFlags, er)
        End If
    End Function

    Public Function ExpandRow(InstanceKey As Byte(), RowCount As Integer, ByRef lpSRowset As SRowSet, ByRef ulMoreRows As Integer) As HResult
        ' Pinning keeps the garbage collector from moving the key array while native code reads
        ' from its address. The handle is released right after the call returns.
        Dim pin = GCHandle.Alloc(InstanceKey, GCHandleType.Pinned)
        Dim ptr = pin.AddrOfPinnedObject()
        ' The key goes as a length plus a pinned address, and the flags argument is always 0.
        ' lpSRowset and ulMoreRows are written by the native call.
        Dim he = Me.__ExpandRow(Me, InstanceKey.Length, ptr, RowCount, 0, lpSRowset, ulMoreRows)
        pin.Free()
        Return he
    End Function

    Public Function CollapseRow(InstanceKey As Byte(), ByRef RowsRemoved As Integer) As HResult
        ' Uses the same pinning pattern as ExpandRow, with flags fixed at 0. RowsRemoved receives
        ' the count reported by the native call.
        Dim pin = GCHandle.Alloc(InstanceKey, GCHandleType.Pinned)
        Dim ptr = pin.AddrOfPinnedObject()
        Dim he = Me.__CollapseRow(Me, InstanceKey.Length, ptr, 0, RowsRemoved)
        pin.Free()
        Return he
    End Function

    Public Function WaitForCompletion(TimeoutMS As Integer, ByRef TableStatus As TableStatus) As HResult
        ' Forwards with flags fixed at 0, and the timeout and returned status pass straight
        ' through.
        Return Me.__WaitForCompletion(Me, 0, TimeoutMS, TableStatus)
    End Function

    Public Function GetCollapseState(InstanceKey As Byte(), <Out> ByRef CollapsedSize As Integer, ByRef pbCollapseState As IntPtr) As HResult
        ' Pins the key as ExpandRow does, but here the flags value comes before the key size,
        ' matching this delegate's parameter order. CollapsedSize and pbCollapseState come back as
        ' a length and a pointer, which match the size and pointer parameters of SetCollapseState.
        Dim pin = GCHandle.Alloc(InstanceKey, GCHandleType.Pinned)
        Dim ptr = pin.AddrOfPinnedObject()
        Dim he = Me.__GetCollapseState(Me, 0, InstanceKey.Length, ptr, CollapsedSize, pbCollapseState)
        pin.Free()
        Return he
    End Function

    Public Function SetCollapseState(ZeroFlags As Integer, CollapseStateSize As Integer, pbCollapseState As IntPtr, ByRef bkLocation As Bookmarks) As HResult
        ' Forwards the state size and pointer with flags fixed at 0, and bkLocation is written
        ' back by the native call.
        Return Me.__SetCollapseState(Me, 0, CollapseStateSize, pbCollapseState, bkLocation)
    End Function

    ''' <summary>
    ''' Each delegate signature mirrors one native method. The first parameter is the object itself,
    ''' converted by MapiMarshaller(Of IUnknown), and every delegate returns an HResult.
    ''' </summary>
    Private Delegate Function D_Abort(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown) As HResult
    Private Delegate Function D_Advise(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown, ulEventMask As Flags.AdviseFlags, lpAdviseSink As IMAPIAdviseSink, <Out> ByRef ulConnection As Integer) As HResult
    Private Delegate Function D_CollapseRow(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown, InstanceKeySize As Integer, InstanceKey As IntPtr, ZeroFlags As Integer, ByRef RowsRemoved As Integer) As HResult
    Private Delegate Function D_CreateBookmark(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown, <Out> ByRef bookmark As Integer) As HResult
    Private Delegate Function D_ExpandRow(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown, InstanceKeySize As Integer, InstanceKey As IntPtr, RowCount As Integer, ZeroFlags As Integer, ByRef lpSRowset As SRowSet, ByRef ulMoreRows As Integer) As HResult
    Private Delegate Function D_FindRow(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown, Restriction As LPSRestriction, bookmark As Enums.Bookmarks, ulFlags As Flags.FindRowFlags) As HResult
    Private Delegate Function D_FreeBookmark(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown, bookmark As Integer) As HResult
    ''' <summary>
    ''' The two GETLASTERROR signatures are identical except for the MarshalCookie given to
    ''' MapiMarshaller(Of MapiError), and the flag test in GETLASTERROR picks between them.
    ''' </summary>
    Private Delegate Function D_GETLASTERROR_ANSI(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of COM.IUnknown)))> this As COM.IUnknown, hResult As HResult, ulFlags As Integer, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalCookie:="ANSI", MarshalTypeRef:=GetType(MapiMarshaller(Of MapiError)))> ByRef er As MapiError) As HResult
    Private Delegate Function D_GETLASTERROR_UNI(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of COM.IUnknown)))> this As COM.IUnknown, hResult As HResult, ulFlags As Integer, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalCookie:="UNI", MarshalTypeRef:=GetType(MapiMarshaller(Of MapiError)))> ByRef er As MapiError) As HResult
    Private Delegate Function D_GetCollapseState(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown, ZeroFlags As Integer, InstanceKeySize As Integer, InstanceKey As IntPtr, <Out> ByRef CollapsedSize As Integer, ByRef pbCollapseState As IntPtr) As HResult
    Private Delegate Function D_GetRowCount(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown, Zero As Integer, <Out> ByRef count As Integer) As HResult
    Private Delegate Function D_GetStatus(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown, <Out> ByRef ulStatus As TableStatus, <Out> ByRef ulTableType As TableType) As HResult
    ''' <summary>
    ''' The column tag array goes through MapiMarshaller(Of Tags()) instead of default marshalling,
    ''' and SetColumns below uses the same approach.
    ''' </summary>
    Private Delegate Function D_QueryColumns(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown, ulFlags As QueryColumnsFlags, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of Tags())))> ByRef Cols() As Tags) As HResult
    Private Delegate Function D_QueryPosition(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown, ByRef ulRows As UInteger, ByRef ulNumerator As UInteger, ByRef ulDenominator As UInteger) As HResult
    ''' <summary>
    ''' Rows come back as an LPSRowSet through a ByRef parameter, while ExpandRow above receives an
    ''' SRowSet directly.
    ''' </summary>
    Private Delegate Function D_QueryRows(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown, MaxRowsToGet As Integer, ulFlags As QueryRowsFlags, ByRef rows As LPSRowSet) As HResult
    Private Delegate Function D_QuerySortOrder(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown, ByRef Sort As LPSSortOrderSet) As HResult
    Private Delegate Function D_Restrict(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown, Restriction As LPSRestriction, ulFlags As RestrictFlags) As HResult
    Private Delegate Function D_SeekRow(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown, bookmark As Enums.Bookmarks, SeekCount As Integer, ByRef lpcrowSought As Integer) As HResult
    Private Delegate Function D_SeekRowApprox(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown, numerator As UInteger, denominator As UInteger) As HResult
    Private Delegate Function D_SetCollapseState(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown, ZeroFlags As Integer, CollapseStateSize As Integer, pbCollapseState As IntPtr, ByRef bkLocation As Enums.Bookmarks) As HResult
    Private Delegate Function D_SetColumns(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of Tags())))> Props() As Tags, ulFlags As SetColumnsFlags) As HResult
    ''' <summary>
    ''' SortTable hands its sort order to MapiMarshaller(Of SSortOrderSet), whereas QuerySortOrder
    ''' receives an LPSSortOrderSet ByRef.
    ''' </summary>
    Private Delegate Function D_SortTable(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of SSortOrderSet)))> Sort As SSortOrderSet, ulFlags As SortTableFlags) As HResult
    Private Delegate Function D_Unadvise(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown, ulConnection As Integer) As HResult
    Private Delegate Function D_WaitForCompletion(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> this As IUnknown, ZeroFlags As Integer, TimeoutMS As Integer, ByRef TableStatus As TableStatus) As HResult
End Class
End Namespace
