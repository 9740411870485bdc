' A Windows form does its work in its Load handler and shows no window of its own. The trimmed,
' lowercased command line picks one task. Uninstall removes a license file next to the executable.
' Two install modes build a license-server address, call ClientLicense1.InstallDemo and turn the
' result into the process exit code. Any other text shows a usage box. Each branch calls Me.Close,
' which ends Application.Run in Main.
Imports System.IO
Imports Microsoft.Win32
Imports Ralnorix.MachineLicense

Public Class INIFileToolDemoInstaller

    'web service that is queried
    Private serverService As String = "http://www.fabrikam.example"

    Private dlsServerService As String = "DlsServer"
    ''' <summary>
    ''' File name of the demo license that the uninstall branch deletes from the executable's
    ''' folder.
    ''' </summary>
    Private serverService2 As String = "IniFileTool5MDemo10.dlsc"

    'Refers to the resource location in the registry if available.
    Private resourceLocation As String = "SOFTWARE\Fabrikam, Inc.\Fabrikam INI File Toolkit"
    Private resourceName As String = "VS2003Demo"
    Private separator As String = Path.DirectorySeparatorChar

    Private appTitle As String = "INI File Toolkit Demo Installer" 'title of the message box.
    Private errString As String = "Error occurred installing INI File Toolkit Demo - "
    Private errTitle As String = "Exception occurred"

    'Command line arguments
    Private cmdArg1 As String = "un"
    Private cmdArg1b As String = "host"
    Private cmdArg1bb As String = "internal"
    Private cmdArg1c As String = "Exit"
    Private cmdArg2 As String = "install"
    Private cmdArg3 As String = "license"
    Private cmdArg4 As String = " code "
    Private cmdArg5 As String = "de"
    Private cmdArg5a As String = "password"
    Private cmdArg5b As String = "is "
    Private cmdArg6 As String = "bug"
    Private cmdArg6a As String = "user"

    Private usage As String = "This application is used by the Fabrikam INI File Toolkit Windows Installer."

    Private versionText As String = "Version"
    ''' <summary>
    ''' Pieces used to build the server address: the host's "www" becomes "dls", and the path
    ''' DlsServer/activator.asmx is appended.
    ''' </summary>
    Private paramdls1 As String = "dls"
    Private paramdlsw As String = "w"
    Private shortVersion As String = "activator"
    Private longVersion As String = "asmx"
    Private paramslash As String = "/"
    Private paramdot As String = "."
    Private paramcolon As String = ":"

    <STAThread()> Public Shared Sub Main()
        Application.Run(New INIFileToolDemoInstaller)
    End Sub

    Public Sub New()

        MyBase.New()

        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Starts the program "hostinternallicense" from the folder this executable runs in. The
    ''' Finally block closes the form even when the launch throws.
    ''' </summary>
    Private Sub ClientLicense1_InstallExit(ByVal systemExitCode As Integer)
        Dim VSInstallDir As String
        Dim execName As String = cmdArg1b + cmdArg1bb + cmdArg3

        Try
            VSInstallDir = Application.ExecutablePath
            ' The substring keeps the folder path up to and including its last backslash, so
            ' execName can be appended directly. Chr(34) wraps the full path in quotes.
            VSInstallDir = VSInstallDir.Substring(0, VSInstallDir.LastIndexOf("\") + 1)
            System.Diagnostics.Process.Start(Chr(34) + VSInstallDir + execName + Chr(34))
        Catch e As Exception
        Finally
            Me.Close()
        End Try
    End Sub

    'Upon formloading the command line argument selects the action:
    '"uninstall" deletes the demo license file unless the registry holds a version value,
    '"internalinstall" and "debug" install the demo license from the license server
    'and return the result as the exit code.
    Private Sub VSInstall_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim currPath As String

        Dim errVal As Integer = 0
        ' Command() returns only the text after the executable name. Matching is case-insensitive,
        ' but extra arguments make the text match no branch.
        Dim cmdLine As String = Command().Trim.ToLower()
        Dim regKey As RegistryKey
        Dim AppVersion As String
        Dim serverUrl As String
        Dim resultCode As Integer

        Dim deleteDemoFile As Boolean

        Dim res As Ralnorix.MachineLicense.InstallErrorResults

        If cmdLine = cmdArg1 + cmdArg2 Then 'Process uninstall only
            'first, ask the registry for the version value.
            'if it is missing, delete the demo license file
            deleteDemoFile = False
            Try

                regKey = Registry.LocalMachine.OpenSubKey(resourceLocation)
                ' A missing key leaves regKey Nothing, and a missing value makes GetValue return
                ' Nothing. Either way ToString throws, and the Catch marks the file for deletion.
                AppVersion = regKey.GetValue(resourceName + versionText).ToString
                If (AppVersion.Length = 0) Then 'No value was present.
                    deleteDemoFile = True
                End If

            Catch
                deleteDemoFile = True
            End Try

            'delete the VS Demo file(s)
            currPath = Application.ExecutablePath
            ' The folder is cut before its last separator, so the separator is added back when the
            ' file path is built.
            currPath = currPath.Substring(0, currPath.LastIndexOf(separator))
            Try
                ' File.Delete does not fail when the file is absent. Any other error is swallowed,
                ' so uninstall never reports failure.
                If (deleteDemoFile) Then File.Delete(currPath + separator + serverService2)
            Catch
            End Try
            Me.Close()

        ElseIf cmdLine = cmdArg1bb + cmdArg2 Then

            Try
                serverUrl = serverService.Replace(paramdlsw + paramdlsw + paramdlsw, paramdls1) + paramslash + dlsServerService + paramslash + shortVersion + paramdot + longVersion

                Me.ClientLicense1.LicenseServers = New String() {serverUrl}

                res = Me.ClientLicense1.InstallDemo(InstallationModes.SyncActivationRequired)

                Select Case res
                    Case InstallErrorResults.Success, InstallErrorResults.LicenseAlreadyPresent 'do nothing

                    Case Else
                        ' Only result codes of 100 or more reach the exit code. A result of 150
                        ' exits with 150, but a non-success result of 5 leaves errVal at 0.
                        resultCode = CType(res, Integer)
                        If resultCode >= 100 Then
                            errVal = resultCode
                        End If
                End Select

            Catch expt As Exception
                ' Any exception from building the address or from the install call gives exit code
                ' -2.
                errVal = -2
            End Try


            ' ExitCode is set before closing because Main is a Sub, and this value becomes the
            ' process exit code once Application.Run returns.
            System.Environment.ExitCode = errVal
            Me.Close()
        ElseIf cmdLine = cmdArg5 + cmdArg6 Then
            Try
                ' The debug branch builds the address and maps results exactly as internalinstall
                ' does.
                serverUrl = serverService.Replace(paramdlsw + paramdlsw + paramdlsw, paramdls1) + paramslash + dlsServerService + paramslash + shortVersion + paramdot + longVersion

                Me.ClientLicense1.LicenseServers = New String() {serverUrl}

                res = Me.ClientLicense1.InstallDemo(InstallationModes.SyncActivationRequired)
                Select Case res
                    Case InstallErrorResults.Success, InstallErrorResults.LicenseAlreadyPresent 'do nothing

                    Case Else
                        resultCode = CType(res, Integer)
                        If resultCode >= 100 Then
                            errVal = resultCode
                        End If
                End Select
            Catch expt As Exception
                If cmdLine = cmdArg5 + cmdArg6 Then
                    'just ignore errors.
                End If
                errVal = -2
            End Try

            System.Environment.ExitCode = errVal
            Me.Close()
        Else
            MessageBox.Show(usage, appTitle, MessageBoxButtons.OK)
            Me.Close()
            Exit Sub
        End If
    End Sub

End Class
