Public Class NoAccess2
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
            ' Codes other than 5, 2, 3 and 1 match no case and leave lblPermission with its markup
            ' text. A missing "per" converts to 0 and does the same.
            Select Case CInt(Request.QueryString("per"))
                Case SecPermission.View '//View
                    Me.lblPermission.Text = "View"
                Case SecPermission.Edit '//Edit
                    Me.lblPermission.Text = "Edit"
                Case SecPermission.EditApproval
                    lblPermission.Text = "Edit Approval"
                Case SecPermission.SecurityAll '//Security
                    Me.lblPermission.Text = "Security"
            End Select
            ' Both values come straight from the address, so they are HTML-encoded before being
            ' written into the labels.
            Me.lblInfoID.Text = Server.HtmlEncode(Request.QueryString("iid"))
            Me.lblVersion.Text = Server.HtmlEncode(Request.QueryString("ver"))
        End If
    End Sub

End Class
