''' <summary>
''' This page has no server-side logic, and all it shows comes from its markup.
''' </summary>
Public Class PleaseWait
    Inherits System.Web.UI.Page

    Private designerPlaceholderDeclaration As System.Object

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(sender As Object, e As System.EventArgs) Handles Me.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Sub Page_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        ' Put user code to initialize the page here
    End Sub

End Class
