Imports System.Text.RegularExpressions
Imports IGWebAppSecure.Main

Public Class FileAccess
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        '
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        '
        InitializeComponent()
    End Sub

#End Region

    Dim FileID As Integer
    Dim InfoID As Integer
    Dim Version As String
    Dim TempID As Integer
    Dim FileName As String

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

    Enum FileContext3
        Nesting_None = 1
        Nesting_None_LocalApp = 2
        Nesting_Yes = 4
        Nesting_YesEditPage = 8

        Linking_RelativeToLocal = 16
        Linking_RelativeToNugget = 32
        Linking_ExplicitFileID = 64
        Linking_ExplicitInfoIDVerNo = 128
        Linking_Error = 256

        TempNugget = 512
        Nugget = 1064
    End Enum

    Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        If Not IsPostBack Then
            Dim RequestedFileContext As FileContext
            Dim ErrMsg As String = ""
            RequestedFileContext = AnalyseFileContext()
            GetFileDescriptors(RequestedFileContext, ErrMsg)
            If (RequestedFileContext And FileContext.TempNugget) = 0 AndAlso Not CanAccess(InfoID, KBAPI.SecPermission.View, KBAPI.SecPermission.Edit, KBAPI.SecPermission.SecurityAll) Then
                If GetCurrentLoginID() > 0 Then
                    RegisterClientScriptBlock("omg", "<script>alert('You do not have access to this file');" & JSPopupWindowCall(GetAbsPath(True, False) & "/iKB/InfoNugget/NoAccess.aspx?per=" & KBAPI.SecPermission.View & "&iid=" & InfoID & "&vn=" & Request.QueryString("vn"), "_self", 1024, 768, True, True, True, True) & "</script>")
                Else
                    RegisterClientScriptBlock("omg", "<script>alert('Please login to see this file');" & JSPopupWindowCall(GetAbsPath(True, False) & "/Security/login.aspx?Redirect=" & Server.UrlEncode(Request.RawUrl()), "_self", 1024, 768, True, True, True, True) & "</script>")
                End If
            Else
                ServeRequestedFile(RequestedFileContext, ErrMsg)
                If Len(ErrMsg) > 0 Then
                    ModuleLog("FileAccess.aspx Err " & ErrMsg, SeverityLvl.ErrorNotify, False, False)
                    Response.Write("<SPAN style='color:red; font-weight:bold; font-size:14px;'>" & ErrMsg & "</SPAN>")
                End If
            End If
        End If
    End Sub

    Private Sub ServeRequestedFile(RequestedFileContext As FileContext, ByRef ErrMsg As String)
        If (RequestedFileContext And FileContext.TempNugget) > 0 Then
            DownloadTempFile(FileID, TempID, True, ErrMsg)
        Else
            'main idea is to allow for external access without the NuggetView formating, having a single interpretation layer in NuggetView.aspx has proved troublesome
            DownloadFile(FileID, InfoID, Version, Not (NZInt(Request.QueryString("att"), 0) = 1), ErrMsg, NZInt(Request.QueryString("extAcc"), 0) > 0 And
                         ((RequestedFileContext And FileContext.Nesting_None) > 0 Or (RequestedFileContext And FileContext.Nesting_None_LocalApp) > 0),
                         CType(NZInt(Request.QueryString("extAcc"), 0), modKBCore.CompleteImgSrcDescriptorMode))
        End If
    End Sub

    Private Function AnalyseFileContext() As FileContext
        Dim RequestedFileContext As FileContext = 0
        If Request.UrlReferrer Is Nothing Then
            RequestedFileContext += FileContext.Nesting_None
        ElseIf Request.Path = Request.UrlReferrer.AbsolutePath Or Request.UrlReferrer.AbsolutePath = GetAbsPath(True, False) & "/iKB/InfoNugget/NuggetView.aspx" Then
            'A file in a local nugget, link to 'local' file, refers to files in local nugget, e.g. img src in local nugget
            '(it might just be one thst the nugget itself points to, but then we want to display it uniquely in the context of the nuggetview)
            RequestedFileContext = RequestedFileContext + FileContext.Nesting_Yes

        ElseIf Request.UrlReferrer.AbsolutePath = GetAbsPath(True, False) & "/iKB/InfoNugget/NuggetEditDialogs/PageLayout.aspx" Then
            'This is an open in temp page situation, it does not need to try any funny business with file locations
            RequestedFileContext = RequestedFileContext + FileContext.Nesting_Yes
            RequestedFileContext = RequestedFileContext + FileContext.TempNugget

        ElseIf Request.UrlReferrer.AbsolutePath = GetAbsPath(True, False) & "/iKB/InfoNugget/ExtFunc/RichTextAttach.aspx" Then
            'This is a link situation, attachment points to this file, list view - does not need to try any funny business with file locations
            RequestedFileContext = RequestedFileContext + FileContext.Nesting_Yes
            RequestedFileContext = RequestedFileContext + FileContext.Nugget

        ElseIf InStr(Request.UrlReferrer.AbsolutePath, GetAbsPath(True, False)) > 0 Then
            RequestedFileContext = RequestedFileContext + FileContext.Nesting_None_LocalApp
        Else
            'an external domain (typically) is referring to this file, it should be accessed normally without any special considerations or any URL gymnastics
            RequestedFileContext = RequestedFileContext + FileContext.Nesting_None
        End If

        FileID = NZInt(Request.QueryString("fileid"), 0)
        InfoID = NZInt(Request.QueryString("iid"), 0)
        Version = Request.QueryString("vn")
        TempID = NZInt(Request.QueryString("tid"), 0)
        FileName = Request.QueryString("fn")

        If FileID > 0 Then
            'Easy Most definitive type
            RequestedFileContext += FileContext.Linking_ExplicitFileID

            If Not InfoID = Nothing Then
                RequestedFileContext = RequestedFileContext Or FileContext.Nugget
            ElseIf Not TempID = Nothing Then
                RequestedFileContext = RequestedFileContext Or FileContext.TempNugget
            End If
        ElseIf Len(FileName) > 0 Then
            If InfoID > 0 Then
                If Len(Version) > 0 Then
                    RequestedFileContext += FileContext.Linking_ExplicitNugget
                Else
                    RequestedFileContext += FileContext.Linking_RelativeToNugget
                End If
                RequestedFileContext = RequestedFileContext Or FileContext.Nugget
            ElseIf TempID > 0 Then
                RequestedFileContext += FileContext.Linking_ExplicitNugget
                RequestedFileContext = RequestedFileContext Or FileContext.TempNugget
            ElseIf (RequestedFileContext And FileContext.Nesting_Yes) > 0 Then
                'Extract true origins from referrer and try resolve
                RequestedFileContext += FileContext.Linking_RelativeToLocal
            Else
                'Not possible to determine file
                ModuleLog("FileAccess.aspx FileContext.Linking_Error Filename:" & FileName & ", Version:" & Version & ", FileID:" & FileID & ", InfoID:" & InfoID & ", TempID:" & TempID, SeverityLvl.DebugInfo, False, False)
                RequestedFileContext += FileContext.Linking_Error
            End If
        Else
            ModuleLog("FileAccess.aspx FileContext.Linking_Error Filename:" & FileName & ", Version:" & Version & ", FileID:" & FileID & ", InfoID:" & InfoID & ", TempID:" & TempID, SeverityLvl.DebugInfo, False, False)
            RequestedFileContext += FileContext.Linking_Error
        End If
        Return RequestedFileContext
    End Function

    Private Function GetFileDescriptors(ByRef RequestedFileContext As FileContext, ByRef ErrMsg As String) As Boolean
        On Error GoTo ErrHandler
        GetFileDescriptors = False

        If (RequestedFileContext And FileContext.Linking_Error) > 0 Then
            ErrMsg = "Unable to retrieve file request. If this persists, please contact your system administrator for support"
            ModuleLog("File link error", SeverityLvl.ErrorNotify, False, False)
            Exit Function
        ElseIf (RequestedFileContext And FileContext.Linking_ExplicitFileID) > 0 Then
            If InfoID < 1 Then
                If GetNuggetForFileID(FileID, InfoID, Version) Then
                    'Check for html attachment - that would be an editpage, there is no uploaded file to point to, auto-launch the current nugget page
                    If (RequestedFileContext And FileContext.Nugget) > 0 Then
                        Dim attDT As DataTable = Nothing
                        If GetKBFileRecord(FileID, attDT) Then
                            Dim strAttFExt As String = LCase(System.IO.Path.GetExtension(NZStr(attDT.Rows(0)("FileName"), "")))
                            If strAttFExt = ".html" Or strAttFExt = ".htm" Then
                                If GetNuggetForFileID(FileID, InfoID, Version) Then
                                    Response.Redirect("FileAccess.aspx?iid=" & InfoID & "&vn=" & Version & "&fileid=" & FileID & IIf(NZInt(Request.QueryString("extAcc"), 0) > 0, "&extAcc=" & Request.QueryString("extAcc"), ""), True)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            GetFileDescriptors = True
            Exit Function

        ElseIf (RequestedFileContext And FileContext.Linking_ExplicitNugget) > 0 Then
            'Strongly advise against this, except in cEval only 
            Dim infodt As DataTable = Nothing
            If (RequestedFileContext And FileContext.Nugget) > 0 Then
                GetKBFileRecord(InfoID, Version, FileName, infodt)
            ElseIf (RequestedFileContext And FileContext.TempNugget) > 0 Then
                GetKBTempFileRecord(TempID, FileName, infodt)
            End If
            FileID = SetFileID(infodt)

        ElseIf (RequestedFileContext And FileContext.Linking_RelativeToNugget) > 0 Then
            Dim attDT As DataTable = Nothing
            Version = GetRelevantVer(InfoID, True)
            If GetKBFileRecord(InfoID, Version, FileName, attDT) Then FileID = SetFileID(attDT)
            'Will have forcibly set version!!
            'Alternative is to search all nuggets relavent versions for this file name.... 
            'This is actually not too bad, but non resilliant

        ElseIf (RequestedFileContext And FileContext.Linking_RelativeToLocal) > 0 Then
            Dim attDT As DataTable = Nothing
            If (RequestedFileContext And FileContext.Nugget) > 0 Then
                InfoID = NZInt(Regex.Replace(Request.UrlReferrer.Query, ".*[?&]iid=(\d+).*", "$1", RegexOptions.IgnoreCase), 0)
                If InStr(Request.UrlReferrer.Query, "vn=") <> 0 Then
                    Version = Regex.Replace(Request.UrlReferrer.Query, ".*[?&]vn=([^&]+).*", "$1", RegexOptions.IgnoreCase)
                End If
                If Len(Version) < 1 Then
                    Version = GetRelevantVer(InfoID, True)
                End If
                GetKBFileRecord(InfoID, Version, FileName, attDT)
            ElseIf (RequestedFileContext And FileContext.TempNugget) > 0 Then
                TempID = NZInt(Regex.Replace(Request.UrlReferrer.Query, ".*[?&]tid=(\d+).*", "$1", RegexOptions.IgnoreCase), 0)
                GetKBTempFileRecord(TempID, FileName, attDT)
            Else
                InfoID = NZInt(Regex.Replace(Request.UrlReferrer.Query, ".*[?&]iid=(\d+).*", "$1", RegexOptions.IgnoreCase), 0) 'in case nuggetview.aspx is ever split up, it should carry this query to the URL
                If InfoID > 0 Then
                    'UrlReferrer is a nugget
                    If InStr(Request.UrlReferrer.Query, "vn=") <> 0 Then
                        Version = Regex.Replace(Request.UrlReferrer.Query, ".*[?&]vn=([^&]+).*", "$1", RegexOptions.IgnoreCase)
                    End If
                    If Len(Version) < 1 Then
                        Version = GetRelevantVer(InfoID, True)
                    End If
                    GetKBFileRecord(InfoID, Version, FileName, attDT)
                    'Elevate to nugget expected
                    RequestedFileContext += FileContext.Nugget
                Else
                    'Try it as temp
                    TempID = NZInt(Regex.Replace(Request.UrlReferrer.Query, ".*[?&]tid=(\d+).*", "$1", RegexOptions.IgnoreCase), 0) 'referer is a temp nugget
                    GetKBTempFileRecord(TempID, FileName, attDT)
                    RequestedFileContext += FileContext.TempNugget
                End If
            End If

            FileID = SetFileID(attDT)
        End If
        Return (FileID > 0)
ErrHandler:
        ModuleLog("Error at FileAccess.aspx.vb:GetFileDescriptors - " & Err.Number & ":" & Err.Description, SeverityLvl.ErrorNotify, False, False)
        Return False
    End Function

    Private Function SetFileID(dt As DataTable) As Integer
        SetFileID = 0
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            SetFileID = NZInt(dt.Rows(0)("FileID"), 0)
        End If
    End Function

End Class
