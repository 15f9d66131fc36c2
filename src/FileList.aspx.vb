Imports System.Web.UI.WebControls

Public Class FileList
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

    Dim iColFileName As Int16 = 0
    Dim iColFileDetails As Int16 = 1
    Dim iColFilesize As Int16 = 2
    Dim iColDlCmd As Int16 = 3

    Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        If Not IsPostBack Then

            Dim InfoID As Integer = NZInt(Request.QueryString("iid"), 0)

            If InfoID = -1 Then
                'This is messy, needed a nugget create session to load nugget control panel easily, so that iid=-1 which is normally in first session selection so not be an issue
                dgFiles.Visible = False
                lblNoFiles.Visible = False
                lblErrMsgs.Text = "<LI>There are currently no attachments. Please check with your administrator if you need to upload attachments."
            Else
                ViewState("Version") = GetLatestVersion(InfoID)
                LoadNuggetFiles(InfoID, ViewState("Version"), lblErrMsgs.Text)
            End If

        End If
    End Sub

    Private Function LoadNuggetFiles(InfoID As Integer, Version As String, ByRef ErrMsg As String) As Boolean
        Dim FilesDT As DataTable = Nothing
        Dim ret As Boolean = False
        FilesDT = Nothing
        If GetNuggetFilesDT(InfoID, Version, FilesDT, False, "", ErrMsg) <> -1 Then
            dgFiles.DataSource = FilesDT
            dgFiles.DataKeyField = "FileID"
            dgFiles.DataBind()
            lblNoFiles.Visible = (dgFiles.Items.Count = 0)
            dgFiles.Visible = Not lblNoFiles.Visible
            ret = True
        End If
        Return ret

    End Function
    Private Sub dgFiles_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgFiles.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            e.Item.Cells(iColFileDetails).Text = ParseTextToHTML(e.Item.DataItem("Details"))
            e.Item.Cells(iColFilesize).Text = ParseFileInfo(NZStr(e.Item.DataItem("FileInfo"), ""), FileNfoType.FileSize, True)
        End If

    End Sub

    Private Sub dgFiles_ItemCommand(source As Object, e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgFiles.ItemCommand
        If e.CommandName = "DL" Then
            Dim FileID As Integer = NZInt(dgFiles.DataKeys(e.Item.ItemIndex), 0)
            Dim InLine As Boolean = False
            Dim ErrMsg As String = ""
            If Not DownloadFile(FileID, InLine, ErrMsg) Then lblErrMsgs.Text &= ErrMsg
        End If
    End Sub


End Class
