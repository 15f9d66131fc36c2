Imports System.Text.RegularExpressions

' Every test class shares the one database: run them one at a time so that counts stay theirs.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Every count is read before and after adding rows, except the draft count, which starts from the
''' class's own fresh login.
''' </summary>
Public Class HomeTests

    ' A login of this class's own, so no other test's rows reach its counts.
    Private Shared ReadOnly LoginID As Integer = CInt(Site.Db("INSERT INTO tblSecLogins (LoginName, DispName, Email) VALUES ('hometest', 'Home Test', 'hometest@example.com') RETURNING LoginID"))

    ''' <summary>The home page's count in the row Label: "no" is 0.</summary>
    Private Shared Function Count(ByVal Label As String) As Integer
        ' Each call signs in as the class's login and reloads the home page, so the value reflects
        ' rows added since the last call.
        Dim html As String = New Site(LoginID).Get("iKB/KBHome.aspx")
        ' Only the exact markup <td>Label</td><td>value</td> matches. On no match the value is "",
        ' and CInt then throws rather than returning 0.
        Dim strCount As String = Regex.Match(html, "<td>" & Label & "</td><td>([^<]*)</td>").Groups(1).Value
        Return If(strCount = "no", 0, CInt(strCount))
    End Function

    ''' <summary>A folio with one version; Target gets Permission, when given.</summary>
    Private Shared Function AddFolio(ByVal Status As String, Optional ByVal Permission As Integer = 0, Optional ByVal CategoryID As Integer = 0) As Integer
        Dim id As Integer = CInt(Site.Db("INSERT INTO tblKBNuggets (Title) VALUES ('home test') RETURNING InfoID"))
        ' The version is named '1' and created by the class login. Status is one of the values the
        ' home counts filter on.
        Site.Db("INSERT INTO tblKBNuggetVersions (InfoID, Version, Status, CreatedBy) VALUES (@p0, '1', @p1, @p2)", id, Status, LoginID)
        ' Permission 0, the default, adds no security row at all.
        If Permission > 0 Then Site.Db("INSERT INTO tblKBNuggetSecurity (InfoID, Permission, Target) VALUES (@p0, @p1, '{hometest}')", id, Permission)
        If CategoryID > 0 Then Site.Db("INSERT INTO tblKBNuggetCategory (InfoID, CategoryID) VALUES (@p0, @p1)", id, CategoryID)
        Return id
    End Function

    <Fact>
    Public Sub DraftCountFollowsTheLoginsDrafts()
        ' This expects 0 because the class login is inserted new each run, and no other test
        ' creates drafts for it.
        Assert.Equal(0, Count("My drafts"))
        ' Two drafts are added but only one belongs to the class login, so the count goes from 0
        ' to 1.
        Site.Db("INSERT INTO tblKBTempNuggets (InfoID, Version, Title, CreatedBy, CheckedOutBy) VALUES (0, '1', 'Home draft', @p0, @p0), (0, '1', 'Alice draft', 2, 2)", LoginID)
        Assert.Equal(1, Count("My drafts"))
    End Sub

    <Fact>
    Public Sub PendingCountsOnlyUncheckedVersionsNotLiveThatTheLoginMayEdit()
        ' This is a relative count because the folios added by other tests in this class also stay
        ' in the database.
        Dim before As Integer = Count("My versions pending approval")
        AddFolio("Draft", 2)
        AddFolio("Draft", 5)             ' view only
        AddFolio("Live", 2)              ' already live
        AddFolio("Draft", 2, 2)          ' in the hidden Templates category
        ' This folio qualifies by status and rights, but the draft row below checks it out.
        Dim checkedOut As Integer = AddFolio("Draft", 2)
        Site.Db("INSERT INTO tblKBTempNuggets (InfoID, Version, CreatedBy, CheckedOutBy) VALUES (@p0, '1', 2, 2)", checkedOut)
        ' Of the five folios added, only the first passes every rule: Draft status, permission 2,
        ' not in category 2, and not checked out.
        Assert.Equal(before + 1, Count("My versions pending approval"))
    End Sub

    <Fact>
    Public Sub ReviewCountsOnlyUndecidedApprovalsOfTheLogin()
        Dim before As Integer = Count("Waiting for my approval")
        Dim waiting As Integer = AddFolio("Draft", 2)
        Dim decided As Integer = AddFolio("Draft", 2)
        ' The class login approves both folios, and login 2 approves the waiting one; only the
        ' class login's rows are counted.
        Site.Db("INSERT INTO tblKBNuggetApproval (InfoID, Version, ApprovalBy) VALUES (@p0, '1', @p2), (@p0, '1', 2), (@p1, '1', @p2)", waiting, decided, LoginID)
        Site.Db("UPDATE tblKBNuggetApproval SET DecisionOn = now(), Approved = 1 WHERE InfoID = @p0", decided)
        ' The decided row now has DecisionOn set, so only the waiting folio's row for the class
        ' login adds to the count.
        Assert.Equal(before + 1, Count("Waiting for my approval"))
    End Sub

    <Fact>
    Public Sub FolioCountLeavesOutTemplatesAndHiddenCategories()
        Dim before As Integer = Count("Folios")
        AddFolio("Live", 0, 2)
        AddFolio("Live", 0, 3)
        AddFolio("Live", 0, 4)
        ' Of categories 2, 3 and 4, only 4 adds to the count; its path is How-To/General, as the
        ' category test checks.
        Assert.Equal(before + 1, Count("Folios"))
    End Sub

End Class
