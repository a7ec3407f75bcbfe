Namespace Flags

    <Flags()>
    Public Enum ADRParamFlags As UInteger
        Resolve = &H20
        SelectOnly = &H10
        SingleRecip = &H8
        ''' <summary>
        ''' The bits combine with Or; ModalDialog Or Resolve gives &amp;H21.
        ''' </summary>
        ModalDialog = &H1
        OptionsDialog = &H4
        ModelessDialog = &H2
        ' Names the callers use for the members above (aliases).
        Modal = ModalDialog
        AddressOne = SingleRecip
    End Enum

End Namespace
