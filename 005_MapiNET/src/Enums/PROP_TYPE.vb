' Property-type codes held in 16 bits. The base types occupy the low bits and MV_FLAG and
' MV_INSTANCE mark multi-valued forms, so PT_LONG Or MV_FLAG gives &H1003.
Namespace Enums

    <Flags()>
    Public Enum PROP_TYPE As UInt16
        MV_FLAG = &H1000
        MV_INSTANCE = &H2000
        ''' <summary>
        ''' MVI_FLAG is &amp;H3000; masking it off with And Not MVI_FLAG gives back the base type.
        ''' </summary>
        MVI_FLAG = MV_FLAG Or MV_INSTANCE

        PT_UNSPECIFIED = 0
        PT_NULL = &H1
        PT_I2 = &H2
        PT_LONG = &H3
        PT_R4 = &H4
        PT_DOUBLE = &H5
        PT_CURRENCY = &H6
        PT_APPTIME = &H7
        PT_ERROR = &HA
        PT_BOOLEAN = &HB
        PT_OBJECT = &HD
        PT_I8 = &H14
        PT_STRING8 = &H1E
        PT_UNICODE = &H1F
        PT_SYSTIME = &H40
        PT_CLSID = &H48
        PT_BINARY = &H102
        PT_PTR = &H103
        PT_ACTION = &HFE
        PT_SVREID = &HFB
        PT_RESTRICT = &HFD

        PT_SHORT = PT_I2
        PT_I4 = PT_LONG
        PT_FLOAT = PT_R4
        PT_R8 = PT_DOUBLE
        PT_LONGLONG = PT_I8
        ' Names the callers use for the members above (aliases).
        PT_SRESTRICTION = PT_RESTRICT
        PT_ACTIONS = PT_ACTION
        PT_TSTRING = PT_UNICODE
    End Enum

End Namespace
