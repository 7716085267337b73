' Declares the integer enumerations of the Security namespace: open flags, storage kinds, variable
' numbers, semaphore kinds and system kinds.
Namespace Security


#Region "Built-In"
   

  ''' <summary>
  ''' Every nonzero member is a single bit, so members combine with Or; CREATE_NORMAL, being zero,
  ''' sets no bit.
  ''' </summary>
  Public Enum LFH_SKLFOPENFLAGS

    CREATE_NORMAL = 0
    CREATE_RDONLY = &H1
    CREATE_HIDDEN = &H2
    CREATE_SYSTEM = &H4
    CREATE_MISSING = &H8
    LFOPEN_NOCACHE = &H20

  End Enum

  Public Enum LFH_SKLFTYPES
    FILE = 1
    REGISTRY = 2
  End Enum

#End Region


#Region "Redefines"
   

  ''' <summary>
  ''' Only the first member is numbered, and each later one counts up by one, so SK_VAR_CUSTOMERID
  ''' is 29; inserting a member shifts all later values.
  ''' </summary>
  Public Enum LFH_SKGETVARNUM
    SK_VAR_SERIAL_NUM = 1
    SK_VAR_EXP_COUNT
    SK_VAR_EXP_LIMIT
    SK_VAR_LAN_COUNT
    SK_VAR_LAN_LIMIT
    SK_VAR_INSTALL_COUNT
    SK_VAR_INSTALL_LIMIT
    SK_VAR_AUTHORIZED_COMPS
    SK_VAR_UDEF_NUM_1
    SK_VAR_UDEF_NUM_2
    SK_VAR_UDEF_NUM_3
    SK_VAR_UDEF_NUM_4
    SK_VAR_UDEF_NUM_5
    SK_VAR_LF_CHECKSUM
    SK_VAR_EZTRIAL_SOFT_BINDING
    SK_VAR_EZTRIAL_HARD_BINDING
    SK_VAR_EZTRIAL_COMPNO_THRESHOLD
    SK_VAR_EZTRIAL_CONVERT_COPIES
    SK_VAR_EZTRIAL_UPDATE_LAST_TIME
    SK_VAR_EZTRIAL_COMPNO_ALGORITHMS
    SK_VAR_EZTRIAL_FILE_VERSION
    SK_VAR_EZTRIG_FLAGS
    SK_VAR_EZTRIG_COMPNO_ALGORITHMS
    SK_VAR_EZTRIG_SEED
    SK_VAR_EZTRIG_REGKEY2SEED
    SK_VAR_EZTRIAL_DAYS_TO_RUN
    SK_VAR_EZTRIAL_TIMES_TO_RUN
    SK_VAR_LICENSEID
    SK_VAR_CUSTOMERID
  End Enum

  Public Enum LFH_SKSEMTYPES
    SEMFILE = 0
    SEMTCPIP = 1
  End Enum

  ''' <summary>
  ''' The values are distinct bits, so several can be held together, e.g. 1 Or 8 gives 9.
  ''' </summary>
  Public Enum LFH_SKSYSTEMTYPES
    skSYSTEM_TERMSERV = 1
    skSYSTEM_VMWARE = 2
    skSYSTEM_VIRTUALPC = 4
    skSYSTEM_64BIT = 8
  End Enum

#End Region

End Namespace
