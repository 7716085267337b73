' License modes numbered from 1, so the default value 0 matches no member.
Namespace Licensing

  Public Enum LicenseType

    MACHINE = 1
    USER = 2
    USER_NO_DUPS = 3
    CONCURR_SEMAPHORES = 4
    CONCURR_DATABASE = 5
    RESTORE_TRIAL = 6
    PASSWORD_RETRIEVAL = 7

  End Enum

End Namespace
