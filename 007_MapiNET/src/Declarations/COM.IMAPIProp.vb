Imports System.Runtime.InteropServices
Imports Mapi.NET.Flags
Imports Mapi.NET.Structs
Imports Mapi.NET.Unmanaged
Imports Mapi.NET.Utils
Imports Mapi.NET.Wrappers

Namespace COM
''' <summary>Argument conversions shared by the public methods of the COM wrappers.</summary>
Friend Module ComArgs
    ''' <summary>A missing interface ID is passed as a null pointer.</summary>
    Friend Function MG(iid As Guid?) As MarshalledGuid
        ' Converts only when a value is present; otherwise it returns Nothing instead of
        ' converting any Guid.
        If iid.HasValue Then Return CType(iid.Value, MarshalledGuid)
        Return Nothing
    End Function
    ''' <summary>Reinterprets the bits of an Integer flag word (e.g. &amp;H80000000) as ULONG.</summary>
    Friend Function UFlags(flags As Integer) As UInteger
        ' Round-trips through bytes, so no overflow check applies. Example: -1 becomes 4294967295,
        ' and &H80000000 (-2147483648) becomes 2147483648.
        Return BitConverter.ToUInt32(BitConverter.GetBytes(flags), 0)
    End Function
    ''' <summary>
    ''' This is the inverse of UFlags: 4294967295 becomes -1, and values below 2147483648 are
    ''' unchanged.
    ''' </summary>
    Friend Function IFlags(flags As UInteger) As Integer
        Return BitConverter.ToInt32(BitConverter.GetBytes(flags), 0)
    End Function
    ''' <summary>Copies count SPropValues at ptr into managed values (the buffer stays the caller's).</summary>
    Friend Function ReadProps(ptr As IntPtr, count As Integer) As Wrappers.PropValue()
        ' A null pointer gives an empty array, never Nothing.
        If ptr = IntPtr.Zero Then Return New Wrappers.PropValue() {}
        ' count comes from the native call. The buffer is only read here, and GetProps frees it
        ' afterwards.
        Return New SPropValues With {.ValueCount = count, ._props = ptr}.ToPropValues
    End Function
    ''' <summary>Runs OpenEntry-style calls: entry ID copied to a MAPI buffer for the call only.</summary>
    Friend Function WithEntryID(id As EntryID, call_ As Func(Of Integer, IntPtr, HResult)) As HResult
        ' A Nothing ID is passed as count 0 with a null pointer, and nothing is allocated or
        ' freed.
        If id Is Nothing Then Return call_(0, IntPtr.Zero)
        ' The ID is copied into a MAPI buffer that the Finally frees whether the call returns or
        ' throws. The pointer is therefore valid only during call_.
        Dim ptr = id.ToMapiBuffer(Nothing)
        Try
            Return call_(id.Length, ptr)
        Finally
            __.MapiFreeBuffer(ptr)
        End Try
    End Function
End Module

Partial Public Class IUnknown
    ''' <summary>
    ''' Wraps an opened object as the wrapper type T (T's constructor queries T's interface on it).
    ''' The IUnknown wrapper is kept alive, not released, because both count the same pointer.
    ''' </summary>
    Friend Shared Function CastTo(Of T As IUnknown)(unk As IUnknown) As T
        ' Nothing in gives Nothing out. An object that is already a T is returned as it is,
        ' without a second wrapper.
        If unk Is Nothing Then Return Nothing
        If TypeOf unk Is T Then Return DirectCast(unk, T)
        ' T needs a public constructor that takes a single IUnknown; otherwise Activator throws.
        Return DirectCast(Activator.CreateInstance(GetType(T), New Object() {unk}), T)
    End Function
End Class

Partial Public Class IMAPIProp
    Public Function SaveChanges(Flags As SaveChangesFlags) As HResult
        lastUse = DateTime.Now
        Return __SaveChanges(Me, Flags)
    End Function

    ''' <summary>Reads the given properties (Nothing: all). Values are read even for MAPI_W_ERRORS_RETURNED.</summary>
    Public Function GetProps(PropTags As Tags(), Flags As GetPropsFlags, ByRef Values As Wrappers.PropValue()) As HResult
        lastUse = DateTime.Now
        Dim count As Integer = 0
        Dim ptr As IntPtr = IntPtr.Zero
        ' hr is not checked before reading. Whenever a buffer comes back, its values are copied
        ' and the buffer is freed; when none comes back, the caller's Values array is left as it
        ' was.
        Dim hr = __GetProps(Me, PropTags, Flags, count, ptr)
        If ptr <> IntPtr.Zero Then
            Try
                ' Values are copied first and the buffer is freed in the Finally, so the buffer is
                ' released even if conversion throws.
                Values = ReadProps(ptr, count)
            Finally
                __.MapiFreeBuffer(ptr)
            End Try
        End If
        Return hr
    End Function
    Public Function GetProps(PropTags As Tags(), Flags As Integer, ByRef Values As Wrappers.PropValue()) As HResult
        ' This overload reinterprets the flag bits through UFlags.
        Return GetProps(PropTags, CType(UFlags(Flags), GetPropsFlags), Values)
    End Function

    Public Function GetPropList(Flags As Integer, ByRef PropTags As Tags()) As HResult
        lastUse = DateTime.Now
        Dim ptr As IntPtr = IntPtr.Zero
        Dim hr = __GetPropList(Me, CType(UFlags(Flags), GetPropsFlags), ptr)
        If ptr <> IntPtr.Zero Then
            Try
                ' The tag array is copied out before the Finally frees its buffer; PropTags is
                ' assigned only when a buffer came back.
                PropTags = CType(ptr, LPSPropTagArray).TagIDs
            Finally
                __.MapiFreeBuffer(ptr)
            End Try
        End If
        Return hr
    End Function

    ''' <summary>Opens a property as the interface InterfaceID and wraps it as T.</summary>
    Public Function OpenProperty(Of T As IUnknown)(PropTag As Tags, InterfaceID As Guid, InterfaceOptions As Integer, Flags As OpenPropertyFlags, ByRef obj As T) As HResult
        lastUse = DateTime.Now
        Dim unk As IUnknown = Nothing
        Dim hr = __OpenProperty(Me, PropTag, InterfaceID, InterfaceOptions, Flags, unk)
        ' As in OpenEntry, obj is assigned only on success.
        If hr.Success Then obj = CastTo(Of T)(unk)
        Return hr
    End Function

    Public Function SetProps(ByRef Problems() As Problem, Values() As Wrappers.PropValue) As HResult
        lastUse = DateTime.Now
        ' A Nothing Values array is sent as count 0.
        Return __SetProps(Me, If(Values Is Nothing, 0, Values.Length), Values, Problems)
    End Function

    Public Function DeleteProps(PropTags As Tags(), ByRef Problems() As Problem) As HResult
        lastUse = DateTime.Now
        Return __DeleteProps(Me, PropTags, Problems)
    End Function

    Public Function CopyProps(IncludedProps As Tags(), ParentWindowHandle As IntPtr, Progress As IMAPIProgress, InterfaceID As Guid?, DestObj As IMAPIProp, Flags As CopyToFlags, ByRef Problems() As Problem) As HResult
        lastUse = DateTime.Now
        Return __CopyProps(Me, IncludedProps, ParentWindowHandle, Progress, MG(InterfaceID), DestObj, Flags, Problems)
    End Function

    Private Function CopyToInternal(ExcludedInterfaces() As Guid, ExcludeProps() As Tags, ParentWindowHandle As IntPtr, Progress As IMAPIProgress, InterfaceID As Guid?, DestObj As IMAPIProp, Flags As CopyToFlags, ByRef Problems() As Problem) As HResult
        lastUse = DateTime.Now
        ' Each excluded interface GUID is converted for marshalling. A Nothing array stays Nothing
        ' and is sent as count 0.
        Dim excluded As MarshalledGuid() = ExcludedInterfaces?.Select(Function(g) CType(g, MarshalledGuid)).ToArray
        Return __CopyTo(Me, If(excluded Is Nothing, 0, excluded.Length), excluded, ExcludeProps, ParentWindowHandle, Progress, MG(InterfaceID), DestObj, Flags, Problems)
    End Function

    ''' <summary>Names of the given named-property tags (MAPINAMEID: LPGUID; ULONG ulKind; union{LONG; LPWSTR}).</summary>
    Public Function GetNamesFromIDs(PropTags As Tags(), PropSetGuid As Guid?, Flags As GetNamesFromIDsFlags, ByRef Names() As NamedProp) As HResult
        lastUse = DateTime.Now
        Dim count As Integer = 0
        Dim ptr As IntPtr = IntPtr.Zero
        Dim hr = __GetNamesFromIDs(Me, PropTags, MG(PropSetGuid), Flags, count, ptr)
        If ptr <> IntPtr.Zero Then
            Try
                ' The buffer holds one pointer per tag, each IntPtr.Size bytes apart, and a null
                ' entry becomes NamedProp.Null.
                Dim r(count - 1) As NamedProp
                For i = 0 To count - 1
                    Dim p = Marshal.ReadIntPtr(ptr, i * IntPtr.Size)
                    If p = IntPtr.Zero Then r(i) = NamedProp.Null : Continue For
                    ' The fields are read by offset: the GUID pointer at 0, ulKind at IntPtr.Size
                    ' and the union at twice IntPtr.Size. That gives offsets 0, 8 and 16 in a
                    ' 64-bit process and 0, 4 and 8 in a 32-bit one.
                    Dim g As Guid = Marshal.PtrToStructure(Of Guid)(Marshal.ReadIntPtr(p))
                    ' Kind 0 reads the union as a numeric ID; any other kind reads it as a pointer
                    ' to a Unicode name.
                    If Marshal.ReadInt32(p, IntPtr.Size) = 0 Then
                        r(i) = New NamedProp(g, Marshal.ReadInt32(p, IntPtr.Size * 2))
                    Else
                        r(i) = New NamedProp(g, Marshal.PtrToStringUni(Marshal.ReadIntPtr(p, IntPtr.Size * 2)))
                    End If
                Next
                Names = r
            Finally
                ' PtrToStringUni copies each name, so freeing the single buffer afterwards leaves
                ' the results intact.
                __.MapiFreeBuffer(ptr)
            End Try
        End If
        Return hr
    End Function

    Public Function GetIDsFromNames(Names() As NamedProp, Flags As GetIdsFromNamesFlags, ByRef PropTags() As Tags) As HResult
        lastUse = DateTime.Now
        ' A Nothing Names array is sent as count 0.
        Return __GetIDsFromNames(Me, If(Names Is Nothing, 0, Names.Length), Names, Flags, PropTags)
    End Function
End Class
End Namespace
