' Dialog-mode bits 1 and 2 plus a Unicode high bit.
Namespace Flags

    <Flags()>
    Public Enum DetailsFlags As UInteger
        None = &H0
        ModalDialog = &H1
        ModelessDialog = &H2
        Unicode = &H80000000UI
    End Enum

End Namespace
