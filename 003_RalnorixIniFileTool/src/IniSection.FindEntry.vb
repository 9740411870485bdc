Partial Public NotInheritable Class IniSection

    ' Find entry by key, case-insensitively like IniAccess.FindSection.  Returns the entry
    ' index, or -1 if not found.  With create, a missing entry is appended with an empty
    ' value and its index returned.
    Private Function FindEntry(ByVal entryname As String, ByVal create As Boolean) As Integer
        For ix As Integer = 0 To entrylist.Count - 1
            If String.Compare(entryname, CType(entrylist(ix), IniEntry).Key, True, System.Globalization.CultureInfo.CurrentCulture) = 0 Then
                Return ix
            End If
        Next

        If Not create Then
            Return -1
        End If
        Return entrylist.Add(New IniEntry(entryname, String.Empty, Nothing))
    End Function

End Class
