Imports System.Text.RegularExpressions

''' <summary>NuggetEdit.aspx: editing a checked-out draft and finishing, cancelling or deleting it.</summary>
Public Class NuggetEditTests

    ''' <summary>A draft of a new folio checked out to LoginID as CreateNew leaves it: every permission for the creator, Uncategorised.</summary>
    Friend Shared Function NewDraft(ByVal LoginID As Integer, ByVal Title As String) As Integer
        ' InfoID -1 marks a folio not yet created. Finish creates it with version v1.00.00, which
        ' the asserts in these tests read back.
        Dim tid As Integer = CInt(Site.Db("INSERT INTO tblKBTempNuggets (InfoID, Version, Title, CreatedBy, CheckedOutBy) VALUES (-1, 'v1.00.00', @p0, @p1, @p1) RETURNING TempID", Title, LoginID))
        ' Cross-joining generate_series(1, 5) with the one matching login gives five rows,
        ' permissions 1 to 5, each targeting 'c{' || LoginName || '}'. An unknown LoginID inserts
        ' no rows.
        Site.Db("INSERT INTO tblKBTempNuggetSecurity (TempID, Permission, Target) SELECT @p0, p, 'c{' || LoginName || '}' FROM generate_series(1, 5) p, tblSecLogins WHERE LoginID = @p1", tid, LoginID)
        Site.Db("INSERT INTO tblKBTempNuggetCategory (TempID, CategoryID) VALUES (@p0, 3)", tid)
        Return tid
    End Function

    ''' <summary>A folio of Title whose version v1 is checked out for editing by alice; returns its TempID.</summary>
    Friend Shared Function EditDraft(ByVal Title As String, ByRef InfoID As Integer) As Integer
        ' LatestVer matches the version row below, and the draft is also of version v1.
        InfoID = CInt(Site.Db("INSERT INTO tblKBNuggets (Title, LatestVer) VALUES (@p0, 'v1') RETURNING InfoID", Title))
        Site.Db("INSERT INTO tblKBNuggetVersions (InfoID, Version, Status, CreatedBy) VALUES (@p0, 'v1', 'Draft', 2)", InfoID)
        ' The folio and its draft (below) get the same five permission rows for one target, so the
        ' draft's security copies the folio's.
        Site.Db("INSERT INTO tblKBNuggetSecurity (InfoID, Permission, Target) SELECT @p0, p, '{alice}' FROM generate_series(1, 5) p", InfoID)
        Dim tid As Integer = CInt(Site.Db("INSERT INTO tblKBTempNuggets (InfoID, Version, Title, CreatedBy, CheckedOutBy) VALUES (@p0, 'v1', @p1, 2, 2) RETURNING TempID", InfoID, Title))
        Site.Db("INSERT INTO tblKBTempNuggetSecurity (TempID, Permission, Target) SELECT @p0, p, '{alice}' FROM generate_series(1, 5) p", tid)
        Return tid
    End Function

    ''' <summary>The UniqueID of the link with Text in the last page (a grid row's command).</summary>
    Friend Shared Function LinkTarget(ByVal s As Site, ByVal Text As String, Optional ByVal Nth As Integer = 0) As String
        ' Quotes inside __doPostBack are HTML-encoded as &#39;, and only links whose second
        ' argument is empty match. Text goes into the pattern unescaped, and an Nth beyond the
        ' matches throws.
        Return Regex.Matches(s.LastHtml, "__doPostBack\(&#39;([^&]+)&#39;,&#39;&#39;\)""[^>]*>" & Text & "<")(Nth).Groups(1).Value
    End Function

    <Fact>
    Public Sub MainDetailsFieldsAndCategoryReachTheFolioOnFinish()
        Dim title As String = "NE main " & Guid.NewGuid().ToString("N")
        ' The draft gets a placeholder title; the real title is posted at Finish and used to find
        ' the new folio.
        Dim tid As Integer = NewDraft(2, "draft")
        Dim s As New Site(2)
        s.Get("iKB/InfoNugget/NuggetEdit.aspx?tid=" & tid)
        s.PostBack(Nothing, "lbtnAddDetails")
        ' A field choice is posted as name|type, here the field Author with type 4.
        s.PostBack(Site.Fields("ddlFieldNames", "Author|4", "txtTextData", "Ann Author", "btnAddFld", "Add"))
        Assert.Contains("Ann Author", s.LastHtml)
        ' The category control is both the posted field and the event target, so choosing category
        ' 4 posts back at once.
        s.PostBack(Site.Fields("cpNuggetCat", "4"), "cpNuggetCat")
        Assert.Contains(">How-To<", s.LastHtml)
        s.PostBack(Site.Fields("txtTitle", title, "txtKeywords", "kw1", "txtEffFrom", "2026-01-02"), "lbtnFinish")
        Dim iid As Integer = CInt(Site.Db("SELECT InfoID FROM tblKBNuggets WHERE Title = @p0", title))
        ' After Finish, the page links to the new folio's view at v1.00.00.
        Assert.Contains("NuggetView.aspx?iid=" & iid & "&vn=v1.00.00", s.LastHtml)
        Assert.Equal("Ann Author", Site.Db("SELECT FieldData FROM tblKBNuggetData WHERE InfoID = @p0 AND FieldName = 'Author'", iid))
        Assert.Equal(1L, Site.Db("SELECT COUNT(*) FROM tblKBNuggetCategory WHERE InfoID = @p0 AND CategoryID = 4", iid))
        Assert.Equal(New Date(2026, 1, 2), Site.Db("SELECT EffectDateFrom FROM tblKBNuggetVersions WHERE InfoID = @p0", iid))
        ' Finish removes the draft row.
        Assert.Null(Site.Db("SELECT TempID FROM tblKBTempNuggets WHERE TempID = @p0", tid))
    End Sub

    ''' <summary>Opens the draft's Files phase and uploads Name; returns the page.</summary>
    Private Shared Function Upload(ByVal s As Site, ByVal Name As String) As String
        ' The Files phase opens first, then its upload panel, before the file is posted.
        s.PostBack(Nothing, "lbtnFiles")
        s.PostBack(Nothing, "lbtnUpl")
        ' The file is posted with details, page order 1 and the supporting box ticked.
        Return s.PostFile(Site.Fields("txtFileDetails", "the details", "txtFilePageOrder", "1", "chkFileSupporting", "on", "btnAddFile", "Upload"), "RadUploadKB", Name, Text.Encoding.ASCII.GetBytes("file body"))
    End Function

    <Fact>
    Public Sub UploadedFileIsListedAndCheckedIn()
        ' A random name keeps the FileName lookup below to this upload alone.
        Dim name As String = "ne" & Guid.NewGuid().ToString("N").Substring(0, 8) & ".txt"
        Dim tid As Integer = NewDraft(2, "NE files")
        Dim s As New Site(2)
        s.Get("iKB/InfoNugget/NuggetEdit.aspx?tid=" & tid)
        Upload(s, name)
        Dim fid As Integer = CInt(Site.Db("SELECT FileID FROM tblKBUploadFiles WHERE FileName = @p0", name))
        Assert.Contains(">" & name & "<", s.LastHtml)
        ' Inside the HTML attribute, & is written as &amp;.
        Assert.Contains("ExtFunc/FileAccess.aspx?fileid=" & fid & "&amp;tid=" & tid, s.LastHtml)
        ' the draft's author gets its file, by id and by name
        Assert.Equal("file body", New Site(2).Get("iKB/InfoNugget/ExtFunc/FileAccess.aspx?fileid=" & fid & "&tid=" & tid))
        Assert.Equal("file body", New Site(2).Get("iKB/InfoNugget/ExtFunc/FileAccess.aspx?fn=" & name & "&tid=" & tid))
        ' The stored name now holds a quote, an ampersand, double quotes and angle brackets.
        ' FileInfo '9;40;30' shows up as "(40 x 30)" in the title below.
        Site.Db("UPDATE tblKBUploadFiles SET FileName = 'ne O''Brien & ""Co"" <draft>.png', FileInfo = '9;40;30' WHERE FileID = @p0", fid)
        ' Filter 2 shows the name in a title attribute, and filter 1 shows it as text; both must
        ' be HTML-encoded.
        Assert.Contains("title='ne O&#39;Brien &amp; &quot;Co&quot; &lt;draft&gt;.png (40 x 30)'", s.PostBack(Site.Fields("rdoFileFilter", "2"), "rdoFileFilter$2"))
        Assert.Contains(">ne O&#39;Brien &amp; &quot;Co&quot; &lt;draft&gt;.png<", s.PostBack(Site.Fields("rdoFileFilter", "1"), "rdoFileFilter$1"))
        s.PostBack(Nothing, "lbtnFinish")
        ' Finish carries the upload's details into the folio's file row.
        Assert.Equal(1L, Site.Db("SELECT COUNT(*) FROM tblKBNuggetFiles WHERE FileID = @p0 AND Details = 'the details'", fid))
    End Sub

    <Fact>
    Public Sub TemplatePreviewImageKeepsItsExtensionWhenOnlyItsDetailsChange()
        Dim tid As Integer = NewDraft(2, "NE preview")
        ' The CTE's RETURNING links the new category to the draft in the same statement.
        Site.Db("WITH c AS (INSERT INTO tblKBCategories (Name, Target, ParentCategoryID, CategoryDepth, Flag) VALUES ('NE previews', '{Everyone}', 1, 1, 8) RETURNING CategoryID) INSERT INTO tblKBTempNuggetCategory (TempID, CategoryID) SELECT @p0, CategoryID FROM c", tid)
        Dim s As New Site(2)
        s.Get("iKB/InfoNugget/NuggetEdit.aspx?tid=" & tid)
        s.PostBack(Nothing, "lbtnPreviewImg")
        s.PostFile(Site.Fields("txtFileDetails", "first", "btnAddFile", "Upload"), "RadUploadKB", "shot.png", FilesTests.Png)
        s.PostBack(Nothing, "lbtnPreviewImg")
        ' This second postback sends only new details and no file.
        s.PostBack(Site.Fields("txtFileDetails", "second", "btnAddFile", "Upload"))
        ' The stored name stays TemplatePreview.png; its .png extension comes from the first
        ' upload.
        Assert.Equal("TemplatePreview.png", Site.Db("SELECT FileName FROM tblKBUploadFiles f JOIN tblKBTempNuggetFiles t ON t.FileID = f.FileID WHERE t.TempID = @p0 AND t.Details = 'second'", tid))
    End Sub

    <Fact>
    Public Sub AFileNameAlreadyInTheDraftIsRefused()
        Dim tid As Integer = NewDraft(2, "NE same file")
        Dim s As New Site(2)
        s.Get("iKB/InfoNugget/NuggetEdit.aspx?tid=" & tid)
        Upload(s, "same.txt")
        Upload(s, "same.txt")
        Assert.Contains("is already being used in this folio", s.LastHtml)
        ' Only the first upload of same.txt reached the draft.
        Assert.Equal(1L, Site.Db("SELECT COUNT(*) FROM tblKBTempNuggetFiles WHERE TempID = @p0", tid))
    End Sub

    <Fact>
    Public Sub CancelDiscardsTheDraftAndLeavesTheFolioAsItWas()
        Dim iid As Integer
        Dim tid As Integer = EditDraft("NE cancel", iid)
        Dim s As New Site(2)
        s.Get("iKB/InfoNugget/NuggetEdit.aspx?tid=" & tid)
        ' The changed title is saved only into the draft.
        s.PostBack(Site.Fields("txtTitle", "NE cancel changed"), "lbtnSave")
        s.PostBack(Nothing, "lbtnCancelEdit")
        ' The page answers with script that closes its window.
        Assert.Contains("self.close()", s.LastHtml)
        Assert.Null(Site.Db("SELECT TempID FROM tblKBTempNuggets WHERE TempID = @p0", tid))
        Assert.Equal("NE cancel", Site.Db("SELECT Title FROM tblKBNuggets WHERE InfoID = @p0", iid))
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheVersionAndTheFolioWithItsLastVersion()
        Dim iid As Integer
        Dim tid As Integer = EditDraft("NE delete", iid)
        ' A second version, v0, makes the folio survive the first delete.
        Site.Db("INSERT INTO tblKBNuggetVersions (InfoID, Version, Status, CreatedBy) VALUES (@p0, 'v0', 'Draft', 2)", iid)
        Dim s As New Site(2)
        s.Get("iKB/InfoNugget/NuggetEdit.aspx?tid=" & tid)
        ' Deletes version v1 only; v0 and the folio remain.
        s.PostBack(Site.Fields("btnDel", "Delete"))
        Assert.Equal(1L, Site.Db("SELECT COUNT(*) FROM tblKBNuggetVersions WHERE InfoID = @p0", iid))
        Assert.NotNull(Site.Db("SELECT InfoID FROM tblKBNuggets WHERE InfoID = @p0", iid))
        ' A new draft of v0, checked out by login 2, lets the last version be deleted too.
        tid = CInt(Site.Db("INSERT INTO tblKBTempNuggets (InfoID, Version, CreatedBy, CheckedOutBy) VALUES (@p0, 'v0', 2, 2) RETURNING TempID", iid))
        s.Get("iKB/InfoNugget/NuggetEdit.aspx?tid=" & tid)
        s.PostBack(Site.Fields("btnDel", "Delete"))
        Assert.Null(Site.Db("SELECT InfoID FROM tblKBNuggets WHERE InfoID = @p0", iid))
    End Sub

    <Fact>
    Public Sub DeleteIsOfferedOnlyToTheVersionsCreator()
        Dim iid As Integer
        Dim tid As Integer = EditDraft("NE delete other", iid)
        ' The draft is still checked out by login 2, but its creator is now login 3.
        Site.Db("UPDATE tblKBTempNuggets SET CreatedBy = 3 WHERE TempID = @p0", tid)
        Assert.DoesNotContain("btnDel", New Site(2).Get("iKB/InfoNugget/NuggetEdit.aspx?tid=" & tid))
    End Sub

    <Fact>
    Public Sub AMissingDraftGoesToDraftNotFound()
        Dim s As New Site(2)
        s.Get("iKB/InfoNugget/NuggetEdit.aspx?tid=999999")
        ' LastUrl is the address after redirects.
        Assert.EndsWith("/iKB/InfoNugget/DraftNotFound.htm", s.LastUrl)
    End Sub

    <Fact>
    Public Sub ADetailNeedsAFieldNameAndDataOfItsType()
        ' ON CONFLICT DO NOTHING lets the shared database keep this field between runs; type 2 is
        ' the field type posted below.
        Site.Db("INSERT INTO tblKBFieldNames (FieldName, FieldType) VALUES ('NE Count', 2) ON CONFLICT DO NOTHING")
        Dim tid As Integer = NewDraft(2, "NE rules")
        Dim s As New Site(2)
        s.Get("iKB/InfoNugget/NuggetEdit.aspx?tid=" & tid)
        s.PostBack(Nothing, "lbtnAddDetails")
        ' No field name is chosen, so the value is refused.
        s.PostBack(Site.Fields("txtTextData", "x", "btnAddFld", "Add"))
        Assert.Contains("Please indicate a fieldname", s.LastHtml)
        ' "many" does not fit field type 2, and "12" below does.
        s.PostBack(Site.Fields("ddlFieldNames", "NE Count|2", "txtTextData", "many", "btnAddFld", "Add"))
        Assert.Contains("Field data type does not match field type", s.LastHtml)
        s.PostBack(Site.Fields("ddlFieldNames", "NE Count|2", "txtTextData", "12", "btnAddFld", "Add"))
        Assert.Equal("12", Site.Db("SELECT FieldData FROM tblKBTempNuggetData WHERE TempID = @p0", tid))
    End Sub

End Class
