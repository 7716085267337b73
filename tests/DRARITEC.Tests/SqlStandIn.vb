''' <summary>
''' The SQL Server the database tests run on: the stand-in that stubs/start starts, at the settings
''' DRARITEC_SQL_SERVER and DRARITEC_SA_PASSWORD (defaults as in stubs/settings).
''' </summary>
Friend Module SqlStandIn

    Public ReadOnly Server As String = If(System.Environment.GetEnvironmentVariable("DRARITEC_SQL_SERVER"), "localhost,14330")
    Public ReadOnly SaPassword As String = If(System.Environment.GetEnvironmentVariable("DRARITEC_SA_PASSWORD"), "Stand-in-sa-1")
    Public Const AppDb As String = "DRARITECApp"
    Public Const AppPassword As String = "App-login-1"
    Private ReadOnly Logins As String() = {"OTMaster", "QDEMaster", "QDMaster"}

    ''' <summary>
    ''' Runs each batch as sa on the given database.
    ''' </summary>
    Public Sub Run(ByVal database As String, ByVal ParamArray batches As String())
        Using cn As New SqlConnection("Data Source=" & Server & ";Initial Catalog=" & database & ";User Id=sa;Password=" & SaPassword)
            cn.Open()
            For Each batch In batches
                Using cmd As New SqlCommand(batch, cn)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    ''' <summary>
    ''' A new DRARITECMaster from the shipped schema and data files, as an installer makes it; an
    ''' application database with the managers' user tables; the managers' logins with rights on both.
    ''' </summary>
    Public Sub CreateDatabases()
        DropDatabases()
        Dim scripts As String = Path.Combine(AppContext.BaseDirectory, "Database", "SQL")
        Run("master", "CREATE DATABASE DRARITECMaster", "CREATE DATABASE " & AppDb)
        Run("DRARITECMaster", File.ReadAllText(Path.Combine(scripts, "DRARITECMaster.sql")), File.ReadAllText(Path.Combine(scripts, "DRARITECMaster.data.sql")))
        Run(AppDb, "CREATE TABLE users (UserId varchar(50), UserActiveInd int)",
            "CREATE TABLE provider_info (id varchar(50), archive int)", "CREATE TABLE passwords (pswd_user_id varchar(50))")
        For Each login In Logins
            Run("master", "CREATE LOGIN " & login & " WITH PASSWORD = '" & AppPassword & "'")
            Run("DRARITECMaster", "CREATE USER " & login & " FOR LOGIN " & login,
                "GRANT SELECT, UPDATE ON Settings TO " & login, "GRANT SELECT, INSERT, DELETE ON Computers TO " & login)
            Run(AppDb, "CREATE USER " & login & " FOR LOGIN " & login, "GRANT SELECT ON users TO " & login,
                "GRANT SELECT ON provider_info TO " & login, "GRANT SELECT ON passwords TO " & login)
        Next
    End Sub

    ''' <summary>
    ''' What CreateDatabases makes goes again, so a test leaves the server as it found it.
    ''' </summary>
    Public Sub DropDatabases()
        SqlConnection.ClearAllPools()
        Run("master", "DROP DATABASE IF EXISTS DRARITECMaster", "DROP DATABASE IF EXISTS " & AppDb, "DROP USER IF EXISTS sensei")
        For Each login In Logins
            Run("master", "DROP USER IF EXISTS " & login)
        Next
    End Sub

End Module
