Imports System.Text.RegularExpressions

''' <summary>
''' Each test builds its own logins, folios and categories from fresh random words. Searches and
''' checks therefore only ever meet the test's own rows, even on a database that other tests share.
''' </summary>
Public Class SearchTests

    ''' <summary>A word no other test uses.</summary>
    Private Shared Function Token() As String
        ' The 32 hex digits of a new GUID are cut to 10 and prefixed with "qz", giving a
        ' 12-character word that matches only rows made with it.
        Return "qz" & Guid.NewGuid().ToString("N").Substring(0, 10)
    End Function

    ''' <summary>A login of the test's own (its shortlist and search steps are its alone).</summary>
    Private Shared Function NewLogin() As Integer
        Dim name As String = Token()
        ' The token fills both name columns through the one @p0, and RETURNING makes the new
        ' LoginID the scalar that Db hands back.
        Return CInt(Site.Db("INSERT INTO tblSecLogins (LoginName, DispName) VALUES (@p0, @p0) RETURNING LoginID", name))
    End Function

    ''' <summary>A live folio everyone may view, in the category when one is given.</summary>
    Private Shared Function NewFolio(ByVal Title As String, Optional ByVal Summary As String = "", Optional ByVal CategoryID As Integer = 0) As Integer
        ' LatestVer is v1.00.00 so that it agrees with the version row inserted next, and result
        ' links then carry vn=v1.00.00. RETURNING gives the new InfoID.
        Dim id As Integer = CInt(Site.Db("INSERT INTO tblKBNuggets (Title, Keywords, Summary, LatestVer) VALUES (@p0, '', @p1, 'v1.00.00') RETURNING InfoID", Title, Summary))
        Site.Db("INSERT INTO tblKBNuggetVersions (InfoID, Version, Status, CreatedBy) VALUES (@p0, 'v1.00.00', 'Live', 1)", id)
        Site.Db("INSERT INTO tblKBNuggetSecurity (InfoID, Permission, Target) VALUES (@p0, 5, '{Everyone}')", id)
        ' The default of 0 adds no category row, so the folio belongs to no category.
        If CategoryID > 0 Then Site.Db("INSERT INTO tblKBNuggetCategory (InfoID, CategoryID) VALUES (@p0, @p1)", id, CategoryID)
        Return id
    End Function

    ''' <summary>
    ''' Reads the digits from the quoted '&amp;csid=…' script that a search reply writes. It returns
    ''' an empty string when the reply has none, as after a rejected search.
    ''' </summary>
    Private Shared Function Csid(ByVal Html As String) As String
        Return Regex.Match(Html, "'&csid=(\d+)'").Groups(1).Value
    End Function

    ''' <summary>Posts the quick search and returns the result page's folio IDs in their order.</summary>
    Private Shared Function QuickSearch(ByVal web As Site, ByVal Text As String) As List(Of Integer)
        ' The GET loads the form so that PostBack has its hidden fields and action. bp names the
        ' result page.
        web.Get("iKB/Search/QuickSearch.aspx?bp=QuickResult.aspx")
        ' The posted reply only carries the csid, so the results are fetched by a second request
        ' with it.
        Dim cs As String = Csid(web.PostBack(New Dictionary(Of String, String) From {{"txtSearch", Text}, {"chkLiveOnly", "on"}, {"btnSearch", "Search"}}))
        ' Takes each result link's iid in page order. The pattern matches the HTML-encoded &amp;
        ' and requires vn=v after it.
        Return Regex.Matches(web.Get("iKB/Search/QuickResult.aspx?csid=" & cs), "NuggetView.aspx\?iid=(\d+)&amp;vn=v").Cast(Of Match).Select(Function(m) CInt(m.Groups(1).Value)).ToList()
    End Function

    ''' <summary>Posts an advanced search on titles (Narrow: within the last step) and returns the result page of its step.</summary>
    Private Shared Function AdvancedSearch(ByVal web As Site, ByVal Login As Integer, ByVal Title As String, ByVal Narrow As Boolean) As String
        Dim html As String = web.PostBack(New Dictionary(Of String, String) From {{"ddlSearch1", "tlk|Title"}, {"txtSearch1", Title}, {"rblSearchOptions", If(Narrow, "2", "1")}, {"btnSearch", "Search"}})
        ' A fresh session with the same login fetches the results. web therefore stays on the
        ' search form's reply, which the next AdvancedSearch posts again.
        Return New Site(Login).Get("iKB/Search/SearchResult.aspx?csid=" & Csid(html))
    End Function

    <Fact>
    Public Sub QuickSearchRanksTitleWordsFirstAndDropsMinusTerms()
        Dim tok As String = Token()
        ' All three folios carry the token: one only in its summary, two in their titles. "beta"
        ' is the word the minus term targets.
        Dim inSummary As Integer = NewFolio("Summary holder", "about " & tok), inTitle As Integer = NewFolio(tok & " guide"), minus As Integer = NewFolio(tok & " beta")
        Dim web As New Site(3)
        Dim found As List(Of Integer) = QuickSearch(web, tok)
        Assert.Equal(3, found.Count)
        ' The summary-only match comes after both title matches.
        Assert.Equal(inSummary, found.Last())
        ' With -beta the beta folio drops out, leaving the title match first and the summary match
        ' second.
        Assert.Equal({inTitle, inSummary}.ToList(), QuickSearch(web, tok & " -beta"))
    End Sub

    <Fact>
    Public Sub QuickSearchStoresTheParsedTermsAndRejectsAnEmptySearch()
        Dim tok As String = Token()
        Dim web As New Site(3)
        web.Get("iKB/Search/QuickSearch.aspx?bp=QuickResult.aspx")
        Dim cs As String = Csid(web.PostBack(New Dictionary(Of String, String) From {{"txtSearch", """" & tok & " red""  +" & tok & "x -old a tyres the"}, {"btnSearch", "Search"}}))
        ' Each stored term is followed by "»", with one "»" at the start. The quoted phrase stays
        ' one term, "+" and "-" stay on their words, and "a" and "the" are dropped.
        Assert.Equal("»" & tok & " red»+" & tok & "x»-old»tyres»", Site.Db("SELECT SearchString FROM tblKBUserSearch WHERE SearchID = @p0", CInt(cs)))
        ' Brackets and pluses are plain text, and a hyphenated word is one word.
        cs = Csid(web.PostBack(New Dictionary(Of String, String) From {{"txtSearch", """" & tok & " (draft"" c++ e-mail +" & tok & "-x"}, {"btnSearch", "Search"}}))
        ' The order here is phrase, then the "+" term, then plain words, even though c++ and
        ' e-mail came first in the input.
        Assert.Equal("»" & tok & " (draft»+" & tok & "-x»c++»e-mail»", Site.Db("SELECT SearchString FROM tblKBUserSearch WHERE SearchID = @p0", CInt(cs)))
        ' An apostrophe at the stored text's 400th character is kept.
        Dim words As String = String.Join(" ", Enumerable.Range(100, 49).Select(Function(i) "item" & i)) & " writer's notes"
        cs = Csid(web.PostBack(New Dictionary(Of String, String) From {{"txtSearch", words}, {"btnSearch", "Search"}}))
        ' Left cuts the expected text to 400 characters, ending at that apostrophe.
        Assert.Equal(Left("»" & Replace(words, " ", "»") & "»", 400), Site.Db("SELECT SearchString FROM tblKBUserSearch WHERE SearchID = @p0", CInt(cs)))

        ' "the" is dropped as before, so no term is left.
        Dim html As String = web.PostBack(New Dictionary(Of String, String) From {{"txtSearch", "the"}, {"btnSearch", "Search"}})
        Assert.Contains("alert('Invalid search string. Please refine your search string.')", html)
        Assert.Equal("", Csid(html))
        ' A lone minus term is refused the same way.
        Assert.Contains("alert('Invalid search string. Please refine your search string.')", web.PostBack(New Dictionary(Of String, String) From {{"txtSearch", "-old"}, {"btnSearch", "Search"}}))
    End Sub

    <Fact>
    Public Sub CategoryClickListsItsFoliosAndTheRedirectCategoryGoesToTheIndexPage()
        Dim tok As String = Token()
        ' The new category is open to '{Everyone}', so login 3's quick search page can list it.
        Dim cat As Integer = CInt(Site.Db("INSERT INTO tblKBCategories (Name, Target, ParentCategoryID, CategoryDepth, Flag) VALUES (@p0, '{Everyone}', 1, 1, 0) RETURNING CategoryID", tok))
        Dim inCat As Integer = NewFolio(tok & " one", "", cat)
        ' This folio has the token but no category, so it must not be listed.
        NewFolio(tok & " two")
        Dim web As New Site(3)
        ' &#39; is the encoded quote: the category link posts event target UP with the CategoryID
        ' as its argument.
        Assert.Contains("__doPostBack(&#39;UP&#39;,&#39;" & cat & "&#39;)", web.Get("iKB/Search/QuickSearch.aspx?bp=QuickResult.aspx"))
        ' Posting that target and argument stands for the click, and the reply carries a csid just
        ' as a text search does.
        Dim cs As String = Csid(web.PostBack(New Dictionary(Of String, String) From {{"chkLiveOnly", "on"}}, "UP", CStr(cat)))
        Assert.Contains("class=""ItemSelect""><a href=""javascript:__doPostBack(&#39;UP&#39;,&#39;" & cat & "&#39;)", web.LastHtml)
        Dim listed As String = web.Get("iKB/Search/QuickResult.aspx?csid=" & cs)
        Assert.Contains("iid=" & inCat & "&", listed)
        ' The check goes by title because this folio's ID was not kept.
        Assert.DoesNotContain(tok & " two", listed)

        ' Policies (6) is the seed's KBConfig RedirectCategory: its results open the IndexPagePath page.
        web.Get("iKB/Search/QuickSearch.aspx?bp=QuickResult.aspx")
        ' Instead of a csid, this reply's script swaps PleaseWait.aspx for QuickResult.aspx with
        ' ipp=0.
        Assert.Contains(".replace('/iKB/Search/PleaseWait.aspx','/iKB/Search/QuickResult.aspx?ipp=0')", web.PostBack(Nothing, "UP", "6"))
    End Sub

    <Fact>
    Public Sub AdvancedSearchNarrowsInTwoSteps()
        Dim tok As String = Token()
        Dim one As Integer = NewFolio(tok & " alpha one"), two As Integer = NewFolio(tok & " alpha two"), beta As Integer = NewFolio(tok & " beta")
        Dim login As Integer = NewLogin(), web As New Site(login)
        ' Loading SearchBasic leaves web on the form that AdvancedSearch posts.
        web.Get("iKB/Search/SearchBasic.aspx?bp=SearchResult.aspx")
        Dim html As String = AdvancedSearch(web, login, tok, False)
        Assert.Contains("<span id=""lblResultCount"">3</span>", html)
        ' Narrowing on "alpha" within the first step's three results drops the beta folio.
        html = AdvancedSearch(web, login, "alpha", True)
        Assert.Contains("<span id=""lblResultCount"">2</span>", html)
        Assert.Contains("iid=" & one & "&amp;vn=v1.00.00", html)
        ' The trailing "&" stops an iid such as 12 from matching inside 123.
        Assert.Contains("iid=" & two & "&", html)
        Assert.DoesNotContain("iid=" & beta & "&", html)
    End Sub

    <Fact>
    Public Sub FramePagesArePassedOnAsGiven()
        Dim web As New Site(NewLogin())
        ' SearchBasic writes the result page's name into its scripts as a string.
        Assert.Contains("replace(&#39;O\u0027Brien\u0027s results.aspx&#39;,", web.Get("iKB/Search/SearchBasic.aspx?bp=" & Uri.EscapeDataString("O'Brien's results.aspx")))
        ' The search reply writes the same name, escaped the same way, into its frame-switching
        ' script.
        Assert.Contains(".replace('PleaseWait.aspx','O\u0027Brien\u0027s results.aspx')", web.PostBack(Site.Fields("ddlSearch1", "tlk|Title", "txtSearch1", "x", "btnSearch", "Search")))
        ' The frames take pages of the site, not an outside address.
        Dim html As String = web.Get("iKB/Search/Search.aspx?tp=https://example.com/&bp=QuickResult.aspx")
        ' The outside tp is replaced by SearchBasic.aspx, while bp passes through as given.
        Assert.Contains("src=""SearchBasic.aspx?bp=QuickResult.aspx""", html)
        Assert.Contains("src=""QuickResult.aspx?tp=SearchBasic.aspx""", html)
        html = web.Get("iKB/Search/SearchLR.aspx?bp=SearchResult.aspx")
        Assert.Contains("src=""QuickSearch.aspx?bp=SearchResult.aspx""", html)
        Assert.Contains("src=""SearchResult.aspx?tp=QuickSearch.aspx""", html)
    End Sub

    <Fact>
    Public Sub ShortlistSavesIntersectsAndTakesTickedRows()
        Dim tok As String = Token(), login As Integer = NewLogin()
        Dim one As Integer = NewFolio(tok & " alpha one"), two As Integer = NewFolio(tok & " alpha two"), beta As Integer = NewFolio(tok & " beta")
        Dim web As New Site(login)
        ' Each call rereads SearchID 0's rows for this login, comma-joined and ordered by InfoID.
        ' The expected strings list the folios in creation order.
        Dim shortlist = Function() Site.Db("SELECT string_agg(InfoID::text, ',' ORDER BY InfoID) FROM tblKBShortlist WHERE LoginID = @p0 AND SearchID = 0", login)
        web.Get("iKB/Search/SearchBasic.aspx?bp=SearchResult.aspx")
        AdvancedSearch(web, login, tok, False)
        ' Posted on web's page after the step, this puts all three results into the shortlist.
        web.PostBack(New Dictionary(Of String, String) From {{"btnSaveSL", "Add results to shortlist"}})
        Assert.Equal(one & "," & two & "," & beta, shortlist())
        AdvancedSearch(web, login, tok & " alpha one", False)
        ' A step on the full title finds only "one", so intersecting keeps just that row.
        web.PostBack(New Dictionary(Of String, String) From {{"btnIntersectSL", "Keep only results in shortlist"}})
        Assert.Equal(CStr(one), shortlist())

        ' Ticking a row of a step's results adds it to the shortlist.
        AdvancedSearch(web, login, tok, False)
        Dim results As New Site(login)
        results.Get("iKB/Search/SearchResult.aspx?csid=1")
        ' Gets the checkbox name in the grid row that links to beta's iid. The tempered (?!</tr>)
        ' keeps the box and the link within one row.
        Dim box As String = Regex.Match(results.LastHtml, "name=""(dgResult\$ctl\d+\$cbxSL)""[^>]*>(?:(?!</tr>).)*iid=" & beta & "&", RegexOptions.Singleline).Groups(1).Value
        Dim ticked As New Dictionary(Of String, String) From {{box, "on"}}
        ' Boxes the page shows as already ticked are posted as on too, because a checkbox that is
        ' left out of a form post reads as unticked.
        For Each m As Match In Regex.Matches(results.LastHtml, "<input[^>]*name=""([^""]+\$cbxSL)""[^>]*checked=""checked""")
            ticked(m.Groups(1).Value) = "on"
        Next
        ' The box's own name is the event target.
        results.PostBack(ticked, box)
        ' "one" stays from the intersection and beta joins it.
        Assert.Equal(one & "," & beta, shortlist())
    End Sub

    <Fact>
    Public Sub DefaultCriteriaAreKeptInTheCookie()
        Dim web As New Site(NewLogin())
        web.Get("iKB/Search/SearchBasic.aspx?bp=SearchResult.aspx")
        ' lbnDefault as the event target saves the chosen criteria. A fresh GET of the form must
        ' show them selected.
        web.PostBack(New Dictionary(Of String, String) From {{"ddlSearch2", "tlk|Keywords"}, {"ddlTitleFilter", "K"}}, "lbnDefault")
        Dim html As String = web.Get("iKB/Search/SearchBasic.aspx?bp=SearchResult.aspx")
        ' (?s) lets .*? cross lines to the first selected option after ddlSearch2.
        Assert.Matches("(?s)id=""ddlSearch2"".*?<option selected=""selected"" value=""tlk\|Keywords"">", html)
        Assert.Contains("<option selected=""selected"" value=""K"">", html)
    End Sub

    <Fact>
    Public Sub CustomReportListsTheSearchsRows()
        Dim tok As String = Token()
        NewFolio(tok & " report row")
        Dim web As New Site(3)
        web.Get("iKB/Search/QuickSearch.aspx?bp=QuickResult.aspx")
        Dim cs As String = Csid(web.PostBack(New Dictionary(Of String, String) From {{"txtSearch", tok}, {"btnSearch", "Search"}}))
        ' The report takes the search ID as an upper-case CSID parameter.
        Dim html As String = web.Get("iKB/Search/SearchResultCustomReportID.aspx?CSID=" & cs)
        Assert.StartsWith("<html><body><h2>Search Report</h2>", html)
        Assert.Contains("<td>" & tok & " report row</td>", html)
    End Sub

End Class
