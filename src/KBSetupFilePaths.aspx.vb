Public Class KBSetupFilePaths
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
            '   Load Window
            litCurFileStorePath.Text = FileRootDir
            txtReplacePathPattern.Text = FileRootDir

            Call LoadFiles()
        End If
    End Sub

    Private Sub LoadFiles()
        '   Get List Of Uploaded Files
        Dim sSQL As String
        Dim dsDataList As DataTable = Nothing

        sSQL = "SELECT TOP 10 * FROM tblKBUploadFiles"
        Call ExecSQLDR(sSQL, dsDataList, 240, False, "")

        If Not dsDataList Is Nothing Then
            dgUploadList.DataSource = dsDataList
            dgUploadList.DataBind()
        End If
    End Sub

    Private Sub btnSwapPattern_Click(sender As Object, e As EventArgs) Handles btnSwapPattern.Click
        '   Swap Path Pattern With Replace Pattern
        Dim sSQL As String

        sSQL = "UPDATE tblKBUploadFiles SET FilePath = Replace(FilePath, " & _
            SQLQuotes(txtPathPattern.Text, DBType.DBStringN) & "," & _
            SQLQuotes(txtReplacePathPattern.Text, DBType.DBStringN) & ")"

        If ExecSQLNonQuery(sSQL, 240, False, "") > 0 Then
            Call LoadFiles()
        End If


    End Sub
End Class
