Public Class LicenseManagerTests
    Implements IDisposable

    Private Const LfKey As String = "lf-crypt-key"

    ''' <summary>
    ''' The LF an installed application has: the SQL password of its manager's login (OT: field
    ''' 11; QDE and QDS: SK_VAR_UDEF_CHAR_1) and the settings key (SK_VAR_UDEF_CHAR_3).
    ''' </summary>
    Private Sub WriteAppLf()
        LfFiles.Write(New Dictionary(Of Integer, String) From {{10, SqlStandIn.AppPassword}, {11, SqlStandIn.AppPassword}, {12, LfKey}})
    End Sub

    Private Function NewOT() As OTLicenseManager
        Return New OTLicenseManager("user", SqlStandIn.AppDb, SqlStandIn.Server, SqlStandIn.AppPassword)
    End Function

    <Fact>
    Public Sub ManagersLogInWithThePasswordInTheirLfField()
        SqlStandIn.CreateDatabases()
        WriteAppLf()
        Assert.False(New OTLicenseManager("user", SqlStandIn.AppDb, SqlStandIn.Server).IsLicensed())
        Assert.False(New QDELicenseManager("user", SqlStandIn.AppDb, SqlStandIn.Server).IsLicensed())
        Assert.False(New QDSLicenseManager("user", SqlStandIn.AppDb, SqlStandIn.Server).IsLicensed())

        LfFiles.Delete()
        Dim ex = Assert.Throws(Of Exception)(Function() New QDSLicenseManager("user", SqlStandIn.AppDb, SqlStandIn.Server))
        Assert.Equal("Failed to read key. See inner exception for details.", ex.Message)
    End Sub

    <Fact>
    Public Sub ComputerNumberIsStableAndCodeNumberNew()
        Dim manager As OTLicenseManager = NewOT()
        Assert.Equal(manager.GenerateComputerNumber(), NewOT().GenerateComputerNumber())
        Assert.NotEqual(manager.GenerateCodeNumber(), manager.GenerateCodeNumber())
    End Sub

    <Fact>
    Public Sub RegisterRefusesAnUnlockCode()
        Dim licinfo As LicenseInfo = NewOT().Register(12345, 67890, 1, 2, 9)
        Assert.False(licinfo.IsRegistered)
        Assert.Equal("Invalid Unlock Code", licinfo.LicError.Message)
    End Sub

    <Fact>
    Public Sub ShippedRowIsUnregistered()
        SqlStandIn.CreateDatabases()
        SqlStandIn.Run("DRARITECMaster", "UPDATE Settings SET appversion = '9' WHERE ID = 1")
        Dim manager As OTLicenseManager = NewOT()
        Assert.False(manager.IsLicensed())
        Dim reginfo As DBRegistrationInfo = manager.GetRegistrationInfo()
        Assert.Equal(1, reginfo.ID)
        Assert.Equal("OT", reginfo.AppName)
        Assert.Equal("9", reginfo.AppVersion)
        Assert.Equal(CType(0, LicenseType), reginfo.LicenseType)
        Assert.Equal(0, reginfo.LicenseAmount)
        Assert.Equal(0, reginfo.TrialRemainingUses)
        Assert.Null(reginfo.LicensedServerName)
        Assert.Equal(SqlStandIn.Server, reginfo.QueriedSrvrName)
        Assert.Equal(0, manager.GetCurrentUsage())
    End Sub

    <Fact>
    Public Sub TrialUseIsStoredUnderTheLfKey()
        SqlStandIn.CreateDatabases()
        WriteAppLf()
        NewOT().AcquireTrialUse()
        Assert.Equal(-1, NewOT().GetTrialInformation().UsesRemaining)
        Assert.Equal(0, New QDELicenseManager("user", SqlStandIn.AppDb, SqlStandIn.Server, SqlStandIn.AppPassword).GetTrialInformation().UsesRemaining)
    End Sub

    <Fact>
    Public Sub TrialUseIsStoredUnderCryptKeyAndOnlyReadWithIt()
        SqlStandIn.CreateDatabases()
        LfFiles.Delete()
        Dim manager As OTLicenseManager = NewOT()
        manager.CryptKey = "given-key"
        manager.AcquireTrialUse()
        Assert.Equal(-1, manager.GetTrialInformation().UsesRemaining)
        Dim other As OTLicenseManager = NewOT()
        other.CryptKey = "another-key"
        Assert.ThrowsAny(Of System.Security.Cryptography.CryptographicException)(Function() other.GetTrialInformation())
    End Sub

    <Fact>
    Public Sub UnregisteredAcquireLicenseIsRefused()
        SqlStandIn.CreateDatabases()
        Dim licinfo As LicenseInfo = NewOT().AcquireLicense()
        Assert.False(licinfo.IsRegistered)
        Assert.Equal("Licensed Server not the same as the SQL Server. Please contact Selvavo Technical Support.", licinfo.LicError.Message)
    End Sub

    <Fact>
    Public Sub SemaphorePathRoundTrips()
        SqlStandIn.CreateDatabases()
        NewOT().SetSemaphorePath("/srv/licensing")
        Assert.Equal("/srv/licensing", NewOT().GetSemaphorePath())
        Assert.Equal("", New QDSLicenseManager("user", SqlStandIn.AppDb, SqlStandIn.Server, SqlStandIn.AppPassword).GetSemaphorePath())
    End Sub

    <Fact>
    Public Sub OTCountsAndAcceptsActiveUsers()
        SqlStandIn.CreateDatabases()
        SqlStandIn.Run(SqlStandIn.AppDb, "INSERT INTO users VALUES ('a', 1), ('b', 0), ('c', 1)")
        Dim manager As New OTUsers()
        Assert.Equal(2, manager.ActiveUserCount())
        Assert.True(manager.UserActive("a"))
        Assert.False(manager.UserActive("b"))
        Assert.False(manager.UserActive("nobody"))
    End Sub

    <Theory>
    <InlineData("QDE")>
    <InlineData("QDS")>
    Public Sub QDCountsArchiveZeroAndAcceptsNullArchive(ByVal app As String)
        SqlStandIn.CreateDatabases()
        ' a: archive 0; b: archived; c: no provider_info row; d: archive NULL
        SqlStandIn.Run(SqlStandIn.AppDb, "INSERT INTO provider_info VALUES ('a', 0), ('b', 1), ('d', NULL)",
                       "INSERT INTO passwords VALUES ('a'), ('b'), ('c'), ('d')")
        Dim manager As IUsers = If(app = "QDE", CType(New QDEUsers(), IUsers), New QDSUsers())
        Assert.Equal(1, manager.ActiveUserCount())
        Assert.True(manager.UserActive("a"))
        Assert.False(manager.UserActive("b"))
        Assert.True(manager.UserActive("c"))
        Assert.True(manager.UserActive("d"))
        Assert.False(manager.UserActive(Nothing))
    End Sub

    ' The managers' user rules are Protected; these subclasses reach them as AcquireLicense does.
    Private Interface IUsers
        Function ActiveUserCount() As Integer
        Function UserActive(ByVal id As String) As Boolean
    End Interface

    Private Class OTUsers
        Inherits OTLicenseManager
        Implements IUsers
        Public Sub New()
            MyBase.New("user", SqlStandIn.AppDb, SqlStandIn.Server, SqlStandIn.AppPassword)
        End Sub
        Public Function ActiveUserCount() As Integer Implements IUsers.ActiveUserCount
            Return GetActiveUserCount()
        End Function
        Public Function UserActive(ByVal id As String) As Boolean Implements IUsers.UserActive
            Return IsUserActive(id)
        End Function
    End Class

    Private Class QDEUsers
        Inherits QDELicenseManager
        Implements IUsers
        Public Sub New()
            MyBase.New("user", SqlStandIn.AppDb, SqlStandIn.Server, SqlStandIn.AppPassword)
        End Sub
        Public Function ActiveUserCount() As Integer Implements IUsers.ActiveUserCount
            Return GetActiveUserCount()
        End Function
        Public Function UserActive(ByVal id As String) As Boolean Implements IUsers.UserActive
            Return IsUserActive(id)
        End Function
    End Class

    Private Class QDSUsers
        Inherits QDSLicenseManager
        Implements IUsers
        Public Sub New()
            MyBase.New("user", SqlStandIn.AppDb, SqlStandIn.Server, SqlStandIn.AppPassword)
        End Sub
        Public Function ActiveUserCount() As Integer Implements IUsers.ActiveUserCount
            Return GetActiveUserCount()
        End Function
        Public Function UserActive(ByVal id As String) As Boolean Implements IUsers.UserActive
            Return IsUserActive(id)
        End Function
    End Class

    Public Sub Dispose() Implements IDisposable.Dispose
        SqlStandIn.DropDatabases()
    End Sub

End Class
