Imports System.IO

''' <summary>
''' One row of a folder's rules table, as Folder.SaveRules hands it to IExchangeModifyTable.
''' </summary>
Public Class Rule
    Public Property RuleUpdateOperation As Wrappers.RuleUpdateOperation
    ''' <summary>PR_RULE_ID of an existing rule; 0 for a rule not yet on the server.</summary>
    Public Property ID As Long
    ''' <summary>The row's other properties (PR_RULE_NAME, PR_RULE_CONDITION, PR_RULE_ACTIONS, ...).</summary>
    Public Property Properties As New List(Of Wrappers.PropValue)

    ''' <summary>The row for ModifyTable: PR_RULE_ID first when the rule has one (modify), then the rest.</summary>
    Public Shared Narrowing Operator CType(rule As Rule) As Wrappers.PropValue()
        Dim row = rule.Properties.Where(Function(p) p.PropTag.Prop <> Tags.PR_RULE_ID).ToList
        If rule.ID <> 0 Then row.Insert(0, Wrappers.PropValue.Factory(Tags.PR_RULE_ID, rule.ID))
        Return row.ToArray
    End Operator
End Class

Namespace Wrappers
    ''' <summary>One action of a PT_ACTIONS value (ACTION); the derived types carry the fields of each ActionType.</summary>
    Public Class RuleAction
        Public Property ActionType As Enums.ActionType
        Public Property ActionFlavor As Enums.RuleActionFlavor
        Public Property ActionProps As Tags()
        Public Property ActionRestriction As Restrictions.RestrictionBuilder
        Public Property Flags As UInteger
    End Class

    Public Class MoveAction : Inherits RuleAction
        Public Property StoreID As EntryID
        Public Property FolderID As EntryID
    End Class

    Public Class CopyAction : Inherits MoveAction
    End Class

    Public Class ReplyAction : Inherits RuleAction
        Public Property ReplyID As EntryID
        Public Property ReplyTemplateID As Guid
    End Class

    Public Class OOFReplyAction : Inherits ReplyAction
    End Class

    Public Class DeferredAction : Inherits RuleAction
        Public Property Data As Stream
    End Class

    Public Class BounceAction : Inherits RuleAction
        Public Property ErrorCode As UInteger
    End Class

    Public Class ForwardAction : Inherits RuleAction
        Public Property Addresses As New List(Of Recipient)
    End Class

    Public Class DelegateAction : Inherits ForwardAction
    End Class

    Public Class PropTagAction : Inherits RuleAction
        Public Property Prop As PropValue
    End Class

    Public Class DeleteAction : Inherits RuleAction
    End Class

    Public Class MarkReadAction : Inherits RuleAction
    End Class
End Namespace
