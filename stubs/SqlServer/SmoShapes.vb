' Stand-in for SQL Server: the T-SQL that SMO sends of its own around ServerManager's jobs. Each
' shape is a pattern and what answers a statement of that shape: catalog questions from MariaDB's
' catalog and the live sessions at that moment, server facts from the stand-in's own constants (the
' ones it announces at login), DDL by doing the work on MariaDB. Any other statement goes to
' MariaDB as written (see Translate).
Partial Public Class TdsSession

    Private Const Version As String = "15.0.2000", ProductVersion As String = Version & ".0", ServerCollation As String = "SQL_Latin1_General_CP1_CI_AS"
    Private Const Edition As String = "Developer Edition (64-bit)", EditionId As Long = -2117995310, EngineEdition As Integer = 3
    ' MariaDB's own schemata, which are no databases of SQL Server's
    Private Const MariaDbSchemas As String = "('information_schema', 'performance_schema', 'mysql', 'sys')"
    ' The collation's locale (US English) and comparison style (case, kana and width ignored)
    Private Const CollationLcid As Integer = 1033, CollationComparisonStyle As Integer = 196609

    Private Shared ReadOnly Shapes As New List(Of KeyValuePair(Of Regex, Func(Of TdsSession, Match, List(Of DataTable)))) From {
        Shape("\A\s*DECLARE @edition sysname;.*SERVERPROPERTY\(N'EDITION'\)", Function(s, m) s.ServerFacts()),
        Shape("^SELECT\b(?<list>.*?)\bFROM\s+master\.sys\.databases AS dtb(?:\s+WHERE\s+\(dtb\.name=(?<name>@\w+)\)| where name = (?<current>db_name\(\)))?", Function(s, m) s.Catalog(m, s.Databases())),
        Shape("^SELECT\s*\r?\n(?<list>\(select value from sys\.database_scoped_configurations .*)\z", Function(s, m) s.Catalog(m, ScopedConfigurations())),
        Shape("^SELECT\r?\n(?<list>.*?)^FROM\r?\nsys\.tables AS tbl\s+INNER JOIN sys\.all_columns AS clmns ON clmns\.object_id=tbl\.object_id.*\(tbl\.name=(?<table>@\w+) and SCHEMA_NAME\(tbl\.schema_id\)=@\w+\)",
              Function(s, m) s.Catalog(m, s.Columns(CStr(s._parameters(m.Groups("table").Value))))),
        Shape("^SELECT\r?\n(?<list>.*?)^FROM\r?\nsys\.tables AS tbl(?:\s+WHERE\s+\(tbl\.name=(?<name>@\w+) and SCHEMA_NAME\(tbl\.schema_id\)=@\w+\))?", Function(s, m) s.Catalog(m, s.Tables())),
        Shape("^SELECT\r?\n(?<list>.*?)^FROM\r?\nsys\.server_principals AS log\s+INNER JOIN #loginmappings AS logmap .*\(log\.name=(?<login>@\w+)\)",
              Function(s, m) s.Catalog(m, s.LoginMappings(CStr(s._parameters(m.Groups("login").Value))))),
        Shape("^SELECT\r?\n(?<list>.*?)^FROM\r?\nsys\.server_principals AS log\b(?:.*\(log\.name=(?<name>@\w+)\))?", Function(s, m) s.Catalog(m, s.Logins())),
        Shape("\A\s*SELECT CASE WHEN has_dbaccess\(N'(?<db>(?:[^']|'')*)'\) = 1 THEN 'true' ELSE 'false' END\s*\z", Function(s, m) s.HasDbAccess(m.Groups("db").Value.Replace("''", "'"))),
        Shape("\A\s*SELECT COLLATIONPROPERTY\(\(select collation_name from sys\.databases where name = ISNULL\(@dbname, db_name\(\)\)\), 'LCID'\), COLLATIONPROPERTY\(.*'ComparisonStyle'\)\s*\z",
              Function(s, m) New List(Of DataTable) From {Row("LCID", CollationLcid, "ComparisonStyle", CollationComparisonStyle)}),
        Shape("\A\s*SELECT\s+\(select schema_name\(\)\) AS \[DefaultSchema\]\s*\z", Function(s, m) New List(Of DataTable) From {Row("DefaultSchema", "dbo")}),
        Shape("\A\s*SELECT DISTINCT(?<list>.*?)FROM sys\.dm_tran_locks dtl.*db_id\(N'(?<db>(?:[^']|'')*)'\)", Function(s, m) s.Catalog(m, s.SessionsOn(m.Groups("db").Value.Replace("''", "'")))),
        Shape("\A\s*SET (ANSI_NULLS|QUOTED_IDENTIFIER|ANSI_PADDING) (ON|OFF)\s*;?\s*\z", Function(s, m) New List(Of DataTable)),
        Shape("\A\s*CREATE TABLE \[dbo\]\.(?<table>\[[^\]]+\]\(.*)\z", Function(s, m) s.CreateTable(m.Groups("table").Value)),
        Shape("\A\s*ALTER DATABASE \[(?<db>[^\]]+)\] SET SINGLE_USER WITH ROLLBACK IMMEDIATE\s*\z", Function(s, m) s.EndSessionsOn(m.Groups("db").Value)),
        Shape("\A\s*ALTER DATABASE \[(?<old>[^\]]+)\] MODIFY NAME = \[(?<new>[^\]]+)\]\s*\z", Function(s, m) s.RenameDatabase(m.Groups("old").Value, m.Groups("new").Value)),
        Shape("\A\s*BACKUP DATABASE \[(?<db>[^\]]+)\] TO\s+DISK = N'(?<file>(?:[^']|'')*)'", Function(s, m) s.Backup(m.Groups("db").Value, m.Groups("file").Value.Replace("''", "'"))),
        Shape("\A\s*RESTORE FILELISTONLY FROM\s+DISK = N'(?<file>(?:[^']|'')*)'", Function(s, m) FileList(m.Groups("file").Value.Replace("''", "'"))),
        Shape("\A\s*RESTORE DATABASE \[(?<db>[^\]]+)\] FROM\s+DISK = N'(?<file>(?:[^']|'')*)'(?<options>.*)\z",
              Function(s, m) s.Restore(m.Groups("db").Value, m.Groups("file").Value.Replace("''", "'"), Regex.IsMatch(m.Groups("options").Value, "\bREPLACE\b", RegexOptions.IgnoreCase))),
        Shape("\A\s*(?<try>BEGIN TRY\s+)?KILL\s+(?<spid>\d+)\s*;?\s*(?(try)END TRY\s+BEGIN CATCH.*END CATCH)\s*\z", Function(s, m) s.Kill(CInt(m.Groups("spid").Value), Not m.Groups("try").Success)),
        Shape("^select\s*\r?\n(?<list>.*?)^from sys\.configurations as cfg\s+where cfg\.configuration_id in \((?<ids>[\d, ]+)\)", Function(s, m) s.Catalog(m, Configurations(m.Groups("ids").Value))),
        Shape("^SELECT\r?\n(?<list>CAST\(case when 'a' <> 'A' then 1 else 0 end AS bit\) AS \[IsCaseSensitive\].*)\z", Function(s, m) s.Catalog(m, s.ServerInformation())),
        Shape("\bSELECT\s+(?<list>@SmoAuditLevel AS \[AuditLevel\].*)\z", Function(s, m) s.Catalog(m, ServerSettings())),
        Shape("\A\s*select SERVERPROPERTY\(N'servername'\)\s*\z", Function(s, m) New List(Of DataTable) From {Row("servername", Environment.MachineName)})
    }

    Private Shared ReadOnly BackupFolder As String = If(Environment.GetEnvironmentVariable("DRARITEC_SQL_BACKUP_DIR"), "/tmp/draritec-mariadb/Backup")

    Private _parameters As Dictionary(Of String, Object)

    Private Shared Function Shape(ByVal pattern As String, ByVal answer As Func(Of TdsSession, Match, List(Of DataTable))) As KeyValuePair(Of Regex, Func(Of TdsSession, Match, List(Of DataTable)))
        Return New KeyValuePair(Of Regex, Func(Of TdsSession, Match, List(Of DataTable)))(New Regex(pattern, RegexOptions.IgnoreCase Or RegexOptions.Singleline Or RegexOptions.Multiline), answer)
    End Function

    ''' <summary>
    ''' The result sets for a statement of one of SMO's shapes (none for DDL); Nothing for any
    ''' other statement.
    ''' </summary>
    Private Function SmoAnswer(ByVal sql As String, ByVal parameters As List(Of KeyValuePair(Of String, Object))) As List(Of DataTable)
        For Each candidate In Shapes
            Dim m As Match = candidate.Key.Match(sql)
            If m.Success Then
                _parameters = parameters.ToDictionary(Function(p) p.Key, Function(p) p.Value, StringComparer.OrdinalIgnoreCase)
                Return candidate.Value(Me, m)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' A one-row result set of the given names and values, each column of its value's type.
    ''' </summary>
    Private Shared Function Row(ByVal ParamArray namesAndValues As Object()) As DataTable
        Dim table As New DataTable
        For i As Integer = 0 To namesAndValues.Length - 1 Step 2
            table.Columns.Add(CStr(namesAndValues(i)), namesAndValues(i + 1).GetType())
        Next
        table.Rows.Add(Enumerable.Range(0, table.Columns.Count).Select(Function(i) namesAndValues(2 * i + 1)).ToArray())
        Return table
    End Function

    ''' <summary>
    ''' The one result set of a catalog SELECT: a row per object (those of the name the parameter in
    ''' group "name" gives, where the statement has one), the columns its select list (group
    ''' "list") names in their order, each from the object's facts or from a literal in the list.
    ''' </summary>
    Private Function Catalog(ByVal statement As Match, ByVal objects As List(Of Dictionary(Of String, Object))) As List(Of DataTable)
        If statement.Groups("name").Success OrElse statement.Groups("current").Success Then
            Dim name As String = If(statement.Groups("current").Success, _database, CStr(_parameters(statement.Groups("name").Value)))
            objects = objects.Where(Function(o) String.Equals(CStr(o("name")), name, StringComparison.OrdinalIgnoreCase)).ToList()
        End If
        Dim table As New DataTable
        Dim columns As New List(Of KeyValuePair(Of String, Object))
        For Each item In SelectList(statement.Groups("list").Value)
            Dim name As String = Regex.Match(item, "(?:\bAS\s+|\.|^)\s*[\['""]?(\w+)[\]'""]?\s*\z", RegexOptions.IgnoreCase).Groups(1).Value
            Dim cast As Match = Regex.Match(item, "^\s*CAST\((.*)\s+AS\s+(\w+)(\(\w+\))?\)", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim literal As Object = Nothing
            Dim expression As String = If(cast.Success, cast.Groups(1).Value, Regex.Replace(item, "\s+AS\s+\S+\s*\z", "", RegexOptions.IgnoreCase)).Trim()
            If Regex.IsMatch(expression, "^-?\d+$") Then literal = CLng(expression)
            If Regex.IsMatch(expression, "^N?'.*'$") Then literal = expression.Substring(expression.IndexOf("'"c) + 1).TrimEnd("'"c)
            If expression.Equals("NULL", StringComparison.OrdinalIgnoreCase) Then literal = DBNull.Value
            Dim type As Type = If(cast.Success, SqlType(cast.Groups(2).Value), Nothing)
            ' A column of the catalog view is the fact of that name; anything else, the alias's.
            Dim key As String = Regex.Match(expression, "^(?:\w+\.(\w+)|.*)$").Groups(1).Value
            If key = "" Then key = name
            If literal Is Nothing AndAlso Not objects.All(Function(o) o.ContainsKey(key)) Then
                ' What MariaDB has no fact of it lacks: off, zero or empty as SQL Server answers an
                ' absent feature (is_ columns are bits); NULL where nothing tells the type.
                If type Is Nothing AndAlso key.StartsWith("is_", StringComparison.OrdinalIgnoreCase) Then type = GetType(Boolean)
                literal = If(type Is Nothing OrElse type Is GetType(Date), DBNull.Value, If(type Is GetType(String), "", Convert.ChangeType(0, type)))
            End If
            If type Is Nothing Then type = If(literal IsNot Nothing, literal.GetType(), If(objects.Select(Function(o) o(key)).FirstOrDefault(Function(v) v IsNot DBNull.Value), "").GetType())
            If type Is GetType(DBNull) Then type = GetType(String)
            If type Is GetType(Long) AndAlso literal IsNot Nothing AndAlso Not cast.Success Then type = GetType(Integer)
            table.Columns.Add(New DataColumn With {.ColumnName = name, .DataType = type, .AllowDBNull = True})
            columns.Add(New KeyValuePair(Of String, Object)(key, literal))
        Next
        For Each o In objects
            table.Rows.Add(columns.Select(Function(c) If(c.Value, o(c.Key))).ToArray())
        Next
        Return New List(Of DataTable) From {table}
    End Function

    ''' <summary>
    ''' The items of a SELECT's list, split at the commas outside brackets, parentheses and quotes.
    ''' </summary>
    Private Shared Function SelectList(ByVal text As String) As List(Of String)
        Dim items As New List(Of String)
        Dim depth As Integer = 0, start As Integer = 0, quote As Char = Nothing
        For i As Integer = 0 To text.Length - 1
            Dim c As Char = text(i)
            If quote <> Nothing Then
                If c = quote Then quote = Nothing
            ElseIf c = "'"c Then
                quote = "'"c
            ElseIf c = "["c Then
                quote = "]"c
            ElseIf c = "("c Then
                depth += 1
            ElseIf c = ")"c Then
                depth -= 1
            ElseIf c = ","c AndAlso depth = 0 Then
                items.Add(text.Substring(start, i - start))
                start = i + 1
            End If
        Next
        items.Add(text.Substring(start))
        Return items
    End Function

    ''' <summary>
    ''' The .NET type a T-SQL type is sent as.
    ''' </summary>
    Private Shared Function SqlType(ByVal name As String) As Type
        Select Case name.ToLowerInvariant()
            Case "bit" : Return GetType(Boolean)
            Case "int", "smallint", "tinyint" : Return GetType(Integer)
            Case "bigint" : Return GetType(Long)
            Case "datetime" : Return GetType(Date)
            Case Else : Return GetType(String)
        End Select
    End Function

    ''' <summary>
    ''' MariaDB's rows of a query on this session's connection, each a dictionary by column name.
    ''' </summary>
    Private Function Query(ByVal sql As String, ByVal ParamArray values As Object()) As List(Of Dictionary(Of String, Object))
        Dim rows As New List(Of Dictionary(Of String, Object))
        Using command As New MySqlCommand(sql, _mariaDb)
            For i As Integer = 0 To values.Length - 1
                command.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Using reader As MySqlDataReader = command.ExecuteReader()
                While reader.Read()
                    Dim row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                    For i As Integer = 0 To reader.FieldCount - 1
                        row(reader.GetName(i)) = reader.GetValue(i)
                    Next
                    rows.Add(row)
                End While
            End Using
        End Using
        Return rows
    End Function

    ''' <summary>
    ''' The databases, as sys.databases: MariaDB's schemata but its own system ones.
    ''' </summary>
    Private Function Databases() As List(Of Dictionary(Of String, Object))
        Dim rows As List(Of Dictionary(Of String, Object)) = Query("SELECT SCHEMA_NAME AS name FROM information_schema.SCHEMATA WHERE SCHEMA_NAME NOT IN " & MariaDbSchemas & " ORDER BY SCHEMA_NAME")
        For i As Integer = 0 To rows.Count - 1
            rows(i)("database_id") = i + 1
            rows(i)("collation_name") = ServerCollation
            rows(i)("catalog_collation_type") = 0
            rows(i)("containment") = 0
            rows(i)("compatibility_level") = 150
        Next
        Return rows
    End Function

    ''' <summary>
    ''' The tables of the session's database, as sys.tables: its base tables, in schema dbo.
    ''' </summary>
    Private Function Tables() As List(Of Dictionary(Of String, Object))
        Dim rows As List(Of Dictionary(Of String, Object)) = Query("SELECT TABLE_NAME AS name, CREATE_TIME AS create_date FROM information_schema.TABLES WHERE TABLE_SCHEMA = DATABASE() AND TABLE_TYPE = 'BASE TABLE' ORDER BY TABLE_NAME")
        For i As Integer = 0 To rows.Count - 1
            rows(i)("Schema") = "dbo"
            rows(i)("object_id") = i + 1
        Next
        Return rows
    End Function

    ''' <summary>
    ''' has_dbaccess: whether the login may use the database, which MariaDB shows it only then.
    ''' </summary>
    Private Function HasDbAccess(ByVal database As String) As List(Of DataTable)
        Return New List(Of DataTable) From {Row("has_dbaccess", If(IsVisible(database), "true", "false"))}
    End Function

    ''' <summary>
    ''' Whether MariaDB shows this login the database: it exists, and the login has rights in it.
    ''' </summary>
    Private Function IsVisible(ByVal database As String) As Boolean
        Return Query("SELECT 1 FROM information_schema.SCHEMATA WHERE SCHEMA_NAME = @p0", database).Count > 0
    End Function

    ''' <summary>
    ''' The columns of a table of the session's database, as sys.all_columns, in their order.
    ''' </summary>
    Private Function Columns(ByVal table As String) As List(Of Dictionary(Of String, Object))
        Dim rows As List(Of Dictionary(Of String, Object)) = Query("SELECT COLUMN_NAME AS name, ORDINAL_POSITION AS column_id FROM information_schema.COLUMNS WHERE TABLE_SCHEMA = DATABASE() AND TABLE_NAME = @p0 ORDER BY ORDINAL_POSITION", table)
        For Each column In rows
            column("column_id") = CInt(column("column_id"))
            column("DefaultConstraintName") = ""
        Next
        Return rows
    End Function

    ''' <summary>
    ''' SMO's CREATE TABLE in MariaDB: MariaDB has no schemas in a database, (max) types are its
    ''' long ones, and SQL Server's tinyint (0 to 255) is its tinyint unsigned.
    ''' </summary>
    Private Function CreateTable(ByVal definition As String) As List(Of DataTable)
        definition = Regex.Replace(definition, "^(\s*\[[^\]]+\]\s+)\[(\w+)\](\((?:max|[\d, ]+)\))?", Function(c) c.Groups(1).Value & If(c.Groups(3).Value <> "(max)", c.Groups(2).Value & c.Groups(3).Value & If(c.Groups(2).Value = "tinyint", " unsigned", ""), If(c.Groups(2).Value.EndsWith("binary"), "longblob", "longtext")), RegexOptions.Multiline)
        Using command As New MySqlCommand("CREATE TABLE " & Backticks(definition), _mariaDb)
            command.ExecuteNonQuery()
        End Using
        Return New List(Of DataTable)
    End Function

    ''' <summary>
    ''' The logins, as sys.server_principals: the MariaDB accounts this login may see (all of them
    ''' for an admin, else itself).
    ''' </summary>
    Private Function Logins() As List(Of Dictionary(Of String, Object))
        Return Query("SELECT DISTINCT SUBSTRING_INDEX(TRIM(LEADING '''' FROM GRANTEE), '''@''', 1) AS name FROM information_schema.USER_PRIVILEGES WHERE GRANTEE LIKE '''%''@''%'''")
    End Function

    ''' <summary>
    ''' The databases in which a login has a user: those it holds rights in, on the server, the
    ''' database, its tables or columns (the right on master that every account has is PUBLIC's).
    ''' The user has the login's name.
    ''' </summary>
    Private Function LoginMappings(ByVal login As String) As List(Of Dictionary(Of String, Object))
        Dim rows As List(Of Dictionary(Of String, Object)) = Query(
            "SELECT DISTINCT s.SCHEMA_NAME AS DBName FROM information_schema.SCHEMATA s JOIN (" &
            "SELECT GRANTEE, TABLE_SCHEMA FROM information_schema.SCHEMA_PRIVILEGES UNION SELECT GRANTEE, TABLE_SCHEMA FROM information_schema.TABLE_PRIVILEGES " &
            "UNION SELECT GRANTEE, TABLE_SCHEMA FROM information_schema.COLUMN_PRIVILEGES " &
            "UNION SELECT GRANTEE, '%' FROM information_schema.USER_PRIVILEGES WHERE PRIVILEGE_TYPE <> 'USAGE') p ON s.SCHEMA_NAME LIKE p.TABLE_SCHEMA " &
            "WHERE p.GRANTEE LIKE CONCAT('''', @p0, '''@%') AND s.SCHEMA_NAME NOT IN " & MariaDbSchemas & " ORDER BY s.SCHEMA_NAME", login)
        For Each mapping In rows
            mapping("LoginName") = login
            mapping("UserName") = login
        Next
        Return rows
    End Function

    ''' <summary>
    ''' The other live sessions on a database, as the locks they hold on it.
    ''' </summary>
    Private Function SessionsOn(ByVal database As String) As List(Of Dictionary(Of String, Object))
        SyncLock LiveSessions
            Return LiveSessions.Where(Function(s) s IsNot Me AndAlso String.Equals(s._database, database, StringComparison.OrdinalIgnoreCase)).
                Select(Function(s) New Dictionary(Of String, Object) From {{"request_session_id", s._spid}}).ToList()
        End SyncLock
    End Function

    ''' <summary>
    ''' KILL: that session's connection ends, and its MariaDB connection with it. An unknown one is
    ''' an error, but in a TRY block.
    ''' </summary>
    Private Function Kill(ByVal spid As Integer, ByVal mustExist As Boolean) As List(Of DataTable)
        Dim session As TdsSession
        SyncLock LiveSessions
            session = LiveSessions.FirstOrDefault(Function(s) s._spid = spid)
        End SyncLock
        If session Is Nothing AndAlso mustExist Then Throw New InvalidOperationException("Process ID " & spid & " is not an active process ID.")
        If session IsNot Nothing Then session._client.Client.Shutdown(SocketShutdown.Both)
        Return New List(Of DataTable)
    End Function

    ''' <summary>
    ''' The server's configuration options of the given ids, as sys.configurations: nested
    ''' triggers on, default language and full-text language US English, two-digit year cutoff
    ''' 2049, noise words not transformed.
    ''' </summary>
    Private Shared Function Configurations(ByVal ids As String) As List(Of Dictionary(Of String, Object))
        Dim all As New List(Of Dictionary(Of String, Object))
        For Each item As Object() In New Object()() {New Object() {115, 1, DBNull.Value}, New Object() {124, CollationLcid, "us_english"},
                                                    New Object() {1126, CollationLcid, "English"}, New Object() {1127, 2049, DBNull.Value}, New Object() {1555, 0, DBNull.Value}}
            all.Add(New Dictionary(Of String, Object) From {{"configuration_id", item(0)}, {"value", item(1)}, {"name", item(2)}})
        Next
        Dim wanted As Integer() = ids.Split(","c).Select(Function(id) CInt(id)).ToArray()
        Return all.Where(Function(c) wanted.Contains(CInt(c("configuration_id")))).ToList()
    End Function

    ''' <summary>
    ''' The database scoped configurations: all as SQL Server sets them for a new database.
    ''' </summary>
    Private Shared Function ScopedConfigurations() As List(Of Dictionary(Of String, Object))
        Return New List(Of Dictionary(Of String, Object)) From {New Dictionary(Of String, Object) From {
            {"MaxDop", 0}, {"MaxDopForSecondary", DBNull.Value}, {"LegacyCardinalityEstimation", 0}, {"LegacyCardinalityEstimationForSecondary", 2},
            {"ParameterSniffing", 1}, {"ParameterSniffingForSecondary", 2}, {"QueryOptimizerHotfixes", 0}, {"QueryOptimizerHotfixesForSecondary", 2}}}
    End Function

    ''' <summary>
    ''' ROLLBACK IMMEDIATE: the other sessions on the database end. MariaDB has no single-user mode.
    ''' </summary>
    Private Function EndSessionsOn(ByVal database As String) As List(Of DataTable)
        For Each other In SessionsOn(database)
            Kill(CInt(other("request_session_id")), False)
        Next
        Return New List(Of DataTable)
    End Function

    ''' <summary>
    ''' MODIFY NAME. MariaDB has no rename, so what SQL Server keeps inside a database moves to a
    ''' new one: the tables with their rows, the views (their definitions named the old database)
    ''' and the logins' rights on it; then the old one goes.
    ''' </summary>
    Private Function RenameDatabase(ByVal oldName As String, ByVal newName As String) As List(Of DataTable)
        Dim views As List(Of Dictionary(Of String, Object)) = Query("SELECT TABLE_NAME AS name, VIEW_DEFINITION AS definition FROM information_schema.VIEWS WHERE TABLE_SCHEMA = @p0", oldName)
        Dim tables As List(Of Dictionary(Of String, Object)) = Query("SELECT TABLE_NAME AS name FROM information_schema.TABLES WHERE TABLE_SCHEMA = @p0 AND TABLE_TYPE = 'BASE TABLE'", oldName)
        Dim statements As New List(Of String) From {"CREATE DATABASE " & Quoted(newName)}
        If tables.Count > 0 Then statements.Add("RENAME TABLE " & String.Join(", ", tables.Select(Function(t) Quoted(oldName) & "." & Quoted(CStr(t("name"))) & " TO " & Quoted(newName) & "." & Quoted(CStr(t("name"))))))
        For Each view In views
            statements.Add("CREATE VIEW " & Quoted(newName) & "." & Quoted(CStr(view("name"))) & " AS " & CStr(view("definition")).Replace(Quoted(oldName.ToLowerInvariant()) & ".", Quoted(newName) & "."))
        Next
        For Each grantTable In {"db", "tables_priv", "columns_priv"}
            statements.Add("UPDATE mysql." & grantTable & " SET Db = @new WHERE Db = @old")
        Next
        statements.Add("FLUSH PRIVILEGES")
        statements.Add("DROP DATABASE " & Quoted(oldName))
        For Each statement In statements
            Using command As New MySqlCommand(statement, _mariaDb)
                command.Parameters.AddWithValue("@old", oldName.ToLowerInvariant())
                command.Parameters.AddWithValue("@new", newName.ToLowerInvariant())
                command.ExecuteNonQuery()
            End Using
        Next
        Return New List(Of DataTable)
    End Function

    ''' <summary>
    ''' BACKUP DATABASE: the file (in the backup folder where its name is relative) holds the
    ''' database's logical file names as comments, then mariadb-dump's SQL of its tables, rows and
    ''' views, run as this login.
    ''' </summary>
    Private Function Backup(ByVal database As String, ByVal file As String) As List(Of DataTable)
        Dim dump As String = RunClient("mariadb-dump", "", "--single-transaction", "--skip-comments", database)
        IO.File.WriteAllText(Path.Combine(BackupFolder, file),
            String.Format("-- file{0}D{0}{1}{0}{2}/{3}{4}-- file{0}L{0}{1}_log{0}{2}/ib_logfile0{4}{5}", vbTab, database, DataFolder(), database.ToLowerInvariant(), vbLf, dump))
        Return New List(Of DataTable)
    End Function

    ''' <summary>
    ''' RESTORE FILELISTONLY: a backup file's logical files, data then log.
    ''' </summary>
    Private Shared Function FileList(ByVal file As String) As List(Of DataTable)
        Dim table As New DataTable
        For Each name In {"LogicalName", "PhysicalName", "Type", "FileGroupName"}
            table.Columns.Add(name, GetType(String))
        Next
        table.Columns.Add("FileId", GetType(Long))
        For Each line In IO.File.ReadLines(Path.Combine(BackupFolder, file)).TakeWhile(Function(l) l.StartsWith("-- file" & vbTab))
            Dim fields As String() = line.Split(vbTab)
            table.Rows.Add(fields(2), fields(3), fields(1), If(fields(1) = "D", "PRIMARY", CObj(DBNull.Value)), table.Rows.Count + 1)
        Next
        Return New List(Of DataTable) From {table}
    End Function

    ''' <summary>
    ''' RESTORE DATABASE: the backup's SQL runs as this login in a new database of the name asked
    ''' for; REPLACE drops one that exists first. MOVE is accepted: MariaDB keeps its own files.
    ''' </summary>
    Private Function Restore(ByVal database As String, ByVal file As String, ByVal replace As Boolean) As List(Of DataTable)
        Dim backupSql As String = IO.File.ReadAllText(Path.Combine(BackupFolder, file))
        If Not replace AndAlso IsVisible(database) Then
            Throw New InvalidOperationException("The backup set holds a backup of a database other than the existing '" & database & "' database. RESTORE DATABASE is terminating abnormally.")
        End If
        Using command As New MySqlCommand("DROP DATABASE IF EXISTS " & Quoted(database) & "; CREATE DATABASE " & Quoted(database), _mariaDb)
            command.ExecuteNonQuery()
        End Using
        RunClient("mariadb", backupSql, database)
        Return New List(Of DataTable)
    End Function

    ''' <summary>
    ''' Runs a MariaDB client program as this login on the given input; gives its output, or throws
    ''' its error.
    ''' </summary>
    Private Function RunClient(ByVal program As String, ByVal input As String, ByVal ParamArray arguments As String()) As String
        Dim start As New Diagnostics.ProcessStartInfo(program, {"--socket=" & _mariaDbSocket, "--user=" & _user}.Concat(arguments)) With {
            .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
        start.Environment("MYSQL_PWD") = _password
        Using client As Diagnostics.Process = Diagnostics.Process.Start(start)
            Dim errors As Threading.Tasks.Task(Of String) = client.StandardError.ReadToEndAsync()
            Dim output As Threading.Tasks.Task(Of String) = client.StandardOutput.ReadToEndAsync()
            client.StandardInput.Write(input)
            client.StandardInput.Close()
            client.WaitForExit()
            If client.ExitCode <> 0 Then Throw New InvalidOperationException(errors.Result.Trim())
            Return output.Result
        End Using
    End Function

    ''' <summary>
    ''' MariaDB's data folder, where SQL Server's master database files would be.
    ''' </summary>
    Private Function DataFolder() As String
        Return CStr(Query("SELECT @@datadir AS folder")(0)("folder")).TrimEnd("/"c)
    End Function

    ''' <summary>
    ''' A name in MariaDB's backticks.
    ''' </summary>
    Private Shared Function Quoted(ByVal name As String) As String
        Return "`" & name.Replace("`", "``") & "`"
    End Function

    ''' <summary>
    ''' The server settings that SMO reads from the registry; the backup folder is the setting
    ''' DRARITEC_SQL_BACKUP_DIR.
    ''' </summary>
    Private Shared Function ServerSettings() As List(Of Dictionary(Of String, Object))
        Return New List(Of Dictionary(Of String, Object)) From {New Dictionary(Of String, Object) From {
            {"AuditLevel", 0}, {"NumberOfLogFiles", -1}, {"LoginMode", 2}, {"DefaultFile", ""}, {"DefaultLog", ""},
            {"ErrorLogSizeKb", 0}, {"MailProfile", ""}, {"BackupDirectory", BackupFolder}, {"PerfMonMode", 1000}}}
    End Function

    ''' <summary>
    ''' The server's facts that SMO asks before scripting a database: the stand-in's constants and
    ''' MariaDB's data folder as the master database's.
    ''' </summary>
    Private Function ServerInformation() As List(Of Dictionary(Of String, Object))
        Dim folder As String = DataFolder()
        Return New List(Of Dictionary(Of String, Object)) From {New Dictionary(Of String, Object) From {
            {"IsCaseSensitive", False}, {"MaxPrecision", 38}, {"ErrorLogPath", folder}, {"PathSeparator", "/"}, {"IsFullTextInstalled", False},
            {"MasterDBLogPath", folder}, {"MasterDBPath", folder}, {"VersionString", ProductVersion}, {"Edition", Edition},
            {"EditionID", EditionId}, {"ProductLevel", "RTM"}, {"IsSingleUser", False}, {"EngineEdition", EngineEdition}, {"Collation", ServerCollation},
            {"NetName", Environment.MachineName}, {"IsClustered", False}, {"ResourceVersionString", ProductVersion}, {"ResourceLastUpdateDateTime", DBNull.Value},
            {"CollationID", 872468488}, {"ComparisonStyle", CollationComparisonStyle}, {"SqlCharSet", 1}, {"SqlCharSetName", "iso_1"}, {"SqlSortOrder", 52},
            {"SqlSortOrderName", "nocase_iso"}, {"BuildClrVersionString", "v4.0.30319"}, {"ComputerNamePhysicalNetBIOS", Environment.MachineName}, {"IsPolyBaseInstalled", False}}}
    End Function

    ''' <summary>
    ''' The connect batch: edition and version, host platform, transport.
    ''' </summary>
    Private Function ServerFacts() As List(Of DataTable)
        Dim parts As String() = Version.Split("."c)
        Return New List(Of DataTable) From {
            Row("DatabaseEngineType", 1, "Edition", Edition, "EditionID", EditionId,
                "DatabaseEngineEdition", EngineEdition, "ProductVersion", ProductVersion, "MicrosoftVersion", CInt(parts(0)) << 24 Or CInt(parts(2)),
                "IsFabricServer", 0, "Collation", ServerCollation),
            Row("host_platform", "Linux"),
            Row("ConnectionProtocol", "TCP")}
    End Function

End Class
