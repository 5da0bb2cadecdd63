' Runs the console host under mono as a child process with a new profile, and reads its standard
' output to know when it has started. A Connection then reaches it on the default port. SIGTERM,
' sent with kill, must end the host with exit code 0 and raise OnServiceTerminating on the client.
' The Finally block kills a host that is still running and deletes the profile folder.
Imports System.Diagnostics
Imports System.IO
Imports GaldeLio.HardwareServiceCore5
Imports Xunit

Public Class HostTests
    ''' <summary>
    ''' The console host, started as the README starts it, writes a default configuration for a new
    ''' profile, serves clients, and stops the service on SIGTERM, telling its clients.
    ''' </summary>
    <Fact>
    Public Sub TheHostServesANewProfileAndStopsOnSigterm()
        ' An eight-character random suffix gives each run a profile with no existing
        ' configuration.
        Dim profile As String = "Tests" & Guid.NewGuid.ToString("N").Substring(0, 8)
        ' Backslashes are turned into forward slashes so the path works on the Linux host.
        Dim folder As String = Hardware.ProfilePath(profile).Replace("\", "/")
        Dim start As New ProcessStartInfo("mono", $"HardwareServiceHost.exe {profile}") With {
            .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory, .UseShellExecute = False,
            .RedirectStandardInput = True, .RedirectStandardOutput = True}
        Using host As Process = Process.Start(start)
            Try
                ' ReadLine blocks until the host prints its first line.
                Assert.Contains("is running", host.StandardOutput.ReadLine())
                Assert.Contains("<devices>", File.ReadAllText(Path.Combine(folder, "Hardware Service v5", "HardwareService5.xml")))
                Dim client As New Connection("host test")
                client.Server.Address = My.Computer.Name
                client.Server.Port = Hardware.DefaultPort
                Assert.Equal(HardwareReturnCodeEnum.OK, client.Connect())
                Dim terminated As Boolean
                AddHandler client.OnServiceTerminating, Sub() terminated = True

                Process.Start("kill", $"-TERM {host.Id}").WaitForExit()
                Assert.True(host.WaitForExit(30000))
                Assert.Equal(0, host.ExitCode)
                Assert.True(TestService.WaitFor(Function() terminated))
            Finally
                ' Runs even when an assert fails, so no host process or profile folder is left
                ' behind.
                If Not host.HasExited Then host.Kill()
                Directory.Delete(folder, True)
            End Try
        End Using
    End Sub
End Class
