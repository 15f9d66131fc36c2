Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions

Public Class FilesTests
    ''' <summary>
    ''' Path prefix shared by every file endpoint these tests call. Site resolves it against its
    ''' base URL, as the expected link in the external-access test shows (Site.BaseUrl &amp;
    ''' ExtFunc).
    ''' </summary>
    Private Const ExtFunc As String = "iKB/InfoNugget/ExtFunc/"

    ''' <summary>Attaches a file through QuickAttach (iid below 1 makes a new folio from QuickAdd); returns the new folio's InfoID and the file's FileID.</summary>
    Private Shared Function QuickAttach(ByVal web As Site, ByVal FileName As String, ByVal Bytes As Byte(), ByRef FileID As Integer) As Integer
        ' PostFile takes no URL, so it posts to the page this GET loaded. Without the GET there is
        ' no attach form to post back to. iid=-1 makes every call start a new folio.
        web.Get(ExtFunc & "QuickAttach.aspx?tid=QuickAdd&iid=-1&fid=qa1&PB=0&FL=1&PUA=0")
        Dim html As String = web.PostFile(New Dictionary(Of String, String) From {{"btnAttach", "Attach File"}, {"txtFileDetails", "d " & FileName}}, "RadUploadKB", FileName, Bytes)
        ' The response sets hidden fields through script, and the regex takes the digits assigned
        ' to each. If the upload failed and the script is absent, Groups(1).Value is "" and CInt
        ' throws, so the test fails here rather than later.
        FileID = CInt(Regex.Match(html, "\['qa1_hfilefld'\]\.value='(\d+)'").Groups(1).Value)
        Return CInt(Regex.Match(html, "\['qa1_hfld'\]\.value='(\d+)'").Groups(1).Value)
    End Function

    ''' <summary>A 40x30 red PNG.</summary>
    Friend Shared ReadOnly Png As Byte() = Convert.FromBase64String("iVBORw0KGgoAAAANSUhEUgAAACgAAAAeCAIAAADRv8uKAAAAK0lEQVR4nO3NMQ0AAAgDsN3zLwpZyICjSf9m2hMRi8VisVgsFovFYvHfeAGcOgd9/Wl9SQAAAABJRU5ErkJggg==")

    <Fact>
    Public Sub QuickAttachedFileIsListedAndServedByteForByte()
        ' Site(2) acts as login 2, which is why the usage-log count below filters on LoginID=2.
        Dim web As New Site(2)
        ' A new GUID per run makes the content unique, so the byte comparison cannot pass on an
        ' earlier run's file.
        Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes("attach " & Guid.NewGuid().ToString())
        Dim fid As Integer
        ' The space and the plus sign in the name exercise URL encoding on both the listing and
        ' the by-name fetch.
        Dim iid As Integer = QuickAttach(web, "files list+1.txt", bytes, fid)
        Assert.Contains("files list+1.txt", web.Get(ExtFunc & "FileList.aspx?iid=" & iid))
        Assert.Equal(bytes, web.GetBytes(ExtFunc & "FileAccess.aspx?fileid=" & fid))
        ' Exactly one log row follows the single FileAccess download above; the listing page did
        ' not add one.
        Assert.Equal(1L, Site.Db("SELECT COUNT(*) FROM tblKBUsageLogs WHERE FileID=@p0 AND LoginID=2", fid))
        ' a link by name alone in a folio shown without its version
        web.Referrer("iKB/InfoNugget/NuggetView.aspx?iid=" & iid)
        ' WebUtility.UrlEncode turns "files list+1.txt" into "files+list%2B1.txt", so the server
        ' must decode "+" as a space and "%2B" as a plus to find the file.
        Assert.Equal(bytes, web.GetBytes(ExtFunc & "FileAccess.aspx?fn=" & WebUtility.UrlEncode("files list+1.txt")))
    End Sub

    <Fact>
    Public Sub UploadedImageHasAThumbnail()
        Dim web As New Site(2)
        Dim fid As Integer
        Dim iid As Integer = QuickAttach(web, "files-thumb.png", Png, fid)
        ' The endpoint returns the image built for the file, not the file itself.
        Dim thumb As Byte() = web.GetBytes(ExtFunc & "ThumbnailAccess.aspx?fileid=" & fid)
        ' Bytes 1 to 3 of any PNG signature are the ASCII letters "PNG", so this checks that a PNG
        ' image came back.
        Assert.Equal("PNG", Text.Encoding.ASCII.GetString(thumb, 1, 3))
        ' Different bytes show the thumbnail was re-encoded rather than the upload served back.
        Assert.NotEqual(Png, thumb)
        ' by folio and name prefix, and the default image when the folio has no such image
        Assert.Equal(thumb, web.GetBytes(ExtFunc & "ThumbnailAccessViaIID.aspx?iid=" & iid & "&fn=files-thu"))
        ' "none" matches no file, so the result comes from the diid/dfn fallback, here pointed at
        ' the same folio and prefix.
        Assert.Equal(thumb, web.GetBytes(ExtFunc & "ThumbnailAccessViaIID.aspx?iid=" & iid & "&fn=none&diid=" & iid & "&dfn=files-thu"))
        ' A picture that no image reader opens gets no thumbnail, and is still stored.
        Dim scanID As Integer, notPng As Byte() = Text.Encoding.UTF8.GetBytes("not a picture")
        ' The returned InfoID is ignored; because iid=-1, this file lands in a further new folio.
        QuickAttach(web, "scan.png", notPng, scanID)
        Assert.Equal(notPng, web.GetBytes(ExtFunc & "FileAccess.aspx?fileid=" & scanID))
        ' from the rich text attach page, from a nested thumbnail without a version, and a draft's from the page layout
        web.Referrer(ExtFunc & "RichTextAttach.aspx?iid=" & iid)
        ' v1.00.00 is the version the new folio gets, the same value the draft row below uses.
        Assert.Equal(thumb, web.GetBytes(ExtFunc & "ThumbnailAccess.aspx?iid=" & iid & "&vn=v1.00.00&fn=files-thumb.png"))
        web.Referrer(ExtFunc & "ThumbnailAccess.aspx?iid=" & iid)
        ' No iid or fileid is given: the folio comes from the Referer, which is itself a
        ' ThumbnailAccess URL for this folio.
        Assert.Equal(thumb, web.GetBytes(ExtFunc & "ThumbnailAccess.aspx?fn=files-thumb.png"))
        ' RETURNING hands back the generated TempID of a draft of this folio, checked out by login
        ' 2.
        Dim tid As Integer = CInt(Site.Db("INSERT INTO tblKBTempNuggets (InfoID, Version, Title, CreatedBy, CheckedOutBy) VALUES (@p0, 'v1.00.00', 'thumbnail temp', 2, 2) RETURNING TempID", iid))
        ' The draft grants Permission 2 to a target, while the folio's own security is moved to
        ' another login's target. Any success below must therefore come through the draft's rules,
        ' not the folio's.
        Site.Db("INSERT INTO tblKBTempNuggetFiles (TempID, FileID) VALUES (@p0, @p1); INSERT INTO tblKBTempNuggetSecurity (TempID, Permission, Target) VALUES (@p0, 2, 'c{alice}'); UPDATE tblKBNuggetSecurity SET Target='c{bob}' WHERE InfoID=@p2", tid, fid, iid)
        web.Referrer("iKB/InfoNugget/NuggetEditDialogs/PageLayout.aspx?tid=" & tid)
        ' The Referer names the same draft as tid, through its page-layout dialog.
        Assert.Equal(thumb, web.GetBytes(ExtFunc & "ThumbnailAccess.aspx?fileid=" & fid & "&tid=" & tid))
    End Sub

    <Fact>
    Public Sub PageServedForExternalAccessPointsItsImagesAtThisFolio()
        Dim web As New Site(2)
        Dim fid As Integer
        ' The page links an image in folio 1 at version v0. Serving it for external access must
        ' repoint that link at this folio.
        Dim iid As Integer = QuickAttach(web, "files-page.htm", Text.Encoding.UTF8.GetBytes("<img src=""/kb/" & ExtFunc & "FileAccess.aspx?iid=1&fn=pic.png&vn=v0"">"), fid)
        ' Reads the version the check-in actually assigned, so the expected link need not
        ' hard-code it.
        Dim vn As String = CStr(Site.Db("SELECT Version FROM tblKBNuggetFiles WHERE FileID=@p0", fid))
        ' The site-relative "/kb/..." source becomes absolute under Site.BaseUrl. Its iid and vn
        ' are replaced by this folio's values, while fn=pic.png is kept.
        Assert.Contains("<img src=""" & Site.BaseUrl & ExtFunc & "FileAccess.aspx?iid=" & iid & "&fn=pic.png&vn=" & vn & """>", web.Get(ExtFunc & "FileAccess.aspx?fileid=" & fid & "&extAcc=1"))
    End Sub

    <Fact>
    Public Sub LoginWithoutRightsIsRefused()
        Dim fid As Integer
        ' The Site that creates the folio is not kept; only the ids are needed.
        Dim iid As Integer = QuickAttach(New Site(2), "files-secret.txt", Text.Encoding.UTF8.GetBytes("secret"), fid)
        ' the QuickAdd folio lets everyone view: another login reads it
        Assert.Equal("secret", New Site(3).Get(ExtFunc & "FileAccess.aspx?iid=" & iid & "&fn=files-secret.txt"))
        ' Narrows the folio's security target so that login 3 no longer matches it.
        Site.Db("UPDATE tblKBNuggetSecurity SET Target='c{alice}' WHERE InfoID=@p0", iid)
        ' from the file's permalink too, the refusal opens NoAccess.aspx
        Dim html As String = New Site(3).Get("KB/" & iid & "/" & CStr(Site.Db("SELECT Version FROM tblKBNuggetFiles WHERE FileID=@p0", fid)) & "/files-secret.txt")
        Assert.Contains("/kb/iKB/InfoNugget/NoAccess.aspx?per=5&iid=" & iid, html)
        ' Removing the file name first means "secret" can only match if the file's content leaked
        ' into the page.
        Assert.DoesNotContain("secret", html.Replace("files-secret", ""))
        ' With Site(0) the response is the login page rather than the file.
        Assert.Contains("Security/login.aspx", New Site(0).Get(ExtFunc & "FileAccess.aspx?fileid=" & fid))
    End Sub

    <Fact>
    Public Sub MissingFileAndTempFileRules()
        Dim web As New Site(2)
        Dim fid As Integer
        Dim iid As Integer = QuickAttach(web, "files-temp.txt", Text.Encoding.UTF8.GetBytes("temp copy"), fid)
        ' The folio exists but has no file of that name.
        Assert.Contains("No such file available", web.Get(ExtFunc & "FileAccess.aspx?iid=" & iid & "&fn=files-none.txt"))
        Dim tid As Integer = CInt(Site.Db("INSERT INTO tblKBTempNuggets (InfoID, Version, Title, CreatedBy, CheckedOutBy) VALUES (@p0, 'v1.00.00', 'file temp', 2, 2) RETURNING TempID", iid))
        ' The draft's security lists a target for login 2 only.
        Site.Db("INSERT INTO tblKBTempNuggetFiles (TempID, FileID) VALUES (@p0, @p1); INSERT INTO tblKBTempNuggetSecurity (TempID, Permission, Target) VALUES (@p0, 2, 'c{alice}')", tid, fid)
        ' The file is fetched by id within draft tid.
        Assert.Equal("temp copy", web.Get(ExtFunc & "FileAccess.aspx?fileid=" & fid & "&tid=" & tid))
        web.Referrer("iKB/InfoNugget/NuggetEditDialogs/PageLayout.aspx?tid=" & tid)
        ' The file is fetched by name; the draft comes from tid, with the page-layout Referer of
        ' the same draft.
        Assert.Equal("temp copy", web.Get(ExtFunc & "FileAccess.aspx?fn=files-temp.txt&tid=" & tid))
        ' bob may view the folio but not the draft
        Assert.Contains("you do not have access to the file", New Site(3).Get(ExtFunc & "FileAccess.aspx?fileid=" & fid & "&tid=" & tid))
    End Sub

    <Fact>
    Public Sub QuickAttachReplacesAndDeletes()
        Dim web As New Site(2)
        Dim fid As Integer
        Dim iid As Integer = QuickAttach(web, "files-old.txt", Text.Encoding.UTF8.GetBytes("old"), fid)
        ' rplc=fid opens the attach page in replace mode for that file.
        web.Get(ExtFunc & "QuickAttach.aspx?iid=" & iid & "&rplc=" & fid & "&FL=1")
        web.PostFile(New Dictionary(Of String, String) From {{"btnAttach", "Replace File"}}, "RadUploadKB", "files-new.txt", Text.Encoding.UTF8.GetBytes("new"))
        ' LastHtml holds the response of the PostFile above.
        Assert.Contains("File replaced successfully", web.LastHtml)
        ' After the replacement, the folio serves the new content under the new name.
        Assert.Equal("new", web.Get(ExtFunc & "FileAccess.aspx?iid=" & iid & "&fn=files-new.txt"))
        Dim html As String = web.Get(ExtFunc & "QuickAttach.aspx?iid=" & iid & "&FL=1")
        ' The page HTML-encodes the quotes in __doPostBack as &#39;. The regex takes the first
        ' grid row's command, and posting it back removes the only file.
        web.PostBack(Nothing, Regex.Match(html, "__doPostBack\(&#39;(dgFiles\$ctl\d+\$ctl00)&#39;").Groups(1).Value)
        Assert.Contains("There are no files attached.", web.Get(ExtFunc & "FileList.aspx?iid=" & iid))
    End Sub
End Class
