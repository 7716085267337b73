' Stand-in for the licence-file library SKCLNET: only the LFile members the Security library calls.
' A licence file here is a JSON file of its own fields, guarded by its password. Floating slots are
' lock files under SemPath, held across processes. The licence authority (TCode, NDecrypt) is not
' rebuilt: it always refuses.

Public Class LFile
    Implements IDisposable

    Private Const CREATE_MISSING As Integer = 8
    Private _name As String = ""
    Private _open As Boolean
    Private _lock As FileStream
    Private _slot As FileStream

    Public Property LFPassword As String = ""
    Public Property LFOpenFlags As SKLFOPENFLAGS
    Public Property LFType As SKLFTYPES
    Public Property SemPrefix As String = ""
    Public Property SemPath As String = ""
    Public Property CPAlgorithm As Integer
    Public Property TCSeed As Integer

    ''' <summary>
    ''' Setting the name opens the file with the password and flags set so far.
    ''' </summary>
    Public Property LFName As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
            ReOpen()
        End Set
    End Property

    Public ReadOnly Property IsLFOpen As Boolean
        Get
            Return _open
        End Get
    End Property

    ''' <summary>
    ''' Opens the file when its password matches; with flag 8 a missing file is created.
    ''' </summary>
    Public Sub ReOpen()
        LFClose()
        If File.Exists(_name) Then
            Try
                _open = ReadFields()("Password") = LFPassword
            Catch ex As JsonException
            End Try
        ElseIf (LFOpenFlags And CREATE_MISSING) <> 0 AndAlso _name <> "" Then
            File.WriteAllText(_name, JsonSerializer.Serialize(New Dictionary(Of String, String) From {{"Password", LFPassword}}))
            _open = True
        End If
    End Sub

    ''' <summary>
    ''' The fields are read from the file at each access, so writes through other LFiles show.
    ''' </summary>
    Private Function ReadFields() As Dictionary(Of String, String)
        Return JsonSerializer.Deserialize(Of Dictionary(Of String, String))(File.ReadAllText(_name))
    End Function

    Private Function GetField(ByVal key As String) As String
        Dim value As String = Nothing
        If IsLFOpen Then ReadFields().TryGetValue(key, value)
        Return value
    End Function

    ''' <summary>
    ''' Returns 1 when the value was written.
    ''' </summary>
    Private Function SetField(ByVal key As String, ByVal value As String) As Integer
        If Not IsLFOpen Then Return 0
        Dim fields As Dictionary(Of String, String) = ReadFields()
        fields(key) = value
        File.WriteAllText(_name, JsonSerializer.Serialize(fields))
        Return 1
    End Function

    Public Function GetVarChar(ByVal field As SKGETVARCHAR) As String
        Return If(GetField("C" & CInt(field)), "")
    End Function

    Public Function SetVarChar(ByVal field As SKGETVARCHAR, ByVal value As String) As Integer
        Return SetField("C" & CInt(field), value)
    End Function

    ''' <summary>
    ''' Fills the three parts of a date or time field ("month,day,year" or "hours,minutes,seconds"
    ''' in the file); returns 0 when the field is not set.
    ''' </summary>
    Public Function GetVarDate(ByVal field As SKGETVARDATE, ByRef monthHours As Integer, ByRef dayMinutes As Integer, ByRef yearSeconds As Integer) As Integer
        Dim value As String = GetField("D" & CInt(field))
        If value Is Nothing Then Return 0
        Dim parts() As String = value.Split(","c)
        monthHours = CInt(parts(0))
        dayMinutes = CInt(parts(1))
        yearSeconds = CInt(parts(2))
        Return 1
    End Function

    ''' <summary>
    ''' Kept in the file; 0 when the file is not open.
    ''' </summary>
    Public Property FloatingUsersAllowed As Integer
        Get
            Return CInt(If(GetField("FloatingUsers"), "0"))
        End Get
        Set(ByVal value As Integer)
            SetField("FloatingUsers", CStr(value))
        End Set
    End Property

    ''' <summary>
    ''' Returns 1 when this LFile holds the file's lock; another holder, in any process, makes it 0.
    ''' </summary>
    Public Function LFLock() As Integer
        If Not IsLFOpen Then Return 0
        If _lock Is Nothing Then _lock = TakeLockFile(_name & ".lock")
        Return If(_lock Is Nothing, 0, 1)
    End Function

    Public Function LFUnlock() As Integer
        If _lock Is Nothing Then Return 0
        _lock.Dispose()
        _lock = Nothing
        Return 1
    End Function

    Public Sub LFClose()
        LFUnlock()
        _open = False
    End Sub

    ''' <summary>
    ''' Takes one of FloatingUsersAllowed slots; returns 1 when a slot is held.
    ''' </summary>
    Public Function SemOpen() As Integer
        For slot As Integer = 1 To FloatingUsersAllowed
            If _slot IsNot Nothing Then Exit For
            _slot = TakeLockFile(SlotName(slot))
        Next
        Return If(_slot Is Nothing, 0, 1)
    End Function

    Public Sub SemClose()
        If _slot IsNot Nothing Then _slot.Dispose()
        _slot = Nothing
    End Sub

    ''' <summary>
    ''' The slots held now, by any LFile in any process.
    ''' </summary>
    Public ReadOnly Property SemUsed As Integer
        Get
            Dim used As Integer = 0
            For slot As Integer = 1 To FloatingUsersAllowed
                Dim probe As FileStream = TakeLockFile(SlotName(slot))
                If probe Is Nothing Then used += 1 Else probe.Dispose()
            Next
            Return used
        End Get
    End Property

    Public ReadOnly Property SemAvail As Integer
        Get
            Return FloatingUsersAllowed - SemUsed
        End Get
    End Property

    Private Function SlotName(ByVal slot As Integer) As String
        Return SemPath & SemPrefix & slot & ".sem"
    End Function

    ''' <summary>
    ''' An exclusive open is a lock that other handles and processes see; Nothing when it is held.
    ''' </summary>
    Private Shared Function TakeLockFile(ByVal path As String) As FileStream
        Try
            Return New FileStream(path, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)
        Catch ex As IOException
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' A number from this machine's identity under CPAlgorithm: the same machine gives the same number.
    ''' </summary>
    Public ReadOnly Property CPCompNo As Integer
        Get
            Dim identity As String = Environment.MachineName
            If File.Exists("/etc/machine-id") Then identity &= File.ReadAllText("/etc/machine-id").Trim()
            Dim hash As Byte() = SHA256.HashData(Text.Encoding.UTF8.GetBytes(CPAlgorithm & ":" & identity))
            Return BitConverter.ToInt32(hash, 0) And Integer.MaxValue
        End Get
    End Property

    ''' <summary>
    ''' A new random code on each read.
    ''' </summary>
    Public ReadOnly Property TCSessionCode As Integer
        Get
            Return RandomNumberGenerator.GetInt32(1, Integer.MaxValue)
        End Get
    End Property

    ''' <summary>
    ''' The licence authority is not rebuilt here: every unlock code is refused with 0.
    ''' </summary>
    Public Function TCode(ByVal regkey1 As Integer, ByVal regkey2 As Integer, ByVal codenumber As Integer, ByVal regnumber As Integer, ByVal flags As Integer) As Integer
        Return 0
    End Function

    ''' <summary>
    ''' The licence authority is not rebuilt here: no licence count is decoded, 0 always.
    ''' </summary>
    Public Function NDecrypt(ByVal value As Integer, ByVal seed As Integer) As Integer
        Return 0
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        SemClose()
        LFClose()
    End Sub

End Class
