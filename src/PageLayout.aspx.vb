''' <summary>
''' Edits a layout template's HTML for the temp nugget given by the "tid" query value, using a
''' rich-text editor. On first load it records the nugget's current default page in ViewState, then
''' fills the dropdown with shared view templates followed by the nugget's local HTML files, and
''' then loads the selected file into the editor. These loads must run in that order, because the
''' local-file list preselects the current default page using the ViewState value set first. A
''' postback whose event argument is "save" stores the editor HTML and makes the saved file the
''' default page. ViewState("ViewTemplateFileID") carries the file being edited between loads and
''' saves.
''' </summary>
Public Class PageLayout
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Makes the page emit its postback script, so client code can post back with an event
        ' argument such as "save".
        Page.GetPostBackEventReference(edtRT)
        If Not IsPostBack Then
            Dim iTempID As Integer = NZInt(Request.QueryString("tid"))

            tbcThumbnails.EnableSpecialMode(ThumbnailCtrl.ThumbnailSpecialMode.Edit, iTempID)

            LoadCurrentViewTemplate(iTempID)
            LoadViewTemplateList(iTempID)
            LoadViewTemplate(iTempID)
        Else
            Dim sEventArgument As String = Request(Me.postEventArgumentID)
            ' The event argument is lower-cased, so "Save" and "SAVE" also trigger a save.
            Select Case LCase(NZStr(sEventArgument))
                Case "save"
                    SaveViewTemplate()
            End Select
        End If

    End Sub

    Private Sub LoadCurrentViewTemplate(ByVal TempID As Integer)
        Dim dt As New DataTable
        If GetTempNuggetDefaultPage(TempID, dt) Then
            ' Only the first row is read, so a True result is taken to mean at least one row
            ' exists.
            ViewState("CurViewTemplateID") = NZInt(dt.Rows(0).Item("FileID"))
            ViewState("ViewTemplateFileID") = ViewState("CurViewTemplateID")
        End If
    End Sub

    Private Sub LoadViewTemplate(ByVal TempID As Integer)
        ' A value of 0 ("None") clears the editor. The -1 separator item matches neither branch,
        ' so the editor is left as it is while ViewTemplateFileID becomes -1.
        Dim iFileID As Integer = NZInt(ddlViewTemplates.SelectedValue)
        ViewState("ViewTemplateFileID") = iFileID
        If iFileID > 0 Then
            btnLoad.ShowMessage = True
            edtFunction.SetTempEditorHTML(iFileID, TempID, edtRT, lblErrMsgs.Text)

        ElseIf iFileID = 0 Then
            edtRT.Content = ""
        End If

    End Sub

    Private Sub LoadViewTemplateList(ByVal TempID As Integer)
        Dim dt As New DataTable
        If GetViewTemplates(dt, lblErrMsgs.Text) Then
            ddlViewTemplates.DataSource = dt
            ddlViewTemplates.DataTextField = "ViewTemplateID"
            ddlViewTemplates.DataValueField = "FileID"
            ddlViewTemplates.DataBind()

        End If
        ' Either way, a value-0 placeholder goes in at index 0. The dropdown stays enabled only
        ' while btnLoad carries no "disabled" attribute.
        If ddlViewTemplates.Items.Count < 1 Then
            ddlViewTemplates.Items.Insert(0, New ListItem("-- No Existing Layout Templates --", 0))
            ddlViewTemplates.Enabled = False
            btnLoad.Enabled = False
        Else
            ddlViewTemplates.Items.Insert(0, New ListItem("-- None --", 0))
            ddlViewTemplates.Enabled = (Len(btnLoad.Attributes("disabled")) < 1)
            btnLoad.Enabled = True
        End If

        ' This records the index of the last shared template before local files are appended. For
        ' example, 3 templates plus "None" gives 3.
        ViewState("LastViewTemplateIndex") = ddlViewTemplates.Items.Count - 1

        LoadLocalHTMLFiles(TempID)

    End Sub

    Private Sub LoadLocalHTMLFiles(ByVal TempID As Integer)
        Dim dt As DataTable = Nothing
        Dim iRet As Integer = GetTempNuggetFilesInfo(TempID, dt, True, "html,htm", KBAPI.TempFileFlag.AllNugget, lblErrMsgs.Text)
        If iRet > 0 Then
            ' The value -1 marks this separator line, which keeps it apart from real file IDs and
            ' from "None".
            ddlViewTemplates.Items.Add(New ListItem("-- Local HTML Files --", -1))

            For i As Integer = 0 To dt.Rows.Count - 1
                ddlViewTemplates.Items.Add(New ListItem(NZStr(dt.Rows(i).Item("Filename")), NZInt(dt.Rows(i).Item("FileID"))))
                If NZInt(dt.Rows(i).Item("FileID")) = NZInt(ViewState("ViewTemplateFileID")) Then
                    ddlViewTemplates.SelectedIndex = ddlViewTemplates.Items.Count - 1
                End If
            Next
            ' If no local file matched the saved default page, the selection stays on "None" and
            ' CurViewTemplateID is set to -1. This happens only when local files exist.
            If ddlViewTemplates.SelectedIndex = 0 Then
                ViewState("CurViewTemplateID") = -1
            End If
        End If
    End Sub

    Private Sub SaveViewTemplate()

        Dim iTempID As Integer = NZInt(Request.QueryString("tid"))
        Dim iFileID As Integer = NZInt(ViewState("ViewTemplateFileID"))
        Dim sHTML As String = edtRT.Html

        ' A positive return is the ID of the saved file; anything else is treated as a failed
        ' save.
        iFileID = edtFunction.SaveTempNuggetEditorHTML(sHTML, iTempID, iFileID, Nothing, Nothing, 1, , 0, lblErrMsgs.Text)

        If iFileID > 0 Then
            ViewState("ViewTemplateFileID") = iFileID   ' the next save replaces this file
            SetTempNuggetDefaultPage(iTempID, iFileID)

            ' Runs the client-side SaveOK function only after a successful save.
            RegisterStartupScript("saveOK", "<script>SaveOK()</script>")
        End If
    End Sub

    Private Sub btnLoad_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLoad.Click
        ' Reloads the editor from whatever is currently selected in the dropdown.
        LoadViewTemplate(NZInt(Request.QueryString("tid")))
    End Sub

End Class
