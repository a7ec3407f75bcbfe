' Rule update kinds with distinct bit values, where None is zero.
Namespace Wrappers
    Public Enum RuleUpdateOperation
        None = &H0
        Add = &H1
        Modify = &H2
        Remove = &H4
    End Enum
End Namespace
