' Sets up the base license manager for one application by fixing its short name, license file name
' and SQL login in each constructor. The three-argument constructor takes the SQL password from
' the license file through LfHelper.GetLfStrings instead of from the caller. Both overrides query
' the application database through the base class's GetConnStringToDB. Each call opens and
' disposes its own connection.
Imports System.Data.SqlClient

Namespace Licensing


  ''' <summary>
  ''' License manager instance for Q.D.E.
  ''' </summary>
  Public Class QDELicenseManager
    Inherits LicenseManager

    ''' <summary>
    ''' Initializes the object
    ''' </summary>
    Public Sub New(ByVal appuserid As String, ByVal appdbname As String, ByVal sqlserver As String, ByVal sqlPw As String)
      MyBase.New(appuserid, appdbname, sqlserver, sqlPw)
      Me.mAppShortName = "QDE"
      Me.mLicName = "QDE9.lf"
      Me.mSQLUserID = "QDEMaster"
    End Sub


    ''' <summary>
    ''' Initializes the object
    ''' </summary>
    Public Sub New(ByVal appuserid As String, ByVal appdbname As String, ByVal sqlserver As String)
      ' Any failure to find the INI or license file, decrypt its key or open it comes out of
      ' GetLfStrings as a wrapped exception before the length check below.
      MyBase.New(appuserid, appdbname, sqlserver)
      Me.mAppShortName = "QDE"
      Me.mLicName = "QDE9.lf"
      Me.mSQLUserID = "QDEMaster"

      Dim password = DRARITEC.Security.LfHelper.GetLfStrings( _
        New SKGETVARCHAR() _
        { _
          SKGETVARCHAR.SK_VAR_UDEF_CHAR_1 _
        })

      ' Only one field is requested, so a successful read returns exactly one string.
      If password.Length = 1 Then

        Me.mSQLPassword = password(0)

      Else

        Throw New Exception("Could not read LF file")

      End If

    End Sub


    Protected Overrides Function GetActiveUserCount() As Integer
      Dim numusers As Integer = 0

      ' The inner join counts only providers that have a password row, and archive = 0 excludes
      ' rows whose archive is NULL. IsUserActive, by contrast, accepts NULL and a missing
      ' provider, so a user can be active without being counted here.
      Dim active_num_sql As String = _
        "Select Count(*) from provider_info " & _
        "Inner join passwords on provider_info.id = passwords.pswd_user_id " & _
        "Where archive = 0"

      Using cn As New SqlConnection(Me.GetConnStringToDB(mAppDBName))

        cn.Open()
        Dim dbcomm As New SqlCommand(active_num_sql, cn)
        numusers = CInt(dbcomm.ExecuteScalar())

      End Using

      Return numusers
    End Function

    Protected Overrides Function IsUserActive(ByVal appuserid As String) As Boolean
      Dim isActive As Boolean = False

      Dim sql As String = "SELECT pswd_user_id, archive"
      sql &= " FROM passwords LEFT JOIN provider_info ON passwords.pswd_user_id = provider_info.id where"
      sql &= " pswd_user_id = @appuserid and (archive = 0 or archive Is NULL)"

      Using dbconn As New SqlConnection(Me.GetConnStringToDB(mAppDBName))
        dbconn.Open()

        Dim dbcomm As New SqlCommand(sql, dbconn)
        ' Nothing becomes an empty string so the parameter always carries a value.
        dbcomm.Parameters.AddWithValue("@appuserid", If(appuserid, String.Empty))
        Dim dbreader As SqlDataReader
        dbreader = dbcomm.ExecuteReader

        ' Only the presence of a row matters; the selected archive column is never read.
        If dbreader.HasRows Then
          'If user is in table, records were returned
          isActive = True
        End If

        dbreader.Close()

      End Using

      Return isActive
    End Function

  End Class


End Namespace
