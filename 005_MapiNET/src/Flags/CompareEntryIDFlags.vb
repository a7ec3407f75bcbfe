' Default, which is zero, is the only value defined here.
Namespace Flags

    <Flags()>
    Public Enum CompareEntryIDFlags As UInteger
        [Default] = &H0
    End Enum

End Namespace
