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

    ''' <summary>
    ''' Calls a manager's Protected user rule (GetActiveUserCount, IsUserActive), as AcquireLicense does.
    ''' </summary>
    Private Shared Function Rule(ByVal manager As LicenseManager, ByVal name As String, ByVal ParamArray args As Object()) As Object
        Return GetType(LicenseManager).GetMethod(name, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(manager, args)
    End Function

    <Fact>
    Public Sub OTCountsAndAcceptsActiveUsers()
        SqlStandIn.CreateDatabases()
        SqlStandIn.Run(SqlStandIn.AppDb, "INSERT INTO users VALUES ('a', 1), ('b', 0), ('c', 1)")
        Dim manager As OTLicenseManager = NewOT()
        Assert.Equal(2, Rule(manager, "GetActiveUserCount"))
        Assert.True(Rule(manager, "IsUserActive", "a"))
        Assert.False(Rule(manager, "IsUserActive", "b"))
        Assert.False(Rule(manager, "IsUserActive", "nobody"))
    End Sub

    <Theory>
    <InlineData("QDE")>
    <InlineData("QDS")>
    Public Sub QDCountsArchiveZeroAndAcceptsNullArchive(ByVal app As String)
        SqlStandIn.CreateDatabases()
        ' a: archive 0; b: archived; c: no provider_info row; d: archive NULL
        SqlStandIn.Run(SqlStandIn.AppDb, "INSERT INTO provider_info VALUES ('a', 0), ('b', 1), ('d', NULL)",
                       "INSERT INTO passwords VALUES ('a'), ('b'), ('c'), ('d')")
        Dim manager As LicenseManager
        If app = "QDE" Then
            manager = New QDELicenseManager("user", SqlStandIn.AppDb, SqlStandIn.Server, SqlStandIn.AppPassword)
        Else
            manager = New QDSLicenseManager("user", SqlStandIn.AppDb, SqlStandIn.Server, SqlStandIn.AppPassword)
        End If
        Assert.Equal(1, Rule(manager, "GetActiveUserCount"))
        Assert.True(Rule(manager, "IsUserActive", "a"))
        Assert.False(Rule(manager, "IsUserActive", "b"))
        Assert.True(Rule(manager, "IsUserActive", "c"))
        Assert.True(Rule(manager, "IsUserActive", "d"))
        Assert.False(Rule(manager, "IsUserActive", New Object() {Nothing}))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        SqlStandIn.DropDatabases()
    End Sub

End Class
