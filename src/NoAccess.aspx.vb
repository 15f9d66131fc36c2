Public Class NoAccess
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
        If Not IsPostBack Then
            'check the permission passed
            Select Case Request.QueryString("per")
                Case Is = SecPermission.View
                    lblPermission.Text = "View"
                Case Is = SecPermission.Edit
                    lblPermission.Text = "Edit"
                Case Is = SecPermission.EditApproval
                    lblPermission.Text = "Edit Approval"
                Case Is = SecPermission.SecurityAll
                    lblPermission.Text = "Security"
                ' Any other value leaves lblPermission with its markup text.
                Case Else
            End Select
            ' Query string values are HTML-encoded before going into Label.Text, which renders its
            ' text as-is, so markup in the address is not emitted into the page.
            lblInfoID.Text = Server.HtmlEncode(Request.QueryString("iid"))
            lblVersion.Text = Server.HtmlEncode(Request.QueryString("vn"))

        End If
    End Sub

End Class
