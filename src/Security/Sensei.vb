Namespace Security
	Public Class Sensei

		Public Shared Function SenseiG(ByVal svr As String, ByVal appName As String) As String
      Dim cryptKey As String = ""
      Dim svrPw As String = ""
      Dim lfPw As String = ""
			Dim scb As SqlClient.SqlConnectionStringBuilder
			Dim connstr As String
			Dim conparams As String()


      '-------------------------------------------
      ' Get values from LF
      '-------------------------------------------

      conparams = LfHelper.GetLfStrings( _
        New SKGETVARCHAR() _
        { _
          SKGETVARCHAR.SK_VAR_UDEF_CHAR_3, _
          SKGETVARCHAR.SK_VAR_UDEF_CHAR_8 _
        })

      ' Both fields are required. The first is the encryption key for the stored value, the second
      ' the password of SQL login sensei.
      If conparams.Length <> 2 Then
        Throw New Exception("Failed to read LF file")
      End If

      cryptKey = conparams(0)
      lfPw = conparams(1)

      If String.IsNullOrEmpty(cryptKey) Or String.IsNullOrEmpty(lfPw) Then
        Throw New Exception("LF fields not set")
      End If

      '-------------------------------------------
      '-------------------------------------------
      ' Get value from datastore
      '-------------------------------------------

      scb = New SqlClient.SqlConnectionStringBuilder()
      scb.DataSource = svr
      scb.InitialCatalog = "DRARITECMaster"
      scb.UserID = "sensei"
      ' Connects as login sensei to DRARITECMaster with the password from the license file.
      scb.Password = lfPw

      connstr = scb.ConnectionString

      Using cn As New SqlClient.SqlConnection(connstr)
        cn.Open()
        Using cmd As New SqlClient.SqlCommand()
          cmd.Connection = cn

          cmd.CommandText = _
           "select sensei from vwe_sensei where ApplicationName = @an "
          cmd.Parameters.AddWithValue("@an", appName)

          'letting the value be nothing causes the cryptography class to error.
          svrPw = Convert.ToString(cmd.ExecuteScalar)

        End Using
      End Using

      ' No row comes back as Nothing and a NULL column as DBNull; both convert to empty, so
      ' either is caught here.
      If String.IsNullOrEmpty(svrPw) Then
        Throw New Exception("value not set in datastore")
      End If


      '-------------------------------------------
      ' Decrypt pw from datastore
      '-------------------------------------------
      svrPw = Cryptography.CryptHandler.Decrypt(svrPw, cryptKey)

      Dim d As New Dictionary(Of LFH_SKGETVARCHAR, String)

      'Little hackish here, making the assumption that 
      'this would only be called for one of the two applications 
      'that store a sql server password in the LF.
      Select Case appName.ToLower
        ' Only these two names, in any case, are written back to the license file. Any other
        ' application gets the password returned without it being stored.
        Case "ot"
          d.Add(LFH_SKGETVARCHAR.SK_VAR_UDEF_CHAR_5, svrPw)
        Case "qds"
          d.Add(LFH_SKGETVARCHAR.SK_VAR_UDEF_CHAR_4, svrPw)
      End Select

      If d.Count > 0 Then
        LfHelper.SetLfStrings(d)
      End If

      '-------------------------------------------

      Return svrPw
		End Function

		Public Shared Sub SenseiS(ByVal svr As String, ByVal appName As String, ByVal value As String)
      Dim cryptKey As String = ""
      Dim lfPw As String = ""
			Dim scb As SqlClient.SqlConnectionStringBuilder
      Dim connstr As String
      Dim conparams As String()

      '-------------------------------------------
      ' Get values from LF
      '-------------------------------------------

      conparams = LfHelper.GetLfStrings( _
        New SKGETVARCHAR() _
        { _
          SKGETVARCHAR.SK_VAR_UDEF_CHAR_3, _
          SKGETVARCHAR.SK_VAR_UDEF_CHAR_8 _
        })

      If conparams.Length <> 2 Then
        Throw New Exception("Failed to read LF file")
      End If

      ' The same two fields as SenseiG, so a value encrypted here with this key can be decrypted
      ' there.
      cryptKey = conparams(0)
      lfPw = conparams(1)

      If String.IsNullOrEmpty(cryptKey) Or String.IsNullOrEmpty(lfPw) Then
        Throw New Exception("LF fields not set")
      End If

      '-------------------------------------------
      ' Encrypt value
      '-------------------------------------------
      value = Cryptography.CryptHandler.Encrypt(value, cryptKey)

      '-------------------------------------------
      ' Write to datastore
      '-------------------------------------------

      scb = New SqlClient.SqlConnectionStringBuilder()
      scb.DataSource = svr
      scb.InitialCatalog = "DRARITECMaster"
      scb.UserID = "sensei"
      scb.Password = lfPw

      connstr = scb.ConnectionString

      Using cn As New SqlClient.SqlConnection(connstr)
        cn.Open()
        Using cmd As New SqlClient.SqlCommand()
          cmd.Connection = cn

          cmd.CommandText = _
          " UPDATE vwe_sensei " & _
          "SET sensei = @val " & _
          "WHERE ApplicationName = @appName "
          cmd.Parameters.AddWithValue("@appName", appName)
          cmd.Parameters.AddWithValue("@val", value)
          ' Exactly one row must change. With no row for appName, nothing is written and this
          ' throws. If more than one row matched, the update has already been applied when this
          ' throws.
          If cmd.ExecuteNonQuery <> 1 Then
            Throw New Exception("failed to write to datastore")
          End If
        End Using
      End Using
      '-------------------------------------------

    End Sub

    ''' <summary>
    ''' Creates a random string without the curly brackets.
    ''' </summary>
    ''' <remarks>This should be uses for creating any GUID value for SQL Server permissions.</remarks>
    Public Shared Function NewGuid() As String
      ' The result is 36 characters: 32 hex digits and four hyphens.
      Return Guid.NewGuid.ToString.Replace("{", "").Replace("}", "")
    End Function

    ''' <summary>
    ''' Installs the app role, user and assignment
    ''' </summary>
    Public Shared Sub Install(ByVal svr As String, ByVal user As String, ByVal pw As String)
      ' Connects to master with the caller's credentials; the connection is closed after Install.
      Dim scb As New SqlClient.SqlConnectionStringBuilder()
      scb.DataSource = svr
      scb.InitialCatalog = "master"
      scb.UserID = user
      scb.Password = pw
      Using cn As New SqlClient.SqlConnection(scb.ConnectionString)
        cn.Open()
        Install(cn)
      End Using
    End Sub


		''' <summary>
		''' The scripts run in fixed order on the caller's open connection with no transaction. A
		''' failing step throws and leaves the earlier steps applied.
		''' </summary>
		Public Shared Sub Install(ByRef sqlcon As SqlClient.SqlConnection)
			Dim lfPw As String = ""
			Dim keys = LfHelper.GetLfStrings(New LFH_SKGETVARCHAR() {LFH_SKGETVARCHAR.SK_VAR_UDEF_CHAR_8})

      ' As in SenseiG, an empty value is rejected.
      If keys.Length = 1 AndAlso Not String.IsNullOrEmpty(keys(0)) Then

        lfPw = keys(0)

      Else

        Throw New Exception("LF field is empty or unable to read LF file")

      End If


      Using sqlcmd As New SqlClient.SqlCommand

				sqlcmd.Connection = sqlcon
				sqlcmd.CommandText = My.Resources._1_add_column
        sqlcmd.ExecuteNonQuery()

        ' The password replaces {0} in the script through String.Format, so any other literal
        ' braces in the script must be doubled.
        sqlcmd.CommandText = String.Format(My.Resources._2_create_login, lfPw)
        sqlcmd.ExecuteNonQuery()

        sqlcmd.CommandText = My.Resources._3_create_user
        sqlcmd.ExecuteNonQuery()

        sqlcmd.CommandText = My.Resources._4_create_view
        sqlcmd.ExecuteNonQuery()

        sqlcmd.CommandText = My.Resources._5_grant_perm
        sqlcmd.ExecuteNonQuery()

      End Using

    End Sub

    ''' <summary>
    ''' Opens a connection and returns the error number
    ''' </summary>
    Public Shared Function TestConnection(ByVal svr As String, ByVal user As String, ByVal pw As String) As Integer

      Dim sql_err_num As Integer = 0
      ' Empty strings are rejected too, still as ArgumentNullException.
      If String.IsNullOrEmpty(svr) Then
        Throw New ArgumentNullException("svr", "TestConnection: value cannot be null: svr")
      End If
      If String.IsNullOrEmpty(user) Then
        Throw New ArgumentNullException("user", "TestConnection: value cannot be null: user")
      End If
      If String.IsNullOrEmpty(pw) Then
        Throw New ArgumentNullException("pw", "TestConnection: value cannot be null: pw")
      End If

      Dim scb As New SqlClient.SqlConnectionStringBuilder()
      scb.DataSource = svr
      scb.InitialCatalog = "master"
      scb.UserID = user
      scb.Password = pw
      Try
        Using cn As New SqlClient.SqlConnection(scb.ConnectionString)
          cn.Open()
        End Using
      Catch sqlx As SqlClient.SqlException
        ' Error number 0 is rethrown, so a return of 0 always means the connection opened.
        If sqlx.Number = 0 Then
          Throw
        End If
        sql_err_num = sqlx.Number
      Catch ex As Exception
        'Error logging this is done by the caller
        Throw
      End Try
      Return sql_err_num
    End Function
  End Class
End Namespace
