''' <summary>
''' Holds an optional skip count and an optional return count, where Nothing leaves that part
''' unlimited. The tuple conversion, the array conversion and the constructor all map -1 to Nothing,
''' so (10, -1) skips ten rows and leaves the return count unset, while {5} only skips five. A
''' Nothing or empty array gives an empty limiter, and more than two elements throw
''' InvalidCastException. FromSkip and FromReturn set one part and leave the other unset, and unlike
''' the others they keep -1 as it is.
''' </summary>
Public Structure TableLimiter
    Public ReturnCount As Integer?
    Public SkipCount As Integer?

    Public Shared Widening Operator CType(value As (skipCount As Integer, returnCount As Integer)) As TableLimiter
        Dim retval As New TableLimiter With {.SkipCount = value.skipCount, .ReturnCount = value.returnCount}

        If retval.SkipCount = -1 Then retval.SkipCount = Nothing
        If retval.ReturnCount = -1 Then retval.ReturnCount = Nothing
        Return retval
    End Operator

    Public Shared Widening Operator CType(ByVal value As Integer()) As TableLimiter
        If value Is Nothing Then Return New TableLimiter
        If value.Length > 2 Then Throw New InvalidCastException($"Cannot cast array of {value.Length} elements. Must be 0, 1, or 2 elements.")
        If value.Length = 0 Then

            Return New TableLimiter
        ElseIf value.Length = 1 Then
            Dim retval As New TableLimiter With {.SkipCount = value(0)}
            If retval.SkipCount = -1 Then retval.SkipCount = Nothing
            Return retval
        Else
            Dim retval = New TableLimiter With {.SkipCount = value(0), .ReturnCount = value(1)}
            If retval.SkipCount = -1 Then retval.SkipCount = Nothing
            If retval.ReturnCount = -1 Then retval.ReturnCount = Nothing
            Return retval
        End If
    End Operator

    Public Shared Function FromSkip(count As Integer) As TableLimiter
        Dim retval = New TableLimiter

        retval.SkipCount = count
        retval.ReturnCount = Nothing
        Return retval
    End Function
    Public Shared Function FromReturn(count As Integer) As TableLimiter
        Dim retval = New TableLimiter

        retval.SkipCount = Nothing
        retval.ReturnCount = count
        Return retval
    End Function

    Public Sub New(skipCount As Integer, returnCount As Integer)
        If Not skipCount = -1 Then Me.SkipCount = skipCount
        If Not returnCount = -1 Then Me.ReturnCount = returnCount
    End Sub
End Structure
