' Row callback with a caller-supplied tag, where ByRef cancel lets the handler signal back.
Namespace Wrappers
    Public Delegate Sub D_RowProcessor(row As TableRow,
                                       tag As Object,
                                       ByRef cancel As Boolean)

End Namespace
