' Lists the templates in the category named by the "tid" query value and sends the user on to the
' file attach page with the chosen template. On the first load it checks category access and
' queries the templates that have a latest version. A single result writes a script that opens the
' attach page at once and closes this window. Several results bind to a repeater whose items get
' the same redirect as an onclick and a preview thumbnail. The "cid" and "PB" query values are
' passed through unchanged to the attach page.
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports IGWebAppSecure.Main

Public Class RichTextTemplateSelector
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Set only on the first request; on postbacks this new page instance keeps the Integer default
    ''' of 0.
    ''' </summary>
    Dim CatID As Integer

    'Placeholder declaration used by the Web Form Designer
    Private designerPlaceholderDeclaration As System.Object

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        ' Needs to see if we have the permissions to view the Cat. + Rank order files (filenames?) in the DB

        If Not IsPostBack Then
            CatID = GetTemplateCatID(Request.QueryString("tid"))
            If CanAccessCategory(CatID) Then

                LoadData()
            End If
        End If
    End Sub

    Private Sub LoadData()
        Dim strsql As String
        Dim dtTemplates As DataTable
        Dim strErr As String = ""
        Dim strRedirect As String

        ' Only templates with a non-null LatestVer are listed, each giving a Title and an InfoID
        ' for binding.
        strsql = "SELECT Title, N.InfoID FROM tblKBNuggetCategory NC " & _
                "INNER JOIN tblKBNuggets N ON N.InfoID = NC.InfoID AND CategoryID = " & CatID & _
                " AND N.LatestVer IS NOT NULL"

        dtTemplates = New DataTable
        'If we only have a single template record, then redirect immediately
        If ExecSQLDR(strsql, dtTemplates, 240, False, strErr) > 0 Then

            ' With one template the list is skipped; the new folio's template InfoID goes in the
            ' last argument, with the template and IDs left at ""/-1.
            If dtTemplates.Rows.Count = 1 Then
                strRedirect = JSPopupWindowCall(GetAbsPath(True, True) & "/iKB/InfoNugget/ExtFunc/RichTextAttach.aspx?" & _
                            GenRichTextAttachQS("", -1, Request.QueryString("cid"), -1, CType(Request.QueryString("PB"), PostBack), "", NZInt(dtTemplates.Rows(0).Item("InfoID"), 0)), _
                            "fileattach", 750, 550, True, True, True, True)

                ' Replacing "window.open" with "window.opener.open" opens the attach page from the
                ' original window while it is still open; otherwise it opens from this popup,
                ' which then closes itself.
                RegisterClientScriptBlock("OnlyTemplate", "<script>if (window.opener && !window.opener.closed) {" & _
                                          Replace(strRedirect, "window.open", "window.opener.open", 1, -1, CompareMethod.Text) & "} else {" & _
                                          strRedirect & "}self.close();</script>")
            Else

                rptTemplates.DataSource = dtTemplates
                rptTemplates.DataBind()
            End If
        End If

    End Sub

    Private Sub rptTemplates_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles rptTemplates.ItemDataBound
        Dim strRedirect As String
        ' Header, footer and separator rows are skipped, as they carry no InfoID.
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
            Dim ahref As HtmlControls.HtmlAnchor
            Dim imgLink As HtmlControls.HtmlImage

            ahref = CType(e.Item.FindControl("aTemplate"), HtmlControls.HtmlAnchor)
            imgLink = CType(e.Item.FindControl("imgTemplate"), HtmlControls.HtmlImage)
            If ahref IsNot Nothing Then
                'create the onclick attribute
                strRedirect = JSPopupWindowCall(GetAbsPath(True, True) & "/iKB/InfoNugget/ExtFunc/RichTextAttach.aspx?" & _
                              GenRichTextAttachQS("", -1, Request.QueryString("cid"), -1, CType(Request.QueryString("PB"), PostBack), "", _
                              CInt(e.Item.DataItem("InfoID"))), _
                              "fileattach", 750, 550, True, True, True, True)
                ' Uses the same opener fallback and self-close as the single-template script, but
                ' fires only when the link is clicked.
                ahref.Attributes.Add("onclick", "if (window.opener && !window.opener.closed) {" & _
                                          Replace(strRedirect, "window.open", "window.opener.open", 1, -1, CompareMethod.Text) & "} else {" & _
                                          strRedirect & "}self.close();")

            End If
            If imgLink IsNot Nothing Then
                'Link to a thumbnail to show it off
                imgLink.Src = GetAbsPath(True, True) & "/iKB/InfoNugget/ExtFunc/ThumbnailAccessViaIID.aspx?iid=" & _
                    NZInt(e.Item.DataItem("InfoID"), 0) & "&fn=TemplatePreview" & "&diid=" & DefaultInfoID & "&dfn=NoPreview"
            End If
        End If
    End Sub


End Class
