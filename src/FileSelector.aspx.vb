Imports KBAPI
Imports Telerik.Web.UI
Imports System.IO

''' <summary>
''' Popup page, opened from an editor window, that lets the user pick or upload a file and paste a
''' link to it into the opener's RadEditor. On the first request SetParameters copies query values
''' into ViewState, and SetMode then chooses one of three views: the main menu, the current nugget's
''' attached files (or a temp nugget's files when tm is present), or the files of another nugget
''' picked by category. The ViewState CurMode value written by SetMode decides how dgFiles rows
''' build their URLs and whether the command column shows. Every request registers the insertFile
''' script that row links and auto-insert-after-upload call. Mode and selection changes are pushed
''' back to hidden fields in the opener through RegUpdScript.
''' </summary>
Public Class FileSelector
    Inherits System.Web.UI.Page

    'Gridcolumns
    Dim iColFName As Short = 0
    Dim iColFDims As Short = 1
    ''' <summary>
    ''' Grid column indexes into dgFiles: column 0 gets the clickable file link and column 2 holds
    ''' the row commands, which the load functions show only in AttachedFiles mode.
    ''' </summary>
    Dim iColFCmds As Short = 2
    Dim iShowImagesIndx As Short = 2
    Dim MaxW As Short = 50
    Dim MaxH As Short = 50

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Stylesheet links are rebuilt on every request from the skin folder kept in
        ' Session("SkinPath").
        LitCss.Text = "<LINK href=""" & Session("SkinPath") & "/CSS/BizCube.css"" type=""text/css"" rel=""stylesheet"">" & vbCrLf &
                "" & vbTab & "" & vbTab & "<LINK href=""" & Session("SkinPath") & "/CSS/tables.css"" type=""text/css"" rel=""stylesheet"">" & vbCrLf &
                "" & vbTab & "" & vbTab & "<LINK href=""" & Session("SkinPath") & "/CSS/Paging.css"" type=""text/css"" rel=""stylesheet"">" & vbCrLf &
                "" & vbTab & "" & vbTab & "<LINK href=""" & Session("SkinPath") & "/CSS/Tabs.css"" type=""text/css"" rel=""stylesheet"">" & vbCrLf &
                "" & vbTab & "" & vbTab & "<LINK href=""" & Session("SkinPath") & "/CSS/iKB/ThumbnailSelector.css"" type=""text/css"" rel=""stylesheet"">"
        ' The back button is hidden on every request. On the first load SetMode may show it again,
        ' and LockAttach runs after SetMode so the lk flag wins. On postbacks only the mode
        ' buttons, through SetMode, bring it back.
        lbtnBack.Visible = False

        ' Query values and the starting view are read only once. Postbacks rely on the copies kept
        ' in ViewState.
        If Not Page.IsPostBack Then
            SetParameters()
            SetMode(NZInt(Request.QueryString("cv"), 0))
            If Len(Request.QueryString("lk")) > 0 Then
                LockAttach(True)
            End If
        End If
        ' Registered on postbacks too, because row links and the auto-insert script emitted after
        ' an upload both call insertFile. Since Page_Load runs before click handlers, this block
        ' is registered, and so rendered, ahead of the instFile2 block.
        InsertFileAnchorJS()
    End Sub

    Private Sub InsertFileAnchorJS()
        On Error GoTo ErrHandler
        Dim CtrlRef As String = ""
        Dim jsInsFile As String = ""
        ' The opener control id comes from cid with "$" and ":" turned into "_", e.g.
        ' "ctl00$Main:Ed" becomes "ctl00_Main_Ed". It is JS-encoded because it sits inside a
        ' single-quoted literal.
        CtrlRef = "window.opener.document.getElementById('" & System.Web.HttpUtility.JavaScriptStringEncode(Replace(Replace(NZStr(Request.QueryString("cid"), ""), "$", "_"), ":", "_")) & "')"

        FileLog2("FileSelector.InsertFileAnchorJS.CtrlRef: " & CtrlRef, 8)

        ' The client function finds the editor through the opener element's EditorClientID
        ' attribute. It escapes & and < in the link text only; path is pasted into the href
        ' unchanged, so callers must pre-escape quotes in it.
        jsInsFile = "<script type='text/javascript'>function insertFile(path, fn) {" &
                    "var editor = window.opener.getRadEditorObject(" & CtrlRef &
                    ".getAttribute('EditorClientID')); editor.pasteHtml(""<a href='"" + path + ""'>"" + fn.replace(/&/g, '&amp;').replace(/</g, '&lt;') + ""</a>""); }</script>"

        FileLog2("FileSelector.InsertFileAnchorJS.js: " & jsInsFile, 8)

        ClientScript.RegisterClientScriptBlock(GetType(String), "instFile", jsInsFile)
        Exit Sub
ErrHandler:
        FileLog2("FileSelector.InsertFileAnchorJS: " & Err.Number & "|" & Err.Description, 0)
    End Sub

    Private Sub dgInfoNuggetList_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgInfoNuggetList.ItemDataBound
        On Error GoTo ErrHandler
        Dim sTitle As String = ""
        ' Only data rows are touched; header, footer and pager items have no DataItem.
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            sTitle = NZStr(e.Item.DataItem("Title"), "")
            ' An empty title shows as "[No Title]". Otherwise the title is HTML-encoded because
            ' LinkButton text renders as raw markup.
            CType(e.Item.FindControl("lbtnSelectInfoNugget"), LinkButton).Text = IIf(Len(sTitle) < 1, "[No Title]", HttpUtility.HtmlEncode(sTitle))
        End If

        Exit Sub
ErrHandler:
        FileLog2("FileSelector.dgInfoNuggetList_ItemDataBound: " & Err.Number & "|" & Err.Description, 0)
    End Sub

    Private Sub dgInfoNuggetList_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgInfoNuggetList.ItemCommand
        On Error GoTo ErrHandler
        Dim iInfoID As Integer = 0
        If e.CommandName = "Sel" Then
            iInfoID = NZInt(dgInfoNuggetList.DataKeys(e.Item.ItemIndex), 0)
            If iInfoID > 0 Then
                ' Files are loaded at the nugget's latest version. Only when that load succeeds is
                ' the choice stored in ViewState, pushed to the opener's hfldl field, and the view
                ' switched from the nugget list to the file list.
                If LoadLinkNuggetFiles(iInfoID, GetLatestVersion(iInfoID), lblErrMsgs.Text) Then
                    SetLinkInfoID(iInfoID)
                    UpdThumbnailCtrlLinkInfoID(iInfoID)
                    ToggleSelectNuggetMode(False)
                End If
            End If
        End If
        Exit Sub
ErrHandler:
        FileLog2("FileSelector.dgInfoNuggetList_ItemCommand: " & Err.Number & "|" & Err.Description, 0)
    End Sub

    Private Sub dgFiles_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgFiles.ItemDataBound
        On Error GoTo ErrHandler
        Dim FileID As Integer = 0
        Dim sInfo As String
        Dim sFilename As String
        Dim InfoID As Integer = 0
        Dim sTempID As String = ""
        Dim FileURL As String = ""
        Dim sFileSource As String = ""
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            FileID = NZInt(e.Item.DataItem("FileID"), 0)
            sInfo = NZStr(e.Item.DataItem("FileInfo"), "")
            sFilename = NZStr(e.Item.DataItem("Filename"), "")

            ' The URL shape depends on the view. Linked files are addressed by nugget id plus file
            ' name, temp-nugget files by file name only, and attached files by file id.
            If ViewState("CurMode") = ThumbnailCtrlView.LinkFiles Then
                InfoID = NZInt(e.Item.DataItem("InfoID"), 0)
                ' Apostrophes become %27 because the URL ends up inside a single-quoted onclick
                ' attribute, where a raw ' would end the attribute.
                FileURL = GetAbsPath(True, True) & "/iKB/InfoNugget/ExtFunc/FileAccess.aspx?iid=" & InfoID & "&fn=" & Replace(modFileMgmt.GetFileName(sFilename, True), "'", "%27")
            Else
                If Len(Request.QueryString("tm")) > 0 Then 'from Create Temp Nugget
                    FileLog2("FileSelector.dgFiles_ItemDataBound.tm: " & Request.QueryString("tm"), 8)
                    FileURL = GetAbsPath(True, False) & "/iKB/InfoNugget/ExtFunc/FileAccess.aspx?fn=" & Replace(modFileMgmt.GetFileName(sFilename, True), "'", "%27")
                    sTempID = "&tid=" & NZInt(Request.QueryString("tm"), 0)
                Else
                    FileURL = GetAbsPath(True, False) & "/iKB/InfoNugget/ExtFunc/FileAccess.aspx?fileid=" & FileID
                End If
            End If
            ' The file name passed to insertFile is JS-encoded and then attribute-encoded, since
            ' it sits in a JS string inside an HTML attribute. The visible text is HTML-encoded
            ' separately. After inserting, the popup closes itself.
            e.Item.Cells(iColFName).Text = "<a href='#' onclick='javascript:insertFile(""" & FileURL & """, """ & HttpUtility.HtmlAttributeEncode(HttpUtility.JavaScriptStringEncode(sFilename)) & """);self.close();'>" & HttpUtility.HtmlEncode(sFilename) & "</a>"

            FileLog2("FileSelector.dgFiles_ItemDataBound: " & e.Item.Cells(iColFName).Text, 8)

            CType(e.Item.FindControl("lbtnDelFile"), iControls.ConfirmationLinkButton).ConfirmationMessage = "Do you want to remove the file " & e.Item.DataItem("FileName") & " from the list?"
        End If

        Exit Sub
ErrHandler:
        FileLog2("FileSelector.dgFiles_ItemDataBound: " & Err.Number & "|" & Err.Description, 0)
    End Sub

    Private Sub dgFiles_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgFiles.ItemCommand
        On Error GoTo ErrHandler
        Dim FileID As Integer
        Dim InfoID As Integer = 0
        Dim ErrMsg As String = ""
        Dim Success As Boolean = True
        Dim Version As String = ""

        If e.CommandName = "Del" Then
            Success = True
            ' The nugget id for the delete comes straight from the query string, while the reload
            ' below uses the ViewState copy set from the same query value on the first load.
            InfoID = NZInt(Request.QueryString("iid"), 0)
            FileID = NZInt(dgFiles.DataKeys(e.Item.ItemIndex), 0)
            Version = GetVerNo(InfoID)
            ' With tm present the row belongs to a temp nugget, so the temp store is changed and
            ' the grid is rebound from it rather than from the nugget's version.
            If Len(Request.QueryString("tm")) > 0 Then 'Delete file is a temp file
                DelTempNuggetFile(NZInt(Request.QueryString("tm"), 0), FileID, "")
                LoadTempNuggetFiles(NZInt(Request.QueryString("tm"), 0), lblErrMsgs.Text)
            Else 'File is attached to an InfoNugget
                DelNuggetFile(InfoID, Version, FileID, ErrMsg)
                LoadNuggetFiles(GetInfoID(), Version, lblErrMsgs.Text)
            End If
            If Success = False Then
                lblErrMsgs.Text &= ErrMsg
            End If
        ElseIf e.CommandName = "Upd" Then
            ' "Upd" only marks the row as selected; nothing is saved here.
            dgFiles.SelectedIndex = e.Item.ItemIndex
        End If
        Exit Sub
ErrHandler:
        FileLog2("FileSelector.dgFiles_ItemCommand: " & Err.Number & "|" & Err.Description, 0)
    End Sub

    ''' <summary>
    ''' TempID arrives as a string and is converted with CInt, so a non-numeric value raises an
    ''' error that the handler logs, returning False.
    ''' </summary>
    Private Function LoadTempNuggetFiles(ByVal TempID As String, ByRef ErrMsg As String) As Boolean
        On Error GoTo ErrHandler
        Dim dt As DataTable = Nothing
        Dim Success As Boolean = False

        ' A return of -1 is treated as failure; any other value rebinds the grid.
        If GetTempNuggetFilesInfo(CInt(TempID), dt, True, "", TempFileFlag.NewFile, ErrMsg) <> -1 Then
            dgFiles.DataSource = dt
            dgFiles.DataKeyField = "FileID"
            dgFiles.DataBind()
            ' The footer shows only when the list is empty, and the instructions only when there
            ' is at least one file.
            dgFiles.ShowFooter = dgFiles.Items.Count = 0
            lblFileInstruct.Visible = dgFiles.Items.Count > 0
            Success = True
            ' Row commands (such as delete) show only in AttachedFiles mode; in LinkFiles mode the
            ' files belong to another nugget.
            dgFiles.Columns(iColFCmds).Visible = NZInt(Me.ViewState("CurMode"), 0) = ThumbnailCtrlView.AttachedFiles
        End If
        Return Success
ErrHandler:
        FileLog2("FileSelector.LoadTempNuggetFiles: " & Err.Number & "|" & Err.Description, 0)
        Return Success
    End Function

    Private Function LoadNuggetFiles(ByVal InfoID As Integer, ByVal Version As String, ByRef ErrMsg As String) As Boolean
        On Error GoTo ErrHandler
        Dim dt As DataTable = Nothing
        Dim Success As Boolean = False

        If GetNuggetFilesDT(InfoID, Version, dt, True, "", ErrMsg) <> -1 Then
            dgFiles.DataSource = dt
            dgFiles.DataKeyField = "FileID"
            dgFiles.DataBind()
            dgFiles.ShowFooter = dgFiles.Items.Count = 0
            lblFileInstruct.Visible = dgFiles.Items.Count > 0
            Success = True
            dgFiles.Columns(iColFCmds).Visible = NZInt(Me.ViewState("CurMode"), 0) = ThumbnailCtrlView.AttachedFiles
        End If
        Return Success
ErrHandler:
        FileLog2("FileSelector.LoadNuggetFiles: " & Err.Number & "|" & Err.Description, 0)
        Return Success
    End Function

    Private Function LoadLinkNuggetFiles(ByVal LinkInfoID As Integer, ByVal Version As String, ByRef ErrMsg As String) As Boolean
        Dim sTitle As String = ""
        ' The result reflects only the file load. The title lookup afterwards just labels the
        ' picker button and does not affect the return value.
        Dim Success As Boolean = LoadNuggetFiles(LinkInfoID, Version, ErrMsg)
        GetNugget(LinkInfoID, sTitle, "", "", "", 0, "", ErrMsg)
        lbtnPickInfoNugget.Text = IIf(Len(sTitle) < 1, "[No Title]", HttpUtility.HtmlEncode(sTitle))
        Return Success
    End Function

    Private Function LoadInfoNuggetList() As Boolean
        Dim Success As Boolean = False
        Dim dt As DataTable = Nothing

        ' Lists the nuggets in the category currently set on cpNuggetCat. The function returns
        ' True whatever the lookup reports; errors land in lblErrMsgs.
        GetNuggetsInCategory(cpNuggetCat.CategoryID, dt, lblErrMsgs.Text)
        dgInfoNuggetList.DataSource = dt
        dgInfoNuggetList.DataKeyField = "InfoID"
        dgInfoNuggetList.DataBind()
        dgInfoNuggetList.ShowFooter = dgInfoNuggetList.Items.Count = 0
        ' The header shows only when there are rows, and the footer, its empty-list counterpart,
        ' only when there are none.
        dgInfoNuggetList.ShowHeader = dgInfoNuggetList.Items.Count > 0
        Success = True
        Return Success
    End Function

    Protected Sub lbtnAddFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbtnAddFile.Click
        On Error GoTo ErrHandler
        Dim FileID As Integer = 0
        Dim TempID As Integer = 0
        Dim FilenameToAdd As String = ""
        Dim ActualFilename As String = ""

        ' Stops before touching the upload when any validator on the page fails.
        Me.Page.Validate()
        If Not Page.IsValid Then
            Exit Sub
        End If

        If Len(Request.QueryString("tm")) > 0 Then
            TempID = NZInt(Request.QueryString("tm"), 0)
            ' UploadFile returns the stored file name and fills FilenameToAdd through its ByRef
            ' argument; both are stored with the temp file record.
            ActualFilename = UploadFile(RadUploadKB, FilenameToAdd)
            FileID = AddTempNuggetFile(TempID, FilenameToAdd, ActualFilename, Nothing, 255, Nothing, 0, lblErrMsgs.Text)
            If FileID > 0 Then
                LoadTempNuggetFiles(TempID, lblErrMsgs.Text)

                'Auto insert an anchor on new file added
                If chkInsOnUpl.Checked Then
                    ' The inserted link uses the uploaded file's client name in the URL and
                    ' FilenameToAdd as the link text. The script block is registered after
                    ' instFile, so insertFile already exists when it runs.
                    ClientScript.RegisterClientScriptBlock(GetType(String), "instFile2", "<script type='text/javascript'>insertFile(""" & GetAbsPath(True, False) &
                        "/iKB/InfoNugget/ExtFunc/FileAccess.aspx?fn=" & Replace(modFileMgmt.GetFileName(RadUploadKB.UploadedFiles(0).FileName, True), "'", "%27") & """, """ & HttpUtility.JavaScriptStringEncode(FilenameToAdd) & """);self.close();</script>")
                End If
            End If
        Else
            ' For a real nugget the upload goes against the nugget id and the version fixed by
            ' GetVerNo.
            FileID = UploadNuggetFile(RadUploadKB, GetInfoID(), GetVerNo(GetInfoID()), "", -1, Nothing, 0, lblErrMsgs.Text)
            FileLog2("FileSelector.lbtnAddFile_click.lblErrMsgs.Text: " & lblErrMsgs.Text, 8)
            FileLog2("FileSelector.lbtnAddFile_click.FileID: " & FileID, 8)

            If FileID > 0 Then
                LoadNuggetFiles(GetInfoID(), GetVerNo(GetInfoID()), lblErrMsgs.Text)
                ActualFilename = GetActualKBFilename(FileID)
                'Auto insert an anchor on new file added
                If chkInsOnUpl.Checked Then
                    ' Here the link addresses the file by its new id, and the stored KB file name
                    ' becomes the link text.
                    ClientScript.RegisterClientScriptBlock(GetType(String), "instFile2", "<script type='text/javascript'>insertFile(""" & GetAbsPath(True, False) &
                        "/iKB/InfoNugget/ExtFunc/FileAccess.aspx?fileID=" & FileID & """, """ & HttpUtility.JavaScriptStringEncode(ActualFilename) & """);self.close();</script>")
                End If
            End If
        End If
        Exit Sub
ErrHandler:
        FileLog2("FileSelector.lbtnAddFile_Click: " & Err.Number & "|" & Err.Description, 0)
    End Sub

    Private Sub SetMode(ByVal Mode As ThumbnailCtrlView)
        On Error GoTo ErrHandler
        ' CurMode must be written before any grid is loaded, because dgFiles_ItemDataBound and the
        ' Load functions read it to pick URL formats and command-column visibility.
        ViewState("CurMode") = Mode
        Select Case Mode
            Case ThumbnailCtrlView.MainSelection
                divMainSelect.Visible = True
                divAttachFiles.Visible = False
                divLinkFiles.Visible = False
                divFileList.Visible = False
                lbtnBack.Visible = False
            Case ThumbnailCtrlView.AttachedFiles
                lblLocalImgTitle.Visible = True
                divMainSelect.Visible = False
                divAttachFiles.Visible = True
                divLinkFiles.Visible = False
                divFileList.Visible = True
                lbtnBack.Visible = True
                If Len(Request.QueryString("tm")) > 0 Then
                    LoadTempNuggetFiles(NZInt(Request.QueryString("tm"), 0), lblErrMsgs.Text)
                Else
                    LoadNuggetFiles(GetInfoID(), GetVerNo(GetInfoID()), lblErrMsgs.Text)
                End If
            Case ThumbnailCtrlView.LinkFiles
                lblLocalImgTitle.Visible = False
                divMainSelect.Visible = False
                divAttachFiles.Visible = False
                divLinkFiles.Visible = True
                divFileList.Visible = True
                lbtnBack.Visible = True
                ' With no linked nugget yet (lid missing or below 1), the nugget list is shown for
                ' picking. Otherwise that nugget's files are shown at its latest version.
                ToggleSelectNuggetMode(GetLinkInfoID() < 1)
                If GetLinkInfoID() > 0 Then LoadLinkNuggetFiles(GetLinkInfoID(), GetLatestVersion(GetLinkInfoID()), lblErrMsgs.Text)
                ' The category comes from lcid, which defaults to -1, so the nugget list is loaded
                ' only when a real category was passed or chosen.
                If cpNuggetCat.CategoryID > 0 Then LoadInfoNuggetList()
        End Select
        ' The opener's hfldv field is told the new view, so reopening the popup can restore it.
        UpdThumbnailCtrlCurView(Mode)
        Exit Sub
ErrHandler:
        FileLog2("FileSelector.SetMode: " & Err.Number & "|" & Err.Description, 0)
    End Sub

    ''' <summary>
    ''' The nugget picker list and the file list are mutually exclusive, and the change-nugget
    ''' button appears only with the file list.
    ''' </summary>
    Private Sub ToggleSelectNuggetMode(ByVal Enable As Boolean)
        dgInfoNuggetList.Visible = Enable
        divFileList.Visible = Not Enable
        lbtnPickInfoNugget.Visible = Not Enable
    End Sub

    Private Sub cpNuggetCat_OnCategoryIDChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles cpNuggetCat.OnCategoryIDChange
        UpdThumbnailCtrlLinkCatID(cpNuggetCat.CategoryID)
        ' Changing category clears the opener's linked nugget (-1) and returns to the picker list
        ' for the new category.
        UpdThumbnailCtrlLinkInfoID(-1)
        ToggleSelectNuggetMode(True)
        LoadInfoNuggetList()
    End Sub

    Private Sub lbtnPickInfoNugget_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbtnPickInfoNugget.Click
        UpdThumbnailCtrlLinkInfoID(-1)
        ToggleSelectNuggetMode(True)
        LoadInfoNuggetList()
    End Sub

    Private Sub LockAttach(ByVal Lock As Boolean)
        lbtnBack.Visible = Not Lock
    End Sub

    Private Sub lbtnAttachFiles_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbtnAttachFiles.Click
        SetMode(ThumbnailCtrlView.AttachedFiles)
    End Sub

    Private Sub lbtnLinkFiles_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbtnLinkFiles.Click
        SetMode(ThumbnailCtrlView.LinkFiles)
    End Sub

    Private Sub lbtnBack_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbtnBack.Click
        SetMode(ThumbnailCtrlView.MainSelection)
    End Sub

    'Update the HiddenField in ParentForm that store InfoID for current Nugget
    Private Sub UpdThumbnailCtrlInfoID(ByVal InfoID As Integer)
        RegUpdScript("hfldi", InfoID)
        FileLog2("FileSelector.UpdThumbnailCtrlInfoID.InfoID: " & InfoID, 8)
    End Sub

    Private Sub UpdThumbnailCtrlCurView(ByVal CurView As ThumbnailCtrlView)
        RegUpdScript("hfldv", CurView)
        FileLog2("FileSelector.UpdThumbnailCtrlCurView.CurView: " & CurView, 8)
    End Sub

    Private Sub UpdThumbnailCtrlLinkInfoID(ByVal LinkInfoID As Integer)
        RegUpdScript("hfldl", LinkInfoID)
        FileLog2("FileSelector.UpdThumbnailCtrlLinkInfoID.LinkInfoID: " & LinkInfoID, 8)
    End Sub

    Private Sub UpdThumbnailCtrlLinkCatID(ByVal LinkCatID As Integer)
        RegUpdScript("hfldc", LinkCatID)
        FileLog2("FileSelector.UpdThumbnailCtrlLinkCatID.LinkCatID: " & LinkCatID, 8)
    End Sub

    ''' <summary>
    ''' The hidden field is named from cid with "$" turned into "_", plus "_" and the suffix, e.g.
    ''' "ctl00$Thumb" with "hfldv" gives "ctl00_Thumb_hfldv". Integer and enum arguments become
    ''' strings through the String parameter.
    ''' </summary>
    Private Sub RegUpdScript(ByVal HiddenFieldID As String, ByVal Value As String)
        On Error GoTo ErrHandler
        Dim sFrmName As String = ""
        sFrmName = "window.opener.document.forms[0]['" & System.Web.HttpUtility.JavaScriptStringEncode(Replace(NZStr(Request.QueryString("cid"), ""), "$", "_") & "_" & HiddenFieldID) & "']"
        ' The field suffix doubles as the script key, so updates to different fields in one
        ' request all render. ASP.NET keeps only the first block registered with a given type and
        ' key, so a second update to the same field in the same request is dropped.
        ClientScript.RegisterClientScriptBlock(GetType(String), HiddenFieldID, "<script>" & sFrmName & ".value='" & System.Web.HttpUtility.JavaScriptStringEncode(Value) & "';</script>")

        FileLog2("FileSelector.RegUpdScript.Script: <script>" & sFrmName & ".value='" & System.Web.HttpUtility.JavaScriptStringEncode(Value) & "';</script>", 8)

        Exit Sub
ErrHandler:
        FileLog2("FileSelector.RegUpdScript: " & Err.Number & "|" & Err.Description, 0)
    End Sub

    Private Sub SetParameters()
        ' Copies of the query values are kept in ViewState so they survive postbacks, where the
        ' getters below read them.
        ViewState("iid") = Request.QueryString("iid")
        ViewState("cv") = Request.QueryString("cv")
        ViewState("lid") = Request.QueryString("lid")
        ' A missing or non-numeric lcid leaves the category picker at -1.
        cpNuggetCat.CategoryID = NZInt(Request.QueryString("lcid"), -1)

        FileLog2("FileSelector.SetParameters.iid: " & Request.QueryString("iid"), 8)
        FileLog2("FileSelector.SetParameters.cv: " & Request.QueryString("cv"), 8)
        FileLog2("FileSelector.SetParameters.lid: " & Request.QueryString("lid"), 8)
        FileLog2("FileSelector.SetParameters.lcid: " & Request.QueryString("lcid"), 8)
    End Sub

    Private Function GetVerNo(ByVal InfoID As Integer) As String
        On Error GoTo ErrHandler
        Dim sVerNo As String = ""
        ' The version is resolved once and cached in ViewState. If vn is given, that value is
        ' used; otherwise the latest version of InfoID is fetched. Later calls ignore InfoID and
        ' return the cached value, and on error the function returns Nothing.
        If Len(ViewState("VerNo")) < 1 Then
            If Len(Request.QueryString("vn")) > 0 Then
                ViewState("VerNo") = Request.QueryString("vn")
            Else
                ViewState("VerNo") = GetLatestVersion(InfoID)
            End If
        End If
        sVerNo = ViewState("VerNo")
        GetVerNo = sVerNo

        FileLog2("FileSelector.GetVerNo.GetVerNo: " & sVerNo, 8)

        Exit Function
ErrHandler:
        FileLog2("FileSelector.GetVerNo: " & Err.Number & "|" & Err.Description, 0)
    End Function

    Private Function GetInfoID() As Integer
        Dim InfoID As Integer = 0
        ' Falls back to 0 through NZInt when iid was absent.
        InfoID = NZInt(ViewState("iid"), 0)
        GetInfoID = InfoID

        FileLog2("FileSelector.GetInfoID.InfoID: " & InfoID, 8)
    End Function

    Private Function GetCurView() As Integer
        Dim CurView As Integer = 0
        CurView = NZInt(ViewState("cv"), 0)
        GetCurView = CurView

        FileLog2("FileSelector.GetCurView.CurrentView: " & CurView, 8)
    End Function

    Private Function GetLinkInfoID() As Integer
        Dim LinkInfoID As Integer = 0
        ' Falls back to 0 through NZInt, which SetMode treats as no linked nugget chosen yet.
        LinkInfoID = NZInt(ViewState("lid"), 0)
        GetLinkInfoID = LinkInfoID

        FileLog2("FileSelector.GetLinkInfoID.LinkInfoID: " & LinkInfoID, 8)
    End Function

    Private Sub SetLinkInfoID(ByVal LinkInfoID As Integer)
        ViewState("lid") = LinkInfoID

        FileLog2("FileSelector.SetLinkInfoID.LinkInfoID: " & LinkInfoID, 8)
    End Sub

    Private Sub SetCatInfoID(ByVal LinkCatID As Integer)
        ViewState("lcid") = LinkCatID

        FileLog2("FileSelector.SetCatInfoID.LinkCatID: " & LinkCatID, 8)
    End Sub

    Private Function GetFilterExtString() As String
        On Error GoTo ErrHandler
        Dim sSQL As String = ""
        Dim sOutput As String = ""
        Dim sFilterExtString As String = ""

        ' Reads a single application setting row. NZStr turns a missing row into an empty string.
        sSQL = "SELECT TOP 1 Description FROM tblKBLookup WHERE LookupCat = 'AppSettings' AND LookupKey = 'FilterExtString'"
        FileLog2("FileSelector.GetFilterExtString.SQLExtStr: " & sSQL, 5)
        sFilterExtString = NZStr(ExecSQLScalar(sSQL, 240, False, ""), "")
        sOutput = sFilterExtString
        GetFilterExtString = sOutput

        FileLog2("FileSelector.GetFilterExtString.FilterExtString: " & sFilterExtString, 5)

        Exit Function
ErrHandler:
        FileLog2("FileSelector.GetFilterExtString: " & Err.Number & "|" & Err.Description, 0)
    End Function

    'Log a line of string to the KB log file.
    Public Function FileLog2(ByVal strData As String, ByVal LogIfUnderOrEqualDebugLvl As Integer) As Boolean
        On Error Resume Next
        ' Writes only when the message level is at or below DebugLevel, so level 0 error entries
        ' log more readily than level 5 or 8 traces. On Error Resume Next means a failed write is
        ' silently ignored.
        If LogIfUnderOrEqualDebugLvl <= DebugLevel Then 'Only log if log enabled
            ' Appends to one file per day, named by the current date in yyyyMMdd form under
            ' LogDir.
            Dim OutputFile As String = LogDir & "\iKnowledgeBase2_" & Format(Today, "yyyyMMdd") & ".txt"
            Dim fs As TextWriter = File.AppendText(OutputFile)
            fs.Write(Now & " -> " & strData & vbCrLf & vbCrLf)
            fs.Close()
        End If
    End Function
End Class
