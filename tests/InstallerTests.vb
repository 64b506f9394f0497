''' <summary>
''' Installs and uninstalls through Main and follows the record that ManagedInstallerClass keeps in
''' InstalledServices.txt. A second uninstall, with no record left, must log error 202101.
''' </summary>
Public Class InstallerTests
    <Fact>
    Public Sub InstallThenUninstallRecordsAndDropsTheService()
        Dim servicesFile As String = Path.Combine(Folder, "InstalledServices.txt")
        File.Delete(servicesFile)
        ClearLog()

        SyncService.Main({"-install"})
        Dim service As String() = File.ReadAllLines(servicesFile).Single().Split(ControlChars.Tab)
        Assert.Equal({"eTDSSyncService", "eTDS Service", "Automatic", "LocalSystem"}, {service(0), service(1), service(3), service(4)})

        SyncService.Main({"-uninstall"})
        Assert.Empty(File.ReadAllLines(servicesFile))
        Assert.DoesNotContain("[Error", Log())

        SyncService.Main({"-uninstall"})
        Assert.Contains("[Error: 202101]", Log())
    End Sub
End Class
