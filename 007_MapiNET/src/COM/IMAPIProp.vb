' Wraps a native MAPI property object so managed code can call its methods through delegates bound
' to raw function pointers. SetDelegates runs after the base binding and reads one pointer per
' method, in a fixed sequence, turning each into a delegate whose parameters are converted by
' custom marshallers. Public methods forward to those delegates, and most of them record lastUse
' first. All six CopyTo overloads turn their exclusion list into a Tags array or Nothing and then
' hand off to CopyToInternal. A widening conversion also lets a runtime COM object be used
' wherever an IMAPIProp is expected.
Imports System.Runtime.InteropServices
Imports Mapi.NET.Flags
Imports Mapi.NET.Structs
Imports Mapi.NET.Utils
Imports Mapi.NET.Wrappers

Namespace COM
Partial Public Class IMAPIProp
    Inherits IUnknown


    ''' <summary>
    ''' Derived interface wrappers use these protected constructors to supply their own IID while
    ''' keeping the property methods bound here.
    ''' </summary>
    Protected Sub New(ByVal Unk As IUnknown, ByVal iid As Guid)
        MyBase.New(Unk, iid)
    End Sub
    ''' <summary>
    ''' Public constructors always tag the wrapper with IID_IMAPIProp.
    ''' </summary>
    Public Sub New(ByVal Unk As IUnknown)
        MyBase.New(Unk, MapiGuids.Guids.IID_IMAPIProp)
    End Sub
    Protected Sub New(ByVal prop As IntPtr, ByVal iid As Guid)
        MyBase.New(prop, iid)
    End Sub
    Public Sub New(ByVal prop As IntPtr)
        MyBase.New(prop, MapiGuids.Guids.IID_IMAPIProp)
    End Sub

    ''' <summary>
    ''' Only runtime-callable wrappers, whose runtime type name is __ComObject, are converted; any
    ''' other MarshalByRefObject gives Nothing rather than an exception.
    ''' </summary>
    Public Shared Widening Operator CType(ByVal var As MarshalByRefObject) As IMAPIProp
        If var.GetType().Name.Equals("__ComObject", StringComparison.OrdinalIgnoreCase) Then
            ' Marshal.GetIUnknownForObject returns an IUnknown pointer that already carries a COM
            ' reference, and the new wrapper is built on that pointer.
            Dim wrap As New IMAPIProp(
               Marshal.GetIUnknownForObject(var))
            wrap.IncrementManagedRef()
            Return wrap
        End If
        Return Nothing
    End Operator

#Region "Dll Functions"
    ''' <summary>
    ''' The UNI and ANSI delegates differ only in the MarshalCookie, which tells the MapiError
    ''' marshaller whether the returned error strings are wide or single-byte.
    ''' </summary>
    Private Delegate Function D_GETLASTERROR_UNI(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> ByVal [this] As IUnknown, ByVal hResult As HResult, ByVal ulFlags As Integer, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of MapiError)), MarshalCookie:="UNI")> ByRef er As MapiError) As HResult
    Private Delegate Function D_GETLASTERROR_ANSI(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> ByVal [this] As IUnknown, ByVal hResult As HResult, ByVal ulFlags As Integer, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of MapiError)), MarshalCookie:="ANSI")> ByRef er As MapiError) As HResult
    Private Delegate Function D_SaveChanges(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> ByVal [this] As IUnknown, ByVal ulFlags As SaveChangesFlags) As HResult
    ''' <summary>
    ''' The property values come back as a count and a raw pointer, which this delegate leaves
    ''' unconverted for the caller to read.
    ''' </summary>
    Private Delegate Function D_GetProps(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> ByVal [this] As IUnknown, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of Tags())))> ByVal PropTags As Tags(), ByVal Flags As GetPropsFlags, ByRef count As Integer, ByRef Values As IntPtr) As HResult
    Private Delegate Function D_GetPropList(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> ByVal [this] As IUnknown, ByVal Flags As GetPropsFlags, ByRef propList As IntPtr) As HResult
    Private Delegate Function D_OpenProperty(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> ByVal [this] As IUnknown, ByVal propTag As Tags, <MarshalAs(UnmanagedType.LPStruct)> ByVal lpInterface As Guid, ByVal interfaceOptions As Integer, ByVal ulFlags As OpenPropertyFlags, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> ByRef obj As IUnknown) As HResult
    ''' <summary>
    ''' The problem array is marked In/Out with the "InOut" cookie so its marshaller can write
    ''' results back into the array passed by the caller.
    ''' </summary>
    Private Delegate Function D_SetProps(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> ByVal [this] As IUnknown, ByVal valueCount As Integer, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of PropValue())))> ByVal values() As PropValue, <[In](), Out(), MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of Problem())), MarshalCookie:="InOut")> ByVal lppProblems() As Problem) As HResult
    Private Delegate Function D_DeleteProps(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> ByVal [this] As IUnknown, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of Tags())))> ByVal propsToDelete As Tags(), <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of Problem())))> ByRef lppProblems() As Problem) As HResult
    ''' <summary>
    ''' Excluded interfaces, excluded tags, the target interface GUID and the destination wrapper
    ''' each go through their own marshaller, while the window handle is passed as a raw IntPtr.
    ''' </summary>
    Private Delegate Function D_CopyTo(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> ByVal [this] As IUnknown, ByVal ciidExclude As Integer, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of Guid())))> ByVal rgiidExclude As MarshalledGuid(), <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of Tags())))> ByVal lpExcludeProps() As Tags, ByVal ParentWindowHandle As IntPtr, <MarshalAs(UnmanagedType.Interface)> ByVal Progress As IMAPIProgress, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of Guid)))> ByVal lpInterface As MarshalledGuid, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IMAPIProp)))> ByVal DestObj As IMAPIProp, ByVal Flags As CopyToFlags, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of Problem())))> ByRef lppProblems() As Problem) As HResult
    Private Delegate Function D_CopyProps(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> ByVal [this] As IUnknown, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of Tags())))> ByVal IncludedProps() As Tags, ByVal ParentWindowHandle As IntPtr, <MarshalAs(UnmanagedType.Interface)> ByVal Progress As IMAPIProgress, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of Guid)))> ByVal lpInterface As MarshalledGuid, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IMAPIProp)))> ByVal DestObj As IMAPIProp, ByVal ulFlags As CopyToFlags, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of Problem())))> ByRef lppProblems() As Problem) As HResult
    ''' <summary>
    ''' The tag array is In/Out because the native call can fill it, while the names come back as a
    ''' count and an unconverted pointer.
    ''' </summary>
    Private Delegate Function D_GetNamesFromIDs(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> ByVal [this] As IUnknown, <[In](), Out(), MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of Tags())), MarshalCookie:="InOut")> ByVal PropTags() As Tags, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of Guid)))> ByVal lpGuid As MarshalledGuid, ByVal ulFlags As GetNamesFromIDsFlags, ByRef PropCount As Integer, ByRef PropNames As IntPtr) As HResult
    Private Delegate Function D_GetIDsFromNames(<MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of IUnknown)))> ByVal [this] As IUnknown, ByVal NameCount As Integer, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of NamedProp())))> ByVal Names() As NamedProp, ByVal ulFlags As GetIdsFromNamesFlags, <MarshalAs(UnmanagedType.CustomMarshaler, MarshalTypeRef:=GetType(MapiMarshaller(Of Tags())))> ByRef Props() As Tags) As HResult
#End Region
#Region "DynamicDelegates"
    ''' <summary>
    ''' These fields stay Nothing until SetDelegates has run, so every public call depends on that
    ''' binding having happened first.
    ''' </summary>
    Dim __GETLASTERROR_UNI As D_GETLASTERROR_UNI
    Dim __GETLASTERROR_ANSI As D_GETLASTERROR_ANSI
    Dim __SaveChanges As D_SaveChanges
    Dim __GetProps As D_GetProps
    Dim __GetPropList As D_GetPropList
    Dim __OpenProperty As D_OpenProperty
    Dim __SetProps As D_SetProps
    Dim __DeleteProps As D_DeleteProps
    Dim __CopyTo As D_CopyTo
    Dim __CopyProps As D_CopyProps
    Dim __GetNamesFromIDs As D_GetNamesFromIDs
    Dim __GetIDsFromNames As D_GetIDsFromNames
#End Region

    ''' <summary>
    ''' The base binds its own slots first, and then NextMethodPtr is read once per method in
    ''' sequence. The order of these lines is therefore what ties each delegate to its native
    ''' function, and moving or inserting a line would shift every binding after it.
    ''' </summary>
    Protected Overrides Sub SetDelegates()
        MyBase.SetDelegates()
        ' GetLastError has a single slot, so its pointer is read once and bound to both the
        ' Unicode and the ANSI delegate types.
        Dim _GETLASTERROR_ As IntPtr = NextMethodPtr()
        __GETLASTERROR_UNI = Marshal.GetDelegateForFunctionPointer(_GETLASTERROR_, GetType(D_GETLASTERROR_UNI))
        __GETLASTERROR_ANSI = Marshal.GetDelegateForFunctionPointer(_GETLASTERROR_, GetType(D_GETLASTERROR_ANSI))
        __SaveChanges = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_SaveChanges))
        __GetProps = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_GetProps))
        __GetPropList = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_GetPropList))
        __OpenProperty = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_OpenProperty))
        __SetProps = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_SetProps))
        __DeleteProps = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_DeleteProps))
        __CopyTo = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_CopyTo))
        __CopyProps = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_CopyProps))
        __GetNamesFromIDs = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_GetNamesFromIDs))
        __GetIDsFromNames = Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_GetIDsFromNames))
    End Sub

    ''' <summary>
    ''' Bit 31 of ulFlags selects the string form of the returned error. ulFlags widens to Long with
    ''' sign extension, but the mask still isolates that bit. For example, &amp;H80000000 as an
    ''' Integer is -2147483648, and ANDing it with &amp;H80000000&amp; gives &amp;H80000000&amp;,
    ''' which takes the Unicode path, while 0 takes the ANSI path.
    ''' </summary>
    Public Function GETLASTERROR(hResult As HResult, ulFlags As Integer, ByRef er As MapiError) As HResult
        lastUse = DateTime.Now
        If ((ulFlags And &H80000000&) = &H80000000&) Then
            Return __GETLASTERROR_UNI.Invoke(Me, hResult, ulFlags, er)
        Else
            Return __GETLASTERROR_ANSI.Invoke(Me, hResult, ulFlags, er)
        End If
    End Function
    ''' <summary>
    ''' This is the simplest form: it passes no exclusions, no parent window, no progress object and
    ''' no interface GUID, so only the destination and the flags reach the native call.
    ''' </summary>
    Public Function CopyTo(ByVal DestObj As IMAPIProp, ByVal Flags As CopyToFlags, ByRef Problems() As Problem) As HResult
        lastUse = DateTime.Now
        Return CopyToInternal(Nothing, Nothing, Nothing, Nothing, Nothing, DestObj, Flags, Problems)
    End Function
    ''' <summary>
    ''' This form adds only the interface GUID. A Nothing GUID is forwarded as Nothing, the same as
    ''' in the simpler form.
    ''' </summary>
    Public Function CopyTo(ByVal lpInterface As Guid?, ByVal DestObj As IMAPIProp, ByVal Flags As CopyToFlags, ByRef Problems() As Problem) As HResult
        Return CopyToInternal(Nothing, Nothing, Nothing, Nothing, lpInterface, DestObj, Flags, Problems)
    End Function
    ''' <summary>
    ''' Callers that want progress reporting use this form, which passes both the parent window
    ''' handle and the progress object.
    ''' </summary>
    Public Function CopyTo(ByVal ParentWindowHandle As IntPtr, ByVal lpProgress As IMAPIProgress, ByVal lpInterface As Guid?, ByVal DestObj As IMAPIProp, ByVal Flags As CopyToFlags, ByRef Problems() As Problem) As HResult
        lastUse = DateTime.Now
        Return CopyToInternal(Nothing, Nothing, ParentWindowHandle, lpProgress, lpInterface, DestObj, Flags, Problems)
    End Function
    ''' <summary>
    ''' Each PropTag is converted to Tags through CType. Unlike the array overloads, an empty
    ''' sequence is not turned into Nothing here, so it reaches CopyToInternal as an empty array.
    ''' </summary>
    Public Function CopyTo(ByVal ExcludedInterfaces() As Guid, ByVal lpExcludeProps As IEnumerable(Of PropTag), ByVal ParentWindowHandle As IntPtr, ByVal lpProgress As IMAPIProgress, ByVal lpInterface As Guid?, ByVal DestObj As IMAPIProp, ByVal Flags As CopyToFlags, ByRef Problems() As Problem) As HResult
        lastUse = DateTime.Now
        If lpExcludeProps Is Nothing Then
            Return CopyToInternal(ExcludedInterfaces, Nothing, ParentWindowHandle, lpProgress, lpInterface, DestObj, Flags, Problems)
        Else
            ' ToArray runs the deferred Select immediately, so the sequence is enumerated once,
            ' before the native call.
            Return CopyToInternal(ExcludedInterfaces, lpExcludeProps.Select(Function(__) CType(__, Tags)).ToArray(), ParentWindowHandle, lpProgress, lpInterface, DestObj, Flags, Problems)
        End If
    End Function
    ''' <summary>
    ''' Nothing and a zero-length array both become Nothing. For example, New PropTag() {} arrives
    ''' at CopyToInternal as Nothing, exactly as if no exclusions had been passed.
    ''' </summary>
    Public Function CopyTo(ByVal ExcludedInterfaces() As Guid, ByVal lpExcludeProps() As PropTag, ByVal ParentWindowHandle As IntPtr, ByVal lpProgress As IMAPIProgress, ByVal lpInterface As Guid?, ByVal DestObj As IMAPIProp, ByVal Flags As CopyToFlags, ByRef Problems() As Problem) As HResult
        lastUse = DateTime.Now
        If lpExcludeProps Is Nothing OrElse lpExcludeProps.Length = 0 Then
            Return CopyToInternal(ExcludedInterfaces, Nothing, ParentWindowHandle, lpProgress, lpInterface, DestObj, Flags, Problems)
        Else
            Return CopyToInternal(ExcludedInterfaces, lpExcludeProps.Select(Function(__) CType(__, Tags)).ToArray(), ParentWindowHandle, lpProgress, lpInterface, DestObj, Flags, Problems)
        End If
    End Function
    ''' <summary>
    ''' A non-empty Tags array needs no conversion and is handed over as it is, while an empty one
    ''' is replaced by Nothing as in the PropTag overload.
    ''' </summary>
    Public Function CopyTo(ByVal ExcludedInterfaces() As Guid, ByVal lpExcludeProps() As Tags, ByVal ParentWindowHandle As IntPtr, ByVal lpProgress As IMAPIProgress, ByVal lpInterface As Guid?, ByVal DestObj As IMAPIProp, ByVal Flags As CopyToFlags, ByRef Problems() As Problem) As HResult
        lastUse = DateTime.Now
        If lpExcludeProps Is Nothing OrElse lpExcludeProps.Length = 0 Then
            Return CopyToInternal(ExcludedInterfaces, Nothing, ParentWindowHandle, lpProgress, lpInterface, DestObj, Flags, Problems)
        Else
            Return CopyToInternal(ExcludedInterfaces, lpExcludeProps, ParentWindowHandle, lpProgress, lpInterface, DestObj, Flags, Problems)
        End If
    End Function

End Class
End Namespace
