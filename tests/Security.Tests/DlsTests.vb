Imports Ralnorix.Dls
Imports Xunit

Public Class DlsTests

    <Fact>
    Public Sub IdentifiersAreEqualOnlyWithNameAndValue()
        Dim disk As New SystemIdentifierInfo("disk", "A1")
        Assert.True(disk.Equals(New SystemIdentifierInfo("disk", "A1")))
        ' Changing only the value or only the name makes Equals false, so equality needs both
        ' parts to match.
        Assert.False(disk.Equals(New SystemIdentifierInfo("disk", "B2")))
        Assert.False(disk.Equals(New SystemIdentifierInfo("cpu", "A1")))
    End Sub

End Class
