Imports System.IO
Imports System.Collections
Imports System.Text.RegularExpressions

''' <summary>
''' The IniAccess class represents access to a INI file.
''' </summary>
''' <remarks><para>The following features are current not supported but may possibly be added
''' in future versions, depending on demand.</para>
''' <para>Line continuation characters.  I've not personally seen these in INI files.</para>
''' <para>Windows 3.1 custom control files.  These files may be loaded via IniFileAccess
''' but they may behave unexpectedly.</para></remarks>
Public NotInheritable Class IniAccess

    Const demomode As Boolean = True

    Private DemoLicensed As Boolean ' Licensed state 
    Private _DemoIntialized As Boolean ' Have we gotten the licensing for this instance yet?
    Private DemoError As String  ' Holds errors

    Private productname As String = "IniFileTool5MDemo10"
    Private licenseerror As String = "The license file for this demo was not found"

    ''' <summary>
    ''' Leading whitespace is allowed, the name runs up to the first "]", and anything after it
    ''' is ignored. "  [Main] ; x" gives Main, while "[]" and "Note=see [docs]" do not match.
    ''' </summary>
    Private Shared sectionDetector As New Regex("^\s*\[(?<SectionName>[^\]]+?)\].*")
    ''' <summary>
    ''' The file name that is being accessed.
    ''' </summary>
    ''' <remarks>This name cannot be changed afterward</remarks>
    Private filename As String

    Private lastmodified As DateTime

    Private inisections As ArrayList

    ''' <summary>
    ''' Default constructor for IniAccess
    ''' </summary>
    ''' <param name="filename">The file to be accessed. </param>
    ''' <remarks>The file need not exist.  It will be created when the first Write
    ''' occurs, if not found at construct time. 
    ''' Note: attempting to use this class with WIN.INI or SYSTEM.INI will result in
    ''' an exception.</remarks>
    Public Sub New(ByVal filename As String)

        Dim licensed As Boolean
        ' The license is checked before anything else. A failure raises a plain Exception, not
        ' an IniException.
        Dim errormessage As String = CheckLicense(licensed)
        If (Not licensed) Then
            Throw New Exception(errormessage)
        End If

        Dim inifile As New FileInfo(filename)

        inisections = New ArrayList

        ' System.ini and win.ini are not permitted in this library.  This actually may be 
        ' inaccurate with some future version, but probably not worth worrying about it
        Try
            ' The Windows directory is taken as the parent of the system directory, e.g.
            ' C:\Windows\System32 gives C:\Windows.
            Dim windir As String = Directory.GetParent(Environment.SystemDirectory).FullName
            If String.Compare(inifile.FullName, windir & "\system.ini", True, System.Globalization.CultureInfo.CurrentCulture) = 0 OrElse _
                String.Compare(inifile.FullName, windir & "\win.ini", True, System.Globalization.CultureInfo.CurrentCulture) = 0 Then
                Throw IniException.CreateException(IniException.IniExceptionTypes.OnlyPrivateAllowed)
            End If
        Catch
            ' The Catch also receives the exception thrown just above, and this suffix test
            ' throws it again. The suffix test alone refuses win.ini or system.ini in any
            ' folder.
            If LCase(inifile.FullName).EndsWith(Path.DirectorySeparatorChar & "win.ini") Or LCase(inifile.FullName).EndsWith(Path.DirectorySeparatorChar & "system.ini") Then
                Throw IniException.CreateException(IniException.IniExceptionTypes.OnlyPrivateAllowed)
            End If
        End Try

        ' The full path is stored, so Write targets the same file even if the current
        ' directory changes.
        Me.filename = inifile.FullName

        If inifile.Exists() Then
            ' Read file to accept changes

            Dim inistream As New StreamReader(Me.filename)
            ' Write refuses to save when the file is newer than this load-time stamp.
            lastmodified = inifile.LastWriteTime

            Dim comments As New ArrayList
            Dim currentsection As IniSection = Nothing
            Do
                Dim line As String = inistream.ReadLine
                ' Blank lines are not kept. On save, Write puts one blank line after each
                ' section.
                If (line Is Nothing) Or Trim(line).Length = 0 Then
                    If line Is Nothing Then
                        Exit Do
                    End If
                    Continue Do
                End If

                ' Comments collect until the next section header or entry. Comments after the
                ' last entry are never attached and are not written back.
                If line.TrimStart(New Char() {}).StartsWith(";") Then
                    comments.Add(line)
                    Continue Do
                End If

                Dim match As Match

                ' Need to find out the section in the header
                SyncLock sectionDetector
                    ' The detector is shared by all instances, so matching is serialized on
                    ' it.
                    match = sectionDetector.Match(line)
                End SyncLock

                If match.Success Then
                    ' The pending comments become this section's comments.
                    currentsection = New IniSection(match.Groups("SectionName").Value, CType(comments.ToArray(GetType(String)), String()))
                    inisections.Add(currentsection)
                    comments.Clear()
                    Continue Do
                End If

                ' Lines before the first header are skipped. Any comments collected so far
                ' wait for the next header.
                If (currentsection Is Nothing) Then
                    Continue Do
                End If

                Dim ent As New IniEntry
                Try
                    ' A line that is not key=value throws an IniException, which is caught
                    ' below. The line is dropped and pending comments stay for the next entry.
                    ent.Parse(line)

                    If comments.Count <> 0 Then
                        ent.Comments = CType(comments.ToArray(GetType(String)), String())
                        comments.Clear()
                    End If
                    currentsection.Entries.Add(ent)
                Catch ex As IniException
                End Try
            Loop

            inistream.Close()
        Else
            ' Incorrectly designed framework lets file creation mode dictate access.
            inifile.Create().Close()
            inifile.Refresh()
            lastmodified = inifile.LastWriteTime
        End If

    End Sub

    ''' <summary>
    ''' Gets or sets the IniSection structure specified by SectionName.
    ''' </summary>
    Default Public Property Section(ByVal name As String) As IniSection
        Get
            ' Reading an unknown name adds an empty section. That section then shows up in
            ' SectionNames and in the saved file.
            Dim index As Integer = FindSection(name)
            If (index >= 0) Then
                Return CType(inisections(index), IniSection)
            Else
                ' New section is auto-added when read
                Dim sect As New IniSection(name, Nothing)
                inisections.Add(sect)
                Return sect
            End If
        End Get

        Set(ByVal Value As IniSection)
            Dim index As Integer = FindSection(name)
            If (index >= 0) Then
                ' Assigning Nothing deletes an existing section, and is ignored for a missing
                ' one. A stored section keeps its own Name, which may differ from the name used
                ' here.
                If Value Is Nothing Then
                    inisections.RemoveAt(index)
                Else
                    inisections(index) = Value
                End If
            ElseIf Not Value Is Nothing Then
                inisections.Add(Value)
            End If
        End Set

    End Property

    ''' <summary>
    ''' Returns a list of section names for this ini file
    ''' Note that you cannot read this name after deleting it.
    ''' </summary>
    Public ReadOnly Property SectionNames() As String()
        Get
            ' With no sections, names(-1) gives a zero-length array.
            Dim names(inisections.Count - 1) As String
            For ix As Integer = 0 To UBound(names)
                names(ix) = (CType(inisections(ix), IniSection)).Name
            Next
            Return names
        End Get
    End Property

    ''' <summary>
    ''' Deletes the specified section from the .INI file.
    ''' </summary>
    Public Sub DeleteSection(ByVal name As String)
        Dim index As Integer = FindSection(name)
        If (index >= 0) Then
            inisections.RemoveAt(index)
        End If
    End Sub

    ''' <summary>
    ''' Writes all sections for this .ini file.  
    ''' </summary>
    ''' <remarks>This call can throw file access exceptions freely,
    ''' which is why it is not done implicitly.</remarks>
    Public Sub Write()
        Dim inifile As New FileInfo(filename)
        If inifile.Exists Then
            ' Only a newer stamp is refused. An unchanged or older file is overwritten.
            If (inifile.LastWriteTime > lastmodified) Then
                Throw IniException.CreateException(IniException.IniExceptionTypes.ExternalModification)
            End If
        End If

        ' Passing False replaces the whole file rather than appending to it.
        Dim inistream As New StreamWriter(filename, False)
        Try
            For Each insec As IniSection In inisections
                Dim lines() As String = insec.ToLines
                For Each iniline As String In lines
                    inistream.WriteLine(iniline)
                Next
                inistream.WriteLine()
            Next
        Finally
            inistream.Close()
        End Try

        inifile.Refresh()
        ' The stamp is refreshed so that later Writes from this instance pass the check above.
        lastmodified = inifile.LastWriteTime
    End Sub

    ' Find section by name.  Returns section index or -1 if not found. 
    Private Function FindSection(ByVal name As String) As Integer
        If (inisections Is Nothing) Then
            Return -1
        End If

        Dim ix As Integer
        For ix = 0 To inisections.Count - 1
            Dim sect As IniSection = CType(inisections(ix), IniSection)
            ' Matching is case-insensitive, and the first of any duplicate names wins.
            If String.Compare(name, sect.Name, True, System.Globalization.CultureInfo.CurrentCulture) = 0 Then
                Return ix
            End If
        Next

        Return -1

    End Function

    ' Makes a comment by prepending a ; if it doesn't exist.

    Friend Shared Sub PrefixComments(ByVal comments() As String)
        If (comments Is Nothing) Then
            Return
        End If

        For ix As Integer = 0 To comments.Length - 1
            Dim c As String = comments(ix)
            ' For example, "hello" becomes "; hello", while "  ; x" is left as is.
            If Not c.TrimStart(New Char() {}).StartsWith(";") Then
                comments(ix) = "; " & c
            End If
        Next
    End Sub


    ' EXPERIMENTAL licensing code

    Friend Function CheckLicense(ByRef licensed As Boolean) As String
        licensed = False
        ' The result is cached per instance, so each IniAccess verifies only once.
        If (Not _DemoIntialized) Then
            Dim cl As Ralnorix.MachineLicense.ClientLicense = New Ralnorix.MachineLicense.ClientLicense(productname)

            Dim status As Ralnorix.MachineLicense.ValidationStatus = cl.VerifyLicense(True)

            _DemoIntialized = True
            ' Only a full or demo status goes on to the file checks. Any other status returns
            ' its description.
            If (status = Ralnorix.MachineLicense.ValidationStatus.FullLicense Or status = Ralnorix.MachineLicense.ValidationStatus.DemoLicense) Then
                ' When not Licensed, the license file must exist and be a DemoVersion, or the
                ' check fails.
                If Not cl.Licensed Then
                    If (IO.File.Exists(cl.LicenseFilePath)) Then
                        If Not cl.DemoVersion Then
                            licensed = False
                            DemoLicensed = False
                            DemoError = cl.GetResultDescription(Ralnorix.MachineLicense.ValidationStatus.LicenseFileDeleted)
                            Return DemoError
                        End If
                    Else
                        licensed = False
                        DemoLicensed = False
                        DemoError = licenseerror
                        Return licenseerror
                    End If

                End If
            Else
                licensed = False
                DemoLicensed = False
                DemoError = cl.GetResultDescription(status)
                Return DemoError
            End If

            licensed = True
            DemoLicensed = True
            DemoError = ""
            ' Success returns Nothing, but the cached DemoError is "", so later calls return
            ' "".
            Return Nothing
        Else
            licensed = DemoLicensed
            Return DemoError
        End If
    End Function

End Class
