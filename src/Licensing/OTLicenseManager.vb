' Specializes the abstract license manager for the OT application. The constructors set the short
' name, license file name and SQL login that the base class uses to build connection strings and
' to find its Settings row. The two overrides answer the base class's user-license checks by
' querying the users table of the application database. Both overrides go through
' GetConnStringToDB, so a SQL password must be set before any licensing call: either passed in, or
' read from the LF file by the three-argument constructor.
Imports DRARITEC.Licensing

Namespace Licensing
    Public Class OTLicenseManager
        Inherits LicenseManager

        Public Sub New(ByVal appuserid As String, ByVal appdbname As String, _
            ByVal sqlserver As String, ByVal sqlPw As String)
            MyBase.New(appuserid, appdbname, sqlserver, sqlPw)
            'Must set the appshortname such that it is unique to your 
            'application
            mAppShortName = "OT"
            mLicName = "OT9.lf"
            mSQLUserID = "OTMaster"
        End Sub
        Public Sub New(ByVal appuserid As String, ByVal appdbname As String, _
                ByVal sqlserver As String)
            MyBase.New(appuserid, appdbname, sqlserver)
            'Must set the appshortname such that it is unique to your 
            'application
            mAppShortName = "OT"
            mLicName = "OT9.lf"
            mSQLUserID = "OTMaster"
            ' Asks the LF file for one string; any result of another length aborts construction,
            ' so no instance exists without a password.
            Dim retData() As SKGETVARCHAR = {SKGETVARCHAR.SK_VAR_UDEF_CHAR_2}
            Dim data As String() = DRARITEC.Security.LfHelper.GetLfStrings(retData)
            If data.Length = 1 Then
                mSQLPassword = data(0)
            Else
                Throw New Exception("Could not read LF file")
            End If

        End Sub

        ''' <summary>
        ''' AcquireLicense and Register fail when this count exceeds the license amount; for
        ''' example, 6 active users against 5 licenses blocks both.
        ''' </summary>
        Protected Overrides Function GetActiveUserCount() As Integer
            Dim activeusrcnt As Integer = 0
            Dim sql As String = "Select Count(*) from users Where UserActiveind = 1"
            Using cn As New SqlClient.SqlConnection(GetConnStringToDB(mAppDBName))
                cn.Open()
                Dim cmd As New SqlClient.SqlCommand(sql, cn)
                activeusrcnt = cmd.ExecuteScalar()

            End Using
            Return activeusrcnt
        End Function

        Protected Overrides Function IsUserActive(ByVal appuserid As String) As Boolean
            Dim success As Boolean = False
            Dim sql As String = "select * from users where UserId=@UserId And UserActiveInd=1"
            Using cn As New SqlClient.SqlConnection(GetConnStringToDB(mAppDBName))
                cn.Open()
                Dim cmd As New SqlClient.SqlCommand(sql, cn)
                AddParameter(cmd, "@UserId", appuserid)
                Dim dr As SqlClient.SqlDataReader = cmd.ExecuteReader
                ' The user counts as active if any matching row exists; no row is read.
                If dr.HasRows Then
                    success = True
                End If
                dr.Close()
            End Using

            Return success
        End Function
    End Class
     
End Namespace
