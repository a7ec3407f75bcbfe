Namespace Wrappers
Partial Public Class PropValue
    ''' <summary>Default member: pv(False) reads Value with the given UnsignedNumerics.</summary>
    Default Public ReadOnly Property Item(UnsignedNumerics As Boolean) As Object
        Get
            Return Value(UnsignedNumerics)
        End Get
    End Property
End Class
End Namespace
