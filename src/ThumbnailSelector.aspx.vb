Imports System.Data
Imports System.Web.UI.HtmlControls
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI
Imports ZenmeRia.DataPackage
Imports Peters
''' <summary>
''' Runs a popup page that lets the user pick an image and paste it into a rich-text editor in the
''' opener window, either from files attached to the current item, from a temporary upload set, or
''' from files of another item chosen by category. Query-string values are copied into ViewState on
''' the first load, and SetMode switches among three panels, then loads the matching file grid. Each
''' row's thumbnail calls the InsertImg script registered on every request, which pastes an img tag
''' into the opener's editor and closes the popup. Changes to view, linked item and category are
''' written back to hidden fields in the opener through small script blocks, so the opener keeps the
''' popup's state.
''' </summary>
Public Class ThumbnailSelector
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
    ''' Cell indexes into dgFiles rows: name or thumbnail, dimensions text, and the command column
    ''' that is shown only in AttachedFiles mode.
    ''' </summary>
    Dim iColFName As Int16 = 0
    Dim iColFDims As Int16 = 1
    Dim iColFCmds As Int16 = 2
    Dim iShowImagesIndx As Int16 = 2
    ''' <summary>
    ''' Bounds for the scale factor computed in dgFiles_ItemDataBound.
    ''' </summary>
    Dim MaxW As Int16 = 50, MaxH As Int16 = 50

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Runs on every request, postbacks included, so the skin stylesheets are always emitted;
        ' the paths come from Session("SkinPath").
        LitCss.Text = "<LINK href=""" & HttpContext.Current.Session("SkinPath") & "/CSS/ZenmeRia.css"" type=""text/css"" rel=""stylesheet"">" & vbCrLf & vbTab & vbTab & _
                                "<LINK href=""" & HttpContext.Current.Session("SkinPath") & "/CSS/tables.css"" type=""text/css"" rel=""stylesheet"">" & vbCrLf & vbTab & vbTab & _
                                "<LINK href=""" & HttpContext.Current.Session("SkinPath") & "/CSS/Paging.css"" type=""text/css"" rel=""stylesheet"">" & vbCrLf & vbTab & vbTab & _
                                "<LINK href=""" & HttpContext.Current.Session("SkinPath") & "/CSS/Tabs.css"" type=""text/css"" rel=""stylesheet"">" & vbCrLf & vbTab & vbTab & _
                                "<LINK href=""" & HttpContext.Current.Session("SkinPath") & "/CSS/iKB/ThumbnailSelector.css"" type=""text/css"" rel=""stylesheet"">"

        ' Parameters are read into ViewState only once; later requests read them from ViewState.
        ' Request.QueryString is still read directly elsewhere, because the form posts back to the
        ' same URL.
        If Not IsPostBack Then
            SetParams()
            ' A missing or unreadable cv opens the main selection panel.
            SetMode(CType(NZInt(Request.QueryString("cv"), KBAPI.ThumbnailCtrlView.MainSelection), KBAPI.ThumbnailCtrlView))
            ' Must follow SetMode, because SetMode sets lbtnBack visibility itself; with lk
            ' present the back button stays hidden.
            If Len(Request.QueryString("lk")) > 0 Then
                LockAttach(True)
            End If
        End If
        ' Registered every time so InsertImg exists both for thumbnail clicks and for the
        ' insert-on-upload script.
        RegInsertImgJS()
    End Sub

    ''' <summary>
    ''' Switches the visible panels and loads the data for the chosen view.
    ''' </summary>
    Private Sub SetMode(ByVal Mode As KBAPI.ThumbnailCtrlView)
        ' Stored before any grid is loaded, because LoadNuggetFiles and dgFiles_ItemDataBound read
        ' CurMode to choose the command column and the URL form.
        ViewState("CurMode") = Mode
        Select Case Mode
            Case KBAPI.ThumbnailCtrlView.MainSelection
                divMainSelect.Visible = True
                divAttachFiles.Visible = False
                divLinkFiles.Visible = False
                divFileList.Visible = False
                lbtnBack.Visible = False
            Case KBAPI.ThumbnailCtrlView.AttachedFiles
                lblLocalImgTitle.Visible = True
                divMainSelect.Visible = False
                divAttachFiles.Visible = True
                divLinkFiles.Visible = False
                divFileList.Visible = True
                lbtnBack.Visible = True

                ' A tm value means files belong to a temporary upload set, not to a saved item
                ' version.
                If Len(Request.QueryString("tm")) > 0 Then
                    LoadTempNuggetFiles(NZInt(Request.QueryString("tm"), 0), lblErrMsgs.Text)
                Else
                    LoadNuggetFiles(GetInfoID(), GetVerNo(GetInfoID()), lblErrMsgs.Text)
                End If
            Case KBAPI.ThumbnailCtrlView.LinkFiles
                lblLocalImgTitle.Visible = False
                divMainSelect.Visible = False
                divAttachFiles.Visible = False
                divLinkFiles.Visible = True
                divFileList.Visible = True
                lbtnBack.Visible = True
                ' With no linked item (lid below 1) the item list is shown; otherwise the linked
                ' item's file list is shown.
                ToggleSelectNuggetMode(GetLinkInfoID() < 1)
                If GetLinkInfoID() > 0 Then
                    LoadLinkNuggetFiles(GetLinkInfoID(), modKBCore.GetLatestVersion(GetLinkInfoID()), lblErrMsgs.Text)
                End If
                ' CategoryID comes from lcid in SetParams; -1 means no category, so no list is
                ' loaded.
                If cpNuggetCat.CategoryID > 0 Then
                    LoadInfoNuggetList()
                End If
        End Select
        ' Keeps the opener's view field in step with the panel shown here.
        UpdThumbnailCtrlCurView(Mode)
    End Sub

    Private Sub LockAttach(ByVal Lock As Boolean)
        lbtnBack.Visible = Not (Lock)
    End Sub

    ''' <summary>
    ''' lcid goes straight into the category picker rather than ViewState.
    ''' </summary>
    Private Sub SetParams()
        ViewState("iid") = Request.QueryString("iid")
        ViewState("cv") = Request.QueryString("cv")
        ViewState("lid") = Request.QueryString("lid")
        cpNuggetCat.CategoryID = NZInt(Request.QueryString("lcid"), -1)
    End Sub
    ''' <summary>
    ''' Each getter falls back to 0 for a missing value, so callers test for values above 0.
    ''' </summary>
    Private Function GetInfoID() As Integer
        Return NZInt(ViewState("iid"), 0)
    End Function

    Private Function GetCurView() As Integer
        Return NZInt(ViewState("cv"), 0)
    End Function

    Private Function GetLinkInfoID() As Integer
        Return NZInt(ViewState("lid"), 0)
    End Function

    Private Sub SetLinkInfoID(ByVal LinkInfoID As Integer)
        ViewState("lid") = LinkInfoID
    End Sub

    Private Sub SetCatInfoID(ByVal LinkCatID As Integer)
        ViewState("lcid") = LinkCatID
    End Sub

    ''' <summary>
    ''' Each Upd helper targets one opener hidden field, named by the suffixes hfldi, hfldv, hfldl
    ''' and hfldc.
    ''' </summary>
    Private Sub UpdThumbnailCtrlInfoID(ByVal InfoID As Integer)
        RegUpdScript("hfldi", InfoID)
    End Sub

    Private Sub UpdThumbnailCtrlCurView(ByVal CurView As KBAPI.ThumbnailCtrlView)
        RegUpdScript("hfldv", CInt(CurView))
    End Sub

    Private Sub UpdThumbnailCtrlLinkInfoID(ByVal LinkInfoID As Integer)
        RegUpdScript("hfldl", LinkInfoID)
    End Sub

    Private Sub UpdThumbnailCtrlLinkCatID(ByVal LinkCatID As Integer)
        RegUpdScript("hfldc", LinkCatID)
    End Sub

    ''' <summary>
    ''' Builds the opener field name from cid with "$" turned into "_", then adds "_" and the
    ''' suffix; for example, cid "ctl00$Thumb" with "hfldv" gives "ctl00_Thumb_hfldv". The field
    ''' suffix is also the script key, so only the first value registered for a field in one request
    ''' is emitted.
    ''' </summary>
    Private Sub RegUpdScript(ByVal HiddenFieldID As String, ByVal Value As String)
        Dim sOpenerFieldName As String = Replace(NZStr(Request.QueryString("cid"), ""), "$", "_") & "_" & HiddenFieldID
        RegisterClientScriptBlock(HiddenFieldID, "<script>window.opener.document.forms[0]['" & HttpUtility.JavaScriptStringEncode(sOpenerFieldName) & "'].value='" & HttpUtility.JavaScriptStringEncode(Value) & "';</script>")
    End Sub

    Private Sub lbtnAttachFiles_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbtnAttachFiles.Click
        SetMode(KBAPI.ThumbnailCtrlView.AttachedFiles)
    End Sub


    Private Sub lbtnLinkFiles_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbtnLinkFiles.Click
        SetMode(KBAPI.ThumbnailCtrlView.LinkFiles)
    End Sub


    Private Sub lbtnBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbtnBack.Click
        SetMode(KBAPI.ThumbnailCtrlView.MainSelection)
    End Sub


    ''' <summary>
    ''' Upload handler; both branches treat a file ID above 0 as success before reloading the grid.
    ''' </summary>
    Private Sub lbtnAddFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbtnAddFile.Click
        Dim iFileID As Integer, iTempID As Integer, sFilename As String, sNewFilename As String
        Me.Validate()
        ' Stops when any page validator fails, so nothing is uploaded.
        If Not Me.IsValid Then Exit Sub
        If Len(Request.QueryString("tm")) > 0 Then
            iTempID = NZInt(Request.QueryString("tm"), 0)
            sFilename = ""
            ' Temporary sets store the uploaded file by name; the returned name is recorded with
            ' the temp file row.
            sNewFilename = modKBCore.UploadFile(RadUploadKB, sFilename)
            iFileID = modKBCore.AddTempNuggetFile(iTempID, sFilename, sNewFilename, Nothing, CType(255, Int16), Nothing, 0, lblErrMsgs.Text)
            If iFileID > 0 Then
                LoadTempNuggetFiles(iTempID, lblErrMsgs.Text)
                If chkInsOnUpl.Checked Then
                    ' The temp file is addressed by its uploaded name, with apostrophes replaced
                    ' by %27; the script inserts the image and closes the popup.
                    RegisterClientScriptBlock("insertImg", "<script type='text/javascript'>InsertImg(""" & GetAbsPath(True, False) & "/iKB/InfoNugget/ExtFunc/FileAccess.aspx?fn=" & Replace(GetFileName(RadUploadKB.UploadedFiles(0).FileName, True), "'", "%27") & """);self.close();</script>")
                End If
            End If
        Else
            ' Saved items get the file attached to the version returned by GetVerNo, and the new
            ' file ID is used in the insert URL.
            iFileID = modKBCore.UploadNuggetFile(RadUploadKB, GetInfoID(), GetVerNo(GetInfoID()), "", -1, Nothing, 0, lblErrMsgs.Text)
            If iFileID > 0 Then
                LoadNuggetFiles(GetInfoID(), GetVerNo(GetInfoID()), lblErrMsgs.Text)
                If chkInsOnUpl.Checked Then
                    RegisterClientScriptBlock("insertImg", "<script type='text/javascript'>InsertImg(""" & GetAbsPath(True, False) & "/iKB/InfoNugget/ExtFunc/FileAccess.aspx?fileID=" & iFileID & """);self.close();</script>")
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' The item list and the file list are shown as alternatives, never together; the pick button
    ''' appears only while the file list is shown.
    ''' </summary>
    Private Sub ToggleSelectNuggetMode(ByVal Enable As Boolean)
        dgInfoNuggetList.Visible = Enable
        divFileList.Visible = Not (Enable)
        lbtnPickInfoNugget.Visible = Not (Enable)

    End Sub

    ''' <summary>
    ''' A new category clears the opener's linked item (-1) and returns to the item list for that
    ''' category.
    ''' </summary>
    Private Sub cpNuggetCat_OnCategoryIDChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles cpNuggetCat.OnCategoryIDChange
        UpdThumbnailCtrlLinkCatID(cpNuggetCat.CategoryID)
        UpdThumbnailCtrlLinkInfoID(-1)
        ToggleSelectNuggetMode(True)
        LoadInfoNuggetList()
    End Sub

    Private Sub lbtnPickInfoNugget_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbtnPickInfoNugget.Click
        UpdThumbnailCtrlLinkInfoID(-1)
        ToggleSelectNuggetMode(True)
        LoadInfoNuggetList()

    End Sub

    ''' <summary>
    ''' Always returns True; lookup errors are only appended to lblErrMsgs.
    ''' </summary>
    Private Function LoadInfoNuggetList() As Boolean
        Dim objData As DataTable = Nothing

        modKBCore.GetNuggetsInCategory(cpNuggetCat.CategoryID, objData, lblErrMsgs.Text)
        dgInfoNuggetList.DataSource = objData
        dgInfoNuggetList.DataKeyField = "InfoID"
        dgInfoNuggetList.DataBind()
        ' The footer is shown only when the list is empty, and the header only when it has rows.
        dgInfoNuggetList.ShowFooter = (dgInfoNuggetList.Items.Count = 0)
        dgInfoNuggetList.ShowHeader = (dgInfoNuggetList.Items.Count > 0)
        Return True

    End Function

    Private Sub dgInfoNuggetList_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgInfoNuggetList.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            With CType(e.Item.FindControl("lbtnSelectInfoNugget"), LinkButton)
                Dim sLinkTitle As String = NZStr(e.Item.DataItem("Title"), "")
                ' An empty title shows "[No Title]"; other titles are HTML-encoded before going
                ' into the link text.
                .Text = CType(IIf(Len(sLinkTitle) < 1, "[No Title]", HttpUtility.HtmlEncode(sLinkTitle)), String)
            End With
        End If
    End Sub

    Private Sub dgInfoNuggetList_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgInfoNuggetList.ItemCommand
        Select Case e.CommandName
            Case "Sel"
                ' DataKeys holds InfoID, set as DataKeyField in LoadInfoNuggetList.
                Dim iLinkInfoID As Integer = NZInt(dgInfoNuggetList.DataKeys.Item(e.Item.ItemIndex), 0)
                If iLinkInfoID > 0 Then
                    ' The choice is saved in ViewState and the opener only after the item's files
                    ' load, so a failed load leaves the prior selection.
                    If LoadLinkNuggetFiles(iLinkInfoID, modKBCore.GetLatestVersion(iLinkInfoID), lblErrMsgs.Text) Then
                        SetLinkInfoID(iLinkInfoID)
                        UpdThumbnailCtrlLinkInfoID(iLinkInfoID)
                        ToggleSelectNuggetMode(False)
                    End If
                End If
        End Select
    End Sub

    ''' <summary>
    ''' GetNuggetFilesDT returning -1 marks failure; the grid is then left unchanged and False is
    ''' returned. Only jpg, gif, png, jpeg and bmp files are listed.
    ''' </summary>
    Private Function LoadNuggetFiles(ByVal InfoID As Integer, ByVal Version As String, ByRef ErrMsg As String) As Boolean
        Dim bReturnResult As Boolean = False
        Dim objDT As DataTable = Nothing
        If modKBCore.GetNuggetFilesDT(InfoID, Version, objDT, True, "jpg,gif,png,jpeg,bmp", ErrMsg) <> -1 Then
            dgFiles.DataSource = objDT
            dgFiles.DataKeyField = "FileID"
            dgFiles.DataBind()
            dgFiles.ShowFooter = (dgFiles.Items.Count = 0)
            lblFileInstruct.Visible = (dgFiles.Items.Count > 0)
            bReturnResult = True
            ' Delete and update commands appear only for attached files, never for a linked item's
            ' files.
            dgFiles.Columns(iColFCmds).Visible = (NZInt(ViewState("CurMode"), 0) = KBAPI.ThumbnailCtrlView.AttachedFiles)
        End If
        Return bReturnResult
    End Function

    ''' <summary>
    ''' Same binding as LoadNuggetFiles, but the rows come from a template's files.
    ''' </summary>
    Private Function LoadTemplateFiles(ByVal TemplateID As String, ByRef ErrMsg As String) As Boolean
        Dim bReturnResult As Boolean = False
        Dim objDT As DataTable = Nothing
        If modKBCore.GetTemplateFilesDT(TemplateID, objDT, True, "jpg,gif,png,jpeg,bmp", ErrMsg) <> -1 Then
            dgFiles.DataSource = objDT
            dgFiles.DataKeyField = "FileID"
            dgFiles.DataBind()
            dgFiles.ShowFooter = (dgFiles.Items.Count = 0)
            lblFileInstruct.Visible = (dgFiles.Items.Count > 0)
            bReturnResult = True
            dgFiles.Columns(iColFCmds).Visible = (NZInt(ViewState("CurMode"), 0) = KBAPI.ThumbnailCtrlView.AttachedFiles)
        End If
        Return bReturnResult
    End Function

    Private Function LoadTempNuggetFiles(ByVal TempID As String, ByRef ErrMsg As String) As Boolean
        Dim bReturnResult As Boolean = False
        Dim objDT As DataTable = Nothing
        ' TempID arrives as text and is converted with CInt; only files flagged NewFile are
        ' listed.
        If modKBCore.GetTempNuggetFilesInfo(CInt(TempID), objDT, True, "jpg,gif,png,jpeg,bmp", KBAPI.TempFileFlag.NewFile, ErrMsg) <> -1 Then
            dgFiles.DataSource = objDT
            dgFiles.DataKeyField = "FileID"
            dgFiles.DataBind()
            dgFiles.ShowFooter = (dgFiles.Items.Count = 0)
            lblFileInstruct.Visible = (dgFiles.Items.Count > 0)
            bReturnResult = True
            dgFiles.Columns(iColFCmds).Visible = (NZInt(ViewState("CurMode"), 0) = KBAPI.ThumbnailCtrlView.AttachedFiles)
        End If
        Return bReturnResult
    End Function

    ''' <summary>
    ''' The result reflects only the file load; the title lookup just sets the pick button's text.
    ''' </summary>
    Private Function LoadLinkNuggetFiles(ByVal LinkInfoID As Integer, ByVal Version As String, ByRef ErrMsg As String) As Boolean
        Dim bReturnIt As Boolean = LoadNuggetFiles(LinkInfoID, Version, ErrMsg), sLinkTitle As String = ""
        modKBCore.GetNugget(LinkInfoID, sLinkTitle, "", "", "", 0, "", ErrMsg)
        lbtnPickInfoNugget.Text = CType(IIf(Len(sLinkTitle) < 1, "[No Title]", HttpUtility.HtmlEncode(sLinkTitle)), String)
        Return bReturnIt
    End Function

    ''' <summary>
    ''' Builds each file row: a clickable thumbnail for images with known size, otherwise a popup
    ''' link.
    ''' </summary>
    Private Sub dgFiles_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgFiles.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            Dim iFileID As Integer = NZInt(e.Item.DataItem("FileID"), 0),
                sFileNfo As String = NZStr(e.Item.DataItem("FileInfo"), ""),
                sFilename As String = NZStr(e.Item.DataItem("Filename"), ""),
                sURL As String, sTempID As String, iLinkInfoID As Integer, iImgWidth As Integer = NZInt(modFileMgmt.ParseFileInfo(sFileNfo, modFileMgmt.FileNfoType.ImgWidth, False), 0),
                iImgHeight As Integer = NZInt(modFileMgmt.ParseFileInfo(sFileNfo, modFileMgmt.FileNfoType.ImgHeight, False), 0)

            sTempID = ""
            ' Three URL forms: a linked item's file by iid and name, a temp file by name, and a
            ' saved file by ID.
            If ViewState("CurMode") = KBAPI.ThumbnailCtrlView.LinkFiles Then
                iLinkInfoID = NZInt(e.Item.DataItem("InfoID"), 0)
                ' Link URLs use GetAbsPath(True, True), unlike the other two forms.
                sURL = modKBCore.GetAbsPath(True, True) & "/iKB/InfoNugget/ExtFunc/FileAccess.aspx?iid=" & iLinkInfoID & "&fn=" & Replace(modFileMgmt.GetFileName(sFilename, True), "'", "%27")
            Else
                If Len(Request.QueryString("tm")) > 0 Then
                    sURL = modKBCore.GetAbsPath(True, False) & "/iKB/InfoNugget/ExtFunc/FileAccess.aspx?fn=" & Replace(modFileMgmt.GetFileName(sFilename, True), "'", "%27")
                    ' The temp ID is added only to the thumbnail src, not to the insert URL.
                    sTempID = "&tid=" & NZInt(Request.QueryString("tm"), 0)
                Else
                    sURL = modKBCore.GetAbsPath(True, False) & "/iKB/InfoNugget/ExtFunc/FileAccess.aspx?fileid=" & iFileID
                End If
            End If
            ' Both dimensions must be known, since each is a divisor below.
            If iImgWidth > 0 And iImgHeight > 0 Then
                ' Scale that fits the image into MaxW by MaxH without enlarging it: 200 x 100
                ' gives min(50/200, 50/100, 1) = 0.25, and 30 x 20 gives 1.
                Dim dRatio As Double = Math.Min(Math.Min(MaxW / iImgWidth, MaxH / iImgHeight), 1)
                ' The src uses ThumbnailAccess when thumbnails are generated on upload, otherwise
                ' the full file; a click pastes sURL and closes the popup.
                e.Item.Cells(iColFName).Text = "<img class='clickimg' title='" & HttpUtility.HtmlEncode(sFilename) & " (" & iImgWidth & " x " & iImgHeight & ")' src='" & modKBCore.GetAbsPath(True, False) & "/iKB/InfoNugget/ExtFunc/" & IIf(modKBCore.GenerateImageThumbnailsOnUpload, "ThumbnailAccess", "FileAccess") & ".aspx?fileid=" & iFileID & sTempID & "' unselectable='on' onclick='InsertImg(""" & sURL & """);self.close();'/>"
                e.Item.Cells(iColFDims).Text = " (" & iImgWidth & " x " & iImgHeight & ")"
            Else
                e.Item.Cells(iColFName).Text = IGWebAppSecure.Main.JSPopupWindowHTML(modKBCore.GetAbsPath(True, True) & "/iKB/InfoNugget/ExtFunc/FileAccess.aspx?fileid=" & iFileID, "w" & iFileID, HttpUtility.HtmlEncode(sFilename), 100, 100, True, True, True, True, "")
            End If
            ' The prompt text uses the raw FileName column.
            CType(e.Item.FindControl("lbtnDelFile"), iControls.ConfirmationLinkButton).ConfirmationMessage = "Do you want to remove the file " & e.Item.DataItem("FileName") & " from the list?"
        End If
    End Sub

    ''' <summary>
    ''' Handles row commands: Del removes the file and reloads, Upd only selects the row.
    ''' </summary>
    Private Sub dgFiles_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgFiles.ItemCommand
        Dim iFileID As Integer, iInfoID As Integer, sOutput As String = "", bReturnResult As Boolean = True, sVersion As String

        Select Case e.CommandName
            Case "Del"
                ' The item ID is read from the query string here, not from ViewState.
                iInfoID = NZInt(Request.QueryString("iid"), 0)
                iFileID = NZInt(dgFiles.DataKeys.Item(e.Item.ItemIndex), 0)
                sVersion = GetVerNo(iInfoID)
                If Len(Request.QueryString("tm")) > 0 Then
                    ' Temporary sets delete by temp ID and file ID; saved items delete by item,
                    ' version and file.
                    bReturnResult = modKBCore.DelTempNuggetFile(NZInt(Request.QueryString("tm"), 0), iFileID, sOutput)
                    LoadTempNuggetFiles(NZInt(Request.QueryString("tm"), 0), lblErrMsgs.Text)
                Else
                    bReturnResult = modKBCore.DelNuggetFile(iInfoID, sVersion, iFileID, sOutput)
                    LoadNuggetFiles(GetInfoID(), sVersion, lblErrMsgs.Text)
                End If
                ' Delete errors are added after the reload's own messages.
                If Not bReturnResult Then lblErrMsgs.Text &= sOutput
            Case "Upd"
                dgFiles.SelectedIndex = e.Item.ItemIndex

        End Select

    End Sub

    ''' <summary>
    ''' Caches the version in ViewState on its first call: vn wins, otherwise the latest version of
    ''' InfoID. Later calls return the cached value for any InfoID, which is why linked items call
    ''' GetLatestVersion directly.
    ''' </summary>
    Private Function GetVerNo(ByVal InfoID As Integer) As String
        If Len(ViewState("VerNo")) < 1 Then
            If Len(Request.QueryString("vn")) > 0 Then
                ViewState("VerNo") = Request.QueryString("vn")
            Else
                ViewState("VerNo") = modKBCore.GetLatestVersion(InfoID)
            End If
        End If
        Return CType(ViewState("VerNo"), String)
    End Function

    Private Sub RegInsertImgJS()
        Dim sEditorCTL As String = "", sJS As String = ""
        ' The editor host element is found in the opener by cid with "$" and ":" turned into "_".
        sEditorCTL = "window.opener.document.getElementById('" & HttpUtility.JavaScriptStringEncode(Replace(Replace(NZStr(Request.QueryString("cid"), ""), "$", "_"), ":", "_")) & "')"
        ' InsertImg reads the host's EditorClientID attribute, gets the editor through the
        ' opener's getRadEditorObject, and pastes an img tag with the given path.
        sJS = "<script type='text/javascript'>" &
           "function InsertImg(path) {" &
           "var editor = window.opener.getRadEditorObject(" & sEditorCTL & ".getAttribute('EditorClientID')); " &
           "editor.pasteHtml(""<img src='"" + path + ""'>""); " &
           "}" &
           "</script>"
        RegisterClientScriptBlock("insimg", sJS)
    End Sub

End Class
