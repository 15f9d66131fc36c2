Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>The setup pages: category settings, dependencies, templates for other modules, file paths.</summary>
Public Class SetupTests

    ''' <summary>
    ''' Adds 10 hex digits of a new GUID, so names and folders differ from run to run.
    ''' </summary>
    Private Shared Function Unique(ByVal Prefix As String) As String
        Return Prefix & Guid.NewGuid().ToString("N").Substring(0, 10)
    End Function

    ''' <summary>The name of the text box in the grid row whose first cell is Key.</summary>
    Private Shared Function RowBox(ByVal Html As String, ByVal Key As String) As String
        ' The lazy match across lines takes the first text input after the key's cell. An empty
        ' string comes back when no cell holds Key.
        Return Regex.Match(Html, "<td>" & Key & "</td>.*?<input type=""text"" name=""([^""]+)""", RegexOptions.Singleline).Groups(1).Value
    End Function

    Private Shared Function NewCategory(ByVal Name As String) As Integer
        Return CInt(Site.Db("INSERT INTO tblKBCategories (Name, Target) VALUES (@p0, '{Everyone}') RETURNING CategoryID", Name))
    End Function

    Private Shared Function Setting(ByVal Cat As String, ByVal Key As String) As Object
        ' Db returns Nothing when no lookup row matches.
        Return Site.Db("SELECT Description FROM tblKBLookup WHERE LookupCat = @p0 AND LookupKey = @p1", Cat, Key)
    End Function

    <Fact>
    Public Sub CategorySettingIsAddedUpdatedAndItsCategoryListed()
        Dim name As String = Unique("category")
        Dim catA As Integer = NewCategory(name & "A"), catB As Integer = NewCategory(name & "B")
        Dim web As New Site(1)
        web.Get("iKB/KBSetupCategories.aspx")
        ' Adds a setting called name that points at catA. Its row shows the name, the ID and that
        ' category's name.
        web.PostBack(Site.Fields("txtNewDefCatName", name, "txtNewCatID", CStr(catA), "btnAdd", "Add"))
        Assert.Contains("<td>" & name & "</td><td>" & catA & "</td><td>" & name & "A</td>", web.LastHtml)
        ' RowBox finds that row's ID box, so the update repoints it at catB.
        web.PostBack(Site.Fields(RowBox(web.LastHtml, name), CStr(catB), "btnUpdate", "Update"))
        Assert.Contains("<td>" & name & "</td><td>" & catB & "</td><td>" & name & "B</td>", web.LastHtml)
        ' The template selector reads the setting by name: it lists the folios of the category it now names.
        Site.Db("INSERT INTO tblKBNuggets (Title, LatestVer) VALUES (@p0 || '1', 'v1.00.00'), (@p0 || '2', 'v1.00.00')", name)
        Site.Db("INSERT INTO tblKBNuggetCategory (InfoID, CategoryID) SELECT InfoID, @p1 FROM tblKBNuggets WHERE Title LIKE @p0 || '_'", name, catB)
        Dim picker As String = web.Get("iKB/InfoNugget/ExtFunc/RichTextTemplateSelector.aspx?tid=" & name)
        Assert.Contains(name & "1</a>", picker)
        Assert.Contains(name & "2</a>", picker)
        web.Get("iKB/KBSetupCategories.aspx")
        ' The category list shows the first 10 until 200 are asked for.
        web.PostBack(Site.Fields("ddlShowAmt", "200"), "ddlShowAmt")
        ' The settings row also contains "<td>catB</td><td>nameB</td>". Cutting at dgCats limits
        ' the check to the category grid and what follows it.
        Assert.Contains("<td>" & catB & "</td><td>" & name & "B</td>", web.LastHtml.Substring(web.LastHtml.IndexOf("id=""dgCats""")))
    End Sub

    <Fact>
    Public Sub BlankSettingNameIsStoredAsAnEmptyKeyOnceAndANonNumericIDIsIgnored()
        Try
            Dim web As New Site(1)
            web.Get("iKB/KBSetupCategories.aspx")
            ' The blank name goes in with ID 3.
            web.PostBack(Site.Fields("txtNewDefCatName", "", "txtNewCatID", "3", "btnAdd", "Add"))
            ' The blank key shows as &nbsp; in its cell.
            Assert.Contains("<td>&nbsp;</td><td>3</td><td>Uncategorised</td>", web.LastHtml)
            ' A second blank name is refused by the key; the page stays up.
            web.PostBack(Site.Fields("txtNewDefCatName", "", "txtNewCatID", "6", "btnAdd", "Add"))
            Assert.Contains("id=""dgDefCats""", web.LastHtml)
            ' The stored value is still 3, so the second add changed nothing.
            Assert.Equal("3", Setting("NuggetCatSetting", ""))
            ' RowBox finds the blank row by its &nbsp; cell. "six" is not a number.
            web.PostBack(Site.Fields(RowBox(web.LastHtml, "&nbsp;"), "six", "btnUpdate", "Update"))
            Assert.Equal("3", Setting("NuggetCatSetting", ""))
        Finally
            ' Removes the blank key so the next run starts without it.
            Site.Db("DELETE FROM tblKBLookup WHERE LookupCat = 'NuggetCatSetting' AND LookupKey = ''")
        End Try
    End Sub

    ''' <summary>Attaches a file through QuickAttach as a new folio made from template Tid; returns the folio's InfoID and the FileID.</summary>
    Private Shared Function QuickAttach(ByVal web As Site, ByVal Tid As String, ByVal Content As String, ByRef FileID As Integer) As Integer
        ' fid=qa1 comes back as the qa1_ prefix of the hidden fields that the reply's script
        ' fills, which the patterns below read.
        web.Get("iKB/InfoNugget/ExtFunc/QuickAttach.aspx?tid=" & Tid & "&iid=-1&fid=qa1&PB=0&FL=1&PUA=0")
        Dim html As String = web.PostFile(Site.Fields("btnAttach", "Attach File", "txtFileDetails", "setup"), "RadUploadKB", "setup.txt", Text.Encoding.UTF8.GetBytes(Content))
        ' FileID goes back ByRef next to the returned InfoID. CInt throws if the reply has no such
        ' script, since the match is then empty.
        FileID = CInt(Regex.Match(html, "\['qa1_hfilefld'\]\.value='(\d+)'").Groups(1).Value)
        Return CInt(Regex.Match(html, "\['qa1_hfld'\]\.value='(\d+)'").Groups(1).Value)
    End Function

    <Fact>
    Public Sub TemplateIsAddedUpdatedAndReadByQuickAttach()
        Dim name As String = Unique("template")
        Dim infoID As Integer = CInt(Site.Db("INSERT INTO tblKBNuggets (Title) VALUES (@p0) RETURNING InfoID", name))
        ' The "&", "<" and ">" in the file name check that the listing HTML-encodes them.
        Dim fileID As Integer = CInt(Site.Db("INSERT INTO tblKBUploadFiles (FileName, FilePath, FileStatus, FileInfo) VALUES ('Tom & Jerry <draft>.txt', @p0, 1, '3 B') RETURNING FileID", "/x/" & name & "/a.txt"))
        Site.Db("INSERT INTO tblKBNuggetFiles (InfoID, Version, FileID) VALUES (@p0, 'v1.00.00', @p1)", infoID, fileID)
        Dim web As New Site(1)
        web.Get("iKB/KBSetupExtModTemplates.aspx")
        web.PostBack(Site.Fields("txtNewTemplateName", name, "txtNewInfoID", CStr(infoID), "btnAdd", "Add"))
        Assert.Contains("<td>" & name & "</td><td>" & infoID & "</td>", web.LastHtml)
        ' Repoints the template from infoID to folio 1.
        web.PostBack(Site.Fields(RowBox(web.LastHtml, name), "1", "btnUpdate", "Update"))
        Assert.Contains("<td>" & name & "</td><td>1</td>", web.LastHtml)
        web.PostBack(Site.Fields("ddlShowAmt", "200"), "ddlShowAmt")
        ' The grid lists each of the folio's files as name, path, status and info joined by "->",
        ' with the name encoded.
        Assert.Contains("<td>" & infoID & "</td><td>" & name & "</td><td>&nbsp;<LI>Tom &amp; Jerry &lt;draft&gt;.txt -> /x/" & name & "/a.txt -> 1 -> 3 B</td>", web.LastHtml)
        ' QuickAttach makes its new folio from the template the name now points at.
        Dim made As Integer = QuickAttach(web, name, "setup", fileID)
        ' The title comes from the folio the template now names, not from infoID, whose title is
        ' the unique name.
        Assert.Equal("Standard Folio", Site.Db("SELECT Title FROM tblKBNuggets WHERE InfoID = @p0", made))
    End Sub

    <Fact>
    Public Sub ResyncPicksUpAChangedFolderAndAMissingTempFolderShowsTheDefault()
        Dim root As String = CStr(Setting("Directories", "KB_FileRootDir")), temp As String = CStr(Setting("Directories", "KB_FileTempDir"))
        Dim moved As String = root & "./"   ' the same folder under another name, so other tests' files stay put
        Dim web As New Site(1)
        ' This GET gives web a page to post ReSync from in Finally, even if an update below
        ' throws.
        web.Get("iKB/KBSetupDependencies.aspx")
        Try
            Site.Db("UPDATE tblKBLookup SET Description = @p0 WHERE LookupCat = 'Directories' AND LookupKey = 'KB_FileRootDir'", moved)
            ' The temp setting now names a unique folder that does not exist.
            Site.Db("UPDATE tblKBLookup SET Description = @p0 WHERE LookupCat = 'Directories' AND LookupKey = 'KB_FileTempDir'", temp & Unique("missing") & "/")
            web.Get("iKB/KBSetupDependencies.aspx")
            ' Stored and current values differ, so the cell warns to ReSync.
            Assert.Contains("<td id=""tdRoot"">" & moved & " <SPAN class='warning'>(Currently " & root & ") ReSync!</SPAN></td>", web.LastHtml)
            ' The missing temp folder is shown as a default value in place of the stored path.
            Assert.Contains("<td id=""tdTemp"">C:\Log<SPAN class='warning'> MISSING (DEFAULT)</SPAN> <SPAN class='warning'>(Currently " & temp & ") ReSync!</SPAN></td>", web.LastHtml)
            ' Temp is restored before ReSync, so the resync takes the moved root and the real
            ' temp.
            Site.Db("UPDATE tblKBLookup SET Description = @p0 WHERE LookupCat = 'Directories' AND LookupKey = 'KB_FileTempDir'", temp)
            web.PostBack(Site.Fields("btnResync", "ReSync"))
            Assert.Contains("<td id=""tdRoot"">" & moved & "</td>", web.LastHtml)
            Assert.Contains("<td id=""tdTemp"">" & temp & "</td>", web.LastHtml)
        Finally
            Site.Db("UPDATE tblKBLookup SET Description = @p0 WHERE LookupCat = 'Directories' AND LookupKey = 'KB_FileRootDir'", root)
            Site.Db("UPDATE tblKBLookup SET Description = @p0 WHERE LookupCat = 'Directories' AND LookupKey = 'KB_FileTempDir'", temp)
            ' Resyncing to the original folders leaves the running app as other tests expect.
            web.PostBack(Site.Fields("btnResync", "ReSync"))
        End Try
        Assert.Contains("<td id=""tdRoot"">" & root & "</td>", web.LastHtml)
    End Sub

    <Fact>
    Public Sub PathSwapPointsStoredPathsAtTheMovedFilesWhichAreServed()
        Dim name As String = Unique("pathswap")
        Dim root As String = CStr(Setting("Directories", "KB_FileRootDir"))
        Dim web As New Site(1)
        Dim fileID As Integer
        ' The upload goes in through the QuickAdd template, and only its FileID is kept.
        QuickAttach(web, "QuickAdd", "as uploaded", fileID)
        Dim oldPath As String = CStr(Site.Db("SELECT FilePath FROM tblKBUploadFiles WHERE FileID = @p0", fileID))
        ' The file moved to another folder (with other content, to tell the two apart).
        Dim newPath As String = Path.Combine(root, name, "a.txt")
        Directory.CreateDirectory(Path.GetDirectoryName(newPath))
        File.WriteAllText(newPath, "moved " & name)
        web.Get("iKB/KBSetupFilePaths.aspx")
        Assert.Contains("<span id=""spnStore"">" & root & "</span>", web.LastHtml)
        ' Swap replaces oldPath with newPath in the stored file paths.
        web.PostBack(Site.Fields("txtPathPattern", oldPath, "txtReplacePathPattern", newPath, "btnSwapPattern", "Swap"))
        Assert.Contains("id=""dgUploadList""", web.LastHtml)
        Assert.Equal(newPath, Site.Db("SELECT FilePath FROM tblKBUploadFiles WHERE FileID = @p0", fileID))
        ' The served text is the moved file's, not "as uploaded", so FileAccess reads the new
        ' path.
        Assert.Equal("moved " & name, web.Get("iKB/InfoNugget/ExtFunc/FileAccess.aspx?fileid=" & fileID))
    End Sub

End Class
