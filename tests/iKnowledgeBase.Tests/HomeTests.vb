Imports System.Text.RegularExpressions

Public Class HomeTests

    Private Shared Function Count(ByVal Html As String, ByVal Label As String) As String
        Return Regex.Match(Html, "<td>" & Label & "</td><td>([^<]*)</td>").Groups(1).Value
    End Function

    <Fact>
    Public Sub DraftCountFollowsTheLoginsDrafts()
        ' bob (login 3) starts with no drafts; a draft checked out by him shows as 1, one of alice's does not count.
        Dim web As New Site(3)
        Assert.Equal("no", Count(web.Get("iKB/KBHome.aspx"), "My drafts"))
        Site.Db("INSERT INTO tblKBTempNuggets (InfoID, Version, Title, CreatedBy, CheckedOutBy) VALUES (0, '1', 'Bob draft', 3, 3), (0, '1', 'Alice draft', 2, 2)")
        Assert.Equal("1", Count(web.Get("iKB/KBHome.aspx"), "My drafts"))
    End Sub

End Class
