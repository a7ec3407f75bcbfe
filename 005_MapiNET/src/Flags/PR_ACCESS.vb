' Access bits from 1 to &H20, one per power of two, so a combined value such as 3 means modify and
' read.
Namespace Flags


    <Flags()>
    Public Enum PR_ACCESS As UInteger
        None = 0

        MAPI_ACCESS_MODIFY = &H1
        MAPI_ACCESS_READ = &H2
        MAPI_ACCESS_DELETE = &H4
        MAPI_ACCESS_CREATE_HIERARCHY = &H8
        MAPI_ACCESS_CREATE_CONTENTS = &H10
        MAPI_ACCESS_CREATE_ASSOCIATED = &H20
    End Enum

End Namespace
