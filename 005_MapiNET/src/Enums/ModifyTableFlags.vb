Namespace Enums

    ''' <summary>
    ''' The bits combine; ReplaceRows Or NewFreeBusyRights gives 3.
    ''' </summary>
    Public Enum ModifyTableFlags As UInteger
        None = 0
        ReplaceRows = 1
        NewFreeBusyRights = 2
        ' Names the callers use for the members above (aliases).
        SingleRow = ReplaceRows
    End Enum

End Namespace
