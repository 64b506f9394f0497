Public Class CheckUpdateTests
    Private ReadOnly Downloads As String = Path.Combine(Folder, "ValrelixeData", "ClientUpdate", "Downloads")

    Public Sub New()
        NewDatabase()
        ' Deletes any earlier download so that the Downloads checks see only this run.
        If Directory.Exists(Path.Combine(Folder, "ValrelixeData")) Then Directory.Delete(Path.Combine(Folder, "ValrelixeData"), True)
        ClearLog()
    End Sub

    <Fact>
    Public Sub NewerVersionIsDownloadedExtractedAndStarted()
        Publish("2601")

        SyncService.Main({"-checkupdate"})

        Assert.True(File.Exists(Path.Combine(Downloads, "eTDS2020ServicePack_Version2601", "eTDS_ServicePack.exe")))
        Assert.Contains("[BaseVersion] 2600", Log())
        Assert.Contains("[CurrentVersion] 2601", Log())
        Assert.DoesNotContain("[Error", Log())
    End Sub

    <Fact>
    Public Sub PackageFromServerIgnoringRangesIsDownloadedWhole()
        Publish("2601")
        Dim verDetails As String = Path.Combine(Www, "VerDetails.txt")
        ' Moves the package URL to the server's whole/ path. The byte comparison below checks that
        ' the zip still arrives complete.
        File.WriteAllText(verDetails, File.ReadAllText(verDetails).Replace(ServerUrl, ServerUrl & "whole/"))

        SyncService.Main({"-checkupdate"})

        Assert.Equal(File.ReadAllBytes(Path.Combine(Www, "eTDS2020ServicePack_Version2601.zip")), File.ReadAllBytes(Path.Combine(Downloads, "eTDS2020ServicePack_Version2601.zip")))
        Assert.True(File.Exists(Path.Combine(Downloads, "eTDS2020ServicePack_Version2601", "eTDS_ServicePack.exe")))
    End Sub

    <Fact>
    Public Sub InstalledVersionLogsNoChanges()
        Publish("2600")

        SyncService.Main({"-checkupdate"})

        Assert.Contains("No changes detected", Log())
        Assert.False(Directory.Exists(Downloads))
    End Sub

    <Fact>
    Public Sub UpdateServerWithoutVersionDetailsLogsError()
        Publish("2601")
        File.Delete(Path.Combine(Www, "VerDetails.txt"))

        SyncService.Main({"-checkupdate"})

        Assert.Contains("[Error: 202106]", Log())
        Assert.False(Directory.Exists(Downloads))
    End Sub
End Class
