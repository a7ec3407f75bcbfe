' Bits 2, 8 and &H10 for emptying a folder, which can be combined.
Namespace Flags

    <Flags()>
    Public Enum EmptyFolderFlags As UInteger
        None = &H0
        AssociatedItems = &H8
        HardDelete = &H10
        ShowDialog = &H2
    End Enum

End Namespace
