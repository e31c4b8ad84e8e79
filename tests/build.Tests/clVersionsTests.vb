Imports Xunit

Public Class clVersionsTests

    <Fact>
    Public Sub ChangeLogListsTheNewestReleaseFirstAndIsRebuiltNotStacked()
        Dim versions As New clVersions()
        Dim log As String = versions.GetChangeLog().ToString()
        Assert.StartsWith("Change Log for Release 11.11.009::", log)
        Dim newest As Integer = log.IndexOf("Release 11.11.009")
        Dim older As Integer = log.IndexOf("Release 11.10.005")
        Assert.True(older > newest, "an older release stands above a newer one")
        Dim again As System.Text.StringBuilder = versions.GetChangeLog()
        Assert.Equal(log.Length, again.Length)
        Assert.Same(clVersions.strChangeLog, again)
    End Sub

    <Fact>
    Public Sub DevelopmentNotesOpenWithTheirFirstHeading()
        Dim notes As String = New clVersions().GetDevelopmentNotes().ToString()
        Assert.StartsWith("Development Notes for Release 11.10.005 Patch::", notes)
        Assert.Equal(notes, clVersions.strDevNotes.ToString())
    End Sub

End Class
