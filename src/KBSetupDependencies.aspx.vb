' Shows the settings the knowledge base depends on as page literals, filled on first load and
' again after a resync. A missing value shows a MISSING warning. For the file directories, the
' configured value is compared with the one modKBCore currently holds, and a ReSync! warning
' appears when they differ.
Imports System.Drawing

Partial Public Class KBSetupDependencies
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

#End Region

    Dim iColFiles As Short = 2

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'Put user code to initialize the page here
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not IsPostBack Then
            LoadDependencies()
        End If
    End Sub

    Private Sub LoadDependencies()
        ' Shared by both directory lookups and read right after each call.
        Dim bFoundDefault As Boolean
        Try
            Dim strMissing As String = "<SPAN class='warning'>MISSING</SPAN>"
            Dim strMissingDef As String = "<SPAN class='warning'> MISSING (DEFAULT)</SPAN>"
            ' Closes the "(Currently ..." warning span built in the directory lines.
            Dim strCurrent As String = ") ReSync!</SPAN>"

            litGStyleSearchExcludeCharPattern.Text = NZStr(System.Configuration.ConfigurationSettings.AppSettings("GStyleSearchExcludeCharPattern"), strMissing)
            litGStyleSearchExcludeListPattern.Text = NZStr(System.Configuration.ConfigurationSettings.AppSettings("GStyleSearchExcludeListPattern"), strMissing)

            ' Len of Nothing is 0, so both empty and unset values show MISSING.
            litiCtcAppID.Text = IIf(Len(iContact.iContact.AppIP) < 1, strMissing, iContact.iContact.AppIP)
            litiCtcAppName.Text = IIf(Len(iContact.iContact.AppName) < 1, strMissing, iContact.iContact.AppName)

            litKB_FileRootDir.Text = modKBCore.GetFileRootDir(bFoundDefault)
            ' Text still holds only the configured value here. For example, if the configured
            ' value is "D:\KB" but FileRootDir is "C:\KB", this appends "(Currently C:\KB)
            ' ReSync!".
            litKB_FileRootDir.Text &= IIf(bFoundDefault, strMissingDef, "") & IIf(litKB_FileRootDir.Text <> modKBCore.FileRootDir, " <SPAN class='warning'>(Currently " & modKBCore.FileRootDir & strCurrent, "")
            litKB_FileTempDir.Text = modKBCore.GetTempFileDir(bFoundDefault)
            litKB_FileTempDir.Text &= IIf(bFoundDefault, strMissingDef, "") & IIf(litKB_FileTempDir.Text <> modKBCore.TempFileDir, " <SPAN class='warning'>(Currently " & modKBCore.TempFileDir & strCurrent, "")

            litThumbsOnUpload.Text = modKBCore.GetGenerateImageThumbnailsOnUpload()
            litThumbsWidth.Text = modKBCore.GetGenerateImageThumbnailsWidthStr()
            litThumbsHeight.Text = modKBCore.GetGenerateImageThumbnailsHeightStr()
        Catch ex As Exception
            ' Errors are only logged. Literals filled before the failure keep their new text.
            modKBCore.ModuleLog("KBSetupDependencies » LoadDependencies » Error » " & ex.Message, SeverityLvl.ErrorNotify, False, False)
        End Try
    End Sub

    Private Sub btnResync_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnResync.Click
        ' Runs before the reload so the comparisons see the refreshed module values.
        ReinitModuleVariables()
        'Reload of page to get what was just changed.
        LoadDependencies()
    End Sub
End Class
