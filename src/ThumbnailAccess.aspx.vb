Imports System.Data.OleDb
Partial Public Class ThumbnailAccess
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Bit flags that AnalyseFileContext adds together. The Nesting_* values record where the
    ''' request came from. Nugget and TempNugget record which store holds the file. The Linking_*
    ''' values record how the file is to be found. Example: a RichTextAttach referrer with
    ''' fileid=5&amp;iid=3 gives Nesting_Yes 2 + Nugget 8 + Linking_ExplicitFileID 64 = 74.
    ''' </summary>
    Enum FileContext
        Nesting_None = 1
        Nesting_Yes = 2
        Nesting_None_LocalApp = 512
        TempNugget = 4
        Nugget = 8
        Linking_RelativeToLocal = 16
        Linking_RelativeToNugget = 32
        Linking_ExplicitFileID = 64
        Linking_ExplicitNugget = 128
        Linking_Error = 256
    End Enum

    ''' <summary>
    ''' Per-request identifiers. AnalyseFileContext parses them from the query string,
    ''' GetFileDescriptors may complete them, and ServeRequestedFile hands them to the download
    ''' helpers.
    ''' </summary>
    Dim FileID As Integer
    Dim InfoID As Integer
    Dim Version As String
    Dim TempID As Integer
    Dim FileName As String

    ''' <summary>
    ''' The three steps must run in this order: classify the request, resolve FileID and the other
    ''' fields, then serve. The Boolean from GetFileDescriptors is not checked, so serving still
    ''' runs with whatever FileID the fields hold.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        If Not (IsPostBack) Then
            Dim ErrMsg As String = String.Empty

            Dim RequestedFileContext As FileContext = AnalyseFileContext()
            GetFileDescriptors(RequestedFileContext, ErrMsg)

            ' RequestedFileContext may have gained Nugget or TempNugget inside GetFileDescriptors
            ' through its ByRef parameter, and that changed value decides which download helper
            ' runs.
            ServeRequestedFile(RequestedFileContext, ErrMsg)

            ' Any message set during resolution or by the download helper is written after the
            ' download call has run.
            If Len(ErrMsg) > 0 Then Response.Write("<SPAN style='color:red; font-weight:bold; font-size:14px;'>" & ErrMsg & "</SPAN>")
        End If
    End Sub


    ''' <summary>
    ''' Only the TempNugget flag picks the temporary-store helper; every other combination goes to
    ''' DownloadThumbnail. A query value att=1 passes False as its fourth argument, and any other or
    ''' missing value passes True.
    ''' </summary>
    Private Sub ServeRequestedFile(ByVal RequestedFileContext As FileContext, ByRef ErrMsg As String)
        If RequestedFileContext And FileContext.TempNugget Then
            Call modKBCore.DownloadTempThumbnail(FileID, TempID, True, ErrMsg)
        Else
            Call modKBCore.DownloadThumbnail(FileID, InfoID, Version, Not (modData.NZInt(Request.QueryString("att"), 0) = 1), ErrMsg)
        End If
    End Sub

    ''' <summary>
    ''' Works in two stages. First the referrer sets one Nesting_* flag, plus a store flag for the
    ''' two dialog pages. Then the query parameters add one Linking_* flag. As a side effect it
    ''' fills the id fields used by the later methods.
    ''' </summary>
    Private Function AnalyseFileContext() As FileContext
        Dim FileCtx As FileContext = 0

        ' Only a referrer equal to this page's own path, or to one of the two dialog pages, counts
        ' as nested. A missing referrer and an outside referrer both give Nesting_None.
        If Request.UrlReferrer Is Nothing Then '// RULE #1: Source must be specified
            FileCtx += FileContext.Nesting_None
        ElseIf Request.Path = Request.UrlReferrer.AbsolutePath Then '// RULE #2: Nested ThumbnailAccess (by user's permitted reference/ initial hyperlink)
            FileCtx += FileContext.Nesting_Yes
        ElseIf Request.UrlReferrer.AbsolutePath = GetAbsPath(True, False) & "/iKB/InfoNugget/NuggetEditDialogs/PageLayout.aspx" Then
            FileCtx += FileContext.Nesting_Yes
            FileCtx += FileContext.TempNugget '// RULE #3: Editing at main nugget layout
        ElseIf Request.UrlReferrer.AbsolutePath = GetAbsPath(True, False) & "/iKB/InfoNugget/ExtFunc/RichTextAttach.aspx" Then
            FileCtx += FileContext.Nesting_Yes
            FileCtx += FileContext.Nugget
        ElseIf InStr(Request.UrlReferrer.AbsolutePath, GetAbsPath(True, False)) > 0 Then
            FileCtx += FileContext.Nesting_None_LocalApp
        Else
            FileCtx += FileContext.Nesting_None '// RULE: Source must be from within the site
        End If

        ' Each id is read through NZInt with 0 as its default, and the tests below treat 0 as not
        ' given.
        FileID = NZInt(Request.QueryString("fileid"), 0)
        InfoID = NZInt(Request.QueryString("iid"), 0)
        Version = Request.QueryString("vn")
        TempID = NZInt(Request.QueryString("tid"), 0)
        FileName = Request.QueryString("fn")
        Call modKBCore.ModuleLog("ThumbnailAccess.aspx Filename:" & FileName & ", Version:" & Version & ", FileID:" & FileID & ", InfoID:" & InfoID & ", TempID:" & TempID, SeverityLvl.DebugInfo, False, False)

        ' An explicit fileid takes precedence over any name-based lookup. Or is used rather than +
        ' so that a store flag already set from the referrer is not added a second time: 74 Or 8
        ' stays 74.
        If FileID > 0 Then
            FileCtx += FileContext.Linking_ExplicitFileID
            ' The test is on a non-zero Integer, so negative ids also select a store here.
            If InfoID Then
                FileCtx = FileCtx Or FileContext.Nugget
            ElseIf TempID Then
                FileCtx = FileCtx Or FileContext.TempNugget
            End If
        ElseIf Len(FileName) > 0 Then
            '//Try to figure out through infoid and filename only
            If InfoID > 0 Then
                ' With iid and fn present, a vn value means the record can be looked up directly.
                ' Without vn, GetFileDescriptors resolves the version first.
                If Len(Version) > 0 Then
                    FileCtx += FileContext.Linking_ExplicitNugget
                Else
                    FileCtx += FileContext.Linking_RelativeToNugget
                End If
                FileCtx = FileCtx Or FileContext.Nugget
            ElseIf TempID > 0 Then
                FileCtx += FileContext.Linking_ExplicitNugget
                FileCtx = FileCtx Or FileContext.TempNugget
            ElseIf FileCtx And FileContext.Nesting_Yes Then
                FileCtx += FileContext.Linking_RelativeToLocal
            Else
                FileCtx += FileContext.Linking_Error
            End If
        Else
            FileCtx += FileContext.Linking_Error
        End If

        Return FileCtx
    End Function

    '//Function to return the required FileID, InfoID, Version and TempID
    Private Function GetFileDescriptors(ByRef RequestedFileContext As FileContext, ByRef ErrMsg As String) As Boolean

        ' A link error stops resolution before any lookup, leaves FileID as parsed, and sets the
        ' message that Page_Load shows.
        If RequestedFileContext And FileContext.Linking_Error Then
            ErrMsg = "Unable to retrieve file request. If this persists, please contact your system administrator for support"
            Call modKBCore.ModuleLog("File link error", SeverityLvl.ErrorNotify, False, False)
            Return False
        End If

        ' The id came straight from the query string, so no record lookup is needed.
        If RequestedFileContext And FileContext.Linking_ExplicitFileID Then
            Return True
        ElseIf RequestedFileContext And FileContext.Linking_ExplicitNugget Then
            Dim tblFile As DataTable = Nothing
            If RequestedFileContext And FileContext.Nugget Then
                Call GetKBFileRecord(InfoID, Version, FileName, tblFile)
            ElseIf RequestedFileContext And FileContext.TempNugget Then
                Call GetKBTempFileRecord(TempID, FileName, tblFile)
            End If
            FileID = SetFileID(tblFile)

        ElseIf RequestedFileContext And FileContext.Linking_RelativeToNugget Then
            Dim tblFile As DataTable = Nothing
            ' This overwrites Version with the result of GetRelevantVer. FileID changes only when
            ' GetKBFileRecord returns True.
            Version = GetRelevantVer(InfoID, True)
            If GetKBFileRecord(InfoID, Version, FileName, tblFile) Then FileID = SetFileID(tblFile)

        Else
            Dim tblFile As DataTable = Nothing

            ' The ids are taken from the referring page's query string. Regex.Replace with a
            ' pattern spanning the whole string returns only the captured digits when it matches,
            ' so "?a=1&iid=42&vn=3" gives "42". When it does not match, the query comes back
            ' unchanged and is passed to NZInt.
            If RequestedFileContext And FileContext.Linking_RelativeToLocal Then
                If RequestedFileContext And FileContext.Nugget Then
                    InfoID = NZInt(System.Text.RegularExpressions.Regex.Replace(Request.UrlReferrer.Query, ".*[?&]iid=(\d+).*", "$1", Text.RegularExpressions.RegexOptions.IgnoreCase), 0)
                    If InStr(Request.UrlReferrer.Query, "vn=") Then
                        Version = System.Text.RegularExpressions.Regex.Replace(Request.UrlReferrer.Query, ".*[?&]vn=([^&]+).*", "$1", Text.RegularExpressions.RegexOptions.IgnoreCase)
                    End If
                    ' Falls back to GetRelevantVer when neither this request nor the referrer
                    ' supplied a version.
                    If Len(Version) < 1 Then Version = GetRelevantVer(InfoID, True)
                    Call GetKBFileRecord(InfoID, Version, FileName, tblFile)
                ElseIf RequestedFileContext And FileContext.TempNugget Then
                    TempID = NZInt(System.Text.RegularExpressions.Regex.Replace(Request.UrlReferrer.Query, ".*[?&]tid=(\d+).*", "$1", Text.RegularExpressions.RegexOptions.IgnoreCase), 0)
                    Call GetKBTempFileRecord(TempID, FileName, tblFile)
                Else
                    ' The referrer had no store flag, so iid is tried first and tid second. The
                    ' chosen flag is added to the ByRef context so ServeRequestedFile picks the
                    ' matching download helper. Using + is fine here because this branch runs only
                    ' when neither flag is set.
                    InfoID = NZInt(System.Text.RegularExpressions.Regex.Replace(Request.UrlReferrer.Query, ".*[?&]iid=(\d+).*", "$1", Text.RegularExpressions.RegexOptions.IgnoreCase), 0)
                    If InfoID > 0 Then
                        If InStr(Request.UrlReferrer.Query, "vn=") Then
                            Version = System.Text.RegularExpressions.Regex.Replace(Request.UrlReferrer.Query, ".*[?&]vn=([^&]+).*", "$1", Text.RegularExpressions.RegexOptions.IgnoreCase)
                        End If
                        If Len(Version) < 1 Then Version = GetRelevantVer(InfoID, True)
                        Call GetKBFileRecord(InfoID, Version, FileName, tblFile)
                        RequestedFileContext += FileContext.Nugget
                    Else
                        TempID = NZInt(System.Text.RegularExpressions.Regex.Replace(Request.UrlReferrer.Query, ".*[?&]tid=(\d+).*", "$1", Text.RegularExpressions.RegexOptions.IgnoreCase), 0)
                        Call GetKBTempFileRecord(TempID, FileName, tblFile)
                        RequestedFileContext += FileContext.TempNugget
                    End If
                End If
            End If

            ' A lookup that left tblFile as Nothing or empty sets FileID to 0.
            FileID = SetFileID(tblFile)
        End If

        Return FileID > 0
    End Function

    ''' <summary>
    ''' Reads the FileID column of the first row only. A table that is Nothing or has no rows gives
    ''' 0.
    ''' </summary>
    Private Function SetFileID(ByVal dt As DataTable) As Integer
        Dim ReturnFileID As Integer = 0
        If Not dt Is Nothing AndAlso dt.Rows.Count Then
            ReturnFileID = NZInt(dt.Rows(0)("FileID"), 0)
        End If
        Return ReturnFileID
    End Function

End Class
