Public Class LfHelperTests

    Private Function NewLf(ByVal password As String) As String
        Dim file As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".lf")
        Using lf As New SKCLNET.LFile
            lf.LFPassword = password
            lf.LFOpenFlags = CType(8, SKCLNET.SKLFOPENFLAGS)
            lf.LFName = file
        End Using
        Return file
    End Function

    <Fact>
    Public Sub OpensWritesReadsAndLocksAnLf()
        Dim file As String = NewLf("pw")
        Using lfh As New LfHelper(file, "pw"), other As New LfHelper(file, "pw")
            lfh.SetString(LFH_SKGETVARCHAR.SK_VAR_UDEF_CHAR_2, "value")
            Assert.Equal("value", other.GetString(LFH_SKGETVARCHAR.SK_VAR_UDEF_CHAR_2))
            lfh.Lock()
            Assert.Throws(Of Exception)(Sub() other.Lock())
            lfh.Unlock()
            other.Lock()
            other.Unlock()
        End Using
    End Sub

    <Fact>
    Public Sub RefusesAnotherPasswordAndReadsAfterClose()
        Dim file As String = NewLf("pw")
        Dim ex = Assert.Throws(Of Exception)(Function() New LfHelper(file, "other"))
        Assert.Equal("Failed to open LF file: " & file, ex.Message)
        Dim lfh As New LfHelper(file, "pw")
        lfh.Close()
        Assert.Throws(Of InvalidOperationException)(Function() lfh.GetString(10))
        Assert.Throws(Of InvalidOperationException)(Sub() lfh.SetString(10, "x"))
    End Sub

    <Fact>
    Public Sub GetLfStringsReadsTheFieldsInTheirOrder()
        LfFiles.Write(New Dictionary(Of Integer, String) From {{10, "ten"}, {12, "twelve"}}, "guid={0}")
        Assert.Equal({"twelve", "ten"}, LfHelper.GetLfStrings({12, 10}))
    End Sub

    <Fact>
    Public Sub GetLfStringsWrapsEveryFailure()
        LfFiles.Write(New Dictionary(Of Integer, String), "GUID=")
        Dim ex = Assert.Throws(Of Exception)(Function() LfHelper.GetLfStrings({10}))
        Assert.Equal("Failed to read key. See inner exception for details.", ex.Message)
        Assert.Equal("Value missing from INI", ex.InnerException.Message)

        LfFiles.Delete()
        ex = Assert.Throws(Of Exception)(Function() LfHelper.GetLfStrings({10}))
        Assert.Equal("Failed to read key. See inner exception for details.", ex.Message)
        Assert.Equal("Could not locate LF files", ex.InnerException.Message)
    End Sub

    <Fact>
    Public Sub FindFilesSearchesSubfolders()
        LfFiles.Write(New Dictionary(Of Integer, String))
        Dim found = LfHelper.FindFiles("selvavo.ini")
        Assert.Equal(Path.Combine(LfFiles.Folder, "OT", "selvavo.ini"), Assert.Single(found).FullName)
        Assert.Equal(2, LfHelper.FindFiles().Count)
    End Sub

End Class
