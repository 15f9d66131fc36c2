Imports System.Data
Imports System.IO

''' <summary>KBAPI called inside the application, as another part of the program calls it, signed in (Site.SignInHere).</summary>
Public Class KBAPITests

    ''' <summary>The README's caller: a new folio from the standard template with its main info and a file, checked in.</summary>
    Private Shared Function MakeFolio(ByVal Title As String, ByVal FileText As String, ByRef Version As String) As Integer
        Dim ErrMsg As String = ""
        Dim TempPath As String = Path.GetTempFileName()
        File.WriteAllText(TempPath, FileText)
        Dim TempID As Integer = KBAPI.CreateNuggetFromTemplate(KBAPI.DefaultInfoID, ErrMsg)
        KBAPI.UpdTempNuggetMainInfo(TempID, Title, "api", "Made through KBAPI")
        KBAPI.AddTempNuggetFile(TempID, "notes.htm", TempPath, "Notes", 1, "Notes", 1, ErrMsg)
        Dim InfoID As Integer
        KBAPI.CheckInNugget(TempID, KBAPI.NuggetProtocol.NewInfoNugget, InfoID, Version, ErrMsg)
        Assert.True(InfoID > 0, ErrMsg)
        Return InfoID
    End Function

    <Fact>
    Public Sub CallerMakesAFolioAndReadsItBack()
        Site.SignInHere(2)
        Dim Version As String = ""
        Dim InfoID As Integer = MakeFolio("KBAPI folio " & Guid.NewGuid().ToString("N"), "hello from the caller", Version)
        Dim Title As String = "", Keywords As String = "", Summary As String = "", LatestVer As String = "", Cnt As Short
        Dim ErrMsg As String = ""
        Assert.True(KBAPI.GetNugget(InfoID, Title, Keywords, Summary, LatestVer, Cnt, , ErrMsg), ErrMsg)
        Assert.StartsWith("KBAPI folio ", Title)
        Assert.Equal(Version, KBAPI.GetLatestVersion(InfoID))
        Dim dt As DataTable = Nothing
        Assert.Equal(1, KBAPI.GetNuggetFilesDT(InfoID, Version, dt))
        Assert.Equal("notes.htm", dt.Rows(0)("FileName"))
        Dim HTML As String = ""
        Assert.True(KBAPI.GetFileHTML(CInt(dt.Rows(0)("FileID")), HTML, ErrMsg), ErrMsg)
        Assert.Contains("hello from the caller", HTML)
    End Sub

    <Fact>
    Public Sub VersionStatusAndDeleteActOnTheFolio()
        Site.SignInHere(2)
        Dim Version As String = ""
        Dim InfoID As Integer = MakeFolio("KBAPI versions " & Guid.NewGuid().ToString("N"), "v", Version)
        Assert.True(KBAPI.UpdNuggetVersionStatus(InfoID, Version, "Review"))
        Dim Status As String = "", By As Integer, On1, On2, From, Upto As Date
        Assert.True(KBAPI.GetNuggetVersion(InfoID, Version, Status, By, On1, By, On2, From, Upto))
        Assert.Equal("Review", Status)
        Assert.True(KBAPI.DeleteNugget(InfoID))
        Dim ErrMsg As String = "", T As String = "", K As String = "", S As String = "", L As String = "", C As Short
        Assert.False(KBAPI.GetNugget(InfoID, T, K, S, L, C, , ErrMsg))
    End Sub

    <Fact>
    Public Sub ApprovalsFollowTheApproverList()
        Site.SignInHere(2)
        Dim Version As String = "", ErrMsg As String = "", GoneLive As Boolean
        Dim InfoID As Integer = MakeFolio("KBAPI approvals " & Guid.NewGuid().ToString("N"), "a", Version)
        Assert.True(KBAPI.AddNuggetApprovalBy(InfoID, Version, 3, 1, ErrMsg), ErrMsg)
        Assert.False(KBAPI.ApproveNugget(InfoID, Version, "not mine", GoneLive, ErrMsg))
        Site.SignInHere(3)
        Assert.True(KBAPI.ApproveNugget(InfoID, Version, "fine", GoneLive, ErrMsg), ErrMsg)
        Dim dt As DataTable = Nothing
        Assert.Equal(1, KBAPI.GetNuggetApprovalDT(InfoID, Version, dt))
        Assert.Equal(1, CInt(dt.Rows(0)("Approved")))
        Assert.Equal(1S, KBAPI.ApprovalCount(InfoID, Version))
    End Sub

    <Fact>
    Public Sub AccessIsTheFoliosSecurityOrAdmin()
        Site.SignInHere(2)
        Dim Version As String = "", ErrMsg As String = ""
        Dim InfoID As Integer = MakeFolio("KBAPI security " & Guid.NewGuid().ToString("N"), "s", Version)
        Assert.True(KBAPI.UpdNuggetSecurity(InfoID, KBAPI.SecPermission.Edit, "{alice}", ErrMsg), ErrMsg)
        Assert.Equal("{alice}", KBAPI.GetNuggetSecurity(InfoID, KBAPI.SecPermission.Edit))
        Assert.True(KBAPI.CanAccess(InfoID, KBAPI.SecPermission.Edit))
        Assert.False(KBAPI.IsNuggetAdmin())
        Site.SignInHere(3)
        Assert.False(KBAPI.CanAccess(InfoID, KBAPI.SecPermission.Edit, KBAPI.SecPermission.SecurityAll))
        Assert.Equal(0, KBAPI.CheckOutNugget(InfoID, Version, KBAPI.NuggetProtocol.Edit, , , ErrMsg))
        Assert.Contains("do not have the necessary permissions", ErrMsg)
        Site.SignInHere(1)
        Assert.True(KBAPI.IsNuggetAdmin() AndAlso KBAPI.CanAccess(InfoID, KBAPI.SecPermission.Edit))
    End Sub

    <Fact>
    Public Sub CategoriesGiveTheirPathAndPanel()
        Site.SignInHere(1)
        Dim dt As DataTable = Nothing
        Assert.True(KBAPI.GetCategoryPath(dt, 4))
        Assert.Equal("General/How-To", String.Join("/", dt.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("Name")))))
        Dim Empty As Boolean
        Assert.Contains("How-To", KBAPI.GenKBPanelXMLFromCatID(0, "pick", 164, Empty))
        Assert.False(Empty)
    End Sub

    <Fact>
    Public Sub DirectInsertWritesTheChunksIntoTheStore()
        Site.SignInHere(2)
        Dim ErrMsg As String = ""
        Dim TempID As Integer = KBAPI.CreateNuggetFromTemplate(KBAPI.DefaultInfoID, ErrMsg)
        Dim FileID As Integer = KBAPI.DirectInsertFileID("pushed.htm", TempID)
        Assert.True(KBAPI.AppendBytesToFile(FileID, Text.Encoding.UTF8.GetBytes("<p>first ")))
        Assert.True(KBAPI.AppendBytesToFile(FileID, Text.Encoding.UTF8.GetBytes("second</p>")))
        Assert.True(KBAPI.CloseDirectInsertFileID(FileID, ""))
        Dim HTML As String = ""
        Assert.True(KBAPI.GetFileHTML(FileID, HTML, ErrMsg), ErrMsg)
        Assert.Equal("<p>first second</p>", HTML)
        Assert.Equal("pushed.htm", KBAPI.GetActualKBFilename(FileID))
    End Sub

    <Fact>
    Public Sub DraftRefusesADuplicateFileNameAndCanBeDiscarded()
        Site.SignInHere(2)
        Dim ErrMsg As String = ""
        Dim TempID As Integer = KBAPI.CreateNuggetFromTemplate(KBAPI.DefaultInfoID, ErrMsg)
        Dim One As String = Path.GetTempFileName(), Two As String = Path.GetTempFileName()
        Assert.True(KBAPI.AddTempNuggetFile(TempID, "same.htm", One, , , , , ErrMsg) > 0, ErrMsg)
        Assert.Equal(0, KBAPI.AddTempNuggetFile(TempID, "same.htm", Two, , , , , ErrMsg))
        Assert.Contains("already being used", ErrMsg)
        Assert.True(KBAPI.DiscardNuggetChanges(TempID))
        Dim dt As DataTable = Nothing
        Assert.False(KBAPI.GetTempNuggetMainInfo(TempID, dt))
    End Sub

    <Fact>
    Public Sub DashboardCountsTheCallersDrafts()
        Site.SignInHere(3)
        Dim Before As String = KBAPI.GenDraftsStats()
        Dim ErrMsg As String = ""
        Assert.True(KBAPI.CreateNuggetFromTemplate(KBAPI.DefaultInfoID, ErrMsg) > 0, ErrMsg)
        Assert.Equal(If(Before = "no", 0, CInt(Before)) + 1, CInt(KBAPI.GenDraftsStats()))
    End Sub

End Class
