Imports System.Text.RegularExpressions

Public Class WorkListTests

    ''' <summary>A login of the test's own (so no other test's rows show in its lists).</summary>
    Private Shared Function NewLogin(ByRef Name As String) As Integer
        ' The generated name is passed back through ByRef Name and stored as both LoginName and
        ' DisplayName. The tests also prefix their titles with it, so list matches only hit their
        ' own rows.
        Name = "wl" & Guid.NewGuid().ToString("N").Substring(0, 10)
        Return CInt(Site.Db("INSERT INTO tblSecLogins (LoginName, DispName) VALUES (@p0, @p0) RETURNING LoginID", Name))
    End Function

    Private Shared Function NewDraft(ByVal Login As Integer, ByVal Name As String, ByVal Title As String) As Integer
        ' InfoID 0 and version '1' make a draft with no folio behind it. It is both created by and
        ' checked out to Login.
        Dim id As Integer = CInt(Site.Db("INSERT INTO tblKBTempNuggets (InfoID, Version, Title, CreatedBy, CheckedOutBy) VALUES (0, '1', @p0, @p1, @p1) RETURNING TempID", Title, Login))
        ' Gives the login permission 2 on the draft, with the target written as "{name}", like
        ' "{alice}".
        Site.Db("INSERT INTO tblKBTempNuggetSecurity (TempID, Permission, Target) VALUES (@p0, 2, @p1)", id, "{" & Name & "}")
        Return id
    End Function

    Private Shared Function Target(ByVal Html As String, ByVal RowText As String) As String
        ' Finds the first dgList postback target after RowText. Singleline lets .*? cross lines,
        ' the lazy match stops at the nearest link, and the quotes appear as &#39;. Returns ""
        ' when nothing matches.
        Return Regex.Match(Html, Regex.Escape(RowText) & ".*?__doPostBack\(&#39;(dgList\$[^&]+)&#39;", RegexOptions.Singleline).Groups(1).Value
    End Function

    <Fact>
    Public Sub DraftsListShowsTheLoginsDraftsAndCancelDiscardsOne()
        Dim name As String = Nothing, login As Integer = NewLogin(name)
        Dim keep As Integer = NewDraft(login, name, name & " keep"), drop As Integer = NewDraft(login, name, name & " drop")
        ' A draft owned by alice, which must not show in this login's list.
        NewDraft(2, "alice", name & " alice")
        Dim web As New Site(login)
        Dim html As String = web.Get("iKB/InfoNugget/KBHomeList.aspx?g=Drafts")
        Assert.Contains("NuggetEdit.aspx?tid=" & keep & "&amp;g=Drafts", html)
        Assert.Contains(name & " drop", html)
        Assert.DoesNotContain(name & " alice", html)

        ' Posting the "drop" row's link cancels that draft. Its row is gone from the table and
        ' from the refreshed list.
        html = web.PostBack(Nothing, Target(html, name & " drop"))
        Assert.Null(Site.Db("SELECT TempID FROM tblKBTempNuggets WHERE TempID = @p0", drop))
        Assert.DoesNotContain(name & " drop", html)
        Assert.Contains(name & " keep", html)
    End Sub

    <Fact>
    Public Sub NewFolioFromTemplateChecksOutADraftForTheEditor()
        Dim name As String = Nothing, login As Integer = NewLogin(name)
        Dim web As New Site(login)
        ' The same template flow is run from both the home list and the CreateNew page.
        For Each page As String In {"iKB/InfoNugget/KBHomeList.aspx?g=New", "iKB/InfoNugget/CreateNew.aspx"}
            Assert.Contains(">Standard Folio</option>", web.Get(page))
            ' Template 1 is the Standard Folio option. The response opens NuggetEdit in a new
            ' window, and (\d+) captures the new TempID.
            Dim tid As String = Regex.Match(web.PostBack(New Dictionary(Of String, String) From {{"ddlTemplates", "1"}, {"btnCreate", "Create"}}),
                                            "window.open\('NuggetEdit.aspx\?tid=(\d+)'").Groups(1).Value
            Assert.Equal(login, CInt(Site.Db("SELECT CheckedOutBy FROM tblKBTempNuggets WHERE TempID = @p0", CInt(tid))))
            ' COUNT(*) comes back as a 64-bit value, hence 0L.
            Assert.Equal(0L, Site.Db("SELECT COUNT(*) FROM tblKBTempNuggetFiles WHERE TempID = @p0", CInt(tid)))   ' no file until one is uploaded
        Next
    End Sub

    <Fact>
    Public Sub ListsPageAndSortTheirRows()
        Dim name As String = Nothing, login As Integer = NewLogin(name)
        ' Twelve drafts, d10 to d21. Two-digit suffixes keep text order the same as numeric order.
        For i As Integer = 10 To 21
            NewDraft(login, name, name & " d" & i)
        Next
        Dim web As New Site(login)
        Dim html As String = web.Get("iKB/InfoNugget/KBHomeList.aspx?g=Drafts")
        ' 12 rows over 2 pages: the first page holds 10, and NextPage shows the remaining 2.
        Assert.Contains("<span id=""lblTotalPages"">2</span>", html)
        Assert.Contains("<span id=""lblResultCount"">12</span>", html)
        html = web.PostBack(Nothing, "NextPage")
        Assert.Equal(2, Regex.Matches(html, name & " d\d\d").Count)
        ' The first header link sorts the list. The first click orders d10 before d11, and the
        ' second click reverses it to d21 before d20, with 10 rows shown again.
        html = web.PostBack(Nothing, "dgList$ctl00$ctl00")
        Assert.Matches("(?s)" & name & " d10.*" & name & " d11", html)   ' a newly picked column sorts ascending first
        html = web.PostBack(Nothing, "dgList$ctl00$ctl00")
        Assert.Matches("(?s)" & name & " d21.*" & name & " d20", html)
        Assert.Equal(10, Regex.Matches(html, name & " d\d\d").Count)
    End Sub

    <Fact>
    Public Sub PendingReviewAndSubscriptionListsShowWhatIsDueToTheLogin()
        Dim name As String = Nothing, login As Integer = NewLogin(name)
        ' "mine" is created by the test's login and "other" by alice (login 2).
        Dim mine As Integer = NewFolio(name & " mine", login), other As Integer = NewFolio(name & " other", 2)
        ' Making the login an approver of "other" v1 is what puts it on the Review list.
        Site.Db("INSERT INTO tblKBNuggetApproval (InfoID, Version, ApprovalBy) VALUES (@p0, 'v1', @p1)", other, login)
        ' Subscribes the login to "mine" with scope type 'P' and the login as ScopeID.
        Site.Db("INSERT INTO tblKBSubscriptions (InfoID, ScopeType, ScopeID, PersonID) VALUES (@p0, 'P', @p1, @p1)", mine, login)
        Dim web As New Site(login)

        Dim html As String = web.Get("iKB/InfoNugget/KBHomeList.aspx?g=Pending")
        Assert.Contains(name & " other", html)
        ' With chkShowOnlyPers ticked, the Pending list keeps only the login's own folio and drops
        ' "other".
        html = web.PostBack(New Dictionary(Of String, String) From {{"chkShowOnlyPers", "on"}}, "chkShowOnlyPers")
        Assert.Contains("NuggetView.aspx?iid=" & mine & "&", html)
        Assert.DoesNotContain(name & " other", html)

        html = web.Get("iKB/InfoNugget/KBHomeList.aspx?g=Review")
        Assert.Contains("NuggetView.aspx?iid=" & other & "&", html)
        Assert.DoesNotContain(name & " mine", html)

        html = web.Get("iKB/InfoNugget/KBHomeList.aspx?g=Subscriptions")
        Assert.Contains(name & " mine", html)
        Assert.DoesNotContain(name & " other", html)
    End Sub

    ''' <summary>A folio readable by everyone whose only version v1 is not yet live.</summary>
    Private Shared Function NewFolio(ByVal Title As String, ByVal CreatedBy As Integer) As Integer
        ' LatestVer matches the single version row added next.
        Dim id As Integer = CInt(Site.Db("INSERT INTO tblKBNuggets (Title, LatestVer) VALUES (@p0, 'v1') RETURNING InfoID", Title))
        Site.Db("INSERT INTO tblKBNuggetVersions (InfoID, Version, Status, CreatedBy) VALUES (@p0, 'v1', 'Pending', @p1)", id, CreatedBy)
        ' Permission 5 for {Everyone} lets any login read the folio.
        Site.Db("INSERT INTO tblKBNuggetSecurity (InfoID, Permission, Target) VALUES (@p0, 5, '{Everyone}')", id)
        Return id
    End Function

End Class
