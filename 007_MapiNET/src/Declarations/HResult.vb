Namespace Structs
Partial Public Structure HResult
    ''' <summary>Recorded for a property whose read failed with something other than a MapiException.</summary>
    Public Shared ReadOnly Unrecognized As HResult = &H80004005UI

    ''' <summary>True for an error code (severity bit set); warnings count as not failed.</summary>
    Public ReadOnly Property Failed As Boolean
        Get
            ' Only the top bit of the 32-bit value is tested. &H80004005, the Unrecognized value,
            ' has it set and counts as failed. A value with that bit clear, such as &H00040000,
            ' counts as not failed.
            Return (_result And &H80000000UI) <> 0
        End Get
    End Property

    ''' <summary>
    ''' This is the default member, so hr(delegate) builds the same MapiException that the named
    ''' methods below build. The delegate is required here, but it is optional in those methods.
    ''' </summary>
    Default Public ReadOnly Property Item(GetLastErrorDelegate As Delegates.D_GETLASTERROR, Optional ExtraMessageText As String = "") As MapiException
        Get
            Return Exception(GetLastErrorDelegate, ExtraMessageText)
        End Get
    End Property

    ''' <summary>
    ''' GetException, GetFailureException and ToMapiException each pass both arguments to Exception
    ''' unchanged, so they return the same result for the same input. None of them checks Failed
    ''' first.
    ''' </summary>
    Public Function GetException(Optional GetLastErrorDelegate As Delegates.D_GETLASTERROR = Nothing, Optional ExtraMessageText As String = "") As MapiException
        Return Exception(GetLastErrorDelegate, ExtraMessageText)
    End Function

    Public Function GetFailureException(Optional GetLastErrorDelegate As Delegates.D_GETLASTERROR = Nothing, Optional ExtraMessageText As String = "") As MapiException
        Return Exception(GetLastErrorDelegate, ExtraMessageText)
    End Function

    Public Function ToMapiException(Optional GetLastErrorDelegate As Delegates.D_GETLASTERROR = Nothing, Optional ExtraMessageText As String = "") As MapiException
        Return Exception(GetLastErrorDelegate, ExtraMessageText)
    End Function

    ''' <summary>
    ''' Equivalent to ToMapiException with no extra message text.
    ''' </summary>
    Public Function ToMapiExceptionNoParams(Optional GetLastErrorDelegate As Delegates.D_GETLASTERROR = Nothing) As MapiException
        Return Exception(GetLastErrorDelegate, "")
    End Function

End Structure
End Namespace
