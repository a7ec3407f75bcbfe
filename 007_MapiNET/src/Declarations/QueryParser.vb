Namespace QueryParser
''' <summary>
''' Test operators of the query text. The value ranges pick TestItem.Test's comparison: below 16
''' numeric (Long), 16 to 31 typed equality, 32 and above text.
''' </summary>
Public Enum Operators
    None = 0
    Between = 1
    BitAnd = 2
    BitOr = 3
    BitXor = 4
    Greater = 5
    GreaterEqual = 6
    Less = 7
    LessEqual = 8
    Equal = 16
    NotEqual = 17
    Contains = 32
    NotContains = 33
    StartsWith = 34
    EndsWith = 35
    [Regex] = 36
    IsNull = 37
    IsNotNull = 38
    CaseEqual = 39
    CaseNotEqual = 40
End Enum

''' <summary>How an item joins the next one.</summary>
Public Enum ComparisonOperators
    None = 0
    [And] = 1
    [Or] = 2
End Enum

''' <summary>What a group's tests run over: the item itself, or all/any attachments or recipients.</summary>
Public Enum GroupTypes
    Normal = 0
    AttachmentAll
    AttachmentAny
    RecipientAll
    RecipientAny
End Enum

''' <summary>A test item or a group of them.</summary>
Public Interface ITestable
    Property Negative As Boolean
    Property StringCaseSensitive As Boolean
    Property DefaultNull As Boolean
    Property CompareOp As ComparisonOperators
    Property PropertyName As String
    Property Criteria As String
    Property Criteria2 As String
    Property [Operator] As Operators
    Function Test(Recipient As Recipient) As Boolean
    Function Test(Attachment As Attachment) As Boolean
    Function Test(defaultNull As Boolean, propVal As Object) As Boolean
End Interface

Partial Public Class TestItem
    Public Property Negative As Boolean Implements ITestable.Negative
    Public Property DefaultNull As Boolean Implements ITestable.DefaultNull

    Private Property ITestable_CompareOp As ComparisonOperators Implements ITestable.CompareOp
        Get
            Return CompareOp
        End Get
        Set(value As ComparisonOperators)
            CompareOp = value
        End Set
    End Property

    ''' <summary>Tests this one item as a group of one.</summary>
    Public Function Test(Recipient As Recipient) As Boolean Implements ITestable.Test
        Dim g As New TestGroup With {.StringCaseSensitive = StringCaseSensitive, .DefaultNull = DefaultNull}
        g.Add(Me)
        Return g.Test(Recipient)
    End Function

    Public Function Test(Attachment As Attachment) As Boolean Implements ITestable.Test
        Dim g As New TestGroup With {.StringCaseSensitive = StringCaseSensitive, .DefaultNull = DefaultNull}
        g.Add(Me)
        Return g.Test(Attachment)
    End Function
End Class

Partial Public Class TestGroup
    ''' <summary>A group has no property, criteria or operator of its own.</summary>
    Private Property ITestable_PropertyName As String Implements ITestable.PropertyName
    Private Property ITestable_Criteria As String Implements ITestable.Criteria
    Private Property ITestable_Criteria2 As String Implements ITestable.Criteria2
    Private Property ITestable_Operator As Operators Implements ITestable.Operator

    ''' <summary>Tests every member against one value, folded left to right like the other tests.</summary>
    Private Function TestValue(defaultNull As Boolean, propVal As Object) As Boolean Implements ITestable.Test
        Dim result As Boolean = False
        Dim previousOp As ComparisonOperators = ComparisonOperators.None
        For Each item As ITestable In Me
            Dim lastResult = item.Test(defaultNull, propVal)
            If previousOp = ComparisonOperators.Or Then
                result = result Or lastResult
            ElseIf previousOp = ComparisonOperators.And Then
                result = result And lastResult
            Else
                result = lastResult
            End If
            previousOp = item.CompareOp
        Next
        If Negative Then result = Not result
        Return result
    End Function
End Class
End Namespace
