Imports System.Runtime.InteropServices
Imports Mapi.NET.Enums
Imports Mapi.NET.Flags
Imports Mapi.NET.Structs
Imports Mapi.NET.Utils

Namespace COM
''' <summary>
''' Profile section wrapper. It adds no native methods, so SetDelegates binds only the IMAPIProp
''' slots.
''' </summary>
Public Class IProfSect
    Inherits IMAPIProp

    ''' <summary>
    ''' Subclasses pass their own interface ID through the protected constructors instead of
    ''' IID_IProfSect.
    ''' </summary>
    Protected Sub New(prop As IntPtr, iid As Guid)
        ' The iid argument is forwarded unchanged, so the wrapper reports whatever interface the
        ' subclass names rather than the profile section one.
        MyBase.New(prop, iid)
    End Sub

    Sub New(prop As IntPtr)
        ' Fixes the interface to IID_IProfSect; this is the form for a pointer that is a profile
        ' section itself rather than a derived interface.
        MyBase.New(prop, MapiGuids.Guids.IID_IProfSect)
    End Sub

    Protected Sub New(Unk As IUnknown, iid As Guid)
        MyBase.New(Unk, iid)
    End Sub

    Sub New(Unk As IUnknown)
        ' Same as the pointer form, but starts from an existing IUnknown wrapper; IMAPIProp
        ' receives that object together with IID_IProfSect.
        MyBase.New(Unk, MapiGuids.Guids.IID_IProfSect)
    End Sub

    ''' <summary>
    ''' A subclass that adds native methods overrides this, calls it first, and then reads its own
    ''' slots with NextMethodPtr in slot order, as IMessage does.
    ''' </summary>
    Protected Overrides Sub SetDelegates()
        MyBase.SetDelegates()
    End Sub
End Class

''' <summary>
''' Attachment wrapper with no methods beyond IMAPIProp. The public constructors request
''' IID_IAttachment, while subclasses supply their own ID.
''' </summary>
Public Class IAttach
    Inherits IMAPIProp


    Protected Sub New(prop As IntPtr, iid As Guid)
        ' Passes the subclass's interface ID straight to IMAPIProp; nothing attachment-specific is
        ' set up at this level.
        MyBase.New(prop, iid)
    End Sub

    Sub New(prop As IntPtr)
        ' Raw-pointer form tagged with IID_IAttachment. The attach results of IMessage's
        ' CreateAttach and OpenAttach delegates are marshaled as this class.
        MyBase.New(prop, MapiGuids.Guids.IID_IAttachment)
    End Sub

    Protected Sub New(Unk As IUnknown, iid As Guid)
        MyBase.New(Unk, iid)
    End Sub

    Sub New(Unk As IUnknown)
        MyBase.New(Unk, MapiGuids.Guids.IID_IAttachment)
    End Sub

    ''' <summary>
    ''' Reads no slots of its own, so the slot sequence ends where the IMAPIProp binding leaves it.
    ''' </summary>
    Protected Overrides Sub SetDelegates()
        MyBase.SetDelegates()
    End Sub

End Class

''' <summary>
''' Message wrapper whose eight methods occupy the slots directly after IMAPIProp.
''' </summary>
Public Class IMessage
    Inherits IMAPIProp

    ''' <summary>
    ''' The eight delegate fields stay Nothing until SetDelegates runs, and invoking a delegate
    ''' field that is still Nothing raises a NullReferenceException.
    ''' </summary>
    Private __GetAttachmentTable As D_GetAttachmentTable
    Private __OpenAttach As D_OpenAttach
    Private __CreateAttach As D_CreateAttach
    Private __DeleteAttach As D_DeleteAttach
    Private __GetRecipientTable As D_GetRecipientTable
    Private __ModifyRecipients As D_ModifyRecipients
    Private __SubmitMessage As D_SubmitMessage
    Private __SetReadFlag As D_SetReadFlag

    ''' <summary>
    ''' The order must match the native IMessage slots from GetAttachmentTable to SetReadFlag. A
    ''' reordered line binds a delegate to the wrong native function, with no error until it is
    ''' called.
    ''' </summary>
    Protected Overrides Sub SetDelegates()
        ' Must run first so that the IMAPIProp slots are consumed before any IMessage slot is
        ' read.
        MyBase.SetDelegates()
        ' Each NextMethodPtr call yields the following native slot, so this first call takes the
        ' slot right after the last one MyBase.SetDelegates consumed.
        Me.__GetAttachmentTable = CType(Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_GetAttachmentTable)), D_GetAttachmentTable)
        Me.__OpenAttach = CType(Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_OpenAttach)), D_OpenAttach)
        Me.__CreateAttach = CType(Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_CreateAttach)), D_CreateAttach)
        Me.__DeleteAttach = CType(Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_DeleteAttach)), D_DeleteAttach)
        Me.__GetRecipientTable = CType(Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_GetRecipientTable)), D_GetRecipientTable)
        Me.__ModifyRecipients = CType(Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_ModifyRecipients)), D_ModifyRecipients)
        Me.__SubmitMessage = CType(Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_SubmitMessage)), D_SubmitMessage)
        ' Last slot bound here; a subclass of IMessage with extra methods would continue calling
        ' NextMethodPtr after calling this method.
        Me.__SetReadFlag = CType(Marshal.GetDelegateForFunctionPointer(NextMethodPtr(), GetType(D_SetReadFlag)), D_SetReadFlag)
    End Sub
    Protected Sub New(prop As IntPtr, iid As Guid)
        ' Does not call SetDelegates itself, unlike the public pointer constructor below.
        MyBase.New(prop, iid)
    End Sub

    Sub New(prop As IntPtr)
        MyBase.New(prop, MapiGuids.Guids.IID_IMessage)
        ' Binds the IMAPIProp slots and then the eight IMessage slots, in that order, once the
        ' base constructor has finished.
        SetDelegates()
    End Sub

    Protected Sub New(Unk As IUnknown, iid As Guid)
        MyBase.New(Unk, iid)
    End Sub

    Sub New(Unk As IUnknown)
        ' Wraps an existing IUnknown under IID_IMessage, the same interface ID the pointer form
        ' uses.
        MyBase.New(Unk, MapiGuids.Guids.IID_IMessage)
    End Sub

    ''' <summary>
    ''' The same rule applies as for IMailUser: only __ComObject wrappers convert. For any other
    ''' object the operator ends without a Return and so yields Nothing. var must not be Nothing.
    ''' </summary>
    Public Overloads Shared Widening Operator CType(ByVal var As MarshalByRefObject) As IMessage
        ' The check uses the runtime type's simple Name, so a generic System.__ComObject runtime
        ' callable wrapper matches, while a strongly typed interop class wrapping the same COM
        ' object does not.
        If (var.GetType().Name.Equals("__ComObject", StringComparison.OrdinalIgnoreCase)) Then
            ' Marshal.GetIUnknownForObject returns an AddRef'd IUnknown pointer for the wrapped
            ' COM object; it goes to the pointer constructor, which also binds the delegates.
            Dim obj As New IMessage(Marshal.GetIUnknownForObject(var))
            obj.IncrementManagedRef()
            Return obj
        End If
    End Operator

    ''' <summary>
    ''' As in every delegate here, the first argument is the wrapper itself converted by
    ''' MapiMarshaller, because native COM methods take the object pointer first. The new attachment
    ''' comes back twice: its number through attachmentNumber, which is the value D_OpenAttach and
    ''' D_DeleteAttach take, and its object through attach.
    ''' </summary>
    Private Delegate Function D_CreateAttach(
                                             <MarshalAs(UnmanagedType.CustomMarshaler,
                                                 MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> this As IUnknown,
                                            <MarshalAs(UnmanagedType.CustomMarshaler,
                                           MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[[System.Guid, mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089]]")> lpInterface As MarshalledGuid,
                                            ulFlags As CreateAttachFlags,
                                            <Out> ByRef attachmentNumber As Integer,
                                           <MarshalAs(UnmanagedType.CustomMarshaler,
                                             MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IAttach]")> ByRef attach As IAttach) As HResult

    ''' <summary>
    ''' Progress is marshaled as a plain COM interface, so passing Nothing hands native code a null
    ''' pointer.
    ''' </summary>
    Private Delegate Function D_DeleteAttach(
                                            <MarshalAs(UnmanagedType.CustomMarshaler,
                                             MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> this As IUnknown,
                                               attachmentNumber As Integer,
                                               ParentWindowHandle As IntPtr,
                                               <MarshalAs(UnmanagedType.Interface)> Progress As IMAPIProgress,
                                              ulFlags As DeleteAttachFlags) As HResult


    ''' <summary>
    ''' ulFlags selects the table options; the table pointer the native method writes back is
    ''' converted by the MapiMarshaller for IMAPITable into Table.
    ''' </summary>
    Private Delegate Function D_GetAttachmentTable(
                                             <MarshalAs(UnmanagedType.CustomMarshaler,
                                                 MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> this As IUnknown,
                                                    ulFlags As GetAttachmentTableFlags,
                                                    <MarshalAs(UnmanagedType.CustomMarshaler,
                                                      MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IMAPITable]")> ByRef Table As IMAPITable) As HResult

    ''' <summary>
    ''' Same layout as D_GetAttachmentTable (this, then flags, then the returned table), differing
    ''' only in the flags enum and the list the table covers.
    ''' </summary>
    Private Delegate Function D_GetRecipientTable(
                                             <MarshalAs(UnmanagedType.CustomMarshaler,
                                                 MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> this As IUnknown,
                                                   ulFlags As GetRecipientTableFlags,
                                                   <MarshalAs(UnmanagedType.CustomMarshaler,
                                                       MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IMAPITable]")> ByRef Table As IMAPITable) As HResult

    ''' <summary>
    ''' Addresses is passed through as a raw pointer. The caller builds that native block and must
    ''' keep it alive for the whole call.
    ''' </summary>
    Private Delegate Function D_ModifyRecipients(
                                             <MarshalAs(UnmanagedType.CustomMarshaler,
                                                 MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> this As IUnknown,
                                                 ulFlags As ModifyRecipientsFlags,
                                                 Addresses As IntPtr) As HResult

    ''' <summary>
    ''' Opens an attachment by its number; lpInterface travels through the Guid marshaler exactly as
    ''' in D_CreateAttach, and the result arrives as an IAttach.
    ''' </summary>
    Private Delegate Function D_OpenAttach(
                                             <MarshalAs(UnmanagedType.CustomMarshaler,
                                                 MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> this As IUnknown,
                                             attachmentNumber As Integer,
                                            <MarshalAs(UnmanagedType.CustomMarshaler,
                                           MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[[System.Guid, mscorlib, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089]]")> lpInterface As MarshalledGuid,
                                            ulFlags As OpenAttachFlags,
                                           <MarshalAs(UnmanagedType.CustomMarshaler,
                                             MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IAttach]")> ByRef attach As IAttach) As HResult

    ''' <summary>
    ''' Takes only flags; the native HResult reaches the caller unchanged, with no check or
    ''' exception raised by this delegate.
    ''' </summary>
    Private Delegate Function D_SetReadFlag(
                                             <MarshalAs(UnmanagedType.CustomMarshaler,
                                                 MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> this As IUnknown,
                                            ulFlags As SetReadFlagFlags) As HResult


    ''' <summary>
    ''' Like D_SetReadFlag, it takes only flags and hands the native result back as an HResult for
    ''' the caller to test.
    ''' </summary>
    Private Delegate Function D_SubmitMessage(
                                             <MarshalAs(UnmanagedType.CustomMarshaler,
                                                 MarshalType:="Mapi.NET.Utils.MapiMarshaller`1[Mapi.NET.COM.IUnknown]")> this As IUnknown,
                                            ulFlags As SubmitMessageFlags) As HResult

End Class
End Namespace
