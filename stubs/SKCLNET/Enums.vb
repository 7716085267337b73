' Stand-in for the licence-file library SKCLNET: the enums the Security library uses, at the
' numbers its own LFH_ enums give them.

Public Enum SKGETVARCHAR
    SK_VAR_UDEF_CHAR_1 = 10
    SK_VAR_UDEF_CHAR_2 = 11
    SK_VAR_UDEF_CHAR_3 = 12
    SK_VAR_UDEF_CHAR_8 = 17
End Enum

Public Enum SKGETVARDATE
    SK_VAR_UDEF_DATE_1 = 5
End Enum

''' <summary>
''' Without 8 (create when missing) in the flags, only an existing file is opened.
''' </summary>
Public Enum SKLFOPENFLAGS
    SKLFO_NO_OPEN_CREATE = &H10
End Enum

Public Enum SKLFTYPES
    SKLFT_INTERNAL = 0
End Enum
