Imports System.Text.RegularExpressions

Friend NotInheritable Class IniEntry

    Private Const valueoffset As Integer = 0
    Private entrycomments As String()
    Private keystr As String
    Private valuestr As String

    ''' <summary>
    ''' The pattern is unanchored, so a key passes if any part of it is a word character. "my
    ''' key" is accepted and "==" is not.
    ''' </summary>
    Private Shared sKeyValidator As New Regex("\w+")
    ''' <summary>
    ''' The key runs up to the first "=", and the value is everything after it. "  Path =
    ''' C:\x=y" gives key "Path " and value " C:\x=y". A key needs at least one character, so
    ''' "=v" fails.
    ''' </summary>
    Private Shared sEntryValidator As New Regex("\s*([^=]+?)=(.*)")

    ''' <summary>
    ''' Instantiates a new entry.  
    ''' </summary>
    ''' <param name="keystr">Key name to be used</param>
    ''' <param name="valuestr">INI file string value</param>
    ''' <param name="commentlines">Comment lines that lead the entry.</param>
    ''' <remarks>Value should be string.Empty rather than null.</remarks>
    Public Sub New(ByVal keystr As String, ByVal valuestr As String, ByVal commentlines() As String)
        Me.Comments = commentlines
        Me.Key = keystr
        Me.Value = valuestr
    End Sub

    Friend Sub New()
    End Sub

    ''' <summary>
    ''' Gets and sets the comments that lead this entry.
    ''' </summary>
    Public Property Comments() As String()
        Get
            Return entrycomments
        End Get
        Set(ByVal Value As String())
            ' All comments must begin with semicolon.  This routine
            ' enforces this for all comment accesses
            IniAccess.PrefixComments(Value)
            entrycomments = Value
        End Set
    End Property

    ''' <summary>
    ''' Gets and sets the key for this entry.
    ''' </summary>
    Public Property Key() As String
        Get
            Return keystr
        End Get
        Set(ByVal Value As String)
            SyncLock sKeyValidator
                If Value = "" OrElse (Not sKeyValidator.IsMatch(Value)) Then
                    Throw IniException.CreateException(IniException.IniExceptionTypes.InvalidKeyFormat)
                End If
            End SyncLock

            keystr = Value
        End Set


    End Property

    ''' <summary>
    ''' Gets or sets the value for this entry.  
    ''' </summary>
    Public Property Value() As String
        Get
            Return valuestr
        End Get
        Set(ByVal Value As String)
            valuestr = Value
        End Set
    End Property

    ''' <summary>
    ''' Parses the IniEntry-formatted file line
    ''' </summary>
    Friend Sub Parse(ByVal line As String)
        Dim match As Match
        SyncLock sEntryValidator
            match = sEntryValidator.Match(line)
        End SyncLock

        If (Not match.Success) Then
            ' The raw line is passed as the message parameter.
            Throw IniException.CreateException(IniException.IniExceptionTypes.InvalidEntryFormat, New String() {line})
        End If

        ' Parse bypasses the Key validator, so keys read from file are kept as written, spaces
        ' included.
        keystr = match.Groups(1).Value
        valuestr = match.Groups(2).Value

    End Sub

    Friend Function ToLines() As String()
        Dim textlines() As String
        If (Comments Is Nothing) Then
            ' With no comments the array has one slot, for the key line. With n comments it
            ' has n+1, with the key line last; 2 comments give 3 lines.
            ReDim textlines(0)
        Else
            ReDim textlines(Comments.Length)
            For ix As Integer = 0 To Comments.Length - 1
                textlines(ix) = Comments(ix)
            Next

        End If

        ' No spaces are added around "=". Parsed keys and values keep their own spaces, so "a
        ' = b" is written back unchanged.
        textlines(UBound(textlines)) = keystr & "=" & valuestr

        Return textlines

    End Function

End Class
