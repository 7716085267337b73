' Wraps SQL Server Management Objects (SMO) to find servers and list databases, test connections,
' back up, restore, create, rename and drop databases, run SQL text or script files, and build
' tables from a DataTable's column layout. Each operation builds its own Server from
' GetSQLConnection, which reads the four credential fields at call time, so changes made through
' the properties or ResetConnection apply to the next call. Nine operations also have an Async
' twin that hands its arguments, usually packed into a List(Of String), to a dedicated
' BackgroundWorker and runs the synchronous method in DoWork. The worker's RunWorkerCompleted
' handler then raises either the matching ...AsyncCompleted event or ExceptionOccurred. The
' synchronous methods let exceptions propagate, except IsConnectionValid, which turns them into
' False.
Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.SqlServer.Management.Common
Imports System.IO
Imports System.ComponentModel

Namespace Database.SQL

''' <summary>
''' Class to control rudimentary SQL Server methods.  
''' </summary>
''' <remarks>
''' This class requires a reference to both Microsoft.SqlServer.SMO and SMOEXTENDED
''' </remarks>
Public Class ServerManager

    ''' <summary>
    ''' Raised by every RunWorkerCompleted handler when its DoWork threw, carrying that exception;
    ''' this is the only way a failed Async operation is reported.
    ''' </summary>
    Public Event ExceptionOccurred(ByVal ex As Exception)

    ''' <summary>
    ''' Each completion event is raised from its own worker's RunWorkerCompleted handler, and only
    ''' when DoWork finished without an exception; the list events carry the synchronous method's
    ''' return value.
    ''' </summary>
    Public Event GetServerListAsyncCompleted(ByVal serverList As List(Of String))
    Public Event GetDatabaseListAsyncCompleted(ByVal databaseList As List(Of String))
    Public Event DeleteDatabaseAsyncCompleted(ByVal databaseName As String)
    Public Event BackupDatabaseAsyncCompleted()
    Public Event RestoreDatabaseAsyncCompleted()
    Public Event CreateDatabaseAsyncCompleted()
    Public Event TestConnectionAsyncCompleted()
    Public Event GetConnectedPCsAsyncCompleted(ByVal pcList As List(Of String))
    Public Event RenameDatabaseAsyncCompleted()

    ''' <summary>
    ''' These four fields are read only inside GetSQLConnection, so assigning them has no effect
    ''' until the next operation builds its connection.
    ''' </summary>
    Private _isWindowsAuthentication As Boolean
    Private _server As String = ""
    Private _login As String = ""
    Private _password As String = ""

    Public Property IsWindowsAuthentication() As Boolean
        Get
            Return _isWindowsAuthentication
        End Get
        Set(ByVal value As Boolean)
            _isWindowsAuthentication = value
        End Set
    End Property

    Public Property Server() As String
        Get
            Return _server
        End Get
        Set(ByVal value As String)
            _server = value
        End Set
    End Property

    Public Property Login() As String
        Get
            Return _login
        End Get
        Set(ByVal value As String)
            _login = value
        End Set
    End Property

    Public Property Password() As String
        Get
            Return _password
        End Get
        Set(ByVal value As String)
            _password = value
        End Set
    End Property

    ''' <summary>
    ''' Leaves SQL authentication selected and every string at its initial value, so the properties
    ''' or ResetConnection have to be set before any server call.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' The server name is not taken here; set Server or call ResetConnection before connecting.
    ''' </summary>
    Public Sub New(ByVal isWindowsAuthentication As Boolean, ByVal login As String, ByVal password As String)
        _isWindowsAuthentication = isWindowsAuthentication

        _login = login
        _password = password
    End Sub

    Public Sub New(ByVal isWindowsAuthentication As Boolean, ByVal login As String, ByVal password As String, ByVal server As String)
        _isWindowsAuthentication = isWindowsAuthentication

        _login = login
        _password = password

        _server = server
    End Sub

#Region "Connections"

    ''' <summary>
    ''' Returns a ServerConnection object to use in transact with SQL Server Server Objects.
    ''' </summary>
    Private Function GetSQLConnection() As ServerConnection
        ' A new ServerConnection is built on every call, so no connection or credential is shared
        ' between operations or background workers.
        Dim srvConnection As New ServerConnection

        srvConnection.ServerInstance = _server
        srvConnection.LoginSecure = _isWindowsAuthentication

        ' Login and Password are applied only for SQL authentication; with IsWindowsAuthentication
        ' True and Login "x", LoginSecure is True and the stored login and password are ignored
        ' for connecting.
        If Not (srvConnection.LoginSecure) Then
            srvConnection.Login = _login
            srvConnection.Password = _password
        End If

        Return srvConnection
    End Function

    ''' <summary>
    ''' Resets the credentials to the AppServer to use when executing method.
    ''' </summary>
    Public Sub ResetConnection(ByVal isWindowsAuthentication As Boolean, ByVal login As String, ByVal password As String, ByVal server As String)
        ' Replaces all four credentials together; because connections are built per call, the new
        ' values are used from the next GetSQLConnection call on.
        _isWindowsAuthentication = isWindowsAuthentication
        _login = login
        _password = password
        _server = server
    End Sub

    Public Sub KillAllDatabaseProcesses(ByVal databaseName As String)
        ' Ends every session using the named database; DeleteDatabase calls this first so open
        ' sessions do not hold the database.
        Dim srv As New Server(GetSQLConnection)
        srv.KillAllProcesses(databaseName)
    End Sub

#End Region

#Region "Database"

    ''' <summary>
    ''' Returns the SqlServer defined Backup Folder Path.
    ''' </summary>
    ''' <returns>string</returns>
    Public Function GetBackupFolderPath() As String
        Dim backupPath As String

        'OPEN THE 'SQL' SERVER
        Dim srv As New Server(GetSQLConnection)
        ' BackupDirectory is the default backup folder configured on the server instance, a path
        ' on the server machine; RestoreDatabase derives its data folder from the same setting.
        backupPath = srv.Settings.BackupDirectory()

        Return backupPath
    End Function

    ''' <summary>
    ''' Returns boolean value weather or not the database object exists.
    ''' </summary>
    ''' <returns>bool</returns>
    Public Function DoesDatabaseExist(ByVal databaseName As String) As Boolean
        Dim tmpDatabase As Microsoft.SqlServer.Management.Smo.Database

        'OPEN THE 'SQL' SERVER
        Dim srv As New Server(GetSQLConnection)
        ' The lookup result is treated as "not found" when it is Nothing, which is what the method
        ' turns into False.
        tmpDatabase = srv.Databases.Item(databaseName)

        If tmpDatabase IsNot Nothing Then
            'DATABASE EXISTS
            Return True
        Else
            'DATABASE DOES NOT EXIST
            Return False
        End If
    End Function

    ''' <summary>
    ''' Same round trip as TestConnection, but any exception (bad password, unreachable server,
    ''' empty server name) yields False instead of propagating.
    ''' </summary>
    Public Function IsConnectionValid() As Boolean
        Try
            'OPEN THE 'SQL' SERVER
            Dim srv As New Server(GetSQLConnection)
            ' Constructing Server does not by itself open a connection; Connect forces the round
            ' trip that proves the credentials work.
            srv.ConnectionContext.Connect()
            srv.ConnectionContext.Disconnect()

            'CONNECTION IS VALID
            Return True
        Catch ex As Exception
            'INVALID CONNECTION!
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns a list of valid servers.
    ''' </summary>
    ''' <returns>string List</returns>
    Public Function GetServerList(ByVal localOnly As Boolean) As List(Of String)
        Dim servers As New List(Of String)
        Dim serverTable As DataTable

        ' Returns a DataTable with one row per instance found, with the instance in the "Name"
        ' column; localOnly True limits the search to the local machine.
        serverTable = SmoApplication.EnumAvailableSqlServers(localOnly)

        ' With no rows the loop is skipped and an empty list is returned.
        If serverTable.Rows.Count > 0 Then
            For Each dRow As DataRow In serverTable.Rows
                servers.Add(dRow("Name").ToString)
            Next
        End If

        ' Sorted with the default string comparer so callers get alphabetical order regardless of
        ' discovery order.
        servers.Sort()
        Return servers
    End Function

    ''' <summary>
    ''' Launches a background worker for this operation.
    ''' </summary>
    Public Sub GetServerListAsync(ByVal localOnly As Boolean)
        ' RunWorkerAsync throws InvalidOperationException if this worker is still busy, so a
        ' second call before GetServerListAsyncCompleted fails on the caller's thread rather than
        ' through ExceptionOccurred.
        bgwGetServerList.RunWorkerAsync(localOnly)
    End Sub

    ''' <summary>
    ''' One worker per operation lets different operations run at the same time, while each single
    ''' operation can run only once at a time.
    ''' </summary>
    Private WithEvents bgwGetServerList As New System.ComponentModel.BackgroundWorker
    Private Sub bgwGetServerList_DoWork(ByVal sender As System.Object, _
                                     ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bgwGetServerList.DoWork
        Dim servers As New List(Of String)

        ' e.Argument holds the Boolean given to GetServerListAsync and is converted back
        ' implicitly for the call.
        servers = GetServerList(e.Argument)

        '' Return the value through the Result property.
        e.Result = servers
    End Sub

    Private Sub bgwGetServerList_RunWorkerCompleted(ByVal sender As Object, _
                                                  ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bgwGetServerList.RunWorkerCompleted
        ' e.Result must not be read when DoWork threw, because RunWorkerCompleted then exposes the
        ' exception through Error and reading Result rethrows it, so Error is checked first.
        If e.Error Is Nothing Then
            RaiseEvent GetServerListAsyncCompleted(CType(e.Result, List(Of String)))
        Else
            RaiseEvent ExceptionOccurred(e.Error)
        End If
    End Sub

    ''' <summary>
    ''' Returns a list of databases by user based on Windows Account.
    ''' </summary>
    ''' <returns>string List</returns>
    Public Function GetDatabaseListByLogin() As List(Of String)
        ' Lists the databases in which the login named in the Login field has a user mapping, even
        ' when Windows authentication is used for the connection itself.
        Dim srv As New Server(GetSQLConnection)
        Dim dblist As New List(Of String)
        Dim databaseMaps As DatabaseMapping()

        ' If no server login matches _login the lookup yields Nothing and the EnumDatabaseMappings
        ' call throws; a Nothing result from EnumDatabaseMappings leaves the list empty.
        databaseMaps = srv.Logins.Item(_login).EnumDatabaseMappings
        If databaseMaps IsNot Nothing Then
            For Each dMap As DatabaseMapping In databaseMaps
                dblist.Add(dMap.DBName)
            Next
        End If

        'Sort the list of databases
        dblist.Sort()

        Return dblist
    End Function

    ''' <summary>
    ''' Launches a background worker for this operation.
    ''' </summary>
    Public Sub GetDatabaseListByLoginAsync()
        ' Takes no argument because GetDatabaseListByLogin reads the login from the instance
        ' fields.
        bgwGetDatabaseListByLogin.RunWorkerAsync()
    End Sub

    Private WithEvents bgwGetDatabaseListByLogin As New System.ComponentModel.BackgroundWorker
    Private Sub bgwGetDatabaseListByLogin_DoWork(ByVal sender As System.Object, _
                                     ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bgwGetDatabaseListByLogin.DoWork
        Dim dbList As New List(Of String)

        dbList = GetDatabaseListByLogin()

        '' Return the value through the Result property.
        e.Result = dbList
    End Sub

    Private Sub bgwGetDatabaseListByLogin_RunWorkerCompleted(ByVal sender As Object, _
                                                  ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bgwGetDatabaseListByLogin.RunWorkerCompleted
        If e.Error Is Nothing Then
            RaiseEvent GetDatabaseListAsyncCompleted(CType(e.Result, List(Of String)))
        Else
            RaiseEvent ExceptionOccurred(e.Error)
        End If
    End Sub

    ''' <summary>
    ''' Tests basic connectivity to SQL Server.
    ''' </summary>
    Public Function TestConnection() As Boolean
        ' Returns True or throws; unlike IsConnectionValid it never reports failure through its
        ' return value.
        Dim srv As New Server(GetSQLConnection)
        srv.ConnectionContext.Connect()
        srv.ConnectionContext.Disconnect()

        Return True
    End Function

    ''' <summary>
    ''' Launches a background worker for this operation.
    ''' </summary>
    Public Sub TestConnectionAsync()
        bgwTestConnection.RunWorkerAsync()
    End Sub

    Private WithEvents bgwTestConnection As New System.ComponentModel.BackgroundWorker
    Private Sub bgwTestConnection_DoWork(ByVal sender As System.Object, _
                                     ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bgwTestConnection.DoWork
        ' The Result is not read by the completed handler; since TestConnection throws on failure,
        ' a bad connection arrives as ExceptionOccurred rather than a False result.
        e.Result = TestConnection()
    End Sub

    Private Sub bgwTestConnection_RunWorkerCompleted(ByVal sender As Object, _
                                                  ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bgwTestConnection.RunWorkerCompleted
        If e.Error Is Nothing Then
            RaiseEvent TestConnectionAsyncCompleted()
        Else
            RaiseEvent ExceptionOccurred(e.Error)
        End If
    End Sub

    ''' <summary>
    ''' Returns list of hostnames connected to a database.
    ''' </summary>
    ''' <returns>string List</returns>
    Public Function GetConnectedPCs(ByVal databaseName As String) As List(Of String)
        Dim srv As New Server(GetSQLConnection)
        Dim pcList As New List(Of String)

        ' Reads the server's process table for sessions in the named database; single quotes in
        ' the name are doubled so O'Brien becomes 'O''Brien' inside the literal. LEN ignores
        ' trailing spaces, so sessions whose hostname is empty or blank, such as system processes,
        ' are left out.
        Dim querySQL As String = "SELECT spid AS [Process], hostname AS [HostName], db_name(dbid) AS [Database], program_name AS [Program] FROM Master..Sysprocesses WHERE db_name(dbid) = '" & Replace(databaseName, "'", "''") & "' AND LEN(hostname) > 0"

        Dim resultsDS As New DataSet
        resultsDS = srv.Databases("master").ExecuteWithResults(querySQL)
        For Each dRow As DataRow In resultsDS.Tables(0).Rows
            ' The hostname column is space-padded, so values are trimmed before the duplicate
            ' check; rows "PC1  ", "PC1" and "PC2" give ["PC1", "PC2"], kept in first-seen order
            ' and not sorted.
            If Not (pcList.Contains(dRow("HostName").ToString.Trim)) Then pcList.Add(dRow("HostName").ToString.Trim)
        Next

        'Return the connected PCs list
        Return pcList
    End Function

    ''' <summary>
    ''' Launches a background worker for this operation.
    ''' </summary>
    Public Sub GetConnectedPCsAsync(ByVal databaseName As String)
        ' The single database name travels as item 0 of the list, which DoWork reads back.
        Dim argList As New List(Of String)

        argList.Add(databaseName)

        bgwGetConnectedPCs.RunWorkerAsync(argList)
    End Sub

    Private WithEvents bgwGetConnectedPCs As New System.ComponentModel.BackgroundWorker
    Private Sub bgwGetConnectedPCs_DoWork(ByVal sender As System.Object, _
                                     ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bgwGetConnectedPCs.DoWork
        Dim argList As New List(Of String)

        argList = e.Argument

        e.Result = GetConnectedPCs(argList.Item(0))
    End Sub

    Private Sub bgwGetConnectedPCs_RunWorkerCompleted(ByVal sender As Object, _
                                                  ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bgwGetConnectedPCs.RunWorkerCompleted
        If e.Error Is Nothing Then
            RaiseEvent GetConnectedPCsAsyncCompleted(CType(e.Result, List(Of String)))
        Else
            RaiseEvent ExceptionOccurred(e.Error)
        End If
    End Sub

    ''' <summary>
    ''' Deletes the database.
    ''' </summary>
    Public Sub DeleteDatabase(ByVal databaseName As String)
        Dim srv As New Server(GetSQLConnection)

        ' Sessions are killed first so the drop is not blocked by open connections;
        ' KillAllDatabaseProcesses builds its own Server separate from srv.
        KillAllDatabaseProcesses(databaseName)

        srv.KillDatabase(databaseName)
    End Sub

    ''' <summary>
    ''' Launches a background worker for this operation.
    ''' </summary>
    Public Sub DeleteDatabaseAsync(ByVal databaseName As String)
        Dim argList As New List(Of String)

        argList.Add(databaseName)

        bgwDeleteDatabase.RunWorkerAsync(argList)
    End Sub

    Private WithEvents bgwDeleteDatabase As New System.ComponentModel.BackgroundWorker
    Private Sub bgwDeleteDatabase_DoWork(ByVal sender As System.Object, _
                                     ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bgwDeleteDatabase.DoWork
        Dim argList As New List(Of String)

        argList = e.Argument

        ' If DeleteDatabase throws, Result is never set and ExceptionOccurred is raised instead;
        ' otherwise the deleted name is handed to DeleteDatabaseAsyncCompleted.
        DeleteDatabase(argList(0))

        '' Return the value through the Result property.
        e.Result = argList(0)
    End Sub

    Private Sub bgwDeleteDatabase_RunWorkerCompleted(ByVal sender As Object, _
                                                  ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bgwDeleteDatabase.RunWorkerCompleted
        If e.Error Is Nothing Then
            RaiseEvent DeleteDatabaseAsyncCompleted(e.Result.ToString)
        Else
            RaiseEvent ExceptionOccurred(e.Error)
        End If
    End Sub

    ''' <summary>
    ''' Performs full backup of given database to the given file location.
    ''' </summary>
    Public Sub BackupDatabase(ByVal databaseName As String, ByVal backupFileName As String)
        Dim srv As New Server(GetSQLConnection)
        Dim backupInfo As New Backup

        ' Adds ".bak" unless that text appears anywhere in the name, matched case-sensitively:
        ' "C:\b\db" becomes "C:\b\db.bak", "C:\b\x.bak.old" stays as is, and "db.BAK" becomes
        ' "db.BAK.bak".
        If Not (backupFileName.Contains(".bak")) Then backupFileName &= ".bak"

        ' The file path is opened by the SQL Server service, so it is resolved on the server
        ' machine.
        backupInfo.Devices.AddDevice(backupFileName, DeviceType.File)
        backupInfo.Database = databaseName
        backupInfo.Action = BackupActionType.Database
        ' Initialize True overwrites existing backup sets in the file instead of appending, and
        ' Incremental False makes this a full backup rather than a differential one.
        backupInfo.Initialize = True
        backupInfo.NoRecovery = True
        backupInfo.Incremental = False
        backupInfo.LogTruncation = BackupTruncateLogType.Truncate
        ' SqlBackup blocks until the backup finishes, which is why BackupDatabaseAsync runs it on
        ' a worker.
        backupInfo.SqlBackup(srv)
    End Sub

    ''' <summary>
    ''' Launches a background worker for this operation.
    ''' </summary>
    Public Sub BackupDatabaseAsync(ByVal databaseName As String, ByVal backupFileName As String)
        Dim argList As New List(Of String)

        argList.Add(databaseName)
        argList.Add(backupFileName)

        bgwBackupDatabase.RunWorkerAsync(argList)
    End Sub

    Private WithEvents bgwBackupDatabase As New System.ComponentModel.BackgroundWorker
    Private Sub bgwBackupDatabase_DoWork(ByVal sender As System.Object, _
                                     ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bgwBackupDatabase.DoWork
        Dim argList As New List(Of String)

        argList = e.Argument

        BackupDatabase(argList(0), argList(1))
    End Sub

    Private Sub bgwBackupDatabase_RunWorkerCompleted(ByVal sender As Object, _
                                                  ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bgwBackupDatabase.RunWorkerCompleted
        If e.Error Is Nothing Then
            RaiseEvent BackupDatabaseAsyncCompleted()
        Else
            RaiseEvent ExceptionOccurred(e.Error)
        End If
    End Sub

    ''' <summary>
    ''' Restores the given database.
    ''' </summary>
    Public Sub RestoreDatabase(ByVal fullBackupFileName As String, ByVal databaseName As String, ByVal replacedb As Boolean)
        ' Refuses to restore over an existing database unless replacedb is True; with replacedb
        ' True the check passes and ReplaceDatabase below lets the restore overwrite it.
        If DoesDatabaseExist(databaseName) And replacedb = False Then Throw New Exception("Restore Failed.  A database by the name '" & databaseName & "' already exists.  Either change the restore name or delete the existing database.")

        Dim srv As New Server(GetSQLConnection)
        Dim restoreInfo As New Restore
        ' The data folder is taken as the backup folder with every "\Backup" replaced by "\Data",
        ' so "...\MSSQL\Backup" becomes "...\MSSQL\Data"; the match is case-sensitive, and a path
        ' without "\Backup" is used unchanged.
        Dim dbDir As String = srv.Settings.BackupDirectory().Replace("\Backup", "\Data")

        restoreInfo.Devices.AddDevice(fullBackupFileName, DeviceType.File)

        Dim mdfLocation As New RelocateFile
        ' ReadFileList returns one row per file held in the backup with the logical name in column
        ' 0; row 0 is relocated as the data file and row 1 as the log file, and any further rows
        ' are not relocated.
        mdfLocation.LogicalFileName = restoreInfo.ReadFileList(srv).Rows(0).Item(0).ToString
        ' Files are named after the target database, so restoring "Sales" writes Sales.mdf and
        ' Sales_log.ldf in the data folder, letting a backup be restored under a new name beside
        ' its source.
        mdfLocation.PhysicalFileName = dbDir & "\" & databaseName & ".mdf"

        Dim ldfLocation As New RelocateFile
        ldfLocation.LogicalFileName = restoreInfo.ReadFileList(srv).Rows(1).Item(0).ToString
        ldfLocation.PhysicalFileName = dbDir & "\" & databaseName & "_log.ldf"

        restoreInfo.RelocateFiles.Add(mdfLocation)
        restoreInfo.RelocateFiles.Add(ldfLocation)

        restoreInfo.Database = databaseName
        ' NoRecovery False recovers the database at the end of the restore so it comes online
        ' usable.
        restoreInfo.NoRecovery = False

        restoreInfo.ReplaceDatabase = replacedb
        restoreInfo.SqlRestore(srv)
    End Sub

    ''' <summary>
    ''' Launches a background worker for this operation.
    ''' </summary>
    Public Sub RestoreDatabaseAsync(ByVal fullBackupFileName As String, ByVal databaseName As String, ByVal replacedb As Boolean)
        Dim argList As New List(Of String)

        argList.Add(fullBackupFileName)
        argList.Add(databaseName)
        ' The Boolean is stored as "True" or "False" to fit the string list; DoWork turns it back
        ' with Boolean.Parse.
        argList.Add(replacedb.ToString)

        bgwRestoreDatabase.RunWorkerAsync(argList)
    End Sub

    Private WithEvents bgwRestoreDatabase As New System.ComponentModel.BackgroundWorker
    Private Sub bgwRestoreDatabase_DoWork(ByVal sender As System.Object, _
                                     ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bgwRestoreDatabase.DoWork
        Dim argList As New List(Of String)

        argList = e.Argument

        RestoreDatabase(argList(0), argList(1), Boolean.Parse(argList(2)))
    End Sub

    Private Sub bgwRestoreDatabase_RunWorkerCompleted(ByVal sender As Object, _
                                                  ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bgwRestoreDatabase.RunWorkerCompleted
        If e.Error Is Nothing Then
            RaiseEvent RestoreDatabaseAsyncCompleted()
        Else
            RaiseEvent ExceptionOccurred(e.Error)
        End If
    End Sub

    ''' <summary>
    ''' Creates a new database.
    ''' </summary>
    Public Sub CreateDatabaseSchema(ByVal databaseName As String, ByVal fullDatabaseSchemaLocation As String)
        Dim srv As New Server(GetSQLConnection)
        Dim databaseSchemaText As String
        Dim db As Microsoft.SqlServer.Management.Smo.Database

        ' The whole schema file is read before the existence check, so a missing file throws
        ' before the server is changed.
        Using objReader As New StreamReader(fullDatabaseSchemaLocation)
            databaseSchemaText = objReader.ReadToEnd()
        End Using
        db = srv.Databases.Item(databaseName)

        'Check if database already exists
        If db IsNot Nothing Then
            Throw New Exception("Could not create the database because a database by the name '" & databaseName & "' already exists.")
        Else
            'Create new empty database
            db = New Microsoft.SqlServer.Management.Smo.Database(srv, databaseName)
            ' Creates an empty database with the server's default settings, then runs the schema
            ' text against it; if the schema text fails, the empty database created here remains.
            db.Create()

            'Apply the database schema and default data
            db.ExecuteNonQuery(databaseSchemaText)
        End If
    End Sub

    ''' <summary>
    ''' Creates the default data for a database.
    ''' </summary>
    Public Sub CreateDefaultData(ByVal databaseName As String, ByVal fullDefaultDataLocation As String)
        Dim srv As New Server(GetSQLConnection)
        Dim defaultDataText As String
        Dim db As Microsoft.SqlServer.Management.Smo.Database

        Using objReader As New StreamReader(fullDefaultDataLocation)
            defaultDataText = objReader.ReadToEnd()
        End Using
        db = srv.Databases.Item(databaseName)

        'Check if database exists
        If db Is Nothing Then
            Throw New Exception("Default data could not be added because database '" & databaseName & "' does not exist.")
        Else
            ' Runs the whole file as one command text against the existing database; a missing
            ' database throws before anything is executed.
            db.ExecuteNonQuery(defaultDataText)
        End If
    End Sub

    ''' <summary>
    ''' Creates a new database and applies the associated schema and default data.
    ''' </summary>
    Public Sub CreateNewDatabase(ByVal databaseName As String, ByVal fullDatabaseSchemaLocation As String, ByVal fullDefaultDataLocation As String)
        'Attempt to create the database schema
        Try
            ' A schema failure is rethrown here before default data is attempted, so no database
            ' drop happens on this path.
            CreateDatabaseSchema(databaseName, fullDatabaseSchemaLocation)
        Catch ex As Exception
            Throw ex
        End Try

        'The schema was successful so create the default data
        Try
            ' On a default-data failure the database is dropped and the original exception
            ' rethrown; if DeleteDatabase itself throws, that exception is the one that
            ' propagates.
            CreateDefaultData(databaseName, fullDefaultDataLocation)
        Catch ex As Exception
            'The default data encountered errors so drop the database
            DeleteDatabase(databaseName)
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Launches a background worker for this operation.
    ''' </summary>
    Public Sub CreateNewDatabaseAsync(ByVal databaseName As String, ByVal fullDatabaseSchemaLocation As String, ByVal fullDefaultDataLocation As String)
        Dim argList As New List(Of String)

        argList.Add(databaseName)
        argList.Add(fullDatabaseSchemaLocation)
        argList.Add(fullDefaultDataLocation)

        bgwCreateDatabase.RunWorkerAsync(argList)
    End Sub

    Private WithEvents bgwCreateDatabase As New System.ComponentModel.BackgroundWorker
    Private Sub bgwCreateDatabase_DoWork(ByVal sender As System.Object, _
                                     ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bgwCreateDatabase.DoWork
        Dim argList As New List(Of String)

        argList = e.Argument

        ' CreateDatabaseAsyncCompleted is raised only after both the schema and the default data
        ' succeeded.
        CreateNewDatabase(argList(0), argList(1), argList(2))
    End Sub

    Private Sub bgwCreateDatabase_RunWorkerCompleted(ByVal sender As Object, _
                                                  ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bgwCreateDatabase.RunWorkerCompleted
        If e.Error Is Nothing Then
            RaiseEvent CreateDatabaseAsyncCompleted()
        Else
            RaiseEvent ExceptionOccurred(e.Error)
        End If
    End Sub

    ''' <summary>
    ''' Changes the name of a database.
    ''' </summary>
    Public Sub RenameDatabase(ByVal existingDatabaseName As String, ByVal newName As String)
        Dim srv As New Server(GetSQLConnection)
        Dim objDB As Microsoft.SqlServer.Management.Smo.Database

        objDB = srv.Databases.Item(existingDatabaseName)

        If objDB Is Nothing Then
            Throw New Exception("Could not rename the database because a database by the name '" & existingDatabaseName & "' does not exist.")
        Else
            ' Rename is carried out by SMO on the server; the old name must exist, checked just
            ' above.
            objDB.Rename(newName)
        End If
    End Sub

    ''' <summary>
    ''' Launches a background worker for this operation.
    ''' </summary>
    Public Sub RenameDatabaseAsync(ByVal databaseName As String, ByVal newName As String)
        Dim argList As New List(Of String)

        argList.Add(databaseName)
        argList.Add(newName)

        bgwRenameDatabase.RunWorkerAsync(argList)
    End Sub

    Private WithEvents bgwRenameDatabase As New System.ComponentModel.BackgroundWorker
    Private Sub bgwRenameDatabase_DoWork(ByVal sender As System.Object, _
                                          ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bgwRenameDatabase.DoWork
        Dim argList As New List(Of String)

        argList = e.Argument

        ' The old name is placed in Result, but RenameDatabaseAsyncCompleted takes no arguments,
        ' so it is not passed on.
        RenameDatabase(argList(0), argList(1))

        '' Return the value through the Result property.
        e.Result = argList(0)
    End Sub

    Private Sub bgwRenameDatabase_RunWorkerCompleted(ByVal sender As Object, _
                                                  ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bgwRenameDatabase.RunWorkerCompleted
        If e.Error Is Nothing Then
            RaiseEvent RenameDatabaseAsyncCompleted()
        Else
            RaiseEvent ExceptionOccurred(e.Error)
        End If
    End Sub

#End Region

#Region "Query/Script/Command"

    ''' <summary>
    ''' Executes given sql query against specified database.
    ''' </summary>
    Public Function ExecuteQuery(ByVal sql As String, ByVal databaseName As String) As Data.DataSet
        'OPEN THE 'SQL' SERVER
        Dim srv As New Server(GetSQLConnection)

        ' Runs the SQL as given in the context of the named database and returns one DataTable per
        ' result set; an unknown database name makes the lookup Nothing and the call throws.
        Return srv.Databases(databaseName).ExecuteWithResults(sql)
    End Function

    ''' <summary>
    ''' Executes given nonquery against specified database.
    ''' </summary>
    Public Sub ExecuteNonQuery(ByVal sql As String, ByVal databaseName As String)
        'OPEN THE 'SQL' SERVER
        Dim srv As New Server(GetSQLConnection)

        ' Unlike ExecuteScript there is no explicit existence check, so an unknown database
        ' surfaces as an exception from the call on the lookup result.
        srv.Databases(databaseName).ExecuteNonQuery(sql)
    End Sub

    ''' <summary>
    ''' Executes given script against specified database.
    ''' </summary>
    Public Sub ExecuteScript(ByVal sciptFileLocation As String, ByVal databaseName As String)
        Dim srv As New Server(GetSQLConnection)
        Dim scriptContent As String
        Dim db As Microsoft.SqlServer.Management.Smo.Database

        ' The script is read before the database lookup, so a missing file fails first; an unknown
        ' database throws the exception below without running anything.
        Using objReader As New StreamReader(sciptFileLocation)
            scriptContent = objReader.ReadToEnd()
        End Using
        db = srv.Databases.Item(databaseName)

        'Check if database exists
        If db Is Nothing Then
            Throw New Exception("Script could not be executed because database '" & databaseName & "' does not exist.")
        Else
            db.ExecuteNonQuery(scriptContent)
        End If
    End Sub

#End Region

#Region "Table/Column"

    ''' <summary>
    ''' Returns a list of tables by the database name.
    ''' </summary>
    ''' <returns>string List</returns>
    Public Function GetDatabaseTables(ByVal databaseName As String) As List(Of String)
        Dim srv As New Server(GetSQLConnection)
        Dim tableList As New List(Of String)

        ' Names are returned in the order SMO enumerates them, unsorted, unlike the server and
        ' database lists.
        For Each tb As Table In srv.Databases(databaseName).Tables
            tableList.Add(tb.Name)
        Next

        Return tableList
    End Function

    ''' <summary>
    ''' Returns a list of columns of a given database and table.
    ''' </summary>
    ''' <returns>string List</returns>
    Public Function GetDatabaseTableColumns(ByVal databaseName As String, ByVal tableName As String) As List(Of String)
        Dim srv As New Server(GetSQLConnection)
        Dim columnList As New List(Of String)

        ' Both the database and table lookups are by name; if either is not found the enumeration
        ' throws.
        For Each col As Column In srv.Databases(databaseName).Tables(tableName).Columns
            columnList.Add(col.Name)
        Next

        Return columnList
    End Function

    ''' <summary>
    ''' Creates a DB table using a DataTable containing column infomation.
    ''' </summary>
    Public Sub CreateDatabaseTable(ByVal databaseName As String, ByVal tableName As String, ByVal columnsTable As DataTable)
        Dim srv As New Server(GetSQLConnection)
        Dim database As Microsoft.SqlServer.Management.Smo.Database

        database = srv.Databases.Item(databaseName)

        ' Only the columns of columnsTable are used, its rows are ignored, and nothing is sent to
        ' the server until Create runs after every column is added.
        Dim tbl As New Table(database, tableName)
        For Each dCol As DataColumn In columnsTable.Columns
            ' The .NET type name and MaxLength of each DataColumn choose the SQL type through
            ' MapDataType.
            Dim col As New Column(tbl, dCol.ColumnName, MapDataType(dCol.DataType.ToString, dCol.MaxLength))
            ' Unique columns are made non-nullable; the others keep SMO's default nullability.
            If dCol.Unique Then col.Nullable = False
            tbl.Columns.Add(col)
        Next
        tbl.Create()
    End Sub

    ''' <summary>
    ''' Returns an SqlServer DataType based on the given .NET DataType name.
    ''' </summary>
    ''' <returns>DataType</returns>
    Private Function MapDataType(ByVal colDataType As String, ByVal colLength As Integer) As DataType
        ' Chooses by the full .NET type name; a type with no case, such as System.Int64 or
        ' System.Guid, leaves retType as Nothing and that is what is returned.
        Dim retType As DataType = Nothing

        Select Case colDataType
            ' SMO takes scale first and precision second here, giving decimal(10,2).
            Case "System.Decimal" : retType = DataType.Decimal(2, 10)
            Case "System.String"
                ' A MaxLength above 8000 becomes varchar(max) by setting MaximumLength to -1; 50
                ' gives varchar(50), 10000 gives varchar(max), and a DataColumn's default
                ' MaxLength of -1 goes to the else branch as VarChar(-1).
                If colLength > 8000 Then
                    retType = DataType.VarChar(100)
                    retType.MaximumLength = -1
                Else
                    retType = DataType.VarChar(colLength)
                End If
            Case "System.Int32" : retType = DataType.Int
            Case "System.Byte" : retType = DataType.TinyInt
            Case "System.DateTime" : retType = DataType.DateTime
            Case "System.Boolean" : retType = DataType.Int
            Case "System.SByte" : retType = DataType.SmallInt
            Case "System.UInt32" : retType = DataType.Int
            Case "System.Single" : retType = DataType.Real
        End Select

        Return retType
    End Function

#End Region

End Class

End Namespace
