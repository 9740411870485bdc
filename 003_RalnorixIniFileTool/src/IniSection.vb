Imports System.Text.RegularExpressions
Imports System.Collections

''' <summary>
''' IniSection class. 
''' </summary>
''' <remarks>NOTE: this class supports comments for both sections and
''' entries.  You'll have to provide a UI of your own design.</remarks>
Partial Public NotInheritable Class IniSection

    Private sectioncomments() As String
    Private sectionname As String

    Private entrylist As New ArrayList
    Private Shared sNameValidator As New Regex("[^=]*")

    Friend Sub New(ByVal sectionname As String, ByVal comments() As String)
        Me.Name = sectionname
        Me.Comments = comments
    End Sub

    ''' <summary>
    ''' Gets and sets the name of this section.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property Name() As String
        Get
            Return sectionname
        End Get
        Set(ByVal Value As String)
            If (Not sNameValidator.IsMatch(Value)) Then
                Throw IniException.CreateException(IniException.IniExceptionTypes.InvalidSectionFormat)
            End If

            sectionname = Value
        End Set
    End Property

    ''' <summary>
    ''' Gets and returns the comments that are associated with this section.  
    ''' </summary>
    Public Property Comments() As String()
        Get
            Return sectioncomments
        End Get
        Set(ByVal Value As String())
            ' Prefixing changes the caller's array in place, so comment lines the caller still
            ' holds also gain the "; ".
            IniAccess.PrefixComments(Value)
            sectioncomments = Value
        End Set
    End Property

    ''' <summary>
    ''' Gets the comments that are associated with the specified entry.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Property EntryComments(ByVal entryname As String) As String()
        Get
            Dim index As Integer = FindEntry(entryname, True)
            Return CType(entrylist(index), IniEntry).Comments
        End Get
        Set(ByVal Value As String())
            Dim index As Integer = FindEntry(entryname, True)
            CType(entrylist(index), IniEntry).Comments = Value
        End Set
    End Property

    ''' <summary>
    ''' Sets the value of the specified entry.
    ''' </summary>
    Default Public WriteOnly Property Entry(ByVal entryname As String) As String
        Set(ByVal Value As String)
            If (Value.Length > 255) Then
            End If

            Dim index As Integer = FindEntry(entryname, True)
            CType(entrylist(index), IniEntry).Value = Value
        End Set

    End Property

    ''' <summary>
    ''' Deletes the specified entry from the section. 
    ''' </summary>
    Public Sub DeleteEntry(ByVal entryname As String)
        ' A missing entry is ignored rather than raised.
        Dim index As Integer = FindEntry(entryname, False)
        If (index < 0) Then
            Return
        End If

        entrylist.RemoveAt(index)

    End Sub

    ''' <summary>
    ''' The entries associated with this INI file section. 
    ''' </summary>
    Friend ReadOnly Property Entries() As ArrayList
        Get
            ' This is the live list, not a copy. The reader appends parsed entries straight
            ' into it.
            Return entrylist
        End Get
    End Property

    ''' <summary>
    ''' Output order is the section comments, then the [name] header, then each entry preceded
    ''' by its own comments.
    ''' </summary>
    Friend Function ToLines() As String()
        Dim sectionlines As New ArrayList
        ' A section created without comments holds Nothing here.
        If (Not Comments Is Nothing) Then
            For ix As Integer = 0 To Comments.Length - 1
                sectionlines.Add(Comments(ix))
            Next
        End If

        ' For example, a section named Main gives the header line "[Main]".
        sectionlines.Add("[" & sectionname & "]")

        Dim ent As IniEntry
        For Each ent In entrylist
            sectionlines.AddRange(ent.ToLines)
        Next

        ' Passing the element type makes ToArray return a String() rather than an Object().
        Return CType(sectionlines.ToArray(GetType(String)), String())
    End Function

End Class
