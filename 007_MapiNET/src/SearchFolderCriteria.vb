' Groups a restriction, the containers it applies to, a search state and search flags.
Imports Mapi.NET.Wrappers.Restrictions

Public Class SearchFolderCriteria
    Public Criteria As RestrictionBuilder
    Public Containers As EntryID()
    Public SearchState As Flags.SearchState
    Public SearchFlags As Flags.SetSearchCriteriaFlags
    ''' <summary>
    ''' SearchFlags is not set here.
    ''' </summary>
    Public Sub New(ByVal criteria As RestrictionBuilder, ByVal searchstate As Flags.SearchState, ParamArray containers As EntryID())
        Me.Criteria = criteria
        Me.Containers = containers
        Me.SearchState = searchstate
    End Sub
End Class
