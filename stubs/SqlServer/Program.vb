' Stand-in for SQL Server, not SQL Server: it listens on a loopback TCP port (setting
' DRARITEC_SQL_PORT) and speaks the part of TDS 7.4 that System.Data.SqlClient uses with Encrypt
' off, handing each session's statements to MariaDB (setting DRARITEC_MARIADB_SOCKET), which does
' the storing, the logins and the permissions. See TdsSession for what it answers.
Module Program

    Sub Main()
        Dim port As Integer = CInt(If(Environment.GetEnvironmentVariable("DRARITEC_SQL_PORT"), "14330"))
        Dim mariaDbSocket As String = If(Environment.GetEnvironmentVariable("DRARITEC_MARIADB_SOCKET"), "/tmp/draritec-mariadb/mysqld.sock")
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in listening on port " & port)
        Do
            Dim session As New TdsSession(listener.AcceptTcpClient(), mariaDbSocket)
            Dim worker As New Threading.Thread(AddressOf session.Run)
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub

End Module
