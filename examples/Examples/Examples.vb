' One short example for each library, chosen by the first argument:
'   ini FILE SECTION KEY VALUE                       sets an entry of an INI file (RalnorixIniFileTool)
'   license                                          verifies the demo license (RalnorixMachineLicense)
'   match NAME=VALUE ... -- NAME=VALUE ...           matches identifiers as a license server plug-in (RalnorixDls)
Imports Ralnorix.Dls
Imports Ralnorix.IniFileTool
Imports Ralnorix.MachineLicense

Public Module Examples

    Public Sub Main(ByVal args() As String)
        Select Case args(0)
            Case "ini"
                Try
                    Dim ini As New IniAccess(args(1))
                    ini(args(2))(args(3)) = args(4)
                    ini.Write()
                Catch ex As Exception
                    Console.WriteLine(ex.Message)
                End Try

            Case "license"
                Dim license As New ClientLicense("IniFileTool5MDemo10")
                Dim status As ValidationStatus = license.VerifyLicense(False)
                Console.WriteLine("Status: {0} ({1})", status, license.GetResultDescription(status))
                Console.WriteLine("DemoVersion: {0}, Licensed: {1}, DemoDaysRemaining: {2}", license.DemoVersion, license.Licensed, license.DemoDaysRemaining)

            Case "match"
                Dim parted As Integer = Array.IndexOf(args, "--")
                Dim identifiers() As SystemIdentifierInfo = ToIdentifiers(args, 1, parted)
                Dim existing() As SystemIdentifierInfo = ToIdentifiers(args, parted + 1, args.Length)
                Dim match As ISystemMatch = New ExactSystemMatch
                Console.WriteLine("Installation match: {0}", match.CheckInstallationMatch(identifiers, existing))
                Console.WriteLine("Demo match: {0}", match.CheckDemoMatch(identifiers, existing))
        End Select
    End Sub

    ' Reads the name=value arguments from first up to, but not including, last
    Private Function ToIdentifiers(ByVal args() As String, ByVal first As Integer, ByVal last As Integer) As SystemIdentifierInfo()
        Dim identifiers As New List(Of SystemIdentifierInfo)
        For ix As Integer = first To last - 1
            Dim parts() As String = args(ix).Split("="c)
            identifiers.Add(New SystemIdentifierInfo(parts(0), parts(1)))
        Next
        Return identifiers.ToArray
    End Function

End Module

''' <summary>
''' A plain ISystemMatch: an installation or a demo matches when each of its identifiers
''' equals one of the existing entries.
''' </summary>
Public Class ExactSystemMatch
    Implements ISystemMatch

    Public Function CheckInstallationMatch(ByVal Identifiers() As SystemIdentifierInfo, ByVal ExistingEntries() As SystemIdentifierInfo) As Boolean Implements ISystemMatch.CheckInstallationMatch
        Return AllFound(Identifiers, ExistingEntries)
    End Function

    Public Function CheckDemoMatch(ByVal Identifiers() As SystemIdentifierInfo, ByVal ExistingEntries() As SystemIdentifierInfo) As Boolean Implements ISystemMatch.CheckDemoMatch
        Return AllFound(Identifiers, ExistingEntries)
    End Function

    Private Shared Function AllFound(ByVal Identifiers() As SystemIdentifierInfo, ByVal ExistingEntries() As SystemIdentifierInfo) As Boolean
        For Each id As SystemIdentifierInfo In Identifiers
            If Not Array.Exists(ExistingEntries, Function(entry) id.Equals(entry)) Then
                Return False
            End If
        Next
        Return True
    End Function

End Class
