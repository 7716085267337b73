Imports System.ComponentModel
Imports System.IO
Imports SKCLNET
Imports DRARITEC.Cryptography

Namespace Security

	''' <summary>
	''' Wraps one open license file. Reads, writes and locking call CheckClosed first and throw once
	''' the file is closed.
	''' </summary>
	Public Class LfHelper
		Implements IDisposable

		Private Const PP_SUCCESS As Integer = 1

#Region "_lfile"

		Private _lfile As LFile = Nothing
#End Region

#Region "LfPath"

		Public ReadOnly Property LfPath() As String
			Get
				Return _lfPath
			End Get
		End Property
		Private _lfPath As String = ""
#End Region

#Region "_lfpassword"

		Private _lfPassword As String = ""
#End Region

#Region "Public"

#Region "LfPath"

#Region "CTOR"

		''' <summary>
		''' If ReOpen leaves the file unopened this throws, so a constructed instance always starts
		''' with the file open.
		''' </summary>
		Public Sub New(ByVal lfPath As String, ByVal lfpw As String)

			_lfile = New LFile()

			_lfPath = lfPath
			_lfPassword = lfpw

			With _lfile
				.LFName = lfPath
				.LFOpenFlags = SKLFOPENFLAGS.SKLFO_NO_OPEN_CREATE
				.LFPassword = lfpw
				.LFType = SKLFTYPES.SKLFT_INTERNAL
				.ReOpen()

				If .IsLFOpen = False Then
					Throw New Exception("Failed to open LF file: " + lfPath)
				End If
			End With

		End Sub

#End Region

#Region "GetString"
		Friend Function GetString(ByVal val As SKGETVARCHAR) As String
			CheckClosed()
			Return _lfile.GetVarChar(val)
		End Function

		''' <summary>
		''' Any integer is cast to SKGETVARCHAR without a range check.
		''' </summary>
		Public Function GetString(ByVal val As Integer) As String
			CheckClosed()
			Return _lfile.GetVarChar(CType(val, SKGETVARCHAR))
		End Function

#End Region

#Region "SetString"
		Friend Sub SetString(ByVal var_no As SKGETVARCHAR, ByVal value As String)
			CheckClosed()

			' The library reports success as 1. Any other result becomes an exception, so a failed
			' write is never silent.
			Dim result As Integer = _lfile.SetVarChar(var_no, value)

			If result <> PP_SUCCESS Then
				Throw New Exception("Failed to write LF file")
			End If
		End Sub

		Public Sub SetString(ByVal var_no As Integer, ByVal value As String)
			SetString(CType(var_no, SKGETVARCHAR), value)
		End Sub

#End Region


#Region "Date"

		Friend Function GetDateComponent(ByVal field As SKGETVARDATE, ByVal component As GetDateComponents) As Integer
			CheckClosed()

			' GetVarDate fills three values in one call. Only the requested slot goes into value;
			' the other two land in dummies that are never read.
			Dim dummy1, dummy2 As Integer
			Dim value As Integer = -1

			Dim ret As Boolean = False

			Select Case component
				Case GetDateComponents.Month_Hours
					ret = (_lfile.GetVarDate(field, value, dummy1, dummy2) = PP_SUCCESS)
				Case GetDateComponents.Day_Minutes
					ret = (_lfile.GetVarDate(field, dummy2, value, dummy1) = PP_SUCCESS)
				Case GetDateComponents.Year_Seconds
					ret = (_lfile.GetVarDate(field, dummy2, dummy1, value) = PP_SUCCESS)
			End Select

			' On failure this throws, so the initial -1 is never returned.
			If ret = False Then
				Throw New Exception("Failed to read data from LF file")
			End If

			Return value
		End Function

		Friend Function GetDate(ByVal field As SKGETVARDATE) As Date
			CheckClosed()

			Dim day_date, month_hour As Integer

			' Each part costs a separate read, three per date. The Date constructor throws if the
			' stored parts are not a valid date, e.g. month 0 or 31 February.
			Dim year_sec As Integer = GetDateComponent(field, GetDateComponents.Year_Seconds)
			month_hour = GetDateComponent(field, GetDateComponents.Month_Hours)
			day_date = GetDateComponent(field, GetDateComponents.Day_Minutes)

			Dim retDate As New Date(year_sec, month_hour, day_date)

			Return retDate
		End Function

		Friend Function GetTime(ByVal field As SKGETVARDATE) As TimeSpan
			CheckClosed()

			Dim hours = GetDateComponent(field, GetDateComponents.Month_Hours)
			Dim minutes = GetDateComponent(field, GetDateComponents.Day_Minutes)
			Dim seconds = GetDateComponent(field, GetDateComponents.Year_Seconds)

			' TimeSpan normalizes overflowing parts. For example, 0 h, 90 min, 0 s gives 01:30:00.
			Dim retTime As New TimeSpan(hours, minutes, seconds)

			Return retTime

		End Function

#End Region

#End Region


#End Region

#Region "Methods"

		''' <summary>
		''' Gets a the string values from the LF for the specified SKGETSTRING fields.
		''' </summary>
		''' <param name="fields">List of string fields to be retrieved. Arbitrary values may be used instead of SKGETVARCHAR.</param>
		Public Shared Function GetLfStrings(ByVal fields As Integer()) As String()
			' Arbitrary integers pass through the cast unchecked, as the summary allows.
			Return GetLfStrings(CType(fields, SKGETVARCHAR()))
		End Function

		''' <summary>
		''' Gets a the string values from the LF for the specified SKGETSTRING fields.
		''' </summary>
		Friend Shared Function GetLfStrings(ByVal fields() As SKGETVARCHAR) As String()

      Dim Results As New List(Of String)
      ' Both files are found by name under the FindFiles locations, compared case-insensitively.
      Dim ininame As String = "selvavolfp.ini"
      Dim lfname As String = "selvavo.ini"
      Dim lfPath As String = ""
      Dim GUID As String = ""
      Dim EncryptedGUID As String = ""
      Dim iniRow As String = ""
      Dim equalSignLocation As Integer = -1


      Try
        '--locate the INI file
        '-iterate thru the files listed with the findfiles named ini
        Dim aryfiles = FindFiles(ininame)
        If aryfiles.Count = 0 Then
          Throw New Exception("Could not locate LF files")
        End If

        ' Exit For inside the While ends the file loop itself. The first GUID line in the first
        ' matching file wins, and later files are not read.
        For Each f In aryfiles
          '   - if a file is the INI file
          If String.Equals(f.Name, ininame, StringComparison.OrdinalIgnoreCase) Then
            '     - read in the content
            '        - get the encrypted value
            Using sr As New StreamReader(f.FullName)

              While sr.EndOfStream = False
                iniRow = sr.ReadLine

                ' The key must be exactly "GUID" in any case. Spaces are not trimmed, so "GUID ="
                ' does not match.
                equalSignLocation = iniRow.IndexOf("="c)
                'check if the line has a separator "="
                If equalSignLocation > -1 AndAlso String.Equals(iniRow.Substring(0, equalSignLocation), "GUID", StringComparison.OrdinalIgnoreCase) Then
                  ' Rejects a key with nothing after the sign, e.g. "GUID=".
                  If equalSignLocation = iniRow.Length OrElse equalSignLocation + 1 = iniRow.Length Then
                    Throw New Exception("Value missing from INI")
                  End If

                  ' Everything after the first "=" is kept, including later "=" signs and spaces.
                  ' For example, "GUID=ab=c" yields "ab=c".
                  EncryptedGUID = iniRow.Substring(equalSignLocation + 1)
                  Exit For
                End If
              End While
            End Using
          End If
        Next
        ' Also reached when no file has the INI name or no line has the GUID key.
        If String.IsNullOrEmpty(EncryptedGUID) Then
          Throw New Exception("Could not get value from INI")
        End If

        ' - decrypt GUID
        Dim crypt As New QDCrypt
        ' The decrypted value is the password used to open the license file below.
        GUID = crypt.DecryptPassword(2, EncryptedGUID)
        If String.IsNullOrEmpty(GUID) Then
          Throw New Exception("Could not get value from INI")
        End If

        ' - locate the LF file
        aryfiles = FindFiles(lfname)
        If aryfiles.Count = 0 Then
          Throw New Exception("Could not locate LF files")
        End If

        ' iterate thru the files listed with the findfiles named lfname ***note that each application folder has differently named lf files, but duplicate files found in the selvavo folder have the same name
        ' - if a file is the LF file, open the lf file
        For Each f In aryfiles

          ' There is no Exit For, so with several matches the last one wins. FindFiles lists the
          ' common data folder before the VirtualStore folder. With no match, lfPath stays empty
          ' when passed to LfHelper.
          If String.Equals(f.Name, lfname, StringComparison.OrdinalIgnoreCase) Then
            lfPath = f.FullName
          End If
        Next

        ' - connect to the LF file
        Using lfh As New LfHelper(lfPath, GUID)
          '- read the field(s)
          For Each fld In fields
            ' Results are in field order, one per field, so callers can index them and check
            ' Length.
            Results.Add(lfh.GetString(fld))
          Next
        End Using

      Catch ex As Exception
        ' Every failure above is wrapped, so callers see this message with the cause in
        ' InnerException.
        Throw New Exception("Failed to read key. See inner exception for details.", ex)
      End Try

      Return Results.ToArray


		End Function

		''' <summary>
		''' Sets the LF string values in a single connection.
		''' </summary>
		''' <param name="d"></param>
		Friend Shared Sub SetLfStrings(ByVal d As Dictionary(Of LFH_SKGETVARCHAR, String))

      ' The lookup matches GetLfStrings, but failures here are not wrapped and propagate as
      ' thrown.
      Dim ininame As String = "selvavolfp.ini"
      Dim lfname As String = "selvavo.ini"
      Dim lfPath As String = ""
      Dim GUID As String = ""
      Dim EncryptedGUID As String = ""
      Dim iniRow As String = ""
      Dim equalSignLocation As Integer = -1

      '--locate the INI file
      '-iterate thru the files listed with the findfiles named ini
      Dim aryfiles = FindFiles(ininame)
      If aryfiles.Count = 0 Then
        Throw New Exception("Could not locate LF files")
      End If

      For Each f In aryfiles
        '   - if a file is the INI file
        If String.Equals(f.Name, ininame, StringComparison.OrdinalIgnoreCase) Then
          '     - read in the content
          '        - get the encrypted value
          Using sr As New StreamReader(f.FullName)

            While sr.EndOfStream = False
              iniRow = sr.ReadLine

              equalSignLocation = iniRow.IndexOf("="c)
              'check if the line has a separator "="
              If equalSignLocation > -1 AndAlso String.Equals(iniRow.Substring(0, equalSignLocation), "GUID", StringComparison.OrdinalIgnoreCase) Then
                If equalSignLocation = iniRow.Length OrElse equalSignLocation + 1 = iniRow.Length Then
                  Throw New Exception("Value missing from INI")
                End If

                EncryptedGUID = iniRow.Substring(equalSignLocation + 1)
                Exit For
              End If
            End While
          End Using
        End If
      Next
      If String.IsNullOrEmpty(EncryptedGUID) Then
        Throw New Exception("Could not get value from INI")
      End If

      ' - decrypt GUID
      Dim crypt As New QDCrypt
      GUID = crypt.DecryptPassword(2, EncryptedGUID)
      If String.IsNullOrEmpty(GUID) Then
        Throw New Exception("Could not get value from INI")
      End If

      ' - locate the LF file
      aryfiles = FindFiles(lfname)
      If aryfiles.Count = 0 Then
        Throw New Exception("Could not locate LF files")
      End If

      ' iterate thru the files listed with the findfiles named lfname ***note that each application folder has differently named lf files, but duplicate files found in the selvavo folder have the same name
      ' - if a file is the LF file, open the lf file
      For Each f In aryfiles

        ' Unlike GetLfStrings, every matching license file is written with the same password.
        ' Copies in both locations receive the same values.
        If String.Equals(f.Name, lfname, StringComparison.OrdinalIgnoreCase) Then
          'connect to the LF file
          Using lfh As New LfHelper(f.FullName, GUID)
            ' set the string 
            For Each kvp In d
              ' Keys go through the Integer overload, which casts them to SKGETVARCHAR by number.
              lfh.SetString(CInt(kvp.Key), kvp.Value)
            Next
          End Using
        End If
      Next

		End Sub

#Region "FindFiles"


		''' <summary>
		''' Finds a particular file in known LF file locations.
		''' </summary>
		''' <param name="fileName">Name to find. Default is "*"</param>
		''' <remarks>
		''' <example>
		''' <code>Dim filePaths = FindFiles("test.lf")</code>
		''' <code>Dim allPaths = FindFiles()</code>
		''' </example>
		''' </remarks>
		Public Shared Function FindFiles(Optional ByVal fileName As String = "*") As List(Of FileInfo)

			Dim files As New List(Of FileInfo)
      ' interate thru the folders in the selvavo folder
      Dim locations As New List(Of String)
      Dim primaryPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) & "\Selvavo"
      ' Under Windows file virtualization, writes to ProgramData from a non-elevated process can
      ' be redirected to this folder, so it is searched as well.
      Dim secondaryPath As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData) & "\VirtualStore\ProgramData\Selvavo"

      locations.Add(primaryPath)

      ' Avoids searching the same folder twice and returning duplicate entries.
      If Not String.Equals(primaryPath, secondaryPath, StringComparison.OrdinalIgnoreCase) Then
        locations.Add(secondaryPath)
      End If


      For Each folder In locations
        Dim dir As New DirectoryInfo(folder)

        If dir.Exists Then
          ' Subfolders are searched too, so same-named files from several application folders are
          ' all returned. A missing location is skipped without error.
          Dim infos = dir.GetFiles(fileName, SearchOption.AllDirectories)
          If infos.Length > 0 Then
            For Each f In infos
              If f.Exists Then
                files.Add(f)
              End If
            Next
          End If
        End If
      Next

			Return files

		End Function

#End Region

#Region "Locking"

		Public Sub Lock()
			CheckClosed()
			If _lfile.LFLock() <> PP_SUCCESS Then
        Throw New Exception("Failed to lock LF file: " + _lfPath)
      End If
		End Sub

		Public Sub Unlock()
			CheckClosed()
			If _lfile.LFUnlock() <> PP_SUCCESS Then
        Throw New Exception("Failed to unlock LF file: " + _lfPath)
      End If
    End Sub

#End Region

#Region "Close"

		''' <summary>
		''' Close does not mark the instance disposed. Later reads and writes throw
		''' InvalidOperationException, and Dispose still calls LFClose again.
		''' </summary>
		Public Sub Close()
			_lfile.LFClose()
    End Sub

#End Region


#End Region

#Region "Private"

#Region "CheckClosed"

    Private Sub CheckClosed()
      If _lfile.IsLFOpen = False Then
        Throw New InvalidOperationException("LF file is closed.")
      End If
    End Sub

#End Region


#End Region

#Region "Overrides"

		Public Overrides Function ToString() As String
			Return _lfPath
		End Function

#End Region


#Region " IDisposable Support "
		Private disposedValue As Boolean = False        ' To detect redundant calls

		' IDisposable
		Protected Overridable Sub Dispose(ByVal disposing As Boolean)
			' Only the first call closes and disposes the file; later calls do nothing.
			If Not Me.disposedValue Then
				If disposing Then
					_lfile.LFClose()
					_lfile.Dispose()
				End If
			End If
			Me.disposedValue = True
		End Sub

		' This code added by Visual Basic to correctly implement the disposable pattern.
		Public Sub Dispose() Implements IDisposable.Dispose
			' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
			Dispose(True)
			GC.SuppressFinalize(Me)
		End Sub
#End Region

	End Class

End Namespace
