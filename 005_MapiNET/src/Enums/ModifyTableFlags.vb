Namespace Enums

    ''' <summary>
    ''' The bits combine; ReplaceRows Or NewFreeBusyRights gives 3.
    ''' </summary>
    Public Enum ModifyTableFlags As UInteger
        None = 0
        ReplaceRows = 1
        NewFreeBusyRights = 2
    End Enum

End Namespace
