' Stand-in for installutil (System.Configuration.Install.ManagedInstallerClass) and the Windows service
' control manager, which Mono leaves unimplemented. InstallHelper runs the assembly's RunInstaller(True)
' classes and keeps each installed service as one line of InstalledServices.txt beside the assembly:
' name, display name, description, start type, account and exe, tab-separated. "/u" removes the line.
Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports System.ServiceProcess

Namespace Global.System.Configuration.Install

    Public Class ManagedInstallerClass

        Public Shared Sub InstallHelper(ByVal args() As String)
            Dim assemblyPath As String = args(args.Length - 1)
            Dim uninstall As Boolean = args.Contains("/u")
            Dim servicesFile As String = Path.Combine(Path.GetDirectoryName(assemblyPath), "InstalledServices.txt")
            Dim lines As New List(Of String)
            If File.Exists(servicesFile) Then lines.AddRange(File.ReadAllLines(servicesFile))
            For Each installerType As Type In Assembly.LoadFrom(assemblyPath).GetTypes()
                Dim runInstaller As RunInstallerAttribute = installerType.GetCustomAttribute(Of RunInstallerAttribute)()
                If runInstaller Is Nothing OrElse Not runInstaller.RunInstaller Then Continue For
                ' Only the installer's Installers collection is read. Unlike the real class, no
                ' Install or Uninstall method ever runs, so BeforeInstall and AfterInstall
                ' handlers and any custom install code are skipped.
                Dim projectInstaller As Installer = CType(Activator.CreateInstance(installerType), Installer)
                Dim account As String = projectInstaller.Installers.OfType(Of ServiceProcessInstaller)().Select(Function(p) p.Account.ToString()).FirstOrDefault()
                For Each service As ServiceInstaller In projectInstaller.Installers.OfType(Of ServiceInstaller)()
                    Dim index As Integer = lines.FindIndex(Function(l) l.Split(ControlChars.Tab)(0) = service.ServiceName)
                    If uninstall Then
                        If index < 0 Then Throw New InvalidOperationException("The specified service does not exist as an installed service: " & service.ServiceName)
                        lines.RemoveAt(index)
                        Console.WriteLine("Service " & service.ServiceName & " was successfully removed.")
                    Else
                        If index >= 0 Then Throw New InvalidOperationException("The specified service already exists: " & service.ServiceName)
                        lines.Add(String.Join(ControlChars.Tab, service.ServiceName, service.DisplayName, service.Description, service.StartType.ToString(), account, assemblyPath))
                        Console.WriteLine("Service " & service.ServiceName & " has been successfully installed.")
                    End If
                Next
            Next
            File.WriteAllLines(servicesFile, lines)
        End Sub

    End Class

End Namespace
