Namespace Enums

    Public Enum GetTableFlags As UInteger
        None = 0
        ''' <summary>
        ''' Same value as ModifyTableFlags.NewFreeBusyRights, so keep both in step.
        ''' </summary>
        NewFreeBusyRights = 2 'Support for client-side delegate
    End Enum

End Namespace
