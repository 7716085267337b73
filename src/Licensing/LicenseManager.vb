Imports DRARITEC.Licensing

Namespace Licensing
    ''' <summary>
    ''' Base class for one application's license record. A subclass must set mAppShortName, mLicName
    ''' and mSQLUserID and supply the active-user checks. Every settings query is keyed on
    ''' mAppShortName, so two subclasses with the same short name share one license row.
    ''' </summary>
    Public MustInherit Class LicenseManager
        '===================
        ' Variables 
        '===================
        Protected mAppShortName As String     'Short name for the application that is registered with DRARITECMaster
        Protected mAppDBName As String        'Database name
        Protected mAppUserID As String        'ID of user logged into the application
        Protected mSQLServer As String        'Name of the SQL server
        Protected mSQLUserID As String        'User name that will be used to connect to the database            
        Protected mSQLPassword As String      'Password that will be used to connect to the database
        Protected mLicName As String          'Name of the license file
        ''' <summary>
        ''' Read by AcquireLicense. When False, running in a virtual machine records a license
        ''' error.
        ''' </summary>
        Private _AllowVirtual As Boolean

        '==========================================================
        ' Floating License has to be in sync with the LF file
        ' so passwords are hardcoded. This way we maintain uniformity
        ' across all the products. The key is stored in an encrypted 
        ' format and is read during execution.
        '==========================================================
        Private floatLfPw As String = Nothing
        ''' <summary>
        ''' Filled on first use from the LF strings by EncryptData or DecryptData when empty.
        ''' Setting CryptKey beforehand makes both use the given key instead. Values written with
        ''' one key cannot be read back with another.
        ''' </summary>
        Protected _cryptKey As String = Nothing
        ''' <summary>
        ''' Decides whether the logged-in user may hold a Page_User or Site_License license.
        ''' </summary>
        Protected MustOverride Function IsUserActive(ByVal appuserid As String) As Boolean
        ''' <summary>
        ''' Compared against the license amount. When the count is higher, registering a Page_User
        ''' or Site_License code fails, and so does acquiring a Page_User license.
        ''' </summary>
        Protected MustOverride Function GetActiveUserCount() As Integer
        Public Property CryptKey() As String
            Get
                Return _cryptKey
            End Get
            Set(ByVal value As String)
                _cryptKey = value
            End Set
        End Property
        ''' <summary>
        ''' This overload leaves mSQLPassword unset, so GetConnStringToDB throws until a subclass
        ''' assigns one.
        ''' </summary>
        Public Sub New(ByVal appuserid As String, ByVal appdbname As String, ByVal sqlserver As String)
            'SQL login of the current user defaults
            'to 'OTMaster'
            mAppDBName = appdbname
            mSQLServer = sqlserver
            mAppUserID = appuserid
        End Sub
        Public Sub New(ByVal appuserid As String, ByVal appdbname As String, ByVal sqlserver As String, ByVal sqlPw As String)
            'SQL login of the current user defaults
            'to 'OTMaster'
            mAppDBName = appdbname
            mSQLServer = sqlserver
            mAppUserID = appuserid
            mSQLPassword = sqlPw
        End Sub

        Public Property AllowVirtual() As Boolean
            Get
                Return _AllowVirtual
            End Get
            Set(ByVal value As Boolean)
                _AllowVirtual = value
            End Set
        End Property
        ''' <summary>
        ''' All four parts must be set. A missing one throws here, before any connection is
        ''' attempted.
        ''' </summary>
        Protected Function GetConnStringToDB(ByVal dbname As String) As String
            'Make sure we have all the data needed
            If String.IsNullOrEmpty(dbname) Then Throw New ArgumentException("dbname cannot be null or empty")
            If String.IsNullOrEmpty(mSQLServer) Then Throw New InvalidOperationException("SQL Server name is missing")
            If String.IsNullOrEmpty(mSQLUserID) Then Throw New InvalidOperationException("User name is missing")
            If String.IsNullOrEmpty(mSQLPassword) Then Throw New InvalidOperationException("Password cannot be empty")

            Return "Data Source=" & mSQLServer & _
                   ";Initial Catalog=" & dbname & _
                   ";User Id=" & mSQLUserID & _
                   ";Password=" & mSQLPassword & ";"

        End Function

        '============================================
        ' AddParameter()
        '
        ' Purpose: Adds a query parameter. A missing
        '      value is passed as an empty string.
        '============================================
        Protected Shared Sub AddParameter(ByVal cmd As SqlClient.SqlCommand, ByVal name As String, ByVal value As Object)
            ' A parameter whose value is Nothing is sent without a value and the query fails, so
            ' an empty string is sent in its place.
            If value Is Nothing Then value = String.Empty
            cmd.Parameters.AddWithValue(name, value)
        End Sub

        '============================================
        ' IsLicensed()
        '
        ' Purpose: Returns a boolean that indicates
        '      if the Application is licensed or not.
        ' Returns: Boolean
        '============================================
        Public Function IsLicensed() As Boolean
            Dim reginfo As DBRegistrationInfo = GetRegistrationInfo()

            ' Only the amount decides. A registered type with amount 0 counts as unlicensed, and
            ' so does a missing settings row, which leaves every field at 0.
            If reginfo.LicenseAmount = 0 Then
                Return False
            Else
                Return True
            End If

        End Function

        '============================================
        ' GetTrialInformation()
        '
        ' Purpose: Gets the number of trial uses left
        '      in the current database.
        ' Returns: TrialInfo
        '============================================
        Public Function GetTrialInformation() As TrialInfo
            ' When there is no settings row or ru is empty, UsesRemaining is 0.
            Dim reginfo As DBRegistrationInfo = GetRegistrationInfo()
            Dim trialinfo As New TrialInfo
            trialinfo.UsesRemaining = reginfo.TrialRemainingUses
            Return trialinfo
        End Function

        '============================================
        ' AcquireLicense()
        '
        ' Purpose: To acquire a license handle to
        '      keep the license alive
        ' Returns: LicenseInfo
        '============================================
        Public Function AcquireLicense() As LicenseInfo
            ' The settings row is read again on every call. Nothing is cached between calls.
            Dim reginfo As DBRegistrationInfo = GetRegistrationInfo()
            Dim licinfo As New LicenseInfo
            licinfo.LicType = reginfo.LicenseType
            If DRARITEC.Environment.AppEnvironment.IsVirtualMachine And Not AllowVirtual Then
                licinfo.IsRegistered = False
                licinfo.LicError = New Exception _
                    ("This application cannot be run in a Virtual Environment. Please " & _
                     "contact Selvavo Technical Support.")
            End If

            ' The server stored at registration (SVR) must match the server this manager connects
            ' to, ignoring case. A database moved to another server fails here.
            If Not String.Equals(reginfo.LicensedServerName, reginfo.QueriedSrvrName, StringComparison.OrdinalIgnoreCase) Then
                licinfo.IsRegistered = False
                licinfo.LicError = New Exception _
                    ("Licensed Server not the same as the SQL Server. Please contact Selvavo Technical Support.")
            End If

            ' Exceptions thrown by the helpers are not passed on. These include limit exceeded, a
            ' missing storage path or file, and SQL errors. They become LicError with IsRegistered
            ' False.
            Try
                Select Case reginfo.LicenseType
                    '================================================================
                    ' Machine Lock License type. 
                    '================================================================
                    Case LicenseType.MACHINE
                        '================================================================
                        ' Terminal Servers, Citrix, Go-Global, and even to an extent - 
                        ' Thin-Clients, complicate machine licenses. Hence a machine 
                        ' license cannot be acquired in these environments.
                        '================================================================
                        If Environment.AppEnvironment.IsRemoteSession And Environment.AppEnvironment.TerminalSessionId > 0 Or _
                           Environment.AppEnvironment.IsGoGlobal Then

                            ' Reached when the session is remote with a session id above 0, or
                            ' when IsGoGlobal is set. And binds tighter than Or in the condition
                            ' above.
                            licinfo.IsRegistered = False
                            licinfo.LicError = _
                                New Exception _
                                    ("Running in a Terminal Server, Citrix, Go-Global or Thin-Client environment. " & _
                                     "QuicDoc cannot be licensed by machine in this environment. Please contact SelvaVo " & _
                                     "for concurrent licenses for this environment.")
                        Else
                            ' A machine already recorded in Computers keeps its license without
                            ' taking another slot.
                            If IsMachineLicensed() Then
                                licinfo.IsRegistered = True
                            Else
                                ' When no slots remain, CreateMachineLicense throws "License limit
                                ' exceeded" and the Catch below records it.
                                If CreateMachineLicense(reginfo) Then
                                    licinfo.IsRegistered = True
                                Else
                                    licinfo.IsRegistered = False
                                    licinfo.LicError = _
                                    New Exception("Unable to license the machine. Please contact Selvavo Technical Support.")
                                End If
                            End If
                        End If

                    Case LicenseType.USER
                        ' Too many active users refuses everyone, active users included. Equal
                        ' counts pass. For example, 10 active users with LicenseAmount 10 passes,
                        ' but 11 fails.
                        If GetActiveUserCount() > reginfo.LicenseAmount Then
                            licinfo.IsRegistered = False
                            licinfo.LicError = New Exception _
                                ("More active users in the database than licensed for. Please contact Selvavo Technical Support.")
                            Exit Select
                        End If
                        If String.IsNullOrEmpty(mAppUserID) Then
                            licinfo.IsRegistered = False
                            licinfo.LicError = New Exception _
                                ("No user logged in. You must login with an active user to register.")
                        ElseIf IsUserActive(mAppUserID) Then
                            licinfo.IsRegistered = True
                        Else
                            licinfo.IsRegistered = False
                            licinfo.LicError = New Exception _
                                ("Current User is inactive.")
                        End If

                    ' Site licenses have no count check at acquire time. Only the current user's
                    ' active flag matters.
                    Case LicenseType.USER_NO_DUPS
                        If String.IsNullOrEmpty(mAppUserID) Then
                            licinfo.IsRegistered = False
                            licinfo.LicError = New Exception _
                                ("No user logged in. You must login with an active user to register.")
                        ElseIf IsUserActive(mAppUserID) Then
                            licinfo.IsRegistered = True
                        Else
                            licinfo.IsRegistered = False
                            licinfo.LicError = New Exception _
                                ("Current User is inactive.")
                        End If

                    Case LicenseType.CONCURR_SEMAPHORES
                        If IsFloatLicenseAvailable(reginfo) Then
                            ' The handle is the opened LFile. It must be passed back to
                            ' ReleaseLicense to free the slot.
                            licinfo.LicHandle = AcquireFloatLicense(reginfo)
                            licinfo.IsRegistered = True
                        Else
                            licinfo.LicError = New Exception _
                                ("Concurrent user license unavailable. Please wait for a connection to be available or contact SelneTia for additional licenses.")
                            licinfo.IsRegistered = False
                        End If

                    Case LicenseType.CONCURR_DATABASE
                        '================================================================
                        ' This is a usage based License type.
                        ' If the license count has been exhausted and an attempt 
                        ' is made to acquire a license, then a message needs to be 
                        ' thrown. This message will let the user know that they have 
                        ' exceeded the license count and further usage is 
                        ' limited to a concurrent use count
                        '================================================================

                        Dim lic As Boolean = False
                        ' IsDBLicenseAvailable throws instead of returning False when all uses are
                        ' taken, so the Catch records its message.
                        If IsDBLicenseAvailable(reginfo) Then
                            ' The handle is an open SqlConnection, and that open session is the
                            ' license in use. ReleaseLicense does not close it for this type.
                            licinfo.LicHandle = AcquireDBLicense(reginfo)
                            licinfo.IsRegistered = True
                        Else
                            licinfo.LicError = New Exception _
                                ("Concurrent user license unavailable. Please wait for a connection to be available or contact SelneTia for additional licenses.")
                            licinfo.IsRegistered = False
                        End If

                End Select

            Catch ex As Exception
                licinfo.LicError = ex
                licinfo.IsRegistered = False
            End Try

            Return licinfo

        End Function

        '============================================
        ' AcquireTrialUse()
        '
        ' Purpose: Marks attempt to consume a trial 
        '      use for the user.
        ' Note:: DONOT EVER USE THIS IN CUSTOMER
        '        RELEASED APPS.
        '============================================

        Public Sub AcquireTrialUse()
            ' With ru empty or missing the read gives 0, so -1 is stored. For example, ru 20
            ' becomes 19.
            Dim reginfo As DBRegistrationInfo = GetRegistrationInfo()
            Dim remainingUses As Integer = reginfo.TrialRemainingUses
            Using cn As New SqlClient.SqlConnection(GetConnStringToDB("DRARITECMaster"))
                cn.Open()
                Dim sql As String = "Update settings Set ru = @ru Where applicationName = @appName"
                Dim cmd As New SqlClient.SqlCommand(sql, cn)
                AddParameter(cmd, "@ru", EncryptData(CStr(remainingUses - 1)))
                AddParameter(cmd, "@appName", mAppShortName)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        '============================================
        ' ReleaseLicense()
        '
        ' Purpose: Releases the license handle and 
        '      releases the license.
        ' Used for Floating License.
        ' Input: handle - Object. Handle retrieved
        ' from AcquireFloatLicense()
        ' Returns: Nothing
        '============================================
        Public Sub ReleaseLicense(ByVal handle As Object)
            ' The type is read from the database at release time. Only Floating handles are
            ' released here; handles of other types are left as they are.
            Dim reginfo As DBRegistrationInfo = GetRegistrationInfo()
            Select Case reginfo.LicenseType
                Case LicenseType.CONCURR_SEMAPHORES
                    ReleaseFloatLicense(handle)

            End Select

        End Sub

        '============================================
        ' GenerateComputerNumber()
        '
        ' Purpose: Computer generation part of the
        '      Unlock Code.
        ' Returns: Integer
        '============================================
        Public Function GenerateComputerNumber() As Integer
            Dim km As New SKCLNET.LFile
            ' The same algorithm must be used every time. IsMachineLicensed compares this number
            ' with the Machine_ID stored by CreateMachineLicense.
            km.CPAlgorithm = 2
            Return km.CPCompNo
        End Function

        '============================================
        ' GenerateCodeNumber()
        '
        ' Purpose: Code generation part of the
        '       Unlock Code
        ' Returns: Integer
        '============================================
        Public Function GenerateCodeNumber() As Integer
            Dim km As New SKCLNET.LFile
            Return km.TCSessionCode
        End Function

        '============================================
        ' DecodeUnlockCode1()
        '
        ' Purpose: Manipulates the unlock code using 
        '       the versionnumber as a seed
        ' Returns: Integer
        ' Note: This technique generates the various 
        '       different types of UnLock Codes
        '============================================
        Private Function DecodeUnlockCode1( _
        ByVal regkey1 As Integer, _
        ByVal regkey2 As Integer, _
        ByVal codenumber As Integer, _
        ByVal regnumber As Integer, _
        ByVal versionnumber As Integer) As Integer

            ' TCSeed must be set before TCode. Register expects the result to be a LicenseType
            ' value, with 0 for a code that does not decode.
            Dim km As New SKCLNET.LFile()
            km.TCSeed = versionnumber
            Dim success As Integer = km.TCode _
            (regkey1, regkey2, codenumber, regnumber, 0)
            Return success
        End Function

        '============================================
        ' DecodeUnlockCode2()
        '
        ' Purpose: Manipulates the unlock code to  
        '      extract the number of licenses
        ' Returns: Integer
        ' Note: This is part of the process.
        '============================================
        Private Function DecodeUnlockCode2(ByVal regkey2 As Integer) As Integer
            Dim km As New SKCLNET.LFile
            ' The license count is taken from regkey2 alone.
            Return km.NDecrypt(regkey2, 500)
        End Function

        '============================================
        ' CreateLicFile()
        '
        ' Purpose: Creates a license file used with
        '       Floating Licenses
        ' Note: Needed to keep the codemeter from
        '       locking up.
        '============================================
        Private Sub CreateLicFile(ByVal path As String, ByVal liccount As Integer)
            ' Writes the file whose FloatingUsersAllowed IsFloatLicenseAvailable later compares
            ' with LicenseAmount. It must be written with the same floatLfPw that is used when
            ' reading it.
            Dim km As New SKCLNET.LFile
            CheckFloatLfPw()
            km.LFPassword = floatLfPw
            km.LFOpenFlags = CType(8, SKLFOPENFLAGS)
            km.LFName = path
            km.FloatingUsersAllowed = liccount
            km.LFClose()
        End Sub

        '============================================
        ' RestoreTrialUse
        '
        ' Purpose: Restores the number of allowed
        '       uses when the code for restoring trial
        '       uses is submitted
        '============================================
        Private Sub RestoreTrialUse()
            ' Clearing LicType and LicAmount makes IsLicensed return False. ru is reset to 20
            ' uses.
            Using cn As New SqlClient.SqlConnection(GetConnStringToDB("DRARITECMaster"))
                cn.Open()
                Dim sql As String = "Update settings Set LicType=NULL , LicAmount=NULL , ru = @ru Where applicationName = @appName"
                Dim cmd As New SqlClient.SqlCommand(sql, cn)
                AddParameter(cmd, "@ru", EncryptData("20"))
                AddParameter(cmd, "@appName", mAppShortName)
                cmd.ExecuteNonQuery()
                ' Recorded machines are deleted, so a later machine registration starts from zero.
                ' The command is reused so @appName stays bound; the leftover @ru parameter is not
                ' referenced by this statement.
                cmd.CommandText = "delete computers from COmputers join Settings on COmputers.Settings_ID= Settings.ID Where applicationName = @appName"
                cmd.ExecuteNonQuery()
            End Using
        End Sub
        '============================================
        ' Register()
        '
        ' Purpose: Registration of the Application
        ' Input: (Obtained from UnLock Code)
        ' regkey1: Registration Key 1
        ' regkey2: Registration Key 2
        ' codenumber: For the special renewal License 
        ' type
        ' regnumber: Registration number
        ' versionnumber: Version Number
        ' Returns: LicenseInfo
        ' Note: This is the second and last step in 
        ' the licensing process. Once registered the
        ' system is good until the next version
        ' change
        '============================================
        Public Function Register _
        (ByVal regkey1 As Integer, _
        ByVal regkey2 As Integer, _
        ByVal codenumber As Integer, _
        ByVal regnumber As Integer, _
        ByVal versionnumber As Integer) As LicenseInfo

            Dim success As Integer = 0
            Dim LicAmount As Integer = 0
            Dim canRegister As Boolean = False
            Dim licinfo As New LicenseInfo
            Dim regSuccess As Boolean = False

            ' The decoded value selects the branch below: a LicenseType value for a valid code,
            ' 0 for an invalid one.
            success = DecodeUnlockCode1 _
                (regkey1, regkey2, codenumber, regnumber, versionnumber)

            ' Decoded for every code, but used only by the license types saved below.
            LicAmount = DecodeUnlockCode2(regkey2)

            Select Case success
                Case LicenseType.MACHINE, _
                    LicenseType.USER, _
                    LicenseType.USER_NO_DUPS, _
                    LicenseType.CONCURR_SEMAPHORES, _
                    LicenseType.CONCURR_DATABASE

                    regSuccess = True
                    '============================================
                    ' Check if the license is a floating license.
                    ' If it is, check if the lic file has been
                    ' setup at the server end
                    '============================================
                    If success = LicenseType.CONCURR_SEMAPHORES Then
                        ' Floating registration needs the shared storage directory first, because
                        ' the license file is written there after the settings are saved.
                        Dim semPath As String = GetSemaphorePath()
                        If String.IsNullOrEmpty(semPath) Or Not IO.Directory.Exists(semPath) Then
                            licinfo.LicError = _
                                New Exception("Licensing storage path not setup.")
                            regSuccess = False
                        End If
                    End If
                    '============================================
                    ' Check if there are a greater number of 
                    ' active users in the db than will be 
                    ' registered before proceeding with 
                    ' registering an active user license
                    '============================================
                    If success = LicenseType.USER Or _
                        success = LicenseType.USER_NO_DUPS Then

                        ' Uses the amount being registered, not the stored one. For example, 12
                        ' active users with a code for 10 fails.
                        If GetActiveUserCount() > LicAmount Then
                            licinfo.LicError = New Exception _
                                ("Number of active users in the database is more than number of licenses being registered.")
                            regSuccess = False
                        End If
                    End If

                    ' A failed check above leaves licinfo unregistered with its error, and nothing
                    ' is written.
                    If regSuccess Then
                        Dim reginfo As New DBRegistrationInfo
                        reginfo.AppName = mAppShortName
                        ' Records the current server so AcquireLicense can tell when the database
                        ' is reached through another server.
                        reginfo.LicensedServerName = mSQLServer
                        reginfo.LicenseAmount = LicAmount
                        reginfo.LicenseType = success
                        reginfo.AppVersion = CStr(versionnumber)
                        ' Saving also deletes every Computers row for this application, so each
                        ' machine registers again against the new amount.
                        If SaveRegistrationInfo(reginfo) Then
                            If success = LicenseType.CONCURR_SEMAPHORES Then
                                ' The file's user count must equal LicAmount, or
                                ' IsFloatLicenseAvailable refuses every request.
                                CreateLicFile(GetSemaphorePath() & "\" & mLicName, LicAmount)
                            End If

                            licinfo.IsRegistered = True
                            licinfo.LicType = success
                            canRegister = True
                        End If
                    End If

                ' The restore is reported through LicError with IsRegistered False, so the caller
                ' shows the message instead of treating it as a registration.
                Case LicenseType.RESTORE_TRIAL
                    RestoreTrialUse()
                    licinfo.IsRegistered = False
                    licinfo.LicType = success
                    licinfo.LicError = _
                        New Exception("Trial period restored for 20 Uses.")

                ' Decodes but is not saved. IsRegistered stays False and no error is set.
                Case LicenseType.PASSWORD_RETRIEVAL
                    licinfo.IsRegistered = False
                    licinfo.LicType = success
                Case Else
                    ' Other non-zero results return with no error and IsRegistered False.
                    If success = 0 Then
                        licinfo.LicError = New Exception("Invalid Unlock Code")
                    End If
            End Select

            Return licinfo

        End Function


        ''' <summary>
        ''' Counts licenses in use for the stored type, the same way AcquireLicense checks them.
        ''' Errors and other types return 0.
        ''' </summary>
        Public Function GetCurrentUsage() As Integer
            Dim licinfo As DBRegistrationInfo = GetRegistrationInfo()
            Try
                '================================================================
                ' MUST be consistent with AcquireLicense.
                ' Do not use for registration
                '================================================================
                Select Case licinfo.LicenseType

                    Case LicenseType.MACHINE
                        Return GetMachineLicUsedCount(licinfo)

                    Case LicenseType.USER, LicenseType.USER_NO_DUPS
                        Return GetActiveUserCount()

                    Case LicenseType.CONCURR_SEMAPHORES
                        Return GetFloatLicUsedCount(licinfo)

                    Case LicenseType.CONCURR_DATABASE

                        Return GetDBLicUsedCount(licinfo)

                End Select

            Catch ex As Exception
            End Try

        End Function

        '============================================
        ' GetRegistrationInfo()
        '
        ' Purpose: Retrieves the licensing information
        '      stored in the database
        ' Returns: DBRegistrationInfo
        '============================================
        Public Function GetRegistrationInfo() As DBRegistrationInfo

            ' With no row for mAppShortName, every field except AppName and QueriedSrvrName keeps
            ' its default, which IsLicensed reads as unlicensed.
            Dim reginfo As New DBRegistrationInfo
            reginfo.AppName = mAppShortName
            reginfo.QueriedSrvrName = mSQLServer
            Using cn As New SqlClient.SqlConnection(GetConnStringToDB("DRARITECMaster"))
                cn.Open()
                Dim cmd As New SqlClient.SqlCommand("Select * from Settings where applicationName = @appName", cn)
                AddParameter(cmd, "@appName", mAppShortName)
                Dim dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                If dr.HasRows Then
                    dr.Read()

                    'Must set the ID before reading the decrypted data
                    reginfo.ID = CInt(dr("ID"))

                    'If appversion cell is DBNull then simply return an empty string
                    If IsDBNull(dr("appversion")) Then
                        reginfo.AppVersion = ""
                    Else
                        reginfo.AppVersion = dr("appversion")
                    End If

                    'If LicType cell is DBNull then simply return a 0 else convert to integer
                    If IsDBNull(dr("LicType")) Then
                        reginfo.LicenseType = 0
                    Else
                        reginfo.LicenseType = dr("LicType")
                    End If

                    'If LicAmount cell is DBNull or empty then simply return a 0 else decrypt and convert to integer
                    If IsDBNull(dr("LicAmount")) Or String.IsNullOrEmpty(dr("LicAmount").ToString()) Then
                        reginfo.LicenseAmount = 0
                    Else
                        ' Stored encrypted. A value that does not decrypt to a number makes CInt
                        ' throw, and the whole read fails.
                        reginfo.LicenseAmount = CInt(DecryptData(dr("LicAmount")))
                    End If

                    'If AU cell is DBNull or empty then simply return a 0 else decrypt and convert to integer
                    If IsDBNull(dr("AU")) Or String.IsNullOrEmpty(dr("AU").ToString()) Then
                        reginfo.TrialAllowedUses = 0
                    Else
                        reginfo.TrialAllowedUses = CInt(DecryptData(dr("AU")))
                    End If

                    'If RU cell is DBNull or empty then simply return a 0 else decrypt and convert to integer
                    If IsDBNull(dr("RU")) Or String.IsNullOrEmpty(dr("RU").ToString()) Then
                        reginfo.TrialRemainingUses = 0
                    Else
                        reginfo.TrialRemainingUses = CInt(DecryptData(dr("RU")))
                    End If

                    'If SVR cell is DBNull or empty then the licensed server name is left unset,
                    'else it is decrypted and checked against the queried server name
                    If IsDBNull(dr("SVR")) Or String.IsNullOrEmpty(dr("svr").ToString()) Then
                    Else
                        ' Compared with QueriedSrvrName in AcquireLicense, ignoring case.
                        reginfo.LicensedServerName = DecryptData(dr("SVR"))
                    End If

                End If

                dr.Close()

            End Using

            Return reginfo

        End Function

        '============================================
        ' SaveRegistrationInfo()
        '
        ' Purpose: To save the licensing information
        '      in the Licensing database
        ' Input: reginfo - Object of type 
        '      DBRegistrationInfo
        ' Returns: Boolean
        '============================================
        Private Function SaveRegistrationInfo(ByVal licinfo As DBRegistrationInfo) As Boolean
            ' Any failure returns False instead of throwing.
            Dim success As Boolean = False
            Try
                Using cn As New SqlClient.SqlConnection(GetConnStringToDB("DRARITECMaster"))
                    cn.Open()
                    Dim sql As String = "update Settings set "
                    sql &= "Appversion=@appVersion,"
                    sql &= "LicType=@licType,"
                    sql &= "LicAmount =@licAmount,"
                    sql &= "SVR=@svr"
                    sql &= " where applicationName = @appName"

                    Dim cmd As New SqlClient.SqlCommand(sql, cn)
                    AddParameter(cmd, "@appVersion", licinfo.AppVersion)
                    AddParameter(cmd, "@licType", licinfo.LicenseType)
                    ' Amount and server are encrypted with the key DecryptData uses to read them.
                    ' LicType and Appversion are stored as given.
                    AddParameter(cmd, "@licAmount", EncryptData(CStr(licinfo.LicenseAmount)))
                    AddParameter(cmd, "@svr", EncryptData(licinfo.LicensedServerName))
                    AddParameter(cmd, "@appName", licinfo.AppName)
                    cmd.ExecuteNonQuery()
                    ' The machine list is cleared after the new license is saved. @shortName is
                    ' added because the command keeps its earlier parameters.
                    cmd.CommandText = "delete computers from COmputers join Settings on COmputers.Settings_ID= Settings.ID Where applicationName = @shortName"
                    AddParameter(cmd, "@shortName", mAppShortName)
                    cmd.ExecuteNonQuery()
                    success = True

                End Using
            Catch ex As Exception
                success = False
            End Try


            Return success
        End Function

        '============================================
        ' DecryptData()
        '
        ' Purpose: To decrypt the licensing 
        '       information retrieved from the 
        '       Licensing database
        ' Input: value - Object of type 
        '       String
        ' Returns: string
        '============================================
        Private Function DecryptData(ByVal value As String) As String
            ' Empty input returns empty without fetching the key.
            If String.IsNullOrEmpty(value) Then Return ""
            ' The key is fetched once from the LF strings and kept in _cryptKey for later calls.
            ' Any result other than exactly one string throws.
            If String.IsNullOrEmpty(_cryptKey) Then
                Dim retData() As SKGETVARCHAR = {CType(12, SKGETVARCHAR)}
                Dim data As String() = DRARITEC.Security.LfHelper.GetLfStrings(retData)
                If data.Length = 1 Then
                    _cryptKey = data(0)
                Else
                    Throw New Exception("Could not get key")
                End If
            End If
            Return (DRARITEC.Cryptography.CryptHandler.Decrypt(value, CryptKey))
        End Function

        '============================================
        ' EncryptData()
        '
        ' Purpose: To encrypt the licensing data to
        '       be stored in the Licensing database
        ' Input: value - Object of type 
        '       String
        ' Returns: string
        '============================================
        Private Function EncryptData(ByVal value As String) As String
            ' Unlike DecryptData, an empty value is still encrypted here.
            If String.IsNullOrEmpty(CryptKey) Then
                Dim retData() As SKGETVARCHAR = {CType(12, SKGETVARCHAR)}
                Dim data As String() = DRARITEC.Security.LfHelper.GetLfStrings(retData)
                If data.Length = 1 Then
                    _cryptKey = data(0)
                Else
                    Throw New Exception("Could not get key")
                End If
            End If
            Return (DRARITEC.Cryptography.CryptHandler.Encrypt(value, CryptKey))
        End Function

        '============================================
        ' GetSemaphorePath()
        '
        ' Purpose: To retrieve the semaphore path
        ' Returns: String
        ' Note: Used for creating the License file to
        '       keep the codemeter locked.
        '============================================
        Public Function GetSemaphorePath() As String
            Using cn As New SqlClient.SqlConnection(GetConnStringToDB("DRARITECMaster"))
                cn.Open()
                Dim cmd As New SqlClient.SqlCommand("Select SemPath from Settings where applicationName = @appName", cn)
                AddParameter(cmd, "@appName", mAppShortName)
                ' Returns an empty string when no row exists or SemPath is NULL, since
                ' Convert.ToString maps both Nothing and DBNull to empty.
                Return Convert.ToString(cmd.ExecuteScalar)
            End Using
        End Function

        '============================================
        ' SetSemaphorePath()
        '
        ' Purpose: To set the semaphore path
        ' Note: Used for creating the License file to
        '       keep the codemeter locked.
        '============================================
        Public Sub SetSemaphorePath(ByVal path As String)
            Dim remainingUses As Integer = GetRegistrationInfo.TrialRemainingUses
            Using cn As New SqlClient.SqlConnection(GetConnStringToDB("DRARITECMaster"))
                cn.Open()
                ' Stored as given. Readers append "\" and mLicName to it.
                Dim sql As String = "Update settings Set Sempath = @semPath Where applicationName = @appName"
                Dim cmd As New SqlClient.SqlCommand(sql, cn)
                AddParameter(cmd, "@semPath", path)
                AddParameter(cmd, "@appName", mAppShortName)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        '============================================
        ' IsFloatLicenseAvailable()
        '
        ' Purpose: Check for availability of a 
        '       floating license in the license file
        ' Returns: Boolean
        ' Note: To check for count and license 
        '       availability
        '============================================
        Private Function IsFloatLicenseAvailable(ByVal reginfo As DBRegistrationInfo) As Boolean
            Dim success As Boolean = False
            Dim km As New SKCLNET.LFile
            'First obtain the semaphore path
            Dim semPath As String = GetSemaphorePath()
            ' SemPathExists throws instead of returning False, so a missing directory or file
            ' reaches the caller as an exception.
            If SemPathExists(semPath) Then
                CheckFloatLfPw()
                km.LFPassword = floatLfPw
                km.SemPrefix = mAppShortName
                km.SemPath = semPath & "\"
                km.LFName = semPath & "\" & mLicName
                ' The file's user count must equal the registered amount. A file left from a
                ' different registration makes every request fail.
                If km.FloatingUsersAllowed = reginfo.LicenseAmount Then
                    If km.SemAvail > 0 Then
                        success = True
                    Else
                        success = False
                    End If
                End If
            End If
            Return success
        End Function

        '============================================
        ' AcquireFloatLicense()
        '
        ' Purpose: To obtain a license from the server
        '       (Codemeter)
        ' Returns: LFile
        ' Note: Returns a reference to 
        '       the license file which will be 
        '       used by ReleaseFloatLicense() to
        '       release the license.
        '============================================
        Private Function AcquireFloatLicense(ByVal reginfo As DBRegistrationInfo) As Object
            Dim semPath As String = GetSemaphorePath()

            ' Availability is checked again here. When none is free, or SemOpen does not return 1,
            ' Nothing is returned.
            If IsFloatLicenseAvailable(reginfo) Then
                Dim km As New SKCLNET.LFile
                CheckFloatLfPw()
                km.LFPassword = floatLfPw
                km.SemPrefix = mAppShortName
                km.SemPath = semPath & "\"
                km.LFName = semPath & "\" & mLicName
                If km.SemOpen() = 1 Then
                    Return km
                End If
            End If
            Return Nothing
        End Function

        '============================================
        ' ReleaseFloatLicense()
        '
        ' Purpose: Releases the floating license
        ' Input: obj - LFile object retrieved from
        ' AcquireFloatLicense()
        '============================================
        Private Sub ReleaseFloatLicense(ByVal obj As Object)
            ' Must receive the LFile returned by AcquireFloatLicense. Nothing or any other type
            ' fails here.
            Dim km As SKCLNET.LFile = CType(obj, SKCLNET.LFile)
            ' The semaphore is closed first to free the slot, then the file.
            km.SemClose()
            km.LFClose()
        End Sub

        '============================================
        ' SemPathExists()
        '
        ' Purpose: Checks if file directory or file
        '       exists
        ' Inputs: String
        ' Returns: Boolean
        '============================================
        Private Function SemPathExists(ByVal path As String) As Boolean
            ' Each failing step throws a message telling the user what to set up. True is the only
            ' value returned.
            If String.IsNullOrEmpty(path) Then
                Throw New Exception("Licensing storage directory has not been setup. " & _
                        "Please setup the path under the programs preferences section.")
            ElseIf Not IO.Directory.Exists(path) Then
                Throw New Exception("Licensing storage directory - " & _
                        path & " does not exist. Make sure you have created a shared directory" & _
                        " on the server.")
            ElseIf Not IO.File.Exists(path & "\" & mLicName) Then
                Throw New Exception("Licensing storage file - " & _
                        path & "\" & mLicName & " is missing. Please contact DRARITEC Support.")
            Else
                Return True
            End If
        End Function

        '============================================
        ' GetFloatLicUsedCount()
        '
        ' Purpose: Returns the number of floating
        '       licenses in use
        ' Returns: Int32
        ' Note: Currently used licenses. 
        ' Incremented when a license is requested
        '       and decremented when license is 
        '       released.
        '============================================
        Private Function GetFloatLicUsedCount(ByVal reginfo As DBRegistrationInfo) As Integer
            Dim licUsed As Integer
            Dim km As New SKCLNET.LFile
            Dim semPath As String = GetSemaphorePath()

            If SemPathExists(semPath) Then
                CheckFloatLfPw()
                km.LFPassword = floatLfPw
                km.SemPrefix = mAppShortName
                km.SemPath = semPath & "\"
                km.LFName = semPath & "\" & mLicName
                licUsed = km.SemUsed
            End If
            Return licUsed
        End Function


        '============================================
        ' IsMachineLicensed()
        '
        ' Purpose: Check to see if the current 
        '      machine is licensed.
        ' Returns: Boolean
        '============================================
        Private Function IsMachineLicensed() As Boolean
            Dim success As Boolean = False

            Dim sql As String = "Select * from Computers " & _
                                "Inner Join Settings On Settings.id = Computers.settings_id " & _
                                "where Settings.applicationname = @appName " & _
                                "AND Machine_ID = @machineId"

            Using cn As New SqlClient.SqlConnection(GetConnStringToDB("DRARITECMaster"))
                cn.Open()
                Dim cmd As New SqlClient.SqlCommand(sql, cn)
                AddParameter(cmd, "@appName", mAppShortName)
                ' Must be the same number CreateMachineLicense stores, taken from
                ' GenerateComputerNumber.
                AddParameter(cmd, "@machineId", GenerateComputerNumber())
                Dim dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                If dr.HasRows Then
                    success = True
                End If
            End Using

            Return success

        End Function

        '============================================
        ' CreateMachineLicense()
        '
        ' Purpose: Creates the Machine License
        ' Input: reginfo - Object of type 
        '      DBRegistrationInfo
        ' Returns: Boolean
        ' Note: The function is used to create a 
        '      machine license
        '============================================
        Private Function CreateMachineLicense(ByVal reginfo As DBRegistrationInfo) As Boolean
            Dim success As Boolean = False
            ' For example, LicenseAmount 5 with 5 machines recorded gives 0 and throws. With 4
            ' recorded, a row is added.
            If (reginfo.LicenseAmount - GetMachineLicUsedCount(reginfo)) > 0 Then
                Using cn As New SqlClient.SqlConnection(GetConnStringToDB("DRARITECMaster"))
                    cn.Open()
                    Dim sql As String = "Insert Into Computers (settings_id, machine_id) Values(@settingsId,@machineId)"

                    Dim cmd As New SqlClient.SqlCommand(sql, cn)
                    AddParameter(cmd, "@settingsId", reginfo.ID)
                    AddParameter(cmd, "@machineId", GenerateComputerNumber())
                    cmd.ExecuteNonQuery()
                    success = True

                End Using
            Else
                Throw New Exception("License limit exceeded. Please contact SelvaVo for additional licenses.")
            End If
            Return success

        End Function

        '============================================
        ' GetMachineLicUsedCount()
        '
        ' Purpose: Returns the number of machines 
        '       that have been licensed for the
        '       same app
        ' Returns: Integer
        '============================================
        Private Function GetMachineLicUsedCount(ByVal reginfo As DBRegistrationInfo) As Integer
            Dim licUsed As Integer = 0
            Dim sql As String = "Select Count(*) from Computers Where Settings_Id =@settingsId"
            Using cn As New SqlClient.SqlConnection(GetConnStringToDB("DRARITECMaster"))
                cn.Open()
                Dim cmd As New SqlClient.SqlCommand(sql, cn)
                AddParameter(cmd, "@settingsId", reginfo.ID)
                licUsed = cmd.ExecuteScalar()
            End Using

            Return licUsed

        End Function

        '============================================
        ' AcquireDBLicense()
        '
        ' Purpose: Opens a connection to the 
        '      application database under the
        '      license application name and
        '      returns the connection.
        '============================================
        Private Function AcquireDBLicense(ByVal lic As DBRegistrationInfo) As Object
            If String.IsNullOrEmpty(mSQLPassword) Then
                Throw New Exception("Password is missing")
            Else
                ' This session, named with the short name plus "License", is the license itself.
                ' GetDBLicUsedCount counts these sessions.
                Dim cn As New SqlClient.SqlConnection( _
                "Data Source=" & mSQLServer & _
                ";Initial Catalog=" & mAppDBName & _
                ";User Id=" & mSQLUserID & _
                ";Password=" & mSQLPassword & _
                ";Application Name=" & mAppShortName & "License")
                cn.Open()
                Return cn
            End If

        End Function

        '============================================
        ' IsDBLicenseAvailable()
        '
        ' Purpose: Checks the number of processes 
        '      (active) with the application name 
        '      and returns a true or false.
        ' Returns: Boolean
        '============================================
        Protected Function IsDBLicenseAvailable(ByVal reginfo As DBRegistrationInfo) As Boolean
            Dim success As Boolean = False
            ' For example, amount 10 with 10 sessions open throws, so callers see the exception
            ' rather than False.
            If (reginfo.LicenseAmount - GetDBLicUsedCount(reginfo)) > 0 Then
                success = True
            Else
                Throw New Exception( _
                    "Concurrent user license limit exceeded. Please wait for a connection to be available or contact SelneTia for additional licenses.")
            End If
            Return success
        End Function

        '============================================
        ' GetDBLicUsedCount()
        '
        ' Purpose: Checks the number of processes 
        '      (active) with the application name 
        '      and returns the number.
        ' Returns: Integer
        '============================================
        Private Function GetDBLicUsedCount(ByVal reginfo As DBRegistrationInfo) As Integer
            Dim licCount As Integer = 0
            ' Counts only sessions on the application database whose program name matches the one
            ' AcquireDBLicense sets. Without VIEW SERVER STATE, a login sees only its own sessions
            ' in Sysprocesses.
            Dim sql As String = _
                "select count(*) FROM Master..Sysprocesses WHERE db_name(dbid) = @dbName" & _
                " and program_name=@programName"
            Dim cn As New SqlClient.SqlConnection(GetConnStringToDB(mAppDBName))
            Try
                cn.Open()
                Dim cmd As New SqlClient.SqlCommand(sql, cn)
                AddParameter(cmd, "@dbName", mAppDBName)
                AddParameter(cmd, "@programName", mAppShortName & "License")
                licCount = cmd.ExecuteScalar
            Finally
                If Not cn Is Nothing Then cn.Dispose()
            End Try
            Return licCount
        End Function


        '============================================
        ' CheckFloatLfPw()
        '
        ' Purpose: Checks if the password for 
        '      the floating license has been 
        '      obtained and decrypted.
        '============================================
        Private Sub CheckFloatLfPw()
            ' Decrypted once and kept for the object's life. Every LFile opened for floating
            ' licenses uses it.
            If String.IsNullOrEmpty(floatLfPw) Then
                Dim ct As New Cryptography.QDCrypt
                floatLfPw = ct.DecryptPassword(CByte(2), "FLOAT_LF_PASSWORD_PLACEHOLDER")
            End If
        End Sub
    End Class
End Namespace
