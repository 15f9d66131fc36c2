Imports System.Web
Imports System.Web.UI.WebControls

Partial Public Class KBHome
    Inherits System.Web.UI.Page

    Private iColTitle As Int16 = 0
    Private iColVer As Int16 = 1
    Private iColCmd As Int16 = 4
    ''' <summary>
    ''' Holds both the edit-link permissions and the view-link permission.
    ''' </summary>
    Private LookForNugSecPerms As Integer() = New Integer() {KBAPI.SecPermission.Edit, KBAPI.SecPermission.SecurityAll, KBAPI.SecPermission.View}
    Private ShowEditLinkForNugSecPerms As Integer() = New Integer() {KBAPI.SecPermission.Edit, KBAPI.SecPermission.SecurityAll}
    Private ShowViewLinkForNugSecPerms As Integer() = New Integer() {KBAPI.SecPermission.View}
    Private TemplateFlag As String = "<SPAN class='TmpltFlag'>(Template)</SPAN>"
#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents ifrContent As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents btnCreate As System.Web.UI.WebControls.Button
    Protected WithEvents ddlTemplates As System.Web.UI.WebControls.DropDownList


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
    ''' Runs on every request, postbacks included, so the counts are always re-read.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        GenStats()
    End Sub

    Private Sub GenStats()
        Me.litDrafts.Text = modKBCore.GenDraftsStats()
        Me.litPendOthersApprvl.Text = modKBCore.GenPendingStats()
        Me.litPendYourApprvl.Text = modKBCore.GenReviewStats()
        Me.litNuggetCount.Text = modKBCore.GenTemplateStats()
    End Sub

    Private Sub SetActiveTab(ByVal CurTab As LinkButton)
        ' A missing OrigGroupCss entry concatenates as empty, so the class becomes just "Cur";
        ' "Tab" becomes "CurTab".
        CurTab.CssClass = "Cur" & Me.ViewState("OrigGroupCss")
    End Sub

    Private Sub LoadContentPage(Optional ByVal BookmarkQS As String = Nothing)
        Me.ifrContent.Visible = False
        Me.divMain.Visible = True

    End Sub

    Private Function LoadBookmarksQS() As String
        Me.ViewState("CurGroup") = Request.QueryString("g")
        ' Missing query keys give empty values, e.g. only pg=2 yields "&pg=2&s=&d=". The leading
        ' "&" means the result is appended to an existing query string.
        Dim strQS As String = "&pg=" & Request.QueryString("pg") & _
           "&s=" & Request.QueryString("s") & _
           "&d=" & Request.QueryString("d")
        Return strQS
    End Function

End Class
