Imports System.Net.Http
Imports System.Text.RegularExpressions

''' <summary>Page layout of a draft, the file and image pickers, and editing one HTML file of a folio.</summary>
Public Class EditorTests

    ''' <summary>
    ''' Reads back what the page's top-level editor holds. The RadEditor stub writes its Content
    ''' HTML-encoded inside a textarea named by its UniqueID, so the capture holds no '&lt;' and
    ''' decoding restores it: &amp;lt;p&amp;gt;Hi&amp;lt;/p&amp;gt; gives &lt;p&gt;Hi&lt;/p&gt;.
    ''' With no such textarea, as for a nested editor named rtec$rte, the match fails and the result
    ''' is an empty string.
    ''' </summary>
    Private Shared Function Editor(ByVal Html As String) As String
        Return Net.WebUtility.HtmlDecode(Regex.Match(Html, "<textarea name=""edtRT""[^>]*>([^<]*)</textarea>").Groups(1).Value)
    End Function

    ''' <summary>A folio (version v1) made by SQL, with no security rows.</summary>
    Private Shared Function NewFolio(ByVal Title As String) As Integer
        ' RETURNING gives the new InfoID that the version row then uses. The version is left as a
        ' Draft by login 1, the status in which RichTextAttach lets a page be saved.
        Dim iid As Integer = CInt(Site.Db("INSERT INTO tblKBNuggets (Title, LatestVer) VALUES (@p0, 'v1') RETURNING InfoID", Title))
        Site.Db("INSERT INTO tblKBNuggetVersions (InfoID, Version, Status, CreatedBy) VALUES (@p0, 'v1', 'Draft', 1)", iid)
        Return iid
    End Function

    ''' <summary>
    ''' The draft is created and checked out by login 1, so login 1 may save its layout and login 3,
    ''' which is neither, is refused.
    ''' </summary>
    <Fact>
    Public Sub SavedLayoutBecomesTheDraftsDefaultPage()
        Dim tid As Integer = CInt(Site.Db("INSERT INTO tblKBTempNuggets (Title, CreatedBy, CheckedOutBy) VALUES ('layout draft', 1, 1) RETURNING TempID"))
        Dim web As New Site(1)
        ' The + and %20 in the URL and the entities in the text would change if the save
        ' URL-decoded or HTML-decoded the posted field, and the comparison on reopening would then
        ' fail.
        Dim page As String = "<h1>Layout " & tid & "</h1><p>Search /kb?q=C++%20tips &amp; mark it &lt;b&gt;</p>"   ' stored as typed, not decoded
        web.Get("iKB/InfoNugget/NuggetEditDialogs/PageLayout.aspx?tid=" & tid)
        web.PostBack(Site.Fields("edtRT", "<p>First try</p>"), "edtRT", "save")
        ' SaveOK() in the response is the page's sign of a successful save; this second save posts
        ' the layout that is checked later.
        Assert.Contains("<script>SaveOK()</script>", web.PostBack(New Dictionary(Of String, String) From {{"edtRT", page}}, "edtRT", "save"))
        ' A draft's default page is its file with FileType 0 at PageOrder 1.
        Assert.NotNull(Site.Db("SELECT FileID FROM tblKBTempNuggetFiles WHERE TempID = @p0 AND FileType = 0 AND PageOrder = 1", tid))
        Assert.Equal(1L, Site.Db("SELECT COUNT(*) FROM tblKBTempNuggetFiles WHERE TempID = @p0 AND Flag & 2 = 0", tid))   ' the second save replaced the first
        ' Opening the layout again loads the default page into the editor.
        Assert.Equal(page, Editor(web.Get("iKB/InfoNugget/NuggetEditDialogs/PageLayout.aspx?tid=" & tid)))
        ' A login that may not edit the draft is told so, not that the layout is saved.
        Dim other As New Site(3)
        ' Login 3 opens the page first so that its postback carries the page's own form state.
        other.Get("iKB/InfoNugget/NuggetEditDialogs/PageLayout.aspx?tid=" & tid)
        Assert.DoesNotContain("<script>SaveOK()</script>", other.PostBack(Site.Fields("edtRT", "<p>Not mine</p>"), "edtRT", "save"))
        Assert.Contains("do not have the necessary permissions", other.LastHtml)
    End Sub

    <Fact>
    Public Sub LayoutTemplateLoadsForAnAdminAndTheDraftsOwnPageForItsAuthor()
        ' The Plain layout template is chosen by its FileID, the value that the ddlViewTemplates
        ' list posts.
        Dim plain As String = CStr(Site.Db("SELECT FileID FROM tblKBViewTemplates WHERE ViewTemplateID = 'Plain'"))
        Dim admin As New Site(1)
        admin.Get("iKB/InfoNugget/NuggetEditDialogs/PageLayout.aspx?tid=" & CInt(Site.Db("INSERT INTO tblKBTempNuggets (Title, CreatedBy, CheckedOutBy) VALUES ('layout admin', 1, 1) RETURNING TempID")))
        ' Posting btnLoad with the Plain FileID loads the template's heading into the editor for
        ' login 1, the draft's creator.
        Assert.Contains("<h1>Heading</h1>", Editor(admin.PostBack(Site.Fields("ddlViewTemplates", plain, "btnLoad", "Load"))))
        ' Login 2 may load the page saved for its own draft, but the Plain template is refused to
        ' it.
        Dim tid As Integer = NuggetEditTests.NewDraft(2, "layout own")
        Dim web As New Site(2)
        web.Get("iKB/InfoNugget/NuggetEditDialogs/PageLayout.aspx?tid=" & tid)
        web.PostBack(Site.Fields("edtRT", "<p>Own page</p>"), "edtRT", "save")
        web.Get("iKB/InfoNugget/NuggetEditDialogs/PageLayout.aspx?tid=" & tid)
        ' This is the FileID of the page just saved for the draft, which is offered in the same
        ' list.
        Dim own As String = CStr(Site.Db("SELECT FileID FROM tblKBTempNuggetFiles WHERE TempID = @p0", tid))
        Assert.Contains("do not have access", web.PostBack(Site.Fields("ddlViewTemplates", plain, "btnLoad", "Load")))
        Assert.Equal("<p>Own page</p>", Editor(web.PostBack(Site.Fields("ddlViewTemplates", own, "btnLoad", "Load"))))
    End Sub

    <Fact>
    Public Sub TemplatesAreOfferedToEveryLoginWithTheDefaultPreview()
        ' The \D after the 1 makes cfid exactly 1, so cfid=10 or cfid=12 would not match.
        Assert.Matches("cfid=1\D", New Site(2).Get("iKB/InfoNugget/ExtFunc/RichTextTemplateSelector.aspx?tid=TemplateNugget"))
        Dim img As Byte() = New Site(2).GetBytes("iKB/InfoNugget/ExtFunc/ThumbnailAccessViaIID.aspx?iid=1&fn=TemplatePreview&diid=2&dfn=NoPreview")
        ' A PNG file starts with one non-ASCII byte followed by the letters PNG. Bytes 1 to 3
        ' therefore show that an image came back, not an error page.
        Assert.Equal("PNG", Text.Encoding.ASCII.GetString(img, 1, 3))
    End Sub

    <Fact>
    Public Sub FileSelectorListsAnotherFoliosFilesThroughItsCategory()
        ' The category's Target is {Everyone}, so login 2 can reach the folio through it.
        Dim cat As Integer = CInt(Site.Db("INSERT INTO tblKBCategories (Name, Target, ParentCategoryID, CategoryDepth, Flag) VALUES ('selector cat', '{Everyone}', 1, 1, 0) RETURNING CategoryID"))
        ' The &, < and > in the title check that the selector HTML-encodes it.
        Dim iid As Integer = NewFolio("selector other & <draft> " & cat)
        Site.Db("INSERT INTO tblKBNuggetCategory (InfoID, CategoryID) VALUES (@p0, @p1); INSERT INTO tblKBNuggetSecurity (InfoID, Permission, Target) VALUES (@p0, 5, '{Everyone}')", iid, cat)
        ' In one statement, the CTE inserts the upload row and links its new FileID to version v1
        ' of the folio.
        Site.Db("WITH f AS (INSERT INTO tblKBUploadFiles (FileName) VALUES ('linked.txt') RETURNING FileID) INSERT INTO tblKBNuggetFiles (InfoID, Version, FileID) SELECT @p0, 'v1', FileID FROM f", iid)
        Dim web As New Site(2)
        web.Get("iKB/InfoNugget/ExtFunc/FileSelector.aspx?cid=tbc&iid=-1&cv=2&lid=-1&lcid=-1")
        ' Picking the category posts back through cpNuggetCat, after which the category's folios
        ' are listed.
        web.PostBack(Site.Fields("cpNuggetCat", CStr(cat)), "cpNuggetCat")
        ' In the href the __doPostBack quotes appear as &#39;, so the capture stops at the first &
        ' and yields the UniqueID of the link button whose text starts with the folio's title.
        Dim pick As String = Regex.Match(web.LastHtml, "__doPostBack\(&#39;([^&]*lbtnSelectInfoNugget)&#39;,&#39;&#39;\)"">selector other").Groups(1).Value
        ' Selecting that folio lists its files as FileAccess links carrying its InfoID and the
        ' file name.
        Assert.Contains("FileAccess.aspx?iid=" & iid & "&fn=linked.txt", web.PostBack(Nothing, pick))
        Assert.Contains(">selector other &amp; &lt;draft&gt; " & cat & "</a>", web.LastHtml)
        Assert.Matches("lbtnSelectInfoNugget&#39;,&#39;&#39;\)"">selector other", web.PostBack(Nothing, "lbtnPickInfoNugget"))   ' the title lists the category's folios again
    End Sub

    <Fact>
    Public Sub ImagePickersShowAStoredFileNameAsText()
        Dim cat As Integer = CInt(Site.Db("INSERT INTO tblKBCategories (Name, Target, ParentCategoryID, CategoryDepth, Flag) VALUES ('picker cat', '{Everyone}', 1, 1, 0) RETURNING CategoryID"))
        Dim iid As Integer = NewFolio("picker & folio " & cat)
        Site.Db("INSERT INTO tblKBNuggetCategory (InfoID, CategoryID) VALUES (@p0, @p1); INSERT INTO tblKBNuggetSecurity (InfoID, Permission, Target) VALUES (@p0, 5, '{Everyone}')", iid, cat)
        Site.Db("WITH f AS (INSERT INTO tblKBUploadFiles (FileName, FileInfo) VALUES ('O''Brien & ""Co"" <draft>.png', '99;40;30') RETURNING FileID) INSERT INTO tblKBNuggetFiles (InfoID, Version, FileID) SELECT @p0, 'v1', FileID FROM f", iid)
        ' The stored name holds an apostrophe, double quotes, & and angle brackets, each expected
        ' encoded in the title. The size comes from FileInfo '99;40;30': its second and third
        ' fields give 40 x 30 and the 99 is left out.
        Dim title As String = "title='O&#39;Brien &amp; &quot;Co&quot; &lt;draft&gt;.png (40 x 30)'"
        Assert.Contains(title, New Site(1).Get("iKB/InfoNugget/ExtFunc/ThumbnailSelector.aspx?cid=tbc&iid=" & iid & "&cv=1"))
        Dim web As New Site(2)
        ' ControlsExample hosts the picker inside a control named tv, so its field and event names
        ' take the tv$ prefix.
        web.Get("iKB/ControlsExample.aspx?iid=1")
        web.PostBack(Site.Fields("tv$cpNuggetCat", CStr(cat)), "tv$cpNuggetCat")
        Assert.Contains(title, web.PostBack(Nothing, Regex.Match(web.LastHtml, "__doPostBack\(&#39;([^&]*lbtnSelectInfoNugget)&#39;,&#39;&#39;\)"">picker &amp; folio").Groups(1).Value))
    End Sub

    <Fact>
    Public Sub ThumbnailViewersHostPastesTheClickedImageIntoItsEditor()
        Dim html As String = New Site(2).Get("iKB/ControlsExample.aspx?iid=1")
        ' The nested editor's name is its UniqueID, with $, and its id is the ClientID, with _, as
        ' the RadEditor stub renders them.
        Assert.Contains("<textarea name=""rtec$rte"" id=""rtec_rte""", html)
        ' pasteHtml comes from the client script that the RadEditor stub registers; it inserts at
        ' the textarea's selection.
        Assert.Contains("function InsertImg(html) { getRadEditorObject('rtec_rte').pasteHtml(html); }", html)
    End Sub

    <Fact>
    Public Sub FileUploadedInTheSelectorIsListedAndCanBeRemoved()
        Dim iid As Integer = NewFolio("selector folio")
        Dim web As New Site(1)
        web.Get("iKB/InfoNugget/ExtFunc/FileSelector.aspx?cid=tbc&iid=" & iid & "&cv=1&lid=-1&lcid=-1")
        ' Posting __EVENTTARGET lbtnAddFile with chkInsOnUpl checked uploads the file and asks for
        ' it to be inserted at once.
        Dim upload As Dictionary(Of String, String) = Site.Fields("__EVENTTARGET", "lbtnAddFile", "chkInsOnUpl", "on")
        ' The file name mixes an apostrophe, & and <, to test each way the page writes it.
        Dim html As String = web.PostFile(upload, "RadUploadKB", "O'Brien & <draft>.txt", Text.Encoding.UTF8.GetBytes("some notes"))
        Dim fid As Object = Site.Db("SELECT FileID FROM tblKBNuggetFiles WHERE InfoID = @p0 AND Version = 'v1'", iid)
        ' inserted at once on upload, and listed
        Assert.Contains("FileAccess.aspx?fileID=" & CInt(fid) & """, ""O\u0027Brien & \u003cdraft\u003e.txt"");self.close();</script>", html)
        Assert.Contains("FileAccess.aspx?fileid=" & CInt(fid) & """, ""O\u0027Brien &amp; \u003cdraft\u003e.txt"");self.close();'>O&#39;Brien &amp; &lt;draft&gt;.txt</a>", html)
        ' This is the postback target of the listed file's delete link.
        Dim del As String = Regex.Match(html, "__doPostBack\(&#39;([^&]*lbtnDelFile)&#39;").Groups(1).Value
        ' After the delete the name appears nowhere in the response, and no file row stays linked
        ' to the folio.
        Assert.DoesNotContain("Brien", web.PostBack(Nothing, del))
        Assert.Null(Site.Db("SELECT FileID FROM tblKBNuggetFiles WHERE InfoID = @p0", iid))
        ' a draft's upload
        web.Get("iKB/InfoNugget/ExtFunc/FileSelector.aspx?cid=tbc&iid=-1&cv=1&tm=" & NuggetEditTests.NewDraft(1, "selector draft"))
        ' With iid=-1 and the draft's TempID in tm, the same upload goes to the draft and still
        ' ends in the closing script with the name.
        html = web.PostFile(upload, "RadUploadKB", "O'Brien & <draft>.txt", Text.Encoding.UTF8.GetBytes("draft notes"))
        Assert.Contains("""O\u0027Brien & \u003cdraft\u003e.txt"");self.close();</script>", html)
    End Sub

    <Fact>
    Public Sub HtmlFileSavedInRichTextAttachHoldsTheNewText()
        ' iid=-1 makes a new folio from the QuickAdd template and reopens the page on it.
        Dim web As New Site(1)
        web.Get("iKB/InfoNugget/ExtFunc/RichTextAttach.aspx?iid=-1&tid=QuickAdd&cid=x&PB=0")
        ' The new InfoID is read from the URL the page ends on after reopening itself.
        Dim iid As Integer = CInt(Regex.Match(web.LastUrl, "iid=(\d+)").Groups(1).Value)
        Assert.True(iid > 1)
        ' The first save makes a new HTML file for the folio and reports Saved.
        Assert.Contains("Saved", web.PostBack(New Dictionary(Of String, String) From {{"edtRT", "<p>First " & iid & "</p>"}}, "lbtnSave"))
        Assert.Contains("window.opener.__doPostBack('x'", web.LastHtml)   ' a new file posts its opener back
        ' The saved page is the folio's file with FileType 2 at PageOrder 0.
        Dim fid As Integer = CInt(Site.Db("SELECT FileID FROM tblKBNuggetFiles WHERE InfoID = @p0 AND PageOrder = 0 AND FileType = 2", iid))
        ' Saving over the file (fid given) replaces its text; Revert reloads what is saved.
        web.Get("iKB/InfoNugget/ExtFunc/RichTextAttach.aspx?iid=" & iid & "&fid=" & fid & "&cid=x&PB=0")
        Assert.Equal("<p>First " & iid & "</p>", Editor(web.LastHtml))
        ' The &lt; and %25 check that the saved text is neither HTML-decoded nor URL-decoded.
        Dim second As String = "<p>Second " & iid & ": 1+1 &lt; 3 at 100%25</p>"
        ' Saving over an existing file, unlike the first save, does not post the opener back.
        Assert.DoesNotContain("__doPostBack('x'", web.PostBack(New Dictionary(Of String, String) From {{"edtRT", second}}, "lbtnSave"))
        ' Revert drops the posted 'unsaved' text and shows the saved second text again.
        Assert.Equal(second, Editor(web.PostBack(New Dictionary(Of String, String) From {{"edtRT", "unsaved"}}, "lbtnRevert")))
        ' A save refused while the version is live does not hold back the next one.
        Site.Db("UPDATE tblKBNuggetVersions SET Status = 'Live' WHERE InfoID = @p0", iid)
        ' While the version is Live the save is refused and no Saved message is shown.
        Assert.Contains("cannot edit a LIVE folio", web.PostBack(Nothing, "lbtnSave"))
        Assert.DoesNotContain(">Saved<", web.LastHtml)
        Site.Db("UPDATE tblKBNuggetVersions SET Status = 'Draft' WHERE InfoID = @p0", iid)
        ' Once the version is back at Draft, Save and close succeeds and closes the window, so the
        ' refused save held nothing back.
        Assert.DoesNotContain("LIVE", web.PostBack(Nothing, "lbtnSaveNClose"))
        Assert.Contains("self.close()", web.LastHtml)
        ' A second new page takes the same default name: the save fails, and Save and close keeps the window open.
        web.Get("iKB/InfoNugget/ExtFunc/RichTextAttach.aspx?iid=" & iid & "&cid=x&PB=0")
        ' Without fid the page starts a new file under the default name the first save already
        ' took, so the clash is reported.
        Assert.Contains("already being used", web.PostBack(Nothing, "lbtnSaveNClose"))
        Assert.DoesNotContain("self.close()", web.LastHtml)
    End Sub

    <Fact>
    Public Sub RichTextAttachRefusesALoginWithoutEditRights()
        Dim iid As Integer = NewFolio("locked folio")
        ' Login 3 opens a folio that has no security rows.
        Dim html As String = New Site(3).Get("iKB/InfoNugget/ExtFunc/RichTextAttach.aspx?iid=" & iid & "&cid=x&PB=0")
        Assert.Contains("do not have permissions", html)
        ' No textarea means the editor is not rendered at all for this login.
        Assert.DoesNotContain("<textarea", html)
    End Sub

End Class
