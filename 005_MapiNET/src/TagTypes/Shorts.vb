' MAPI property tags whose low word, 0x0002, marks a 16-bit integer value.
Namespace TagTypes
Public Enum Shorts As UInteger
''' <summary>
''' An alias that takes the same value as PR_GENDER.
''' </summary>
Gender = PR_GENDER
PR_GENDER = &H3A4D0002UI
PR_LOCK_SCOPE = &H38060002UI
PR_LOCK_TYPE = &H38050002UI
PR_RULE_VERSION = &H668D0002UI
End Enum
End Namespace
