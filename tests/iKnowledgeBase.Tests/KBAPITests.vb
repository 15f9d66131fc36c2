Imports System.Data
Imports System.IO

''' <summary>KBAPI called inside the application, as another part of the program calls it, signed in (Site.SignInHere).</summary>
Public Class KBAPITests

    ''' <summary>The README's caller: a new folio from the standard template with its main info and a file, checked in.</summary>
    Private Shared Function MakeFolio(ByVal Title As String, ByVal FileText As String, ByRef Version As String) As Integer
        ' ErrMsg is passed by reference to each KBAPI call, which writes any failure message into
        ' it.
        Dim ErrMsg As String = ""
        ' A GUID file name keeps the temp file from clashing with one left over from an earlier
        ' run.
        Dim TempPath As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".htm")
        File.WriteAllText(TempPath, FileText)
        ' The template's InfoID is looked up by name, and the returned TempID identifies the new
        ' checked-out draft.
        Dim TempID As Integer = KBAPI.CreateNuggetFromTemplate(KBAPI.GetNuggetTemplateInfoID("QuickAdd"), ErrMsg)
        KBAPI.UpdTempNuggetMainInfo(TempID, Title, "api", "Made through KBAPI")
        ' The temp file's text is stored in the draft under the name notes.htm.
        KBAPI.AddTempNuggetFile(TempID, "notes.htm", TempPath, "Notes", 1, "Notes", 1, ErrMsg)
        Dim InfoID As Integer
        ' The NewInfoNugget protocol creates the folio; InfoID and Version come back through the
        ' ByRef arguments.
        KBAPI.CheckInNugget(TempID, KBAPI.NuggetProtocol.NewInfoNugget, InfoID, Version, ErrMsg)
        ' On failure, ErrMsg becomes the assertion message.
        Assert.True(InfoID > 0, ErrMsg)
        Return InfoID
    End Function

    <Fact>
    Public Sub ReadmeCallerMakesAFolioAndReadsItBack()
        ' SignInHere sets the signed-in login that the KBAPI calls below act as.
        Site.SignInHere(2)
        ' README example, as written there
        Dim ErrMsg As String = ""
        Dim TempPath As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".htm")
        IO.File.WriteAllText(TempPath, "<p>Book leave a week ahead.</p>")
        Dim TempID As Integer = KBAPI.CreateNuggetFromTemplate(KBAPI.GetNuggetTemplateInfoID("QuickAdd"), ErrMsg)   ' check out a new folio
        KBAPI.UpdTempNuggetMainInfo(TempID, "Leave policy", "leave", "How to book leave")
        KBAPI.AddTempNuggetFile(TempID, "leave.htm", TempPath, "The policy", 1, "Policy", 1, ErrMsg)
        Dim InfoID As Integer, Version As String = ""
        KBAPI.CheckInNugget(TempID, KBAPI.NuggetProtocol.NewInfoNugget, InfoID, Version, ErrMsg)
        Dim Title As String = "", Keywords As String = "", Summary As String = "", LatestVer As String = "", Approvals As Short
        ' GetNugget fills Title, Keywords, Summary, LatestVer and Approvals through ByRef
        ' arguments.
        KBAPI.GetNugget(InfoID, Title, Keywords, Summary, LatestVer, Approvals)
        Dim HTML As String = ""
        ' The file is found by its name within the folio, and its text is written into HTML.
        KBAPI.GetFileHTML("leave.htm", InfoID, HTML, ErrMsg)
        ' end of the README example
        Assert.Equal("", ErrMsg)
        ' Assert.Equal compares the arrays element by element, so GetLatestVersion must return the
        ' version given at check-in.
        Assert.Equal({"Leave policy", "How to book leave", Version}, {Title, Summary, KBAPI.GetLatestVersion(InfoID)})
        Assert.Equal("<p>Book leave a week ahead.</p>", HTML)
    End Sub

    <Fact>
    Public Sub VersionStatusAndDeleteActOnTheFolio()
        Site.SignInHere(2)
        Dim Version As String = ""
        Dim InfoID As Integer = MakeFolio("KBAPI versions " & Guid.NewGuid().ToString("N"), "v", Version)
        Assert.True(KBAPI.UpdNuggetVersionStatus(InfoID, Version, "Review"))
        Dim Status As String = "", By As Integer, CreatedOn, PostedOn, From, Upto As Date
        ' By receives two outputs in one variable; only Status and the two dates are asserted.
        Assert.True(KBAPI.GetNuggetVersion(InfoID, Version, Status, By, CreatedOn, By, PostedOn, From, Upto))
        Assert.Equal("Review", Status)
        Assert.Equal({Date.MinValue, Date.MinValue}, {From, Upto})   ' UpdTempNuggetMainInfo left the dates unset
        ' These are throwaway outputs for the final GetNugget call.
        Dim ErrMsg As String = "", T As String = "", K As String = "", S As String = "", L As String = "", C As Short
        Assert.False(KBAPI.CreateInfoNuggetVersion(InfoID, Version, ErrMsg))   ' the version exists
        Assert.Contains("Could not create version " & Version, ErrMsg)
        Assert.False(KBAPI.DeleteNugget(InfoID, ErrMsg))   ' while a version remains
        Assert.Contains("Please delete all versions first", ErrMsg)
        ' Removing the only version leaves nothing to block the folio's delete.
        Assert.True(KBAPI.DelNuggetVersion(InfoID, Version))
        Assert.True(KBAPI.DeleteNugget(InfoID))
        ' The blank argument skips an optional parameter to reach ErrMsg; a deleted folio makes
        ' GetNugget return False.
        Assert.False(KBAPI.GetNugget(InfoID, T, K, S, L, C, , ErrMsg))
    End Sub

    <Fact>
    Public Sub ApprovalsFollowTheApproverList()
        Site.SignInHere(2)
        Dim Version As String = "", ErrMsg As String = "", GoneLive As Boolean
        Dim InfoID As Integer = MakeFolio("KBAPI approvals " & Guid.NewGuid().ToString("N"), "a", Version)
        ' Login 3 is added as an approver of this version.
        Assert.True(KBAPI.AddNuggetApprovalBy(InfoID, Version, 3, 1, ErrMsg), ErrMsg)
        ' Login 2 is not on the approver list, so its approval is refused.
        Assert.False(KBAPI.ApproveNugget(InfoID, Version, "not mine", GoneLive, ErrMsg))
        Site.SignInHere(3)
        Assert.True(KBAPI.ApproveNugget(InfoID, Version, "fine", GoneLive, ErrMsg), ErrMsg)
        Dim dt As DataTable = Nothing
        ' The return value is the number of rows, and dt receives them.
        Assert.Equal(1, KBAPI.GetNuggetApprovalDT(InfoID, Version, dt))
        Assert.Equal(1, CInt(dt.Rows(0)("Approved")))
        ' 1S is a Short literal, so Assert.Equal compares values of the same type.
        Assert.Equal(1S, KBAPI.ApprovalCount(InfoID, Version))
    End Sub

    <Fact>
    Public Sub AccessIsTheFoliosSecurityOrAdmin()
        Site.SignInHere(2)
        Dim Version As String = "", ErrMsg As String = ""
        Dim InfoID As Integer = MakeFolio("KBAPI security " & Guid.NewGuid().ToString("N"), "s", Version)
        ' Edit permission is given to a single target string, which is read back unchanged below.
        Assert.True(KBAPI.UpdNuggetSecurity(InfoID, KBAPI.SecPermission.Edit, "{alice}", ErrMsg), ErrMsg)
        Assert.Equal("{alice}", KBAPI.GetNuggetSecurity(InfoID, KBAPI.SecPermission.Edit))
        ' Login 2, the creator, has Edit access even though the target string was replaced.
        Assert.True(KBAPI.CanAccess(InfoID, KBAPI.SecPermission.Edit))
        Assert.False(KBAPI.IsNuggetAdmin())
        Site.SignInHere(3)
        ' Login 3 is refused both the Edit and the SecurityAll permission.
        Assert.False(KBAPI.CanAccess(InfoID, KBAPI.SecPermission.Edit, KBAPI.SecPermission.SecurityAll))
        Assert.False(KBAPI.UpdNuggetVersion(InfoID, Version, #1/1/2030#, #1/1/1900#))
        ' CheckOutNugget returns 0 instead of a TempID and explains the refusal in ErrMsg.
        Assert.Equal(0, KBAPI.CheckOutNugget(InfoID, Version, KBAPI.NuggetProtocol.Edit, , , ErrMsg))
        Assert.Contains("do not have the necessary permissions", ErrMsg)
        Site.SignInHere(1)
        ' Login 1 is an administrator and gets Edit access without being in the target.
        Assert.True(KBAPI.IsNuggetAdmin() AndAlso KBAPI.CanAccess(InfoID, KBAPI.SecPermission.Edit))
    End Sub

    <Fact>
    Public Sub CategoriesGiveTheirPathAndPanel()
        Site.SignInHere(1)
        Dim dt As DataTable = Nothing
        Assert.True(KBAPI.GetCategoryPath(dt, 4))
        ' The rows run from the top category down to category 4, so joining their names gives
        ' "How-To/General".
        Assert.Equal("How-To/General", String.Join("/", dt.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("Name")))))
        Dim Empty As Boolean
        ' Starting from category 0 builds a panel that includes How-To, and Empty is set to False.
        Assert.Contains("How-To", KBAPI.GenKBPanelXMLFromCatID(0, "pick", 164, Empty))
        Assert.False(Empty)
    End Sub

    <Fact>
    Public Sub UploadAndDirectInsertPutFilesIntoTheStore()
        Site.SignInHere(1)
        Dim ErrMsg As String = "", Version As String = "", dt As DataTable = Nothing
        Dim InfoID As Integer = MakeFolio("KBAPI files " & Guid.NewGuid().ToString("N"), "f", Version)
        Dim Upload As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".htm")
        File.WriteAllText(Upload, "up")
        Assert.True(KBAPI.UploadFile(Upload, InfoID, Version, "Uploaded", 2, "Up", 1, ErrMsg) > 0, ErrMsg)
        ' Two files: notes.htm from MakeFolio plus the one just uploaded.
        Assert.Equal(2, KBAPI.GetNuggetFilesDT(InfoID, Version, dt))
        Dim TempID As Integer = KBAPI.CreateNuggetFromTemplate(KBAPI.GetNuggetTemplateInfoID("QuickAdd"), ErrMsg)
        ' Creates an empty file record for the draft, which is filled chunk by chunk below.
        Dim FileID As Integer = KBAPI.DirectInsertFileID("pushed.htm", TempID)
        Assert.True(KBAPI.AppendBytesToFile(FileID, Text.Encoding.UTF8.GetBytes("<p>first ")))
        ' Appends follow call order: "<p>first " then "second</p>" gives "<p>first second</p>".
        Assert.True(KBAPI.AppendBytesToFile(FileID, Text.Encoding.UTF8.GetBytes("second</p>")))
        Assert.True(KBAPI.CloseDirectInsertFileID(FileID, ""))
        Dim HTML As String = ""
        Assert.True(KBAPI.GetFileHTML(FileID, HTML, ErrMsg), ErrMsg)
        Assert.Equal("<p>first second</p>", HTML)
        ' The stored name is the one given to DirectInsertFileID.
        Assert.Equal("pushed.htm", KBAPI.GetActualKBFilename(FileID))
    End Sub

    <Fact>
    Public Sub DraftApproversAreCounted()
        Site.SignInHere(2)
        Dim ErrMsg As String = ""
        Dim TempID As Integer = KBAPI.CreateNuggetFromTemplate(KBAPI.GetNuggetTemplateInfoID("QuickAdd"), ErrMsg)
        Assert.True(KBAPI.AddTempNuggetApprovalBy(TempID, 3, 1, ErrMsg), ErrMsg)
        ' The draft has exactly one approver, login 3.
        Assert.Equal(1S, KBAPI.TempApprovalCount(TempID))
    End Sub

    <Fact>
    Public Sub ChosenPageBecomesTheDraftsDefaultPage()
        Site.SignInHere(2)
        Dim ErrMsg As String = "", dt As DataTable = Nothing
        Dim TempID As Integer = KBAPI.CreateNuggetFromTemplate(KBAPI.GetNuggetTemplateInfoID("QuickAdd"), ErrMsg)
        ' GetTempFileName creates an empty file. The blank arguments skip optional parameters, and
        ' 1 and 2 are the two files' page orders.
        KBAPI.AddTempNuggetFile(TempID, "first.htm", Path.GetTempFileName(), , 1, , 0, ErrMsg)
        Dim Second As Integer = KBAPI.AddTempNuggetFile(TempID, "second.htm", Path.GetTempFileName(), , 2, , 0, ErrMsg)
        Assert.True(KBAPI.SetTempNuggetDefaultPage(TempID, Second, ErrMsg), ErrMsg)
        Assert.True(KBAPI.GetTempNuggetDefaultPage(TempID, dt))
        ' The first row of the default-page table holds the file chosen above.
        Assert.Equal(Second, CInt(dt.Rows(0)("FileID")))
    End Sub

    <Fact>
    Public Sub DraftRefusesADuplicateFileNameAndCanBeDiscarded()
        Site.SignInHere(2)
        Dim ErrMsg As String = ""
        Dim TempID As Integer = KBAPI.CreateNuggetFromTemplate(KBAPI.GetNuggetTemplateInfoID("QuickAdd"), ErrMsg)
        Dim One As String = Path.GetTempFileName(), Two As String = Path.GetTempFileName()
        Assert.True(KBAPI.AddTempNuggetFile(TempID, "same.htm", One, , , , , ErrMsg) > 0, ErrMsg)
        ' A second file under a name already in the draft returns 0 instead of a FileID.
        Assert.Equal(0, KBAPI.AddTempNuggetFile(TempID, "same.htm", Two, , , , , ErrMsg))
        Assert.Contains("already being used", ErrMsg)
        Assert.True(KBAPI.DiscardNuggetChanges(TempID))
        Dim dt As DataTable = Nothing
        ' After discarding, the draft's main info can no longer be read.
        Assert.False(KBAPI.GetTempNuggetMainInfo(TempID, dt))
    End Sub

    <Fact>
    Public Sub DashboardCountsTheCallersDrafts()
        ' A login inserted new on each run starts with no drafts.
        Site.SignInHere(CInt(Site.Db("INSERT INTO tblSecLogins (LoginName, DispName, Email) VALUES ('kbapitest', 'KBAPI Test', 'kbapitest@example.com') RETURNING LoginID")))
        ' Zero is reported as "no", matching the home page's wording.
        Assert.Equal("no", KBAPI.GenDraftsStats())
        Dim ErrMsg As String = ""
        Assert.True(KBAPI.CreateNuggetFromTemplate(KBAPI.GetNuggetTemplateInfoID("QuickAdd"), ErrMsg) > 0, ErrMsg)
        ' The count comes back as text.
        Assert.Equal("1", KBAPI.GenDraftsStats())
    End Sub

End Class
