''' <summary>
''' Builds the frame sources for a search page that shows a top frame and a bottom results frame. On
''' every load it points the bottom frame at the index page path, or at the URL kept in the hidden
''' field, and emits a writetosearch script that copies the results frame's address into the search
''' bar's hidden field. On the first request only, it takes tp and bp from the query string if
''' IsFrameUrl accepts them. It then gives each frame the other's URL and passes every other query
''' parameter on to both frames.
''' </summary>
Public Class SearchLR
    Inherits System.Web.UI.Page

    Protected WithEvents hSearchResult As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents litIndexPagePath As System.Web.UI.WebControls.Literal
    Protected WithEvents frmTop As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents frmBottom1 As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents frmBottom As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents ifrmtop As System.Web.UI.HtmlControls.HtmlGenericControl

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
        Dim sIndexPagePath As String
        Dim bp As String, tp As String, pr As String

        sIndexPagePath = GetIndexPagePath()

        ' A path of only whitespace counts as empty, so the bottom frame falls back to the URL
        ' last stored in hSearchResult.
        If Len(Trim(sIndexPagePath)) > 0 Then
            Me.frmBottom.Attributes("src") = GetAbsPath(True, True) & sIndexPagePath
            ' The script swaps the index path for '/iKB/Search/' plus the hidden field's value.
            ' The regex has no g flag, so only the first '&' becomes '?'.
            Me.litIndexPagePath.Text = "<script type='text/javascript'>function writetosearch()" & _
                                       "{frames['SearchBar'].document.getElementById('hBPSearch').value = " & _
                                       "frames['SearchResult'].document.location.href.replace('" & sIndexPagePath & "', " & _
                                       "'/iKB/Search/' + document.getElementById('hSearchResult').value).replace(/\&/, '?');}</script>"
        Else
            Me.frmBottom.Attributes("src") = Me.hSearchResult.Value
            Me.litIndexPagePath.Text = "<script type='text/javascript'>function writetosearch()" & _
                                       "{frames['SearchBar'].document.getElementById('hBPSearch').value = " & _
                                       "frames['SearchResult'].document.location.href.replace(/\&/, '?');}</script>"
        End If
        ' On postback the frame sources keep the values set above and get no parameters added.
        If Not Page.IsPostBack Then
            If Request.QueryString("tp") <> "" AndAlso IsFrameUrl(Request.QueryString("tp")) Then
                Me.frmTop.Attributes("src") = Request.QueryString("tp")
            End If
            If Request.QueryString("bp") <> "" AndAlso IsFrameUrl(Request.QueryString("bp")) Then
                Me.frmBottom.Attributes("src") = Request.QueryString("bp")
                Me.hSearchResult.Value = Request.QueryString("bp")
            End If
            ' Both URLs are read before anything is appended, so each frame gets the other's bare
            ' URL. bp comes from the hidden field, not from frmBottom's src.
            tp = Me.frmTop.Attributes("src")
            bp = Me.hSearchResult.Value
            ' For example, tp "Top.aspx" and bp "Res.aspx?x=1" give the top frame
            ' "Top.aspx&bp=Res.aspx%3fx%3d1" at this point.
            Me.frmTop.Attributes("src") &= "&bp=" & System.Web.HttpUtility.UrlEncode(bp)
            Me.frmBottom.Attributes("src") &= "&tp=" & System.Web.HttpUtility.UrlEncode(tp)
            ' tp and bp are skipped because they were already added as cross-links. Every other
            ' key and value is encoded and added to both frames.
            For Each pr In Request.QueryString.Keys
                Select Case pr
                    Case "bp", "tp"
                    Case Else
                        Me.frmTop.Attributes("src") &= "&" & System.Web.HttpUtility.UrlEncode(pr) & "=" & System.Web.HttpUtility.UrlEncode(Request.QueryString(pr))
                        Me.frmBottom.Attributes("src") &= "&" & System.Web.HttpUtility.UrlEncode(pr) & "=" & System.Web.HttpUtility.UrlEncode(Request.QueryString(pr))
                End Select
            Next
            ' When the URL has no '?', the first '&' becomes '?', so "Top.aspx&bp=..." becomes
            ' "Top.aspx?bp=...".
            If InStr(Me.frmTop.Attributes("src"), "?") = 0 Then Me.frmTop.Attributes("src") = Replace(Me.frmTop.Attributes("src"), "&", "?", , 1)
            If InStr(Me.frmBottom.Attributes("src"), "?") = 0 Then
                Me.frmBottom.Attributes("src") = Replace(Me.frmBottom.Attributes("src"), "&", "?", , 1)
            End If
        End If

    End Sub

    Friend Shared Function IsFrameUrl(ByVal s As String) As Boolean
        Dim sb As New System.Text.StringBuilder()
        For Each c As Char In s
            ' Characters at or below space are dropped and backslashes become slashes, so "
            ' \\host" is checked as "//host".
            If c > " "c Then sb.Append(If(c = "\"c, "/"c, c))
        Next
        Dim t As String = sb.ToString()
        Dim i As Integer = t.IndexOfAny(New Char() {":"c, "/"c, "\"c, "?"c, "#"c})
        ' Input with no delimiter, or whose first delimiter is not ':', is a relative URL. It is
        ' accepted unless it starts with "//", so "/p.aspx" passes.
        If i < 0 OrElse t.Chars(i) <> ":"c Then Return Not t.StartsWith("//")
        Dim scheme As String = t.Substring(0, i), u As Uri = Nothing
        ' An absolute URL passes only with an http or https scheme and a host equal to the current
        ' request's host.
        Return (String.Equals(scheme, "http", StringComparison.OrdinalIgnoreCase) OrElse _
               String.Equals(scheme, "https", StringComparison.OrdinalIgnoreCase)) AndAlso _
               Uri.TryCreate(t, UriKind.Absolute, u) AndAlso u.Host = System.Web.HttpContext.Current.Request.Url.Host
    End Function

End Class
