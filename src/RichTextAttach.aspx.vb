Imports System.Web
Imports System.Web.Configuration
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports iControls
Imports Telerik.Web.UI

''' <summary>
''' Lets a user edit an HTML file attached to an info item in a rich text editor, opened as a child
''' window of another page. On the first request it takes the info ID from the query string and
''' checks edit permission. For a negative ID it instead clones a template item and redirects to
''' itself with the new ID. It then reads the file ID, loads that file (or the item's default page)
''' into the editor and fills the template list. The IDs live in ViewState across postbacks. Saving
''' writes the editor content over the file or as a new file, keeps the returned file ID, and emits
''' script that copies both IDs into hidden fields on the opener page and may post that page back.
''' </summary>
Public Class RichTextAttach
    Inherits System.Web.UI.Page

    'Requirement synopsis: attach a file to Info_Nuggets / Info_NuggetElements, 
    'then open a rich text editor to edit the file as HTML. 

    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents RadScriptManager1 As Telerik.Web.UI.RadScriptManager
    Protected WithEvents litFileName As System.Web.UI.WebControls.Literal
    Protected WithEvents divCtrls As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents ddlViewTemplates As System.Web.UI.WebControls.DropDownList
    Protected WithEvents btnLoad As iControls.SingleClickConfirmationButton
    Protected WithEvents lbtnRevert As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lbtnSave As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lbtnSaveNClose As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblErrMsgs As System.Web.UI.WebControls.Label
    Protected WithEvents ValidationSummary1 As System.Web.UI.WebControls.ValidationSummary
    Protected WithEvents lblStatus As System.Web.UI.WebControls.Label
    Protected WithEvents edtRT As Telerik.Web.UI.RadEditor
    Protected WithEvents tbcThumbnails As ThumbnailCtrl

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(sender As System.Object, e As System.EventArgs) Handles MyBase.Init
        '
        ' CODEGEN: This method call is required by the Web Form Designer
        ' Do not modify it using the code editor.
        '
        InitializeComponent()
    End Sub

    Private Sub Page_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        ' Setup runs only on the first request; on postbacks the IDs come from ViewState and the
        ' editor keeps its posted content.
        If Not IsPostBack Then
            ' LoadInfoID may redirect instead of returning when it creates a new item.
            If LoadInfoID() = False Then
                DisableInterface()
            Else
                LoadFileID()
                LoadFile()
                LoadViewTemplateList(GetInfoID, modKBCore.GetLatestVersion(GetInfoID))
                tbcThumbnails.InfoID = GetInfoID
            End If
        End If
    End Sub

    Private Sub LoadViewTemplateList(ByVal InfoID As Integer, Version As String)
        Dim tmpDT As DataTable = Nothing

        ' The list is bound only when the call reports success; each item shows the template ID as
        ' text and carries a file ID as its value.
        If modKBCore.GetViewTemplates(tmpDT, lblErrMsgs.Text) Then
            ddlViewTemplates.DataSource = tmpDT
            ddlViewTemplates.DataTextField = "ViewTemplateID"
            ddlViewTemplates.DataValueField = "FileID"
            ddlViewTemplates.DataBind()
        End If
        ' With no templates, a placeholder item is shown and both the list and the load button are
        ' disabled; otherwise "-- None --" heads the list.
        If ddlViewTemplates.Items.Count < 1 Then
            ddlViewTemplates.Items.Insert(0, "-- No Existing Layout Templates --")
            ddlViewTemplates.Enabled = False
            btnLoad.Enabled = False
        Else
            ddlViewTemplates.Items.Insert(0, "-- None --")
            ddlViewTemplates.Enabled = True
            btnLoad.Enabled = True
        End If
    End Sub

    Private Sub LoadLocalHTMLFiles(ByVal InfoID As Integer, Version As String)
        Dim tmpDT As DataTable = Nothing
        Dim iRows As Integer
        Dim iRow As Integer

        ' Appends a header item and then one item per html or htm file of the given version.
        If modKBCore.GetNuggetFilesDT(InfoID, Version, tmpDT, True, "html,htm", lblErrMsgs.Text) > 0 Then
            ddlViewTemplates.Items.Add(New ListItem("-- Local HTML Files --"))
            For iRow = 0 To tmpDT.Rows.Count - 1
                ddlViewTemplates.Items.Add(New ListItem( _
                        modData.NZStr(tmpDT.Rows(iRow)("Filename"), ""), modData.NZInt(tmpDT.Rows(iRow)("FileID"), 0)))
                ' When a file matches the ID stored under CurViewTemplateID, the item just added
                ' becomes the selection and is loaded into the editor at once.
                If modData.NZInt(tmpDT.Rows(iRow)("FileID"), 0) = modData.NZInt(ViewState("CurViewTemplateID"), 0) Then
                    ddlViewTemplates.SelectedIndex = ddlViewTemplates.Items.Count - 1
                    LoadViewTemplate()
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' A positive selected value loads that file's HTML into the editor, and zero clears the
    ''' editor; other values leave it unchanged.
    ''' </summary>
    Private Sub LoadViewTemplate()
        Dim viewTemplateID As Integer = modData.NZInt(ddlViewTemplates.SelectedValue, 0)
        If viewTemplateID > 0 Then
            btnLoad.ShowMessage = True
            edtFunction.SetEditorHTML(viewTemplateID, edtRT, lblErrMsgs.Text)
        ElseIf viewTemplateID = 0 Then
            edtRT.Content = ""
        End If
    End Sub

    Private Sub lbtnSave_Click(sender As Object, e As EventArgs) Handles lbtnSave.Click
        SaveFile()
    End Sub

    Private Sub btnLoad_Click(sender As Object, e As EventArgs) Handles btnLoad.Click
        LoadViewTemplate()
    End Sub

    ''' <summary>
    ''' Reloads from the stored file ID, which discards unsaved edits in the editor.
    ''' </summary>
    Private Sub lbtnRevert_Click(sender As Object, e As EventArgs) Handles lbtnRevert.Click
        LoadFile()
    End Sub

    Private Sub lbtnSaveNClose_Click(sender As Object, e As EventArgs) Handles lbtnSaveNClose.Click
        SaveFile()
        ' SaveFile clears the error label first, so the window closes only when this save produced
        ' no error text.
        If Len(lblErrMsgs.Text) = 0 Then ClientScript.RegisterStartupScript(GetType(String), "closeMe", "<script>self.close();</script>")
    End Sub

    ''' <summary>
    ''' A positive iid is checked for edit permission, zero is an error, and a negative value with
    ''' CreateIfEmpty clones a template. The function returns True only when a positive info ID ends
    ''' up in ViewState.
    ''' </summary>
    Private Function LoadInfoID(Optional ByVal CreateIfEmpty As Boolean = True) As Boolean 'returns true if loaded or created
        LoadInfoID = False
        Dim InfoID As Integer = modData.NZInt(Request.QueryString("iid"), 0)
        If InfoID > 0 Then
            If modKBCore.CanAccess(InfoID, KBAPI.SecPermission.Edit, KBAPI.SecPermission.SecurityAll) Then
                ViewState("InfoID") = InfoID
            Else
                lblErrMsgs.Text &= "<LI>I'm sorry you do not have permissions to attach / edit files for this folio. Please check with your administrator."
            End If
        ElseIf InfoID = 0 Then
            lblErrMsgs.Text &= "<LI>Unable to edit file. The Info ID is invalid for the file ID specified"
        ElseIf CreateIfEmpty Then
            'this only happens for a new nugget:
            Dim TemplateInfoID As Integer = modKBCore.GetNuggetTemplateInfoID(Request.QueryString("tid"))
            'first, check for a comma appended value for a template given.
            'if it's not give, try the tid value.
            'any NULL value should return nothing
            If modData.NZInt(Request.QueryString("cfid"), 0) > 0 Then
                TemplateInfoID = modData.NZInt(Request.QueryString("cfid"), 0)
            Else
                TemplateInfoID = modKBCore.GetNuggetTemplateInfoID(Request.QueryString("tid"))
            End If
            ' A missing template replaces any earlier error text rather than appending to it, and
            ' stops with False.
            If TemplateInfoID < 1 Then
                lblErrMsgs.Text = "<LI>Unable to load template. If this persists, please contact your system administrator."
                Exit Function
            End If
            ' The branch below depends on InfoID being positive after this call; otherwise the
            ' function returns False.
            modKBCore.CloneNugget(TemplateInfoID, InfoID, "", lblErrMsgs.Text)
            If InfoID > 0 Then
                ViewState("InfoID") = InfoID
                ' Only the exact text "iid=-1" is rewritten. For example, "iid=-1&fid=0" becomes
                ' "iid=57&fid=0", so the reloaded page takes the permission path.
                Response.Redirect("RichTextAttach.aspx?" & Replace(Request.ServerVariables("QUERY_STRING"), "iid=-1", "iid=" & InfoID))
            Else
                Exit Function
            End If
        End If
        LoadInfoID = modData.NZInt(ViewState("InfoID"), 0) > 0
    End Function

    Private Function GetInfoID() As Integer
        GetInfoID = modData.NZInt(ViewState("InfoID"), 0)
    End Function

    Private Sub LoadFileID()
        ' Zero means no file yet: LoadFile then shows the default page and SaveFile creates a new
        ' file.
        ViewState("FileID") = modData.NZInt(Request.QueryString("fid"), 0)
    End Sub

    Private Sub SaveFileID(ByVal FileID As Integer)
        ViewState("FileID") = FileID
    End Sub

    Private Function GetFileID() As Integer
        GetFileID = modData.NZInt(ViewState("FileID"), 0)
    End Function

    ''' <summary>
    ''' A positive file ID loads that file and shows its name. Otherwise the item's default page is
    ''' loaded, and the file name label is left as it was.
    ''' </summary>
    Private Sub LoadFile()
        'Figure out what file to fetch
        Dim FileID As Integer = GetFileID()
        Dim tmpDT As DataTable = Nothing

        'pickup the file
        If FileID > 0 Then
            edtFunction.SetEditorHTML(FileID, edtRT, lblErrMsgs.Text)

            If modKBCore.GetNuggetFileDT(GetInfoID(), modKBCore.GetLatestVersion(GetInfoID), FileID, tmpDT, lblErrMsgs.Text) > 0 Then
                ' Row 0 is read only after the call reported at least one row.
                If Not tmpDT Is Nothing Then
                    litFileName.Text = modData.NZStr(tmpDT.Rows(0)("Filename"), "")
                End If
            End If
        Else
            If modKBCore.GetNuggetDefaultPage(GetInfoID(), modKBCore.GetLatestVersion(GetInfoID), tmpDT) Then
                edtFunction.SetEditorHTML(modData.NZInt(tmpDT.Rows(0)("FileID"), 0), edtRT, lblErrMsgs.Text)
            End If
        End If
    End Sub

    Private Sub DisableInterface()
        divCtrls.Visible = False
        edtRT.Visible = False
    End Sub

    ''' <summary>
    ''' Saves the Rich Text file.
    ''' </summary>
    Private Sub SaveFile()
        ' Saves always target the item's latest version.
        Dim InfoID As Integer = GetInfoID()
        Dim FileID As Integer = GetFileID()
        Dim Version As String = modKBCore.GetLatestVersion(InfoID)
        Dim rtTmpEncode As String = edtRT.Content
        lblErrMsgs.Text = ""   ' only this save's errors are checked below
        lblStatus.Visible = False

        'Save the file
        If FileID > 0 Then
            ' Overwrites the existing file and returns its file ID; a result of zero or less is
            ' logged together with the error text.
            FileID = edtFunction.SaveOverNuggetEditorHTML(rtTmpEncode, InfoID, Version, FileID, Nothing, Nothing, 0, Nothing, 2, lblErrMsgs.Text)
            If FileID <= 0 Then modKBCore.ModuleLog("Err in SaveOverNuggetEditorHTML: " & lblErrMsgs.Text, modLogging.SeverityLvl.ErrorNotify)
        Else
            'this only affects info_nuggets
            FileID = edtFunction.SaveNuggetEditorHTML(rtTmpEncode, InfoID, Version, Nothing, Nothing, 0, Nothing, 2, lblErrMsgs.Text)
            ' The returned ID of the new file becomes the page's current file after a successful
            ' save.
            If FileID <= 0 Then modKBCore.ModuleLog("Err in SaveNuggetEditorHTML: " & lblErrMsgs.Text, modLogging.SeverityLvl.ErrorNotify)
        End If

        'raise the redirect and change the dialog close UI and folio ID to the new FileID if it's not passed
        If Len(lblErrMsgs.Text) > 0 Then Exit Sub
        ' This must run before SaveFileID, because it detects a change by comparing these IDs with
        ' the ones still stored in ViewState.
        FileAttachCtrlPostBack(InfoID, FileID)
        SaveFileID(FileID)
        lblStatus.Text = "Saved"
        lblStatus.Visible = True
    End Sub

    ''' <summary>
    ''' Builds one script block that sets the opener's hidden info and file fields and, when
    ''' required, calls the opener's __doPostBack for the control named in cid.
    ''' </summary>
    Private Sub FileAttachCtrlPostBack(ByVal InfoID As Integer, ByVal FileID As Integer)
        'If the File Attach control isn't assigned a new folio in the RichTextAttach.aspx page,
        'athen have the file attachment control executed a post back
        Dim PostBack As String = ""
        Dim ControlPrefix As String
        Dim bIDsIsReset As Boolean

        ' For example, a stored file ID of 0 and a new ID of 42 count as a reset, so the opener is
        ' posted back.
        bIDsIsReset = (Not (GetInfoID() = InfoID) Or Not (GetFileID() = FileID))
        ' PB=1 in the query string forces the postback even when the IDs are unchanged.
        If modData.NZInt(Request.QueryString("PB"), 0) = 1 Or bIDsIsReset Then
            ' The event argument carries the iid and fid values from the query string, joined by
            ' "|", not the IDs just saved.
            PostBack = "window.opener.__doPostBack('" & HttpUtility.JavaScriptStringEncode(Request.QueryString("cid")) & "','" & HttpUtility.JavaScriptStringEncode(Request.QueryString("iid") & "|" & Request.QueryString("fid")) & "');"
        End If

        'set the Info and File IDs
        ControlPrefix = "window.opener.document.forms[0]['" & HttpUtility.JavaScriptStringEncode(Replace(modData.NZStr(Request.QueryString("cid"), ""), "$", "_"))
        ' The hidden fields are assigned before the postback call, so the opener posts the new
        ' IDs.
        PostBack = ControlPrefix & "_hfldi'].value='" & InfoID & "';" & ControlPrefix & "_hfldf'].value='" & FileID & "';" & PostBack

        ' The fixed key "pstbck" means one such block is registered per request.
        ClientScript.RegisterClientScriptBlock(GetType(String), "pstbck", "<script>" & PostBack & "</script>")
    End Sub

End Class
