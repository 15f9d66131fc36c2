Public Class Search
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
        Dim sKey, sTopPage, sBottomPage As String

        'Put user code to initialize the page here
        If Not IsPostBack Then
            If Request.QueryString("tp") <> "" AndAlso SearchLR.IsFrameUrl(Request.QueryString("tp")) Then frmTop.Attributes("src") = Request.QueryString("tp")
            If Request.QueryString("bp") <> "" AndAlso SearchLR.IsFrameUrl(Request.QueryString("bp")) Then frmBottom.Attributes("src") = Request.QueryString("bp")

            'TopPage checks
            sTopPage = frmTop.Attributes("src")
            sBottomPage = frmBottom.Attributes("src")

            frmTop.Attributes("src") &= "&bp=" & System.Web.HttpUtility.UrlEncode(sBottomPage)
            frmBottom.Attributes("src") &= "&tp=" & System.Web.HttpUtility.UrlEncode(sTopPage)

            For Each sKey In Request.QueryString.Keys

                Select Case sKey
                    Case "bp"
                    Case "tp"
                    Case Else
                        frmTop.Attributes("src") &= "&" & System.Web.HttpUtility.UrlEncode(sKey) & "=" & System.Web.HttpUtility.UrlEncode(Request.QueryString(sKey))
                        frmBottom.Attributes("src") &= "&" & System.Web.HttpUtility.UrlEncode(sKey) & "=" & System.Web.HttpUtility.UrlEncode(Request.QueryString(sKey))
                End Select

            Next

            If InStr(frmTop.Attributes("src"), "?") = 0 Then frmTop.Attributes("src") = Replace(frmTop.Attributes("src"), "&", "?", , 1)
            If InStr(frmBottom.Attributes("src"), "?") = 0 Then frmBottom.Attributes("src") = Replace(frmBottom.Attributes("src"), "&", "?", , 1)


        End If

    End Sub

End Class
