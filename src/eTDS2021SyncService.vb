Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Timers
Imports Newtonsoft.Json
Imports System.IO.Compression
Imports System.Configuration.Install
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Public Class eTDS2021SyncService
    Inherits System.ServiceProcess.ServiceBase
    Public updateTimer As New Timers.Timer
    Public localTimer As New Timers.Timer

    Public Shared WebServiceLocation As String = "https://liveupdate.example/etdssync/eTDSApplication/GetVersonDetails"
    Public Shared DownloadFileLocation As String = String.Empty
    Public Shared ApplicationPath As String = Path.GetDirectoryName(New Uri(Reflection.Assembly.GetExecutingAssembly().CodeBase).LocalPath)
    Public Shared CurrentVersion As String = ""
    Public Shared BaseVersion As String = "2600"

    Public Shared eTDSVersionClient As String = String.Empty

    ''' <summary>
    ''' Entry point. With no arguments in a non-interactive session, or no arguments in a console,
    ''' it hands control to the service runtime. A first argument of -install, -uninstall or
    ''' -checkupdate instead runs that one action and returns. Any other first argument does
    ''' nothing.
    ''' </summary>
    Public Shared Sub Main(args() As String)
        Try
            If Environment.UserInteractive OrElse args.Length > 0 Then
                If args.Length > 0 Then
                    Select Case args(0)
                        Case "-install"

                            ' The empty /LogFile= switch stops the installer from writing a log
                            ' file, and /LogToConsole=true sends its progress to the console. The
                            ' path passed in is this assembly's own location, so the service
                            ' registers itself.
                            ManagedInstallerClass.InstallHelper({"/LogFile=", "/LogToConsole=true", Reflection.Assembly.GetExecutingAssembly().Location})
                        Case "-uninstall"
                            ManagedInstallerClass.InstallHelper(New String() {"/u", "/LogFile=", "/LogToConsole=true", Reflection.Assembly.GetExecutingAssembly().Location})
                        Case "-checkupdate"
                            Try
                                ' CheckLatest is an Async Sub, so this call returns at its first
                                ' Await. Errors after that point are handled inside CheckLatest
                                ' and never reach this Catch.
                                CheckLatest()
                            Catch ex As Exception
                                WriteToFile("[Error: 202100] " & ex.Message)
                            End Try
                    End Select
                Else
                    Dim ServicesToRun() As System.ServiceProcess.ServiceBase

                    ServicesToRun =
                New System.ServiceProcess.ServiceBase() {New eTDS2021SyncService()}
                    ' Run blocks until the service stops. It fails when started from a console
                    ' without arguments, and that error is logged as 202101.
                    System.ServiceProcess.ServiceBase.Run(ServicesToRun)
                End If
            Else
                Dim ServicesToRun() As System.ServiceProcess.ServiceBase

                ServicesToRun =
                    New System.ServiceProcess.ServiceBase() {New eTDS2021SyncService()}
                System.ServiceProcess.ServiceBase.Run(ServicesToRun)
            End If
        Catch ex As Exception
            WriteToFile("[Error: 202101] " & ex.Message)
        End Try
    End Sub

    Public Shared Sub UnblockFile(filePath As String)
        ' Doubling each single quote keeps the path intact inside PowerShell's single-quoted
        ' string, so O'Neil.exe becomes 'O''Neil.exe'. A Nothing path becomes an empty string.
        Dim psi As New ProcessStartInfo("powershell", $"-Command Unblock-File -Path '{If(filePath, "").Replace("'", "''")}'")
        psi.CreateNoWindow = True
        psi.UseShellExecute = False
        ' Waiting for PowerShell to exit means the file is unblocked before the caller goes on to
        ' start it.
        Using startedProcess As Process = Process.Start(psi)
        startedProcess.WaitForExit()
        End Using
    End Sub

    Public Shared Function CheckFileLastModifiedAtAsync() As String
        Dim directoryPath As String = "D:\WorkArea\LiveUpdate_Etds_TDS\ETDS\2025\2603_eTDS2024\2603\bin\Debug"
        Dim dirInfo As DirectoryInfo = New DirectoryInfo(directoryPath)
        Dim directoryName = dirInfo.Name
        Dim values As List(Of Object) = New List(Of Object)()
        Dim filesByFolder As New Dictionary(Of String, Object)()
        Dim output As String

        For Each filePath As String In Directory.GetFiles(directoryPath, ".", SearchOption.AllDirectories)
            Dim fInfo As FileInfo = New FileInfo(filePath)
            ' The stored name keeps only the part from "\bin\" onward. A file C:\x\bin\Debug\a.dll
            ' becomes \bin\Debug\a.dll. A directory without "\bin\" makes IndexOf return -1, and
            ' Substring then throws.
            values.Add(New With {.filename = fInfo.DirectoryName.Substring(fInfo.DirectoryName.IndexOf("\bin\")) & "\" & fInfo.Name, .modifieddate = fInfo.LastWriteTimeUtc.ToString("yyyy-MM-ddTHH:mm:ssZ")})
        Next

        ' The JSON has a single key, the last folder name of the scanned directory, mapped to the
        ' list of name and UTC timestamp pairs.
        filesByFolder.Add(directoryName, values)
        output = JsonConvert.SerializeObject(filesByFolder, Formatting.Indented)
        Return output
    End Function


    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Add code here to start your service. 
        Try
            ' The two handlers split the work. updateTimer drives the remote version check, and
            ' localTimer drives the file self-repair and the uninstall check. System.Timers.Timer
            ' repeats by default and raises Elapsed on thread-pool threads, so a slow handler can
            ' overlap its next tick.
            AddHandler updateTimer.Elapsed, AddressOf OnElapsedTime
            AddHandler localTimer.Elapsed, AddressOf OnElapsedTimeLocal
            'Setting the times for both the timers. The first timer recalls
            'itself every 30 minutes. The second one is set to 20 seconds.
            updateTimer.Interval = 1800000
            updateTimer.Enabled = True
            localTimer.Interval = 20000
            localTimer.Enabled = True

            WriteToFile("eTDS2021Sync Service is started at " & DateTime.Now)
        Catch ex As Exception
            WriteToFile("[Error: 202102] " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps a copy of the service executable and Newtonsoft.Json.dll in a backup folder at the
    ''' root of the install drive. Substring(0, 2) takes the drive, so C:\App gives
    ''' C:\eTDS2021Backup. When both files are present the backup is refreshed. When either one is
    ''' missing and both backups exist, both are copied back, and the install folder is recreated
    ''' first if needed.
    ''' </summary>
    Public Shared Sub CopyNOverWriteMainFiles()
        Try


            If System.IO.File.Exists(eTDS2021SyncService.ApplicationPath & "\eTDS2021SyncService.exe") And System.IO.File.Exists(eTDS2021SyncService.ApplicationPath & "\Newtonsoft.Json.dll") Then


                If (Not System.IO.Directory.Exists(eTDS2021SyncService.ApplicationPath.Substring(0, 2) & "\eTDS2021Backup")) Then
                    System.IO.Directory.CreateDirectory(eTDS2021SyncService.ApplicationPath.Substring(0, 2) & "\eTDS2021Backup")
                End If

                If System.IO.Directory.Exists(eTDS2021SyncService.ApplicationPath.Substring(0, 2) & "\eTDS2021Backup") Then
                    System.IO.File.Copy(eTDS2021SyncService.ApplicationPath & "\eTDS2021SyncService.exe", eTDS2021SyncService.ApplicationPath.Substring(0, 2) & "\eTDS2021Backup\eTDS2021SyncService.exe", True)
                    System.IO.File.Copy(eTDS2021SyncService.ApplicationPath & "\Newtonsoft.Json.dll", eTDS2021SyncService.ApplicationPath.Substring(0, 2) & "\eTDS2021Backup\Newtonsoft.Json.dll", True)
                End If
            End If

            ' Because this check follows the backup step, a folder that still has both files never
            ' reaches the restore branch.
            If Not System.IO.File.Exists(eTDS2021SyncService.ApplicationPath & "\eTDS2021SyncService.exe") Or Not System.IO.File.Exists(eTDS2021SyncService.ApplicationPath & "\Newtonsoft.Json.dll") Then


                If (System.IO.File.Exists(eTDS2021SyncService.ApplicationPath.Substring(0, 2) & "\eTDS2021Backup\eTDS2021SyncService.exe") And System.IO.File.Exists(eTDS2021SyncService.ApplicationPath.Substring(0, 2) & "\eTDS2021Backup\Newtonsoft.Json.dll")) Then

                    If Not System.IO.Directory.Exists(eTDS2021SyncService.ApplicationPath) Then
                        System.IO.Directory.CreateDirectory(eTDS2021SyncService.ApplicationPath)
                    End If

                    If System.IO.Directory.Exists(eTDS2021SyncService.ApplicationPath) Then
                        System.IO.File.Copy(eTDS2021SyncService.ApplicationPath.Substring(0, 2) & "\eTDS2021Backup\eTDS2021SyncService.exe", eTDS2021SyncService.ApplicationPath & "\eTDS2021SyncService.exe", True)
                        System.IO.File.Copy(eTDS2021SyncService.ApplicationPath.Substring(0, 2) & "\eTDS2021Backup\Newtonsoft.Json.dll", eTDS2021SyncService.ApplicationPath & "\Newtonsoft.Json.dll", True)
                    End If
                End If
            End If

        Catch ex As Exception
            WriteToFile("[Error: 202120] " & ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Runs every 20 seconds. Errors from the self-repair are swallowed so that the uninstall check
    ''' still runs.
    ''' </summary>
    Private Sub OnElapsedTimeLocal(ByVal source As Object, ByVal e As ElapsedEventArgs)
        Try
            CopyNOverWriteMainFiles()
        Catch ex As Exception

        End Try
        Try
            ' The service removes itself only when neither application executable is present in
            ' its own folder.
            If Not System.IO.File.Exists(ApplicationPath & "\eTDS2012.exe") Then
                If Not System.IO.File.Exists(ApplicationPath & "\eTDS2012_C.exe") Then
                    WriteToFile("[Uninstalling as no application found on system from Path : " & ApplicationPath & "]")
                    UnInstallSyncronizationService(ApplicationPath)
                End If
            End If
        Catch ex As Exception
            WriteToFile("[Error: 202120] " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The sourcePath argument is not used. Uninstall always targets this assembly's own location.
    ''' </summary>
    Public Sub UnInstallSyncronizationService(ByVal sourcePath As String)
        Try
            ManagedInstallerClass.InstallHelper(New String() {"/u", Reflection.Assembly.GetExecutingAssembly().Location})
            WriteToFile("[Uninstallation Process started]")
        Catch ex As Exception
            WriteToFile("[Error: 202121] " & ex.Message)
        End Try
    End Sub

    Private Sub OnElapsedTime(ByVal source As Object, ByVal e As ElapsedEventArgs)

        Try


            ' Deleting the log at the start of each 30-minute cycle means the file holds only the
            ' entries written since the last check.
            If System.IO.File.Exists(System.AppDomain.CurrentDomain.BaseDirectory & "\Temp\eTDS2021SyncService.txt") Then
                IO.File.Delete(System.AppDomain.CurrentDomain.BaseDirectory & "\Temp\eTDS2021SyncService.txt")
            End If

        Catch ex As Exception
            WriteToFile("[Error: 202103] " & ex.Message)
        End Try
        WriteToFile("Service is recall at " & DateTime.Now)
        Try
            CheckLatest()
        Catch ex As Exception
            WriteToFile("[Error: 202104] " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' The request runs synchronously, and the result is wrapped in an already-completed task. On
    ''' failure a faulted task is returned, so the Await in CheckLatest rethrows the error and it is
    ''' logged there as 202106.
    ''' </summary>
    Public Shared Function DownloadTextFileAsync(url As String) As Task(Of String)
        ' Enable TLS 1.2 support explicitly to avoid negotiation issues
        ServicePointManager.Expect100Continue = True
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12 Or SecurityProtocolType.Ssl3 Or SecurityProtocolType.Tls Or SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12

        Dim request As HttpWebRequest = WebRequest.Create(url)
        request.Method = "GET"

        Try

            Using response As HttpWebResponse = request.GetResponse()
                ' Read the content stream into a string
                Using reader As New StreamReader(response.GetResponseStream())
                    Dim content As String = reader.ReadToEnd()
                    Console.WriteLine("File content:")
                    Return Task.FromResult(Of String)(content)
                End Using
            End Using
        Catch ex As Exception
            Console.WriteLine("Error: " & ex.Message)
            Return Task.FromException(Of String)(ex)
        End Try
        Return Task.FromResult(Of String)("")
    End Function

    ''' <summary>
    ''' Every log line goes to Temp\eTDS2021SyncService.txt under the service's base directory. The
    ''' folder is created if it is missing. The file is created on first use and appended to after
    ''' that.
    ''' </summary>
    Public Shared Sub WriteToFile(ByVal Message As String)

        Dim folderPath As String = AppDomain.CurrentDomain.BaseDirectory & "\Temp"
        If Not Directory.Exists(folderPath) Then
            Directory.CreateDirectory(folderPath)
        End If
        Dim filepath As String = AppDomain.CurrentDomain.BaseDirectory & "\Temp\eTDS2021SyncService.txt"
        If Not File.Exists(filepath) Then
            ' Create a file to write to.   
            Using sw As StreamWriter = File.CreateText(filepath)
                sw.WriteLine(Message)
            End Using
        Else
            Using sw As StreamWriter = File.AppendText(filepath)
                sw.WriteLine(Message)
            End Using
        End If

    End Sub

    Protected Overrides Sub OnStop()
        ' Add code here to perform any tear-down necessary to stop your service.
        WriteToFile("eTDS2021Sync Service is stopped at " & DateTime.Now)
    End Sub

    Private Function GetDirectory(dir As String) As String
        Try
            Dim FileNamelist As New List(Of String)
            Dim pipfiles() As String = IO.Directory.GetFiles(dir, "*.*")

        Catch ex As Exception
            WriteToFile("[Error: 202107] " & ex.Message)
        End Try
        Return ""
    End Function

    Public Shared Async Sub CheckLatest()
        Try
            ' The installed update number is read from the local database and later compared with
            ' the remote version. BaseVersion is only written to the log.
            BaseVersion = ClsFileDetail.executeScaler("SELECT TOP 1 BaseVersion FROM BaseVersion")
            eTDSVersionClient = ClsFileDetail.executeScaler("SELECT MAX(LiveUpdateNo) AS LiveUpdateNo FROM etdsLiveUpdate")
            WriteToFile("[BaseVersion] " & BaseVersion)
            ApplicationPath = Path.GetDirectoryName(New Uri(Reflection.Assembly.GetExecutingAssembly().CodeBase).LocalPath)
            ' The version document URL comes from the VersionUrl app setting, not from
            ' WebServiceLocation.
            Dim versionUrl As String = ConfigurationManager.AppSettings("VersionUrl")
            Dim jsonText As String = Await DownloadTextFileAsync(versionUrl)
            ' The downloaded JSON is expected to look like
            ' {"ETDS":{"Version":"…","Files":[{"Filename":"…"}]}}. Json.NET maps it onto
            ' RootObject.
            Dim root As RootObject = JsonConvert.DeserializeObject(Of RootObject)(jsonText)
            CurrentVersion = root.ETDS.Version
            WriteToFile("[CurrentVersion] " & CurrentVersion)
            ' Both values are parsed as 16-bit integers, so local "2603" against remote "2604"
            ' starts an update. A non-numeric value, or one above 32767, throws and is logged as
            ' 202106.
            If Convert.ToInt16(eTDSVersionClient) < Convert.ToInt16(CurrentVersion) Then
                Dim dataPath As String = ApplicationPath & "\ValrelixeData"
                If Not Directory.Exists(dataPath) Then
                    Directory.CreateDirectory(dataPath)
                End If
                ' Only the first entry's Filename is used, and it is treated as the download URL.
                ' An empty Files list throws and is logged as 202106.
                Dim fileUrl As String = root.ETDS.Files(0).Filename
                ' The search is recursive, so a ValrelixeData folder nested deeper could be
                ' returned instead of the one just created at dataPath.
                Dim downloadPath As String = Directory.GetDirectories(ApplicationPath, "ValrelixeData", SearchOption.AllDirectories).FirstOrDefault()
                If Not IsNothing(downloadPath) Then
                    If downloadPath.Trim() <> "" Then
                        downloadPath &= "\ClientUpdate\Downloads"
                    Else
                        downloadPath = ApplicationPath & "\ValrelixeData\ClientUpdate\Downloads"
                    End If
                    If Not Directory.Exists(downloadPath) Then
                        Directory.CreateDirectory(downloadPath)
                    End If
                    Try
                        ' The original URL is downloaded first. The client rename below affects
                        ' only the name of the extraction folder looked up afterwards.
                        ClsFileDetail.DownloadFileOverwrite(fileUrl, ApplicationPath, downloadPath, Path.GetFileName(fileUrl), CurrentVersion)
                        If ApplicationPath.ToLower().Contains("_client") Then
                            ' For an install path containing "_client", the folder name switches
                            ' to the client service-pack name. That is the folder name without the
                            ' extension, under Downloads, where the client installer is then
                            ' expected.
                            fileUrl = fileUrl.Replace("eTDS2020ServicePack_Version", "eTDS2020ServicePack_Client_Version")
                        End If
                        Dim startInfo As New ProcessStartInfo()
                        Dim extractPath As String = Path.Combine(downloadPath, Path.GetFileNameWithoutExtension(fileUrl))
                        If ApplicationPath.ToLower().Contains("_client") Then
                            startInfo.FileName = Path.Combine(extractPath, "eTDS_ServicePack_Client.exe")
                        Else
                            startInfo.FileName = Path.Combine(extractPath, "eTDS_ServicePack.exe")
                        End If
                        ' The service pack receives the install folder as its argument.
                        startInfo.Arguments = ApplicationPath
                        UnblockFile(startInfo.FileName)
                        ' Process.Start can return Nothing, hence ?. here. Disposing the handle
                        ' does not stop the started installer.
                        Process.Start(startInfo)?.Dispose()
                    Catch ex As Exception
                        WriteToFile("[Error: 202105] " & ex.Message)
                    End Try
                End If
            Else
                WriteToFile("No changes detected in eTDS2021. Application has updated upto " & CurrentVersion)
            End If
        Catch ex As Exception
            WriteToFile("[Error: 202106] " & ex.Message)
        End Try
    End Sub

    'UserService overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        ServiceName = "Service1"
    End Sub
End Class

''' <summary>
''' One entry of the version document's Files array. CheckLatest reads only Filename, as a URL.
''' </summary>
Public Class FileItem
    Public Property Filename As String
    Public Property ModifiedDate As String
End Class


''' <summary>
''' Top-level shape of the version JSON, with a single ETDS object.
''' </summary>
Public Class RootObject
    Public Property ETDS As ETDS
End Class

''' <summary>
''' Version is compared numerically against the local update number. Files supplies the download,
''' and only its first item is read.
''' </summary>
Public Class ETDS
    Public Property Version As String
    Public Property Files As List(Of FileItem)
End Class
