' Stand-in for SQL Server: one client connection. Message layouts follow [MS-TDS] (TDS 7.4):
' PRELOGIN (encryption not supported), LOGIN7, SQL batches, RPC sp_executesql with int, bit and
' (n)varchar parameters, and replies of COLMETADATA/ROW (bit, int, bigint, datetime, the rest as
' nvarchar(max)), DONE counts, ERROR and ENVCHANGE tokens. A login is a MariaDB account, checked by
' opening a MariaDB connection as it; the statements run on that connection as written (bracketed
' names in backticks), but for CREATE LOGIN (a MariaDB account), CREATE USER ... FOR LOGIN
' (accepted), Master..Sysprocesses (this stand-in's own live sessions, LEN as CHAR_LENGTH) and the
' statements SMO sends of its own (SmoShapes.vb). Each statement is logged to the console.
Partial Public Class TdsSession

    ' Packet types and status bits
    Private Const SQL_BATCH As Byte = 1, RPC As Byte = 3, REPLY As Byte = 4, ATTENTION As Byte = 6
    Private Const LOGIN7 As Byte = 16, PRELOGIN As Byte = 18
    Private Const END_OF_MESSAGE As Byte = 1, RESET_CONNECTION As Byte = 8
    ' Reply tokens and DONE status bits
    Private Const DONE As Byte = &HFD, DONEPROC As Byte = &HFE, DONEINPROC As Byte = &HFF
    Private Const DONE_MORE As UShort = 1, DONE_ERROR As UShort = 2, DONE_COUNT As UShort = &H10, DONE_ATTN As UShort = &H20
    Private Const SELECT_COMMAND As UShort = &HC1
    ' The collation of every string column: SQL_Latin1_General_CP1_CI_AS
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Private Shared ReadOnly LiveSessions As New List(Of TdsSession)
    Private Shared _lastSpid As Integer = 50

    Private ReadOnly _client As TcpClient
    Private ReadOnly _stream As NetworkStream
    Private ReadOnly _mariaDbSocket As String
    Private _mariaDb As MySqlConnection
    Private _packetSize As Integer = 4096
    Private _spid As Integer
    Private _database As String
    Private _loginDatabase As String
    Private _hostName As String
    Private _programName As String
    Private _user As String
    Private _password As String

    Public Sub New(ByVal client As TcpClient, ByVal mariaDbSocket As String)
        _client = client
        _stream = client.GetStream()
        _mariaDbSocket = mariaDbSocket
    End Sub

    Public Sub Run()
        Try
            Dim type, status As Byte
            Dim message As Byte() = ReadMessage(type, status)
            Do
                Try
                    ' A reset here only returns the session to its login database, unlike SQL
                    ' Server, which also clears temporary tables, SET options, open transactions
                    ' and other session state.
                    If (status And RESET_CONNECTION) <> 0 AndAlso _mariaDb IsNot Nothing Then
                        ' The pool hands the connection on: back to the login's database.
                        _mariaDb.ChangeDatabase(_loginDatabase)
                        _database = _loginDatabase
                    End If
                    Select Case type
                        Case PRELOGIN
                            Send(PreloginReply())
                        Case LOGIN7
                            If Not Login(message) Then Exit Do
                        Case SQL_BATCH
                            Dim headersLength As Integer = BitConverter.ToInt32(message, 0)
                            Send(Execute(Encoding.Unicode.GetString(message, headersLength, message.Length - headersLength), New List(Of KeyValuePair(Of String, Object)), False))
                        Case RPC
                            Send(ExecuteRpc(message))
                        Case ATTENTION
                            Dim reply As New Tokens
                            ' The attention is only acknowledged, since each request has been
                            ' answered before the next message is read. SQL Server instead cancels
                            ' a request still running.
                            reply.Done(DONE, DONE_ATTN, 0, 0)
                            Send(reply.ToArray())
                        Case Else
                            ' Other message types, such as transaction manager requests, fail with
                            ' error 50000 here, while SQL Server handles them.
                            Throw New NotSupportedException("TDS message type " & type & " is not supported by the SQL Server stand-in.")
                    End Select
                Catch ex As Exception When Not TypeOf ex Is IOException
                    Dim reply As New Tokens
                    ' Failures reach the client with MariaDB's own error numbers, or 50000 for
                    ' anything else, always at severity 16. SQL Server reports its own error
                    ' numbers and severities.
                    reply.Error(If(TypeOf ex Is MySqlException, CType(ex, MySqlException).Number, 50000), 16, ex.Message)
                    reply.Done(DONE, DONE_ERROR, 0, 0)
                    Send(reply.ToArray())
                End Try
                message = ReadMessage(type, status)
            Loop
        Catch ex As IOException
            ' The client closed the connection.
        Finally
            SyncLock LiveSessions
                LiveSessions.Remove(Me)
            End SyncLock
            If _mariaDb IsNot Nothing Then _mariaDb.Dispose()
            _client.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Reads the packets of one message; their 8-byte headers give type, status and length.
    ''' </summary>
    Private Function ReadMessage(ByRef type As Byte, ByRef status As Byte) As Byte()
        Dim body As New MemoryStream
        Dim header(7) As Byte
        _stream.ReadExactly(header, 0, 8)
        type = header(0)
        status = header(1)
        Do
            Dim data(header(2) * 256 + header(3) - 9) As Byte
            _stream.ReadExactly(data, 0, data.Length)
            body.Write(data, 0, data.Length)
            If (header(1) And END_OF_MESSAGE) <> 0 Then Return body.ToArray()
            _stream.ReadExactly(header, 0, 8)
        Loop
    End Function

    Private Sub Send(ByVal tokens As Byte())
        Dim offset As Integer = 0
        Dim packetId As Integer = 1
        Do
            Dim size As Integer = Math.Min(_packetSize - 8, tokens.Length - offset)
            Dim status As Byte = If(offset + size = tokens.Length, END_OF_MESSAGE, CByte(0))
            Dim header As Byte() = {REPLY, status, CByte((size + 8) >> 8), CByte((size + 8) And 255), CByte(_spid >> 8), CByte(_spid And 255), CByte(packetId And 255), 0}
            _stream.Write(header, 0, 8)
            _stream.Write(tokens, offset, size)
            offset += size
            packetId += 1
        Loop Until offset = tokens.Length
    End Sub

    ''' <summary>
    ''' Options VERSION (15.0.2000), ENCRYPTION (2: not supported), INSTOPT and MARS (off).
    ''' </summary>
    Private Shared Function PreloginReply() As Byte()
        Return New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF,
                           15, 0, 7, &HD0, 0, 0, 2, 0, 0}
    End Function

    Private Function Login(ByVal message As Byte()) As Boolean
        ' The client's requested packet size is taken and echoed unchanged, without the range SQL
        ' Server enforces on it.
        _packetSize = BitConverter.ToInt32(message, 8)
        _hostName = LoginField(message, 36)
        Dim user As String = LoginField(message, 40)
        _programName = LoginField(message, 48)
        _user = user
        _password = LoginPassword(message)
        _loginDatabase = LoginField(message, 68)
        ' An empty database becomes master, unlike SQL Server, which opens the login's default
        ' database.
        If _loginDatabase = "" Then _loginDatabase = "master"
        Dim reply As New Tokens
        Try
            Dim settings As New MySqlConnectionStringBuilder With {
                .Server = _mariaDbSocket, .ConnectionProtocol = MySqlConnectionProtocol.UnixSocket,
                .UserID = user, .Password = _password, .Database = _loginDatabase,
                .AllowUserVariables = True, .TreatTinyAsBoolean = False, .Pooling = False}
            _mariaDb = New MySqlConnection(settings.ConnectionString)
            _mariaDb.Open()
        Catch ex As MySqlException When {1044, 1045, 1049, 1698}.Contains(ex.Number)
            If ex.Number = 1045 OrElse ex.Number = 1698 Then
                reply.Error(18456, 14, "Login failed for user '" & user & "'.")
            Else
                reply.Error(4060, 11, "Cannot open database """ & _loginDatabase & """ requested by the login. The login failed.")
            End If
            reply.Done(DONE, DONE_ERROR, 0, 0)
            Send(reply.ToArray())
            Return False
        End Try
        _database = _loginDatabase
        ' Session ids start at 51 and only grow, unlike SQL Server, which reuses them.
        SyncLock LiveSessions
            _lastSpid += 1
            _spid = _lastSpid
            LiveSessions.Add(Me)
        End SyncLock
        reply.EnvChange(1, _database, "")
        reply.EnvChange(7, Collation)
        ' The language is always us_english, whatever the login's default language is in SQL
        ' Server.
        reply.EnvChange(2, "us_english", "")
        reply.LoginAck()
        reply.EnvChange(4, CStr(_packetSize), CStr(_packetSize))
        reply.Done(DONE, 0, 0, 0)
        Send(reply.ToArray())
        Return True
    End Function

    ''' <summary>
    ''' A LOGIN7 string: its offset and length in characters stand at the given place.
    ''' </summary>
    Private Shared Function LoginField(ByVal message As Byte(), ByVal at As Integer) As String
        Return Encoding.Unicode.GetString(message, BitConverter.ToUInt16(message, at), 2 * BitConverter.ToUInt16(message, at + 2))
    End Function

    ''' <summary>
    ''' LOGIN7 sends the password with each byte's halves swapped and XORed with A5.
    ''' </summary>
    Private Shared Function LoginPassword(ByVal message As Byte()) As String
        Dim offset As Integer = BitConverter.ToUInt16(message, 44)
        Dim bytes(2 * BitConverter.ToUInt16(message, 46) - 1) As Byte
        For i As Integer = 0 To bytes.Length - 1
            Dim b As Integer = message(offset + i) Xor &HA5
            bytes(i) = CByte(((b << 4) Or (b >> 4)) And 255)
        Next
        Return Encoding.Unicode.GetString(bytes)
    End Function

    ''' <summary>
    ''' Runs sp_executesql: its statement, then the parameters after its declaration string.
    ''' </summary>
    Private Function ExecuteRpc(ByVal message As Byte()) As Byte()
        Dim r As New BinaryReader(New MemoryStream(message))
        r.BaseStream.Position = BitConverter.ToInt32(message, 0)
        Dim nameLength As UShort = r.ReadUInt16()
        Dim procedure As String = If(nameLength = &HFFFF, "#" & r.ReadUInt16(), Encoding.Unicode.GetString(r.ReadBytes(2 * nameLength)))
        ' The option flags are read and ignored, so options such as recompile or no-metadata have
        ' no effect here, unlike in SQL Server.
        r.ReadUInt16()
        If procedure <> "#10" AndAlso Not procedure.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            ' This reaches the client as error 50000, where SQL Server reports error 2812.
            Throw New NotSupportedException("Could not find stored procedure '" & procedure & "'.")
        End If
        Dim parameters As New List(Of KeyValuePair(Of String, Object))
        While r.BaseStream.Position < r.BaseStream.Length
            Dim name As String = Encoding.Unicode.GetString(r.ReadBytes(2 * r.ReadByte()))
            ' The status flags are skipped, so output parameters are never sent back, unlike SQL
            ' Server, which returns their values in RETURNVALUE tokens.
            r.ReadByte()
            parameters.Add(New KeyValuePair(Of String, Object)(name, ReadValue(r)))
        End While
        Return Execute(CStr(parameters(0).Value), parameters.Skip(2).ToList(), True)
    End Function

    ''' <summary>
    ''' One parameter's TYPE_INFO and value.
    ''' </summary>
    Private Shared Function ReadValue(ByVal r As BinaryReader) As Object
        Dim type As Byte = r.ReadByte()
        Select Case type
            Case &H26, &H68 ' INTN, BITN
                r.ReadByte()
                Select Case r.ReadByte()
                    Case 0 : Return DBNull.Value
                    Case 1 : Return If(type = &H68, CObj(r.ReadByte() <> 0), r.ReadByte())
                    Case 2 : Return r.ReadInt16()
                    Case 4 : Return r.ReadInt32()
                    Case Else : Return r.ReadInt64()
                End Select
            Case &HE7, &HEF, &HA7, &HAF ' NVARCHAR, NCHAR, VARCHAR, CHAR
                Dim maxLength As UShort = r.ReadUInt16()
                r.ReadBytes(5)
                Dim bytes As Byte()
                If maxLength = &HFFFF Then
                    bytes = ReadPlp(r)
                Else
                    Dim length As UShort = r.ReadUInt16()
                    bytes = If(length = &HFFFF, Nothing, r.ReadBytes(length))
                End If
                If bytes Is Nothing Then Return DBNull.Value
                ' The collation read with a varchar parameter is skipped, and its bytes are always
                ' decoded as Latin-1, where SQL Server uses the collation's code page.
                Return If(type = &HE7 OrElse type = &HEF, Encoding.Unicode, Encoding.Latin1).GetString(bytes)
            Case &H63, &H23 ' NTEXT, TEXT
                r.ReadInt32()
                r.ReadBytes(5)
                Dim length As Integer = r.ReadInt32()
                If length = -1 Then Return DBNull.Value
                Return If(type = &H63, Encoding.Unicode, Encoding.Latin1).GetString(r.ReadBytes(length))
            Case Else
                Throw New NotSupportedException("Parameter type 0x" & Hex(type) & " is not supported by the SQL Server stand-in.")
        End Select
    End Function

    ''' <summary>
    ''' A PLP value: its total length (all ones for NULL), then chunks up to a zero-length one.
    ''' </summary>
    Private Shared Function ReadPlp(ByVal r As BinaryReader) As Byte()
        If r.ReadUInt64() = ULong.MaxValue Then Return Nothing
        Dim value As New MemoryStream
        Dim chunk As Integer = r.ReadInt32()
        While chunk > 0
            value.Write(r.ReadBytes(chunk), 0, chunk)
            chunk = r.ReadInt32()
        End While
        Return value.ToArray()
    End Function

    ''' <summary>
    ''' Runs a batch on MariaDB: each result set or statement gives its DONE (DONEINPROC in an RPC)
    ''' with its count, and a USE gives the new database as an ENVCHANGE.
    ''' </summary>
    Private Function Execute(ByVal sql As String, ByVal parameters As List(Of KeyValuePair(Of String, Object)), ByVal isRpc As Boolean) As Byte()
        Dim reply As New Tokens
        Dim statementDone As Byte = If(isRpc, DONEINPROC, DONE)
        Dim status As UShort = 0
        Console.WriteLine("[" & _spid & "] " & sql & String.Concat(parameters.Select(Function(p) " " & p.Key & "=" & Convert.ToString(p.Value))))
        Try
            Dim answer As List(Of DataTable) = SmoAnswer(sql, parameters)
            For Each table In If(answer, New List(Of DataTable))
                reply.Done(statementDone, DONE_MORE Or DONE_COUNT, SELECT_COMMAND, WriteRows(reply, table.CreateDataReader()))
            Next
            Using command As MySqlCommand = If(answer Is Nothing, Translate(sql, parameters), Nothing)
                If command IsNot Nothing Then
                    Using reader As MySqlDataReader = command.ExecuteReader()
                        Dim counted As Integer = 0
                        Do
                            If reader.FieldCount > 0 Then
                                reply.Done(statementDone, DONE_MORE Or DONE_COUNT, SELECT_COMMAND, WriteRows(reply, reader))
                            Else
                                Dim affected As Integer = Math.Max(reader.RecordsAffected, 0)
                                reply.Done(statementDone, DONE_MORE Or DONE_COUNT, 0, affected - counted)
                                counted = affected
                            End If
                        Loop While reader.NextResult()
                    End Using
                End If
            End Using
            If Regex.IsMatch(sql, "\bUSE\b", RegexOptions.IgnoreCase) Then
                Using command As New MySqlCommand("SELECT DATABASE()", _mariaDb)
                    Dim current As String = Convert.ToString(command.ExecuteScalar())
                    If Not current.Equals(_database, StringComparison.OrdinalIgnoreCase) Then reply.EnvChange(1, current, _database)
                    _database = current
                End Using
            End If
        Catch ex As MySqlException
            reply.Error(ex.Number, 16, ex.Message)
            status = DONE_ERROR
        End Try
        If isRpc Then
            reply.Write(CByte(&H79))
            ' The return status is always 0, even after an error, unlike SQL Server, where
            ' sp_executesql returns a nonzero status on failure.
            reply.Write(0)
        End If
        reply.Done(If(isRpc, DONEPROC, DONE), status, 0, 0)
        Return reply.ToArray()
    End Function

    ''' <summary>
    ''' The MariaDB command for a statement: as written, with its parameters and its bracketed names
    ''' in backticks, but for the three T-SQL forms that MariaDB lacks. Nothing for a statement
    ''' that is only accepted.
    ''' </summary>
    Private Function Translate(ByVal sql As String, ByVal parameters As List(Of KeyValuePair(Of String, Object))) As MySqlCommand
        If Regex.IsMatch(sql, "^\s*CREATE\s+USER\s+\[?\w+\]?\s+FOR\s+LOGIN\s+\[?\w+\]?\s*;?\s*$", RegexOptions.IgnoreCase) Then Return Nothing
        Dim command As New MySqlCommand(sql, _mariaDb)
        Dim login As Match = Regex.Match(sql, "^\s*CREATE\s+LOGIN\s+\[?(\w+)\]?\s+WITH\s+PASSWORD\s*=\s*N?'((?:[^']|'')*)'\s*;?\s*$", RegexOptions.IgnoreCase)
        If login.Success Then
            command.CommandText = "CREATE USER @login IDENTIFIED BY @password"
            command.Parameters.AddWithValue("@login", login.Groups(1).Value)
            command.Parameters.AddWithValue("@password", login.Groups(2).Value.Replace("''", "'"))
            Return command
        End If
        sql = Backticks(sql)
        command.CommandText = sql
        For Each parameter In parameters
            command.Parameters.AddWithValue(parameter.Key, parameter.Value)
        Next
        If Regex.IsMatch(sql, "master\.\.sysprocesses", RegexOptions.IgnoreCase) Then
            sql = Regex.Replace(sql, "\bLEN\(", "CHAR_LENGTH(", RegexOptions.IgnoreCase)
            Dim rows As New List(Of String)
            SyncLock LiveSessions
                For Each session In LiveSessions
                    Dim n As Integer = rows.Count
                    rows.Add(String.Format("SELECT @sysprocesses_spid{0} AS spid, @sysprocesses_db{0} AS dbname, @sysprocesses_host{0} AS hostname, @sysprocesses_program{0} AS program_name", n))
                    command.Parameters.AddWithValue("@sysprocesses_spid" & n, session._spid)
                    command.Parameters.AddWithValue("@sysprocesses_db" & n, session._database)
                    command.Parameters.AddWithValue("@sysprocesses_host" & n, session._hostName)
                    command.Parameters.AddWithValue("@sysprocesses_program" & n, session._programName)
                Next
            End SyncLock
            sql = Regex.Replace(sql, "master\.\.sysprocesses", "(" & String.Join(" UNION ALL ", rows) & ") AS sysprocesses", RegexOptions.IgnoreCase)
            command.CommandText = Regex.Replace(sql, "db_name\(\s*dbid\s*\)", "dbname", RegexOptions.IgnoreCase)
        End If
        Return command
    End Function

    ''' <summary>
    ''' Bracketed names become MariaDB's backticks, but inside string literals.
    ''' </summary>
    Private Shared Function Backticks(ByVal sql As String) As String
        Return Regex.Replace(sql, "'(?:[^']|'')*'|\[([^\]]*)\]", Function(m) If(m.Groups(1).Success, "`" & m.Groups(1).Value & "`", m.Value))
    End Function

    ''' <summary>
    ''' COLMETADATA and a ROW per row; returns the number of rows.
    ''' </summary>
    Private Shared Function WriteRows(ByVal reply As Tokens, ByVal reader As Common.DbDataReader) As Integer
        Dim sizes(reader.FieldCount - 1) As Byte ' 1 bit, 4 int, 8 bigint, 9 datetime, 0 nvarchar(max)
        reply.Write(CByte(&H81))
        reply.Write(CUShort(reader.FieldCount))
        For i As Integer = 0 To reader.FieldCount - 1
            Dim type As Type = reader.GetFieldType(i)
            ' Every column is reported as nullable with user type 0, while SQL Server gives each
            ' column's real nullability and flags.
            reply.Write(0UI)
            reply.Write(CUShort(1))
            If type Is GetType(Boolean) Then
                sizes(i) = 1
            ElseIf type Is GetType(Long) OrElse type Is GetType(ULong) OrElse type Is GetType(UInteger) Then
                sizes(i) = 8
            ElseIf type Is GetType(Integer) OrElse type Is GetType(Short) OrElse type Is GetType(UShort) OrElse type Is GetType(SByte) OrElse type Is GetType(Byte) Then
                ' Byte columns go out as 4-byte int, not as tinyint as SQL Server would send them.
                sizes(i) = 4
            ElseIf type Is GetType(Date) Then
                sizes(i) = 9
            End If
            If sizes(i) = 0 Then
                reply.Write(CByte(&HE7))
                reply.Write(UShort.MaxValue)
                reply.Write(Collation)
            Else
                reply.Write(If(sizes(i) = 1, CByte(&H68), If(sizes(i) = 9, CByte(&H6F), CByte(&H26))))
                reply.Write(Math.Min(sizes(i), CByte(8)))
            End If
            reply.BVarChar(reader.GetName(i))
        Next
        Dim rows As Integer = 0
        While reader.Read()
            reply.Write(CByte(&HD1))
            For i As Integer = 0 To reader.FieldCount - 1
                Dim value As Object = reader.GetValue(i)
                If sizes(i) = 0 AndAlso value Is DBNull.Value Then
                    reply.Write(ULong.MaxValue)
                ElseIf sizes(i) = 0 Then
                    Dim bytes As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(value, CultureInfo.InvariantCulture))
                    reply.Write(CULng(bytes.Length))
                    If bytes.Length > 0 Then
                        reply.Write(bytes.Length)
                        reply.Write(bytes)
                    End If
                    reply.Write(0)
                ElseIf value Is DBNull.Value Then
                    reply.Write(CByte(0))
                Else
                    reply.Write(Math.Min(sizes(i), CByte(8)))
                    Select Case sizes(i)
                        Case 1 : reply.Write(Convert.ToBoolean(value))
                        Case 4 : reply.Write(Convert.ToInt32(value))
                        Case 9 ' days since 1900 and three-hundredths of a second since midnight
                            Dim time As Date = CDate(value)
                            reply.Write(CInt((time.Date - New Date(1900, 1, 1)).TotalDays))
                            reply.Write(CUInt(Math.Round(time.TimeOfDay.TotalMilliseconds * 0.3)))
                        Case Else : reply.Write(Convert.ToInt64(value))
                    End Select
                End If
            Next
            rows += 1
        End While
        Return rows
    End Function

    ''' <summary>
    ''' A reply's token stream, little-endian.
    ''' </summary>
    Private Class Tokens
        Inherits BinaryWriter

        Public Sub New()
            MyBase.New(New MemoryStream)
        End Sub

        Public Function ToArray() As Byte()
            Flush()
            Return CType(BaseStream, MemoryStream).ToArray()
        End Function

        Public Sub BVarChar(ByVal value As String)
            Write(CByte(value.Length))
            Write(Encoding.Unicode.GetBytes(value))
        End Sub

        Public Sub Done(ByVal token As Byte, ByVal status As UShort, ByVal command As UShort, ByVal count As Long)
            Write(token)
            Write(status)
            Write(command)
            Write(count)
        End Sub

        Public Sub EnvChange(ByVal type As Byte, ByVal newValue As String, ByVal oldValue As String)
            Write(CByte(&HE3))
            Write(CUShort(3 + 2 * (newValue.Length + oldValue.Length)))
            Write(type)
            BVarChar(newValue)
            BVarChar(oldValue)
        End Sub

        Public Sub EnvChange(ByVal type As Byte, ByVal newValue As Byte())
            Write(CByte(&HE3))
            Write(CUShort(3 + newValue.Length))
            Write(type)
            Write(CByte(newValue.Length))
            Write(newValue)
            Write(CByte(0))
        End Sub

        Public Sub [Error](ByVal number As Integer, ByVal severity As Byte, ByVal message As String)
            Dim server As String = Environment.MachineName
            Write(CByte(&HAA))
            Write(CUShort(4 + 1 + 1 + 2 + 2 * message.Length + 1 + 2 * server.Length + 1 + 4))
            Write(number)
            Write(CByte(1))
            Write(severity)
            Write(CUShort(message.Length))
            Write(Encoding.Unicode.GetBytes(message))
            BVarChar(server)
            BVarChar("")
            ' The line number is always 1 and the procedure name empty. SQL Server reports where
            ' the error was raised.
            Write(1)
        End Sub

        ''' <summary>
        ''' LOGINACK: interface T-SQL, TDS 7.4, program name and version 15.0.2000.
        ''' </summary>
        Public Sub LoginAck()
            ' SQL Server names itself Microsoft SQL Server here.
            Dim program As String = "SQL Server stand-in"
            Write(CByte(&HAD))
            Write(CUShort(1 + 4 + 1 + 2 * program.Length + 4))
            Write(New Byte() {1, &H74, 0, 0, 4})
            BVarChar(program)
            Write(New Byte() {15, 0, 7, &HD0})
        End Sub

    End Class

End Class
