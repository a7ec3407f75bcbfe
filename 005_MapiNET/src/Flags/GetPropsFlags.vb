' Holds a single Unicode high bit besides None.
Namespace Flags

    <Flags()>
    Public Enum GetPropsFlags As UInteger
        None = &H0
        Unicode = &H80000000UI
    End Enum

End Namespace
