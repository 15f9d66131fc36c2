Imports System.IO

Public Class ViewApproveTests

    ''' <summary>A folio with version 1.0 (not live) made by alice (2); every right to Target; Approvers (login, mandatory).</summary>
    Private Shared Function MakeFolio(ByVal Title As String, ByVal Target As String, ByVal ReqdCnt As Integer, ParamArray Approvers() As Integer) As Integer
        ' Inserts the folio and reads back the generated InfoID. ReqdCnt goes into
        ' ReqdApprovalCnt, the value the approval tests vary from 0 to 2.
        Dim iid As Integer = CInt(Site.Db("INSERT INTO tblKBNuggets (Title, ReqdApprovalCnt) VALUES (@p0, @p1) RETURNING InfoID", Title, ReqdCnt))
        ' The version row is written without a Status, so version 1.0 starts out not live and
        ' Status() returns Nothing until approval or go-live sets it.
        Site.Db("INSERT INTO tblKBNuggetVersions (InfoID, Version, CreatedBy) VALUES (@p0, '1.0', 2)", iid)
        ' generate_series(1, 6) writes one security row for each permission number from 1 to 6.
        ' Each row holds the same Target string, for example "{alice};{bob}" as a single value.
        Site.Db("INSERT INTO tblKBNuggetSecurity (InfoID, Permission, Target) SELECT @p0, p, @p1 FROM generate_series(1, 6) p", iid, Target)
        For Each a As Integer In Approvers
            ' Each approver gets one row for version 1.0 with Approved left unset. The disapproval
            ' and checked-out tests read that column back expecting Nothing.
            Site.Db("INSERT INTO tblKBNuggetApproval (InfoID, Version, ApprovalBy, Mandatory) VALUES (@p0, '1.0', @p1, 0)", iid, a)
        Next
        Return iid
    End Function

    ''' <summary>Adds a file to version 1.0 (PageOrder 1 and FileType 0 make it the default page).</summary>
    Private Shared Sub AddFile(ByVal iid As Integer, ByVal Name As String, ByVal Content As String, ByVal PageOrder As Integer, ByVal FileType As Integer)
        ' The content is saved under a unique temp name that keeps only the extension of Name, so
        ' "page.htm" becomes <guid>.htm. The display name is stored separately in FileName.
        Dim p As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & Path.GetExtension(Name))
        File.WriteAllText(p, Content)
        Dim fid As Integer = CInt(Site.Db("INSERT INTO tblKBUploadFiles (FileName, FilePath, UploadedBy) VALUES (@p0, @p1, 2) RETURNING FileID", Name, p))
        ' The view test renders the PageOrder 1 / FileType 0 file inline as the page. It shows the
        ' PageOrder 2 / FileType 1 file as a download link.
        Site.Db("INSERT INTO tblKBNuggetFiles (InfoID, Version, FileID, PageOrder, FileType) VALUES (@p0, '1.0', @p1, @p2, @p3)", iid, fid, PageOrder, FileType)
    End Sub

    ''' <summary>Login records its decision (0 approve, 1 disapprove) in ApproveDlg; returns the page.</summary>
    Private Shared Function Decide(ByVal LoginID As Integer, ByVal iid As Integer, ByVal Choice As Integer) As String
        Dim web As New Site(LoginID)
        ' Loads the dialog that the following PostBack submits to.
        web.Get("iKB/InfoNugget/NuggetEditDialogs/ApproveDlg.aspx?iid=" & iid & "&vn=1.0")
        ' The radio value is inverted: Choice 0 posts "1" and Choice 1 posts "0". The remark holds
        ' &, < and > plus the login ID, so callers can check it comes back encoded, e.g. "remark
        ' &amp; &lt;ok&gt; 3".
        Return web.PostBack(New Dictionary(Of String, String) From {{"rdoApprvlDecision", If(Choice = 0, "1", "0")}, {"txtApprvlDecisionRemarks", "remark & <ok> " & LoginID}}, "lbtnSetApprvlDecision")
    End Function

    Private Shared Function Status(ByVal iid As Integer) As String
        ' MakeFolio creates a single version row. The tests expect Nothing here while that version
        ' has no status.
        Return CStr(Site.Db("SELECT Status FROM tblKBNuggetVersions WHERE InfoID = @p0", iid))
    End Function

    <Fact>
    Public Sub ViewShowsTheVersionsPageFilesAndPermalink()
        Dim iid As Integer = MakeFolio("View " & Guid.NewGuid().ToString("N"), "{alice}", 0)
        AddFile(iid, "page.htm", "<p>Page of folio {InfoID}</p>", 1, 0)
        AddFile(iid, "notes.txt", "notes", 2, 1)
        Dim web As New Site(2)
        ' Requested without vn; LastUrl then shows that the view moved on to a URL carrying
        ' vn=1.0.
        Dim html As String = web.Get("iKB/InfoNugget/NuggetView.aspx?iid=" & iid)
        Assert.Contains("vn=1.0", web.LastUrl)
        ' The {InfoID} placeholder in the page content is rendered as the folio's own ID.
        Assert.Contains("<p>Page of folio " & iid & "</p>", html)
        Assert.Contains("/kb/KB/" & iid & "/1.0/notes.txt'>notes.txt</a>", html)
        Assert.Contains("/kb/KB/" & iid & "/1.0'>Permalink", html)
        ' The permalink path KB/<iid>/1.0 is expected to land back on the view with iid and vn=1.0
        ' in the query.
        web.Get("KB/" & iid & "/1.0")
        Assert.EndsWith("iKB/InfoNugget/NuggetView.aspx?iid=" & iid & "&vn=1.0", web.LastUrl)
        web.Get("iKB/InfoNugget/NuggetView.aspx?iid=999999")
        Assert.EndsWith("NuggetNotFound.htm", web.LastUrl)
    End Sub

    <Fact>
    Public Sub EditAndNewVersionCheckOutDraftsAndOpenTheEditor()
        Dim iid As Integer = MakeFolio("Edit " & Guid.NewGuid().ToString("N"), "{alice}", 0)
        Dim web As New Site(2)
        web.Get("iKB/InfoNugget/NuggetView.aspx?iid=" & iid & "&vn=1.0")
        ' lbtnEdit checks version 1.0 out to login 2 as a row in tblKBTempNuggets. The returned
        ' page links NuggetEdit to that TempID.
        Dim html As String = web.PostBack(Nothing, "lbtnEdit")
        Dim tid As Object = Site.Db("SELECT TempID FROM tblKBTempNuggets WHERE InfoID = @p0 AND Version = '1.0' AND CheckedOutBy = 2", iid)
        Assert.NotNull(tid)
        Assert.Contains("NuggetEdit.aspx?tid=" & CInt(tid) & "&", html)
        ' After 1.0, lbnNewVer offers 1.1. lbnEditNewVer then creates a draft under the number
        ' posted in txtNewVerNo.
        html = web.PostBack(Nothing, "lbnNewVer")
        Assert.Contains("value=""1.1""", html)
        html = web.PostBack(New Dictionary(Of String, String) From {{"txtNewVerNo", "1.1"}}, "lbnEditNewVer")
        tid = Site.Db("SELECT TempID FROM tblKBTempNuggets WHERE InfoID = @p0 AND Version = '1.1'", iid)
        Assert.Contains("NuggetEdit.aspx?tid=" & CInt(tid) & "&", html)
    End Sub

    <Fact>
    Public Sub ApprovalByTheNamedApproverMakesTheVersionLiveAndMailsItsCreator()
        Dim title As String = "Appr" & Guid.NewGuid().ToString("N").Substring(0, 10)
        ' Readable by alice and bob, one approval required, and login 3 as the only approver.
        Dim iid As Integer = MakeFolio(title, "{alice};{bob}", 1, 3)
        Dim html As String = Decide(3, iid, 0)
        ' Apostrophes in the page are turned into &#39; before matching, so the check holds
        ' whether the message uses raw or encoded quotes.
        Assert.Contains("Folio is now &#39;Live&#39;", html.Replace("'", "&#39;"))
        Assert.Contains("<td>remark &amp; &lt;ok&gt; 3</td>", html)
        Assert.Equal("Live", Status(iid))
        ' The creator is login 2, so alice gets the Live notice. Mails returns every .eml in the
        ' folder, and the unique title picks out this test's mail.
        Assert.Contains(Mails(), Function(m) m.Contains("To: alice@example.com") AndAlso m.Contains("Notification of Live: " & title))
    End Sub

    <Fact>
    Public Sub CreatorRequestsApprovalByMailOrGoesLiveFromTheView()
        Dim title As String = "Req" & Guid.NewGuid().ToString("N").Substring(0, 10)
        Dim iid As Integer = MakeFolio(title, "{alice};{bob}", 1, 3)
        Dim web As New Site(2)
        web.Get("iKB/InfoNugget/NuggetView.aspx?iid=" & iid & "&vn=1.0")
        ' The creator asks for approval, and the request mail goes to bob, the named approver.
        Assert.Contains("Email has been sent", web.PostBack(Nothing, "lbtnReqApprvl"))
        Assert.Contains(Mails(), Function(m) m.Contains("To: bob@example.com") AndAlso m.Contains("Request for Approval: " & title))
        ' With the required count at 0, lbtnGoLive makes the version live with no approvals. The
        ' view is reloaded first so the postback runs against the updated folio.
        Site.Db("UPDATE tblKBNuggets SET ReqdApprovalCnt = 0 WHERE InfoID = @p0", iid)
        web.Get("iKB/InfoNugget/NuggetView.aspx?iid=" & iid & "&vn=1.0")
        web.PostBack(Nothing, "lbtnGoLive")
        Assert.Equal("Live", Status(iid))
    End Sub

    ''' <summary>The mails in the pickup folder (src/App_Data/run/mail).</summary>
    Private Shared Function Mails() As IEnumerable(Of String)
        Dim dir As String = AppContext.BaseDirectory
        ' Walks up from the test binaries one folder at a time until a parent holding src/App_Data
        ' is found.
        While Not Directory.Exists(Path.Combine(dir, "src", "App_Data"))
            dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar))
        End While
        ' Select is deferred, so the files are read only when the caller enumerates the result.
        Return Directory.GetFiles(Path.Combine(dir, "src", "App_Data", "run", "mail"), "*.eml").Select(Function(f) File.ReadAllText(f))
    End Function

    <Fact>
    Public Sub LoginWithoutRightsIsSentToNoAccess()
        Dim iid As Integer = MakeFolio("Closed " & Guid.NewGuid().ToString("N"), "{alice}", 0)
        ' Only alice holds rights on this folio, so login 3 has none.
        Dim web As New Site(3)
        Dim html As String = web.Get("iKB/InfoNugget/NuggetView.aspx?iid=" & iid & "&vn=1.0")
        ' The response points to NoAccess with per=5 and the folio's iid and version. The title
        ' must not appear anywhere in it.
        Assert.Contains("NoAccess.aspx?per=5&iid=" & iid & "&vn=1.0", html)
        Assert.DoesNotContain("Closed ", html)
        html = web.Get("iKB/InfoNugget/NoAccess.aspx?per=5&iid=" & iid & "&vn=1.0")
        ' Newlines become spaces because "." in the pattern does not cross line feeds without
        ' Singleline.
        Assert.Matches("View</span>.*" & iid & "</span>.*1.0</span>", html.Replace(vbLf, " "))
        Assert.Contains(">Edit</span>", web.Get("iKB/InfoNugget/NoAccess2.aspx?per=2&iid=" & iid & "&ver=1.0"))
    End Sub

    <Fact>
    Public Sub DetailsShowTheVersionsPhases()
        Dim id As String = Guid.NewGuid().ToString("N")
        ' The title carries &, < and > to check that each page encodes it. Login 3 is added as
        ' approver so the approval tab has a row.
        Dim iid As Integer = MakeFolio("Details & <draft> " & id, "{alice}", 0, 3)
        Site.Db("UPDATE tblKBNuggetApproval SET Remarks = 'fine & <ok>' WHERE InfoID = @p0", iid)
        AddFile(iid, "notes.txt", "notes", 2, 1)
        ' This name holds ', &, " and < >, and the files list and image tooltip must each encode
        ' every one of them.
        AddFile(iid, "O'Brien & ""Co"" <draft>.png", "png", 3, 1)
        ' The tooltip check below expects "(40 x 30)" from the second and third fields of this
        ' value.
        Site.Db("UPDATE tblKBUploadFiles SET FileInfo = '3;40;30' WHERE FileID IN (SELECT FileID FROM tblKBNuggetFiles WHERE InfoID = @p0)", iid)
        Dim web As New Site(2)
        Assert.Contains("Details &amp; &lt;draft&gt; " & id, web.Get("iKB/InfoNugget/NuggetDetails.aspx?iid=" & iid & "&vn=1.0"))
        ' The version is URL-escaped in the query, and the dialog echoes it HTML-encoded beside
        ' the title.
        Assert.Contains("Details &amp; &lt;draft&gt; " & id & " (1.0 &lt;draft&gt; &amp; co)", New Site(2).Get("iKB/InfoNugget/NuggetEditDialogs/ApproveDlg.aspx?iid=" & iid & "&vn=" & Uri.EscapeDataString("1.0 <draft> & co")))
        Assert.Contains("<td>O&#39;Brien &amp; &quot;Co&quot; &lt;draft&gt;.png</td>", web.PostBack(Nothing, "lbtnFiles"))
        Assert.Contains("title='O&#39;Brien &amp; &quot;Co&quot; &lt;draft&gt;.png (40 x 30)'", web.PostBack(Site.Fields("rdoFileFilter", "Images"), "rdoFileFilter$2"))
        ' bob has no right to the approval and subscription settings
        Assert.DoesNotMatch("id=""(lbtnApprvlSttg|lbtnSubscription)""", New Site(3).Get("iKB/InfoNugget/NuggetDetails.aspx?iid=" & iid & "&vn=1.0"))
        ' Back on alice's session, which can open the approval settings that bob cannot see.
        Assert.Contains("<td>fine &amp; &lt;ok&gt;</td>", web.PostBack(Nothing, "lbtnApprvlSttg"))
        Assert.Contains("<td>{alice}</td>", web.PostBack(Nothing, "lbtnSec"))
    End Sub

    <Fact>
    Public Sub GoLiveWaitsForTheRequiredCountAndDisapprovalResetsApprovals()
        ' Two approvals required, with logins 1, 2 and 3 as approvers.
        Dim iid As Integer = MakeFolio("Count " & Guid.NewGuid().ToString("N"), "{alice};{bob}", 2, 1, 2, 3)
        Assert.Contains("Approval decision saved", Decide(3, iid, 0))
        ' One approval is not enough, so the status stays unset.
        Assert.Null(Status(iid))
        Assert.Contains("Disapproval decision saved", Decide(2, iid, 1))
        ' Login 2's disapproval clears login 3's earlier approval back to NULL.
        Assert.Null(Site.Db("SELECT Approved FROM tblKBNuggetApproval WHERE InfoID = @p0 AND ApprovalBy = 3", iid))
        Decide(3, iid, 0)
        Decide(1, iid, 0)
        ' Logins 3 and 1 have now approved, yet the version is still not live. It only becomes
        ' live once login 2 also approves.
        Assert.Null(Status(iid))
        Decide(2, iid, 0)
        Assert.Equal("Live", Status(iid))
    End Sub

    <Fact>
    Public Sub ACheckedOutVersionCannotBeApproved()
        Dim iid As Integer = MakeFolio("Out " & Guid.NewGuid().ToString("N"), "{alice};{bob}", 1, 3)
        ' A draft of version 1.0 checked out by login 2 is what blocks the approval below.
        Site.Db("INSERT INTO tblKBTempNuggets (InfoID, Version, CreatedBy, CheckedOutBy) VALUES (@p0, '1.0', 2, 2)", iid)
        Assert.Contains("Unable to approve folio as it has been checked for editing", Decide(3, iid, 0))
        Assert.Null(Site.Db("SELECT Approved FROM tblKBNuggetApproval WHERE InfoID = @p0", iid))
        Assert.Null(Status(iid))
    End Sub

End Class
