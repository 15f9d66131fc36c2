''' <summary>
''' Starts a new article from a chosen template and opens it for editing in a popup.
''' </summary>
Public Class CreateNew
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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        If Not IsPostBack Then
            LoadTemplates()
        End If
    End Sub

    Private Sub btnCreate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCreate.Click
        Page.Validate()
        If Page.IsValid = False Then Exit Sub
        Dim ErrMsgs As String = "", strScript As String
        Dim intTempID As Integer
        Dim intTID As Integer = NZInt(ddlTemplates.SelectedValue, 0)
        Dim strVersion As String = GetLatestVersion(intTID)

        ' A result above 0 is the ID of the checked-out copy; otherwise no popup opens.
        intTempID = CheckOutNugget(intTID, strVersion, KBAPI.NuggetProtocol.NewInfoNugget, -1, Nothing, ErrMsgs)

        If intTempID > 0 Then
            ' The window name, T plus the ID, gives each checked-out copy its own popup.
            strScript = "<script>" & IGWebAppSecure.Main.JSPopupWindowCall("NuggetEdit.aspx?tid=" & intTempID, "T" & intTempID, 900, 650, True, True, True, True) & "</script>"
            RegisterClientScriptBlock("new", strScript)
        End If

    End Sub

    Private Sub LoadTemplates()
        Dim dt As DataTable = Nothing
        If modKBCore.ListTemplateNuggets(dt, True, True) Then
            ddlTemplates.DataSource = dt
            ddlTemplates.DataTextField = "Title"
            ddlTemplates.DataValueField = "InfoID"
            ddlTemplates.DataBind()

            AssignDDLItemText("Default", ddlTemplates, False, "", 0)
            btnCreate.Enabled = True
        Else
            ' With no templates the button is disabled, so this item is never submitted.
            ddlTemplates.Items.Add("-- No Templates Available --")
            btnCreate.Enabled = False
        End If

    End Sub
End Class
