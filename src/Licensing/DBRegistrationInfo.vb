Namespace Licensing
    ''' <summary>
    ''' One application's row of the DRARITECMaster Settings table, decrypted, with the server it
    ''' was read through.
    ''' </summary>
    Public Class DBRegistrationInfo
        Public Property ID As Integer
        Public Property AppName As String
        Public Property AppVersion As String
        Public Property LicenseType As LicenseType
        Public Property LicenseAmount As Integer
        Public Property TrialAllowedUses As Integer
        Public Property TrialRemainingUses As Integer
        Public Property LicensedServerName As String
        Public Property QueriedSrvrName As String
    End Class
End Namespace
