Namespace Flags

    <Flags()>
    Public Enum FindRowFlags As UInteger
        ''' <summary>
        ''' None is 0, and Backward is the only option bit.
        ''' </summary>
        None = 0
        'Flag describing the direction of a search. Note in this release, this flag is not supported and the search proceeds from the current bookmark location towards the end of the table.
        Backward = &H1
    End Enum

End Namespace
