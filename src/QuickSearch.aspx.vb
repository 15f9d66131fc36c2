''' <summary>
''' Runs a framed knowledge base search. A typed search or a category click fills result tables
''' under a search ID, then client script points the parent frameset's SearchResult frame at a
''' results page carrying that ID. Page_Load runs only on first request: it keeps the "bp" query
''' value in hQS, builds the category panel and wires the client scripts. btnSearch_Click searches
''' and prunes rows by version, while UP_Click creates a search row holding one category's items.
''' Most paths end in SendData, which puts hQS's value in place of PleaseWait.aspx in the frame URL.
''' </summary>
Public Class QuickSearch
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
        Dim bPanelEmpty As Boolean
        If Not IsPostBack Then

            ' Set only on first load, so the hidden field carries "bp" through later postbacks for
            ' SendData to use.
            hQS.Value = Request.QueryString("bp")

            ' Enter in the search box clicks btnSearch, and returning false stops the browser's
            ' own Enter submit.
            txtSearch.Attributes.Add("onkeydown", "if (event.keyCode == 13) {document.getElementById('btnSearch').click();return false;}")

            ' The panel and its title show only when bPanelEmpty is False after this call.
            UP.PanelSourceXml = KBPanelU.GenKBPanelU(True, "LoadWaitPage()", 164, bPanelEmpty, 0, "Knowledge Base")
            UP.Visible = Not bPanelEmpty

            divBrowseTitle.Visible = UP.Visible

            ' OO=0 hides advanced options. Otherwise, when CSID is above 0, the box is refilled
            ' with the text an OO=0 search stored in session.
            If Request.QueryString("OO") = "0" Then
                divAdvOpts.Visible = False
            Else
                If NZInt(Request.QueryString("CSID"), 0) > 0 Then
                    Me.txtSearch.Text = CType(Session.Item("KBUserSearchText"), String)
                End If
                btnSearch.Attributes.Add("onclick", "LoadWaitPage()")
            End If

        End If
    End Sub

    Private Sub btnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSearch.Click
        Dim sError As String, iUserSearchID As Integer

        'OO - Open Options

        UP.SelectedItemID = ""

        iUserSearchID = 0

        sError = ""
        ' Returns 0 on failure, with sError holding the message, and otherwise returns the new
        ' search ID.
        iUserSearchID = GSSearch.Search(txtSearch.Text, "tblKBUserSearch", "tblKBUserSearchResult", "tblKBLookup", "NuggetSearch2", "InfoID, Version", sError)
        If iUserSearchID = 0 Then
            RegisterClientScriptBlock("FailSearch", "<script>alert('" & System.Web.HttpUtility.JavaScriptStringEncode(sError) & "');</script>")
        Else
            ' sError is reused as SQL text. Live-only keeps rows matching LatestVer. Otherwise the
            ' kept version is LatestVer, or the highest version when that is NULL. For example,
            ' InfoID 7 with LatestVer NULL and versions up to '3' keeps only "7|3".
            sError = "DELETE FROM tblKBUserSearchResult WHERE SearchID = " & iUserSearchID & IIf(chkLiveOnly.Checked, " AND CAST(InfoID AS NVARCHAR)+'|'+Version NOT IN (SELECT CAST(InfoID AS NVARCHAR)+'|'+ISNULL(LatestVer,'') FROM tblKBNuggets) ", " AND CAST(InfoID AS NVARCHAR)+'|'+Version NOT IN (SELECT CAST(ismv.InfoID AS NVARCHAR)+'|'+ISNULL(tkbn.LatestVer,ismv.MaxVersion) FROM tblKBNuggets tkbn INNER JOIN (SELECT InfoID, MAX(Version) AS MaxVersion FROM tblKBNuggetVersions GROUP BY InfoID) ismv ON ismv.InfoID = tkbn.InfoID)")
            ExecSQLNonQuery(sError, 240, False, "")
        End If

        ' With OO=0 the whole parent page moves to SearchLR.aspx. The text goes to session so
        ' Page_Load can restore it, and CSID is 0 if the search failed.
        If Request.QueryString("OO") = "0" Then
            Session.Item("KBUserSearchText") = txtSearch.Text
            RegisterClientScriptBlock("RedirectToSearchResult", "<script>window.parent.document.location.replace('" & Request.ApplicationPath & "/iKB/Search/SearchLR.aspx?CSID=" & iUserSearchID & "');</script>")
        Else
            SendData(iUserSearchID)
        End If

    End Sub

    Private Sub UP_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles UP.Click
        Dim sError As String
        ' The postback value is the clicked category ID.
        UP.SelectedItemID = "ID" & CType(e, Karamasoft.WebControls.PanelClickEventArgs).PostBackValue

        ' Searches older than two days are removed before a new one is made.
        sError = "DELETE FROM tblKBUserSearch WHERE SearchOn < DATEADD(dd,-2,GETDATE())"
        ExecSQLNonQuery(sError, 240, False, "")

        Dim sQuery As String, iCSID As Integer
        Dim sUrl As String

        ' SCOPE_IDENTITY in the same batch returns the new row's ID, and NZInt turns no value into
        ' 0.
        sQuery = "INSERT INTO tblKBUserSearch (SearchString) Values ('');SELECT SCOPE_IDENTITY();"
        iCSID = NZInt(ExecSQLScalar(sQuery, 240, False, ""), 0)
        ' Each nugget in the category gets PercentMatch 100. Non-admins get only nuggets with View
        ' permission for the current login, and live-only skips nuggets with no LatestVer.
        sQuery = "INSERT INTO tblKBUserSearchResult (SearchID, InfoID, Version, PercentMatch) SELECT " & iCSID & ", tkbn.InfoID, " & IIf(chkLiveOnly.Checked, "tkbn.LatestVer", "ISNULL(tkbn.LatestVer,ismv.MaxVersion) AS LatestVer") & ", 100 FROM tblKBNuggets tkbn INNER JOIN tblKBNuggetCategory ON tkbn.InfoID = tblKBNuggetCategory.InfoID INNER JOIN (SELECT InfoID, MAX(Version) AS MaxVersion FROM tblKBNuggetVersions GROUP BY InfoID) ismv ON ismv.InfoID = tkbn.InfoID " & IIf(IsNuggetAdmin(), "", "INNER JOIN tblKBNuggetSecurity tkbns ON tkbns.InfoID = tkbn.InfoID AND tkbns.Permission = " & KBAPI.SecPermission.View & " AND " & IGWebAppSecure.Main.GenerateRecipientQueryStringForLoginID(IGWebAppSecure.Main.GetCurrentLoginID(), "tkbns.Target")) & " WHERE tblKBNuggetCategory.CategoryID = " & NZInt(CType(e, Karamasoft.WebControls.PanelClickEventArgs).PostBackValue, 0) & IIf(chkLiveOnly.Checked, " AND LatestVer IS NOT NULL", "")
        If ExecSQLNonQuery(sQuery, 240, False, "") = 0 Then
        End If

        sError = ""
        sUrl = ""

        ' If the clicked category is the configured redirect category and an index path exists,
        ' that path replaces the wait page instead of hQS.
        sQuery = "SELECT TOP 1 kc.CategoryID FROM tblKBLookup kl INNER JOIN tblKBCategories kc ON kl.Description = kc.Name WHERE kl.LookupCat = 'KBConfig' AND LookupKey LIKE 'RedirectCategory%'"

        If NZInt(ExecSQLScalar(sQuery, 240, False, ""), 0) = NZInt(CType(e, Karamasoft.WebControls.PanelClickEventArgs).PostBackValue, 0) Then
            sUrl = GetIndexPagePath()

            If Len(sUrl) > 0 Then
                ClientScript.RegisterClientScriptBlock(GetType(String), "ShowResult", "<script>var newpage = window.parent.frames['SearchResult'].document.location.href.replace(/^([^?]+)\?.+$/,'$1').replace('/iKB/Search/PleaseWait.aspx','" & System.Web.HttpUtility.JavaScriptStringEncode(sUrl) & "') + window.parent.frames['SearchBar'].document.location.search.replace(/&csid=\d+.*?$/i,'')" & IIf(iCSID > 0, " + '&csid=" & iCSID & "'", "") & IIf(chkShowImageThumbnails.Checked, " + '&img=1'", "") & "; window.parent.frames['SearchResult'].document.location.replace((newpage.indexOf('?')==-1)?newpage.replace(/\&/,'?'):newpage);</script>")
            Else
                SendData(iCSID)
            End If
        Else
            SendData(iCSID)
        End If

    End Sub

    Private Sub SendData(ByVal CSID As Integer)
        ' Drops the result frame's query, swaps PleaseWait.aspx for hQS, and appends SearchBar's
        ' query cut before any "&csid=". It then adds csid if above 0 and img=1 if thumbnails are
        ' checked. With no "?", the first "&" becomes "?", so "Results.aspx" plus "&csid=12"
        ' becomes "Results.aspx?csid=12".
        Me.RegisterStartupScript("ShowResult", "<script>var newpage = window.parent.frames['SearchResult'].document.location.href.replace(/^([^?]+)\?.+$/,'$1').replace('PleaseWait.aspx','" & System.Web.HttpUtility.JavaScriptStringEncode(hQS.Value) & "') + window.parent.frames['SearchBar'].document.location.search.replace(/&csid=\d+.*?$/i,'')" & IIf(CSID > 0, " + '&csid=" & CSID & "'", "") & IIf(chkShowImageThumbnails.Checked, " + '&img=1'", "") & "; window.parent.frames['SearchResult'].document.location.replace((newpage.indexOf('?')==-1)?newpage.replace(/\&/,'?'):newpage);</script>")
    End Sub

End Class
