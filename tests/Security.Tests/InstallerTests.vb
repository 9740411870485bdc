Imports System.IO
Imports System.Net.Sockets
Imports Microsoft.Win32
Imports Xunit

' Runs the built installer as the README does, under xvfb-run and Mono, from a folder of its own
Public Class InstallerTests
    Implements IDisposable

    Private Const Exe As String = "IniFileToolDemoInstaller.exe"
    Private Const ToolkitKey As String = "SOFTWARE\Fabrikam, Inc.\Fabrikam INI File Toolkit"

    Private server As TcpListener = LicenseServerStandIn.LicenseServerStandIn.Start(0)
    Private folder As String = NewFolder()
    Private licenseFile As String = Path.Combine(folder, "IniFileTool5MDemo10.dlsc")

    Public Sub New()
        ' The installer and the license library are copied to a new folder, where the license file
        ' is expected to appear.
        For Each name As String In {Exe, "RalnorixMachineLicense.dll"}
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name), Path.Combine(folder, name))
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Stop()
    End Sub

    ' Runs a command under xvfb-run with http_proxy pointing at the given port, and returns its exit code
    Private Function Run(ByVal command As String, ByVal proxyPort As Integer) As Integer
        ' The -a option lets xvfb-run pick a free display; shell execute must be off for the
        ' environment variable to apply, and http_proxy points the installer at the given port.
        Dim start As New ProcessStartInfo("xvfb-run", "-a " & command)
        start.UseShellExecute = False
        start.WorkingDirectory = folder
        start.EnvironmentVariables("http_proxy") = "http://127.0.0.1:" & proxyPort
        Using installer As Process = Process.Start(start)
            ' A run longer than two minutes fails the test.
            Assert.True(installer.WaitForExit(120000))
            Return installer.ExitCode
        End Using
    End Function

    Private Function RunInstaller(ByVal argument As String, ByVal proxyPort As Integer) As Integer
        Return Run("mono " & Path.Combine(folder, Exe) & " " & argument, proxyPort)
    End Function

    <Fact>
    Public Sub InstallRefusedByTheServerExitsWithItsNumber()
        For Each argument As String In {"internalinstall", "debug"}
            ' Both modes must end with the server's refusal number and leave no license file.
            Assert.Equal(106, RunInstaller(argument, PortOf(server)))
            Assert.False(File.Exists(licenseFile))
        Next
    End Sub

    <Fact>
    Public Sub InstallWithoutAServerExitsWithZero()
        For Each argument As String In {"internalinstall", "debug"}
            ' With nothing listening, both modes exit with zero and still write no license.
            Assert.Equal(0, RunInstaller(argument, ClosedPort()))
            Assert.False(File.Exists(licenseFile))
        Next
    End Sub

    <Fact>
    Public Sub UninstallDeletesTheLicenseUnlessTheVersionIsRegistered()
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(ToolkitKey)
            ' DeleteValue with False ignores a missing value, so the first uninstall runs with no
            ' version registered; Finally clears the value again.
            key.DeleteValue("VS2003DemoVersion", False)
            Try
                File.WriteAllText(licenseFile, "<Certificate />")
                Assert.Equal(0, RunInstaller("uninstall", ClosedPort()))
                Assert.False(File.Exists(licenseFile))

                key.SetValue("VS2003DemoVersion", "5.0")
                ' Flush writes the value out before the separate installer process reads it.
                key.Flush()
                File.WriteAllText(licenseFile, "<Certificate />")
                Assert.Equal(0, RunInstaller("uninstall", ClosedPort()))
                Assert.True(File.Exists(licenseFile))
            Finally
                key.DeleteValue("VS2003DemoVersion", False)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub WithoutArgumentShowsTheUsage()
        ' The installer starts in the background; the loop looks for its window title every half
        ' second, about thirty seconds in all, then kills it and exits 0 if the window was found,
        ' 1 if not.
        Dim script As String = "mono " & Path.Combine(folder, Exe) & " & app=$!; for i in $(seq 60); do " & _
            "if xwininfo -root -tree | grep -q 'INI File Toolkit Demo Installer'; then kill $app; exit 0; fi; sleep 0.5; done; kill $app; exit 1"
        Assert.Equal(0, Run("sh -c """ & script & """", ClosedPort()))
    End Sub

End Class
