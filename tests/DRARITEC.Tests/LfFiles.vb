' Tests share the process's XDG_DATA_HOME and the LF files in it, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The LF files the tests make: selvavolfp.ini, whose GUID line is the LF password encrypted as
''' QDCrypt's key 2 decrypts it, and the LF selvavo.ini in an application subfolder, written with
''' SKCLNET. Both sit in FindFiles' second location, LocalApplicationData & "\VirtualStore\
''' ProgramData\Selvavo"; LocalApplicationData is XDG_DATA_HOME, an existing temp folder here.
''' </summary>
Friend Module LfFiles

    Public ReadOnly Folder As String = NewDataHome() & "\VirtualStore\ProgramData\Selvavo"

    Private Function NewDataHome() As String
        Dim dataHome As String = Path.Combine(Path.GetTempPath(), "draritec-tests-" & Guid.NewGuid().ToString("N"))
        System.Environment.SetEnvironmentVariable("XDG_DATA_HOME", Directory.CreateDirectory(dataHome).FullName)
        Return dataHome
    End Function

    ''' <summary>
    ''' Replaces the LF files: the INI holds iniLine, where {0} stands for the encrypted password.
    ''' </summary>
    Public Sub Write(ByVal fields As Dictionary(Of Integer, String), Optional ByVal iniLine As String = "GUID={0}")
        Delete()
        Directory.CreateDirectory(Path.Combine(Folder, "OT"))
        Dim password As String = Guid.NewGuid().ToString()
        File.WriteAllText(Path.Combine(Folder, "selvavolfp.ini"), "[LF]" & vbLf & String.Format(iniLine, EncryptPassword(password)) & vbLf)
        Using lf As New SKCLNET.LFile
            lf.LFPassword = password
            lf.LFOpenFlags = CType(8, SKCLNET.SKLFOPENFLAGS)
            lf.LFName = Path.Combine(Folder, "OT", "selvavo.ini")
            For Each field In fields
                lf.SetVarChar(CType(field.Key, SKCLNET.SKGETVARCHAR), field.Value)
            Next
        End Using
    End Sub

    Public Sub Delete()
        If Directory.Exists(Folder) Then Directory.Delete(Folder, True)
    End Sub

    Private Function EncryptPassword(ByVal value As String) As String
        Const key As String = "Ts3kB8&eZ" ' QDCrypt's built-in key number 2
        Dim result As New Text.StringBuilder
        For i As Integer = 0 To value.Length - 1
            result.Append(ChrW((AscW(value(i)) - 32 + AscW(key(i Mod key.Length))) Mod 95 + 32))
        Next
        Return result.ToString()
    End Function

End Module
