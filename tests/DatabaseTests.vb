''' <summary>
''' Checks two ClsFileDetail database helpers against a database made fresh by NewDatabase, which
''' holds live update 2600.
''' </summary>
Public Class DatabaseTests
    <Fact>
    Public Sub UpdateVersionDetailsInDBInsertsOnlyNewerLines()
        NewDatabase()
        Dim versionFile As String = Path.Combine(Folder, "versions.txt")
        File.WriteAllLines(versionFile, {"2599;Old fixes", "2600;Base version", "2601;Form 26Q changes", "2602;Challan's new fields"})

        Assert.True(ClsFileDetail.UpdateVersionDetailsInDB(versionFile))

        ' The existing 2600 row plus 2601 and 2602 makes 3. The test expects 2599 and 2600 to be
        ' skipped because they are not newer.
        Assert.Equal("3", ClsFileDetail.executeScaler("SELECT COUNT(*) FROM etdsLiveUpdate"))
        Assert.Equal("2602", ClsFileDetail.executeScaler("SELECT MAX(LiveUpdateNo) FROM etdsLiveUpdate"))
        Assert.Equal("Challan's new fields", ClsFileDetail.executeScaler("SELECT TOP 1 Description FROM etdsLiveUpdate ORDER BY LiveUpdateNo DESC"))
    End Sub

    <Fact>
    Public Sub ExecuteScalerOnAMissingTableLogsAndReturnsEmpty()
        NewDatabase()
        ClearLog()

        Assert.Equal("", ClsFileDetail.executeScaler("SELECT MAX(LiveUpdateNo) FROM NoSuchTable"))
        Assert.Contains("[Error: 202119]", Log())
    End Sub
End Class
