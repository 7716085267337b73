''' <summary>
''' ServerManager's jobs through SMO and the SQL Server stand-in. Each test makes its own databases
''' from the shipped schema and data files and drops them afterwards. MariaDB keeps names in lower
''' case, so names read back from the catalog are compared without case.
''' </summary>
Public Class ServerManagerTests
    Implements IDisposable

    ''' <summary>
    ''' Missing is never created, so it stands for a name that must not exist on the server; Dispose
    ''' drops only Db and Db2.
    ''' </summary>
    Private Const Db As String = "SmTest", Db2 As String = "SmTest2", Missing As String = "SmMissing"
    Private Const LoginPassword As String = "Sm-login-1"
    ''' <summary>
    ''' xUnit builds a new instance of this class for every test, so changes made to Manager, such
    ''' as the wrong password in ConnectsThroughSmo, never reach another test.
    ''' </summary>
    Private ReadOnly Manager As New DRARITEC.Database.SQL.ServerManager(False, "sa", SqlStandIn.SaPassword, SqlStandIn.Server)
    Private ReadOnly SchemaFile As String = Path.Combine(AppContext.BaseDirectory, "Database", "SQL", "DRARITECMaster.sql")
    Private ReadOnly DataFile As String = Path.Combine(AppContext.BaseDirectory, "Database", "SQL", "DRARITECMaster.data.sql")

    ''' <summary>
    ''' Dropping the database first clears anything left behind by an aborted run. The schema batch
    ''' must run before the data batch because the data inserts into tables the schema creates.
    ''' </summary>
    Private Sub CreateDb(ByVal name As String)
        SqlStandIn.Run("master", "DROP DATABASE IF EXISTS " & name, "CREATE DATABASE " & name)
        SqlStandIn.Run(name, File.ReadAllText(SchemaFile), File.ReadAllText(DataFile))
    End Sub

    ''' <summary>
    ''' Reads only the first column of the first result table as text. Convert.ToString turns a NULL
    ''' into an empty string, which is why a NULL cell is expected as "".
    ''' </summary>
    Private Function Column(ByVal sql As String, ByVal database As String) As List(Of String)
        Return Manager.ExecuteQuery(sql, database).Tables(0).Rows.Cast(Of DataRow)().Select(Function(r) Convert.ToString(r(0))).ToList()
    End Function

    ''' <summary>
    ''' Workstation ID sets the host name that the server reports for the session, which
    ''' GetConnectedPCs reads back. Pooling=false makes Dispose really end the session, so a session
    ''' that was killed cannot be handed out again.
    ''' </summary>
    Private Function Connect(ByVal database As String, ByVal Optional host As String = "pc", ByVal Optional login As String = "sa", ByVal Optional password As String = Nothing) As SqlConnection
        Dim cn As New SqlConnection("Data Source=" & SqlStandIn.Server & ";Initial Catalog=" & database & ";User Id=" & login & ";Password=" & If(password, SqlStandIn.SaPassword) & ";Workstation ID=" & host & ";Pooling=false")
        cn.Open()
        Return cn
    End Function

    ''' <summary>
    ''' Runs in master and removes any earlier principal of the same name before creating the login.
    ''' Dispose drops the same names the same way.
    ''' </summary>
    Private Sub CreateLogin(ByVal login As String)
        SqlStandIn.Run("master", "DROP USER IF EXISTS " & login, "CREATE LOGIN " & login & " WITH PASSWORD = '" & LoginPassword & "'")
    End Sub

    <Fact>
    Public Sub ConnectsThroughSmo()
        Assert.True(Manager.TestConnection())
        Assert.True(Manager.IsConnectionValid())
        ' IsConnectionValid uses the changed password, while TestConnection was only checked with
        ' the good one.
        Manager.Password = "wrong"
        Assert.False(Manager.IsConnectionValid())
    End Sub

    <Fact>
    Public Sub TellsWhetherADatabaseExists()
        CreateDb(Db)
        Assert.True(Manager.DoesDatabaseExist(Db))
        Assert.False(Manager.DoesDatabaseExist(Missing))
    End Sub

    <Fact>
    Public Sub RunsNonQueriesAndQueriesInTheDatabase()
        CreateDb(Db)
        ' The shipped data has IDs 1 to 3 (OT, QDE, QDS), so the new ID 4 sorts last.
        Manager.ExecuteNonQuery("INSERT INTO Settings (ID, applicationName) VALUES (4, 'XYZ')", Db)
        Assert.Equal({"OT", "QDE", "QDS", "XYZ"}, Column("SELECT applicationName FROM Settings ORDER BY ID", Db))
    End Sub

    <Fact>
    Public Sub RunsAScriptOfBatches()
        CreateDb(Db)
        Dim script As String = Path.GetTempFileName()
        ' The file holds two batches separated by GO lines with LF endings. ID 1 becomes '7' and
        ' ID 2 becomes '8', and ID 3 keeps its shipped value, which reads back as "".
        File.WriteAllText(script, "UPDATE Settings SET appversion = '7' WHERE ID = 1" & vbLf & "GO" & vbLf & "UPDATE Settings SET appversion = '8' WHERE ID = 2" & vbLf & "GO" & vbLf)
        Manager.ExecuteScript(script, Db)
        Assert.Equal({"7", "8", ""}, Column("SELECT appversion FROM Settings ORDER BY ID", Db))
        ' Assert.Throws needs exactly System.Exception, not a subclass of it.
        Dim ex = Assert.Throws(Of Exception)(Sub() Manager.ExecuteScript(script, Missing))
        Assert.Equal("Script could not be executed because database 'SmMissing' does not exist.", ex.Message)
    End Sub

    <Fact>
    Public Sub BackupFolderIsTheServersSetting()
        ' If neither variable is set, the expected folder is "/tmp/draritec-mariadb/Backup".
        ' DRARITEC_SQL_BACKUP_DIR, when present, wins outright without "/Backup" added.
        Dim folder As String = If(System.Environment.GetEnvironmentVariable("DRARITEC_SQL_BACKUP_DIR"), If(System.Environment.GetEnvironmentVariable("DRARITEC_MARIADB_DIR"), "/tmp/draritec-mariadb") & "/Backup")
        Assert.Equal(folder, Manager.GetBackupFolderPath())
    End Sub

    <Fact>
    Public Sub ConnectedPCsAreTheHostsOnTheDatabaseEachOnce()
        CreateDb(Db)
        ' There are two sessions from pc-one on Db, one from pc-two on Db, and one from pc-other
        ' on master.
        Using one = Connect(Db, "pc-one"), again = Connect(Db, "pc-one"), two = Connect(Db, "pc-two"), other = Connect("master", "pc-other")
            Dim pcs As List(Of String) = Manager.GetConnectedPCs(Db)
            ' Assert.Single with a value requires exactly one occurrence, so the two pc-one
            ' sessions must be reported as one name.
            Assert.Single(pcs, "pc-one")
            Assert.Contains("pc-two", pcs)
            Assert.DoesNotContain("pc-other", pcs)
        End Using
    End Sub

    <Fact>
    Public Sub KillAllDatabaseProcessesEndsTheSessionsOnIt()
        CreateDb(Db)
        Using cn = Connect(Db), other = Connect("master")
            ' Only sessions on Db may end. The next command on cn fails, the master session still
            ' answers, and the database itself stays.
            Manager.KillAllDatabaseProcesses(Db)
            Assert.Throws(Of SqlException)(Function() New SqlCommand("SELECT 1", cn).ExecuteScalar())
            Assert.Equal(1, New SqlCommand("SELECT 1", other).ExecuteScalar())
        End Using
        Assert.True(Manager.DoesDatabaseExist(Db))
    End Sub

    <Fact>
    Public Sub ListsTheTablesButNotTheViews()
        CreateDb(Db)
        SqlStandIn.Run(Db, "CREATE VIEW Apps AS SELECT applicationName FROM Settings")
        ' Comparison ignores case but not order, so the view Apps must be left out and the two
        ' tables must come back in this order.
        Assert.Equal({"Computers", "Settings"}, Manager.GetDatabaseTables(Db), StringComparer.OrdinalIgnoreCase)
    End Sub

    <Fact>
    Public Sub ListsATablesColumnsInOrder()
        CreateDb(Db)
        ' No comparer is given here, so names and their order must match exactly as the schema
        ' declares them.
        Assert.Equal({"ID", "applicationName", "appversion", "LicType", "LicAmount", "AU", "RU", "SVR", "SemPath"}, Manager.GetDatabaseTableColumns(Db, "Settings"))
    End Sub

    <Fact>
    Public Sub CreatesATableFromTheColumnsOfADataTable()
        CreateDb(Db)
        ' The DataTable only supplies column definitions; it holds no rows.
        Dim columns As New DataTable
        With columns.Columns
            .Add("Code", GetType(String)).MaxLength = 10
            columns.Columns("Code").Unique = True
            .Add("Notes", GetType(String)).MaxLength = 10000
            .Add("Amount", GetType(Decimal))
            .Add("Made", GetType(Date))
            .Add("Done", GetType(Boolean))
            .Add("Ratio", GetType(Single))
            .Add("Level", GetType(Byte))
            .Add("Shift", GetType(SByte))
        End With
        Manager.CreateDatabaseTable(Db, "Orders", columns)
        Assert.Equal({"Code", "Notes", "Amount", "Made", "Done", "Ratio", "Level", "Shift"}, Manager.GetDatabaseTableColumns(Db, "Orders"))
        ' The 9000-character note must fit in the column made from MaxLength 10000. 200 needs Byte
        ' to stay unsigned and -5 needs SByte to stay signed.
        Manager.ExecuteNonQuery("INSERT INTO Orders (Code, Notes, Amount, Level, Shift) VALUES ('a', '" & New String("n"c, 9000) & "', 12345.675, 200, -5)", Db)
        ' 12345.675 reads back as 12345.68, so Decimal is stored with two decimal places and the
        ' value is rounded.
        Assert.Equal({"9000|12345.68|200|-5"}, Column("SELECT CONCAT(CHAR_LENGTH(Notes), '|', Amount, '|', Level, '|', Shift) FROM Orders", Db))
        ' The test requires that a row without Code be refused.
        Assert.ThrowsAny(Of Exception)(Sub() Manager.ExecuteNonQuery("INSERT INTO Orders (Notes) VALUES ('no code')", Db))
    End Sub

    <Fact>
    Public Sub ListsTheDatabasesInWhichALoginHasAUser()
        CreateDb(Db)
        CreateDb(Db2)
        CreateLogin("SmUser")
        CreateLogin("SmNobody")
        For Each name In {Db2, Db}
            SqlStandIn.Run(name, "CREATE USER SmUser FOR LOGIN SmUser", "GRANT SELECT ON Settings TO SmUser")
        Next
        Dim asUser As New DRARITEC.Database.SQL.ServerManager(False, "SmUser", LoginPassword, SqlStandIn.Server)
        Assert.Equal({Db, Db2}, asUser.GetDatabaseListByLogin(), StringComparer.OrdinalIgnoreCase)
        ' SmNobody has a login but no user in any database, so its list must be empty.
        Assert.Empty(New DRARITEC.Database.SQL.ServerManager(False, "SmNobody", LoginPassword, SqlStandIn.Server).GetDatabaseListByLogin())
    End Sub

    <Fact>
    Public Sub CreatesADatabaseFromItsSchemaAndDataScripts()
        Manager.CreateNewDatabase(Db, SchemaFile, DataFile)
        Assert.Equal({"OT", "QDE", "QDS"}, Column("SELECT applicationName FROM Settings ORDER BY ID", Db))
        ' Creating the database a second time must fail with exactly this message.
        Dim ex = Assert.Throws(Of Exception)(Sub() Manager.CreateNewDatabase(Db, SchemaFile, DataFile))
        Assert.Equal("Could not create the database because a database by the name 'SmTest' already exists.", ex.Message)

        Dim badData As String = Path.GetTempFileName()
        File.WriteAllText(badData, "INSERT INTO NoSuchTable VALUES (1)")
        ' The data script fails, and Db2 must not be left behind half made.
        Assert.ThrowsAny(Of Exception)(Sub() Manager.CreateNewDatabase(Db2, SchemaFile, badData))
        Assert.False(Manager.DoesDatabaseExist(Db2))
    End Sub

    <Fact>
    Public Sub DeletesADatabaseWhileAConnectionIsOpenOnIt()
        CreateDb(Db)
        Using cn = Connect(Db)
            ' The open session on Db must not stop the drop.
            Manager.DeleteDatabase(Db)
        End Using
        Assert.False(Manager.DoesDatabaseExist(Db))
    End Sub

    <Fact>
    Public Sub RenamingMovesRowsViewsAndRights()
        CreateDb(Db)
        ' Makes sure the target name is free before renaming.
        SqlStandIn.Run("master", "DROP DATABASE IF EXISTS " & Db2)
        SqlStandIn.Run(Db, "CREATE VIEW Apps AS SELECT applicationName FROM Settings")
        CreateLogin("SmReader")
        SqlStandIn.Run(Db, "CREATE USER SmReader FOR LOGIN SmReader", "GRANT SELECT ON Settings TO SmReader")
        Manager.RenameDatabase(Db, Db2)
        Assert.False(Manager.DoesDatabaseExist(Db))
        Assert.Equal({"OT", "QDE", "QDS"}, Column("SELECT applicationName FROM Apps", Db2))
        ' SmReader can still read Settings under the new name, so the user and its grant moved
        ' with the database.
        Using cn = Connect(Db2, login:="SmReader", password:=LoginPassword)
            Assert.Equal(3, CInt(New SqlCommand("SELECT COUNT(*) FROM Settings", cn).ExecuteScalar()))
        End Using
        Dim ex = Assert.Throws(Of Exception)(Sub() Manager.RenameDatabase(Missing, Db))
        Assert.Equal("Could not rename the database because a database by the name 'SmMissing' does not exist.", ex.Message)
    End Sub

    <Fact>
    Public Sub RestoresABackupUnderAnotherName()
        CreateDb(Db)
        SqlStandIn.Run("master", "DROP DATABASE IF EXISTS " & Db2)
        ' A backup named "smtest" is expected at smtest.bak in the server's backup folder.
        Manager.BackupDatabase(Db, "smtest")
        Dim backupFile As String = Path.Combine(Manager.GetBackupFolderPath(), "smtest.bak")
        Manager.RestoreDatabase(backupFile, Db2, False)
        Assert.Equal({"OT", "QDE", "QDS"}, Column("SELECT applicationName FROM Settings ORDER BY ID", Db2))

        ' Without the replace flag, restoring over an existing database must fail. With the flag
        ' set, the three deleted rows come back.
        Dim ex = Assert.Throws(Of Exception)(Sub() Manager.RestoreDatabase(backupFile, Db2, False))
        Assert.StartsWith("Restore Failed.  A database by the name 'SmTest2' already exists.", ex.Message)
        Manager.ExecuteNonQuery("DELETE FROM Settings", Db2)
        Manager.RestoreDatabase(backupFile, Db2, True)
        Assert.Equal(3, Column("SELECT ID FROM Settings", Db2).Count)
    End Sub

    ''' <summary>
    ''' xUnit calls Dispose after each test, so every test starts without these databases and
    ''' principals, even when a test fails midway.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        SqlStandIn.Run("master", "DROP DATABASE IF EXISTS " & Db, "DROP DATABASE IF EXISTS " & Db2,
                       "DROP USER IF EXISTS SmUser", "DROP USER IF EXISTS SmNobody", "DROP USER IF EXISTS SmReader")
    End Sub

End Class
