Imports System.IO
Imports Ralnorix.IniFileTool
Imports Ralnorix.MachineLicense
Imports Xunit

' IniAccess behind its demo license check. The tests install the demo beside themselves, from
' the same IniFileTool5MDemo10 resource that RalnorixIniFileTool embeds.
Public Class IniAccessTests
    Implements IDisposable

    ''' <summary>
    ''' Sample holds a comment above the first section, a commented entry, a bracketed value that
    ''' must stay a value, and an [Old] section with no blank line before it.
    ''' </summary>
    Private Const Sample As String = "; Settings of the tool" & vbLf & "[Main]" & vbLf & "; the user" & vbLf & "User=Ann" & vbLf & _
        "Mode=fast" & vbLf & vbLf & "[Paths]" & vbLf & "Home=/home/ann" & vbLf & "Note=see [docs] first" & vbLf & "[Old]" & vbLf & "Gone=1" & vbLf

    Private demoFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "IniFileTool5MDemo10.dlsc")
    Private iniFile As String = Path.Combine(NewFolder(), "tool.ini")

    Public Sub New()
        ' xUnit makes a new instance per test, so each test gets a fresh demo install and a fresh
        ' copy of Sample; the install reports NoLicenseServers yet still leaves the demo file.
        Assert.Equal(InstallErrorResults.NoLicenseServers, New ClientLicense("IniFileTool5MDemo10").InstallDemo(InstallationModes.SyncAllowDeferred))
        File.WriteAllText(iniFile, Sample)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        File.Delete(demoFile)
    End Sub

    Private Function Lines(ByVal ParamArray text() As String) As String
        ' Matches the output of Write, which ends lines with Environment.NewLine although Sample
        ' uses bare line feeds; a trailing "" argument adds a blank line.
        Return String.Join(Environment.NewLine, text) & Environment.NewLine
    End Function

    <Fact>
    Public Sub RefusedWithoutDemoLicense()
        File.Delete(demoFile)
        ' Assert.Throws needs the exact type, so the constructor must throw a plain Exception
        ' carrying the localized InvalidCertificate text.
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() New IniAccess(iniFile))
        Assert.Equal(MachineLicenseException.GetLocalizedString("InvalidCertificate"), ex.Message)
    End Sub

    <Fact>
    Public Sub ReadsSectionsEntriesAndComments()
        Dim ini As New IniAccess(iniFile)
        ' Section order is kept, lookups ignore case, and an entry with no comment gives Nothing.
        Assert.Equal(New String() {"Main", "Paths", "Old"}, ini.SectionNames)
        Assert.Equal(New String() {"; Settings of the tool"}, ini("main").Comments)
        Assert.Equal(New String() {"; the user"}, ini("Main").EntryComments("USER"))
        Assert.Null(ini("Paths").EntryComments("Home"))

        ' An unchanged Write keeps the content but adds blank lines before [Old] and at the end.
        ini.Write()
        Assert.Equal(Lines("; Settings of the tool", "[Main]", "; the user", "User=Ann", "Mode=fast", "", "[Paths]", "Home=/home/ann", "Note=see [docs] first", "", _
                           "[Old]", "Gone=1", ""), File.ReadAllText(iniFile))
    End Sub

    <Fact>
    Public Sub EditsEntriesCommentsAndSections()
        Dim ini As New IniAccess(iniFile)
        ' Setting the entry through a lowercase key keeps the stored spelling Mode, new keys go to
        ' the end of the section, and written comments gain a "; " prefix.
        ini("Main")("mode") = "slow"
        ini("Main")("Level") = "3"
        ini("Main").EntryComments("Level") = New String() {"new level"}
        ' Deleting User also removes its comment, while deleting an absent entry or setting an
        ' absent section to Nothing changes nothing.
        ini("Main").DeleteEntry("user")
        ini("Main").DeleteEntry("Missing")
        ini("Paths").Comments = New String() {"paths"}
        ini.DeleteSection("old")
        ini("Extra")("Key") = "v"
        ini("Missing") = Nothing

        ini.Write()
        Assert.Equal(Lines("; Settings of the tool", "[Main]", "Mode=slow", "; new level", "Level=3", "", "; paths", "[Paths]", "Home=/home/ann", "Note=see [docs] first", "", _
                           "[Extra]", "Key=v", ""), File.ReadAllText(iniFile))
        Assert.Equal(New String() {"Main", "Paths", "Extra"}, ini.SectionNames)
    End Sub

    <Fact>
    Public Sub WriteRefusesAFileChangedFromOutside()
        Dim ini As New IniAccess(iniFile)
        ' Only the write time changes, not the text, yet Write refuses, so the check rests on the
        ' timestamp.
        File.SetLastWriteTime(iniFile, DateTime.Now.AddMinutes(5))
        Dim ex As IniException = Assert.Throws(Of IniException)(Sub() ini.Write())
        Assert.Equal("The INI file was changed by another program after it was read.", ex.Message)
    End Sub

    <Fact>
    Public Sub WinIniAndSystemIniAreRefused()
        For Each name As String In {"win.ini", "SYSTEM.INI"}
            ' Both files are refused by name alone, in any letter case, even inside a private
            ' folder.
            Dim ex As IniException = Assert.Throws(Of IniException)(Function() New IniAccess(Path.Combine(Path.GetDirectoryName(iniFile), name)))
            Assert.Equal("Only private INI files are allowed; WIN.INI and SYSTEM.INI cannot be accessed.", ex.Message)
        Next
    End Sub

End Class
