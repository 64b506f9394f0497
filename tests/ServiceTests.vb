Imports System.Threading

''' <summary>
''' Drives the service through its lifecycle: HostedService calls OnStart and OnStop directly, and
''' tests then shorten the timers OnStart sets so their handlers run within WaitForLog's polling.
''' Tests point the shared SyncService.ApplicationPath at TestPath, so Dispose restores it. Dispose
''' also stops both timers so no handler fires into a later test, and deletes the test and backup
''' folders.
''' </summary>
Public Class ServiceTests
    Implements IDisposable

    ' Reaches the service's protected OnStart and OnStop, as the service host does.
    Private Class HostedService
        Inherits SyncService

        Public Sub StartService()
            OnStart(New String() {})
        End Sub

        Public Sub StopService()
            OnStop()
        End Sub
    End Class

    Private ReadOnly Service As New HostedService()
    Private ReadOnly InstalledPath As String = SyncService.ApplicationPath
    Private ReadOnly TestPath As String = Path.Combine(Folder, "app")
    ' The backup goes to the root of the application path's drive, its first two characters.
    Private ReadOnly Backup As String = Path.Combine(Folder.Substring(0, 2), "eTDS2021Backup")

    Public Sub New()
        ClearLog()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Service.updateTimer.Enabled = False
        Service.localTimer.Enabled = False
        SyncService.ApplicationPath = InstalledPath
        If Directory.Exists(TestPath) Then Directory.Delete(TestPath, True)
        If Directory.Exists(Backup) Then Directory.Delete(Backup, True)
    End Sub

    ''' <summary>
    ''' Polls the log every 100 ms, up to 100 times, so a timer handler has about 10 seconds to
    ''' write its text.
    ''' </summary>
    Private Function WaitForLog(text As String) As Boolean
        For i As Integer = 1 To 100
            If Log().Contains(text) Then Return True
            Thread.Sleep(100)
        Next
        Return False
    End Function

    <Fact>
    Public Sub StartSetsBothTimersAndStartAndStopAreLogged()
        Service.StartService()
        Assert.True(Service.updateTimer.Enabled And Service.localTimer.Enabled)
        ' The update check runs every 1800000 ms, which is 30 minutes, and the local check every
        ' 20000 ms, which is 20 seconds.
        Assert.Equal(1800000, Service.updateTimer.Interval)
        Assert.Equal(20000, Service.localTimer.Interval)
        Assert.Contains("eTDS2021Sync Service is started at", Log())

        Service.StopService()
        Assert.Contains("eTDS2021Sync Service is stopped at", Log())
    End Sub

    <Fact>
    Public Sub MainFilesAreBackedUpAndRestored()
        SyncService.ApplicationPath = TestPath
        Directory.CreateDirectory(TestPath)
        File.WriteAllText(Path.Combine(TestPath, "eTDS2021SyncService.exe"), "exe")
        File.WriteAllText(Path.Combine(TestPath, "Newtonsoft.Json.dll"), "json")

        SyncService.CopyNOverWriteMainFiles()
        Assert.Equal("exe", File.ReadAllText(Path.Combine(Backup, "eTDS2021SyncService.exe")))
        Assert.Equal("json", File.ReadAllText(Path.Combine(Backup, "Newtonsoft.Json.dll")))

        File.Delete(Path.Combine(TestPath, "eTDS2021SyncService.exe"))
        ' The first call copied both files into the backup. With the exe now missing from the
        ' application path, the second call copies it back.
        SyncService.CopyNOverWriteMainFiles()
        Assert.Equal("exe", File.ReadAllText(Path.Combine(TestPath, "eTDS2021SyncService.exe")))
    End Sub

    <Fact>
    Public Sub LocalCheckUninstallsTheServiceWhenETDSIsGone()
        File.Delete(Path.Combine(Folder, "InstalledServices.txt"))
        SyncService.Main({"-install"})
        SyncService.ApplicationPath = TestPath
        Directory.CreateDirectory(TestPath)

        Service.StartService()
        Service.updateTimer.Enabled = False
        Service.localTimer.AutoReset = False
        ' This makes the local check a one-shot 50 ms timer. Setting Interval on a running
        ' System.Timers.Timer restarts its countdown, so the check fires almost at once and finds
        ' no application in the empty TestPath.
        Service.localTimer.Interval = 50

        Assert.True(WaitForLog("[Uninstallation Process started]"))
        Assert.Contains("[Uninstalling as no application found on system from Path : " & SyncService.ApplicationPath & "]", Log())
        Assert.Empty(File.ReadAllLines(Path.Combine(Folder, "InstalledServices.txt")))
    End Sub

    <Fact>
    Public Sub RecallClearsTheLogAndChecksForUpdates()
        NewDatabase()
        Publish("2600")

        Service.StartService()
        Service.localTimer.Enabled = False
        Service.updateTimer.AutoReset = False
        Service.updateTimer.Interval = 50

        Assert.True(WaitForLog("No changes detected"))
        ' StartsWith shows that the started message written by OnStart is gone, so the update
        ' handler cleared the log before checking. Version 2600 matches the database's base
        ' version, hence no changes are detected.
        Assert.StartsWith("Service is recall at", Log())
    End Sub
End Class
