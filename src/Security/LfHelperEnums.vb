' Integer enums that mirror the license library's field and date-part numbering for LfHelper
' callers.
Namespace Security

  ''' <summary>
  ''' Each value picks which of GetVarDate's three output arguments LfHelper.GetDateComponent keeps:
  ''' the first, second or third.
  ''' </summary>
  Public Enum GetDateComponents

    Month_Hours = 0
    Day_Minutes = 1
    Year_Seconds = 2

  End Enum

  ''' <summary>
  ''' SetLfStrings converts each key with CInt and LfHelper casts it to SKGETVARCHAR, so only the
  ''' numeric value decides which field is written. These numbers must stay in step with that enum.
  ''' </summary>
  Public Enum LFH_SKGETVARCHAR

    SK_VAR_COMPANY = 1
    SK_VAR_NAME = 2
    SK_VAR_ADDRESS1 = 3
    SK_VAR_ADDRESS2 = 4
    SK_VAR_ADDRESS3 = 5
    SK_VAR_PHONE1 = 6
    SK_VAR_PHONE2 = 7
    SK_VAR_SERIAL_TEXT = 8
    SK_VAR_EXPIRE_TYPE = 9
    SK_VAR_UDEF_CHAR_1 = 10
    SK_VAR_UDEF_CHAR_2 = 11
    SK_VAR_UDEF_CHAR_3 = 12
    SK_VAR_UDEF_CHAR_4 = 13
    SK_VAR_UDEF_CHAR_5 = 14
    SK_VAR_UDEF_CHAR_6 = 15
    SK_VAR_UDEF_CHAR_7 = 16
    SK_VAR_UDEF_CHAR_8 = 17
    SK_VAR_UDEF_CHAR_9 = 18
    SK_VAR_UDEF_CHAR_10 = 19
    SK_VAR_EZTRIAL_COMPNO_DRIVE = 20
    SK_VAR_EZTRIAL_SYSDIR_FILENAME = 21
    SK_VAR_EZTRIG_COMPNO_DRIVE = 22
    SK_VAR_EZTRIAL_REG_ALIAS1 = 23
    SK_VAR_EZTRIAL_REG_ALIAS2 = 24
    SK_VAR_EZTRIG_DLG_LABELS = 25
    SK_VAR_AUTOCL_PROXY_ADDR = 26
    SK_VAR_AUTOCL_URL_VISIT = 27
    SK_VAR_AUTOCL_URL_BUYNOW = 28
    SK_VAR_AUTOCL_URL_UNLOCK = 29
    SK_VAR_AUTOCL_URL_REGISTER = 30
    SK_VAR_EZTRIAL_COMPNO_FILE = 31
    SK_VAR_EZTRIG_COMPNO_FILE = 32
    SK_VAR_LICENSEPW = 33

  End Enum

  Public Enum LFH_SKGETVARDATE

    SK_VAR_EXP_DATE_SOFT = 1
    SK_VAR_EXP_DATE_HARD = 2
    SK_VAR_LAST_DATE = 3
    SK_VAR_LAST_TIME = 4
    SK_VAR_UDEF_DATE_1 = 5
    SK_VAR_UDEF_DATE_2 = 6
    SK_VAR_UDEF_DATE_3 = 7
    SK_VAR_UDEF_DATE_4 = 8
    SK_VAR_UDEF_DATE_5 = 9

  End Enum

End Namespace
