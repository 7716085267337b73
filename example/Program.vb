' Plays the calling application OT: installs DRARITECMaster where it is missing, then asks the
' library for its licence state, a trial use, a licence, an unlock request and a registration of
' the unlock code on the command line (regkey1 regkey2 codenumber regnumber versionnumber).
Module Program

    Private Function Setting(ByVal name As String, ByVal defaultValue As String) As String
        Return If(System.Environment.GetEnvironmentVariable(name), defaultValue)
    End Function

    Sub Main(ByVal args As String())
        Dim server As String = Setting("DRARITEC_SQL_SERVER", "localhost,14330")
        Dim saPassword As String = Setting("DRARITEC_SA_PASSWORD", "Stand-in-sa-1")
        Dim otPassword As String = Setting("DRARITEC_OT_PASSWORD", "OT-login-1")
        Dim code As Integer() = If(args.Length = 5, args.Select(AddressOf Integer.Parse).ToArray(), New Integer() {0, 0, 0, 0, 0})

        Try
            Using cn As New SqlConnection("Data Source=" & server & ";Initial Catalog=DRARITECMaster;User Id=sa;Password=" & saPassword)
                cn.Open()
            End Using
        Catch ex As SqlException When ex.Number = 4060
            Install(server, saPassword, otPassword)
        End Try

        ' OTData is the application's own database, read only under user licences.
        Dim manager As New OTLicenseManager(System.Environment.UserName, "OTData", server, otPassword)
        manager.CryptKey = Setting("DRARITEC_CRYPT_KEY", "example-crypt-key")
        Console.WriteLine("IsLicensed: " & manager.IsLicensed())
        Console.WriteLine("Trial uses left: " & manager.GetTrialInformation().UsesRemaining)
        manager.AcquireTrialUse()
        Console.WriteLine("Trial uses left after AcquireTrialUse: " & manager.GetTrialInformation().UsesRemaining)
        Dim licinfo As LicenseInfo = manager.AcquireLicense()
        Console.WriteLine("AcquireLicense: IsRegistered " & licinfo.IsRegistered & "; " & If(licinfo.LicError?.Message, "no error"))
        Console.WriteLine("Unlock request: computer number " & manager.GenerateComputerNumber() & ", session code " & manager.GenerateCodeNumber())
        Dim registration As LicenseInfo = manager.Register(code(0), code(1), code(2), code(3), code(4))
        Console.WriteLine("Register " & String.Join(" ", code) & ": IsRegistered " & registration.IsRegistered & "; " & If(registration.LicError?.Message, "no error"))
    End Sub

    ''' <summary>
    ''' What an installer does: DRARITECMaster from the shipped schema and data files, and the login
    ''' OTMaster with rights on its tables.
    ''' </summary>
    Private Sub Install(ByVal server As String, ByVal saPassword As String, ByVal otPassword As String)
        Dim scripts As String = Path.Combine(AppContext.BaseDirectory, "Database", "SQL")
        Using cn As New SqlConnection("Data Source=" & server & ";Initial Catalog=master;User Id=sa;Password=" & saPassword)
            cn.Open()
            For Each batch In {"CREATE DATABASE DRARITECMaster",
                               "CREATE LOGIN OTMaster WITH PASSWORD = '" & otPassword.Replace("'", "''") & "'",
                               "USE DRARITECMaster",
                               File.ReadAllText(Path.Combine(scripts, "DRARITECMaster.sql")),
                               File.ReadAllText(Path.Combine(scripts, "DRARITECMaster.data.sql")),
                               "CREATE USER OTMaster FOR LOGIN OTMaster",
                               "GRANT SELECT, UPDATE ON Settings TO OTMaster",
                               "GRANT SELECT, INSERT, DELETE ON Computers TO OTMaster"}
                Using cmd As New SqlCommand(batch, cn)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
        Console.WriteLine("Installed DRARITECMaster and the login OTMaster on " & server)
    End Sub

End Module
