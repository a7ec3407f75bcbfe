Namespace Flags

    ''' <summary>
    ''' Flags that are used in padwFlags parameter in CopyProfile function from mapistub.dll
    ''' </summary>
    <Flags()>
    Public Enum CopyProfileFlags As Integer
        ''' <summary>
        ''' The base type is signed Integer, unlike the UInteger flag sets around it.
        ''' </summary>
        None = &H0
        UseDialog = &H8
    End Enum

End Namespace
