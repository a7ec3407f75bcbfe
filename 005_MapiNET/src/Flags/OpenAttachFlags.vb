Namespace Flags

    ''' <summary>
    ''' Flags to control the behavior of opening attachment using IMessage::OpenAttach 
    ''' </summary>
    <Flags()>
    Public Enum OpenAttachFlags As UInteger
        ''' <summary>
        ''' The bits combine; Modify Or BestAccess gives &amp;H11, and None sets no option bit.
        ''' </summary>
        None = &H00
        ''' <summary>
        ''' Try for best possible access rights
        ''' </summary>
        BestAccess = &H00000010
        ''' <summary>
        ''' Prevents errors from being returned until an IUnknown::Release is called on the attachment.
        ''' </summary>
        DeferredErrors = &H00000008
        ''' <summary>
        '''  Open object for read-write access
        ''' </summary>
        Modify = &H00000001
        ' Names the callers use for the members above (aliases).
        [ReadOnly] = None
        ' Names the callers use for the members above (aliases).
        DenyWrite = None
    End Enum

End Namespace
