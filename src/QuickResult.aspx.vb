Imports System.Web.UI.WebControls
Imports IGWebAppSecure.Main

''' <summary>
''' Shows the stored results of a saved knowledge-base search as a paged, sortable grid. On the
''' first request the page copies the search ID and popup flag from the query string into ViewState.
''' LoadData then builds the SQL field list, joins, filter and ordering, and hands them to a
''' DGPaging2 helper that fills dgResult and the paging panel. The paging buttons, the page
''' drop-down, the sort drop-down and the grid header sort all re-run LoadData; they differ only in
''' the paging option they pass or the ordering they store in ViewState first. Image HTML is added
''' to each row only when the query string asks for it.
''' </summary>
Public Class QuickResult
    Inherits System.Web.UI.Page

#Region "Web Form Designer Generated Code"

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents pnlPaging As System.Web.UI.WebControls.Panel
    Protected WithEvents cmbPage As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblTotalPages As System.Web.UI.WebControls.Label
    Protected WithEvents ddlSortBy As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblResultCount As System.Web.UI.WebControls.Label
    Protected WithEvents FirstPage As System.Web.UI.WebControls.LinkButton
    Protected WithEvents PrevPage As System.Web.UI.WebControls.LinkButton
    Protected WithEvents NextPage As System.Web.UI.WebControls.LinkButton
    Protected WithEvents LastPage As System.Web.UI.WebControls.LinkButton
    Protected WithEvents dgResult As System.Web.UI.WebControls.DataGrid
    Protected WithEvents lblError As System.Web.UI.WebControls.Label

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
        ' The error text is cleared on every request so a message from an earlier postback doesn't
        ' linger; LastPID is also dropped from ViewState.
        Me.lblError.Text = ""
        Me.ViewState.Remove("LastPID")

        If Not Me.IsPostBack Then
            ' Any numeric ipp other than zero marks the page as a popup: ipp=1 or ipp=2.5 gives
            ' True, while ipp=0 or a missing value gives False.
            If IsNumeric(Request.QueryString("ipp")) Then
                Me.ViewState("IsPopup") = (CDbl(Request.QueryString("ipp")) <> 0)
            Else
                Me.ViewState("IsPopup") = False
            End If

            ' Without csid nothing is loaded and no CSID is stored, so later postbacks would query
            ' search ID 0 through NZInt.
            If Request.QueryString("csid") <> "" Then
                Me.ViewState("CSID") = Request.QueryString("csid")
                ' The default ordering puts the best matches first. strOrderDir is unset here, so
                ' it adds nothing to the ORDER BY until a header sort sets it.
                Me.ViewState("strOrderBy") = "PercentMatch DESC, vwKBNuggetsV.Title"
                LoadData()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The default option regenerates both the paging controls and the grid and is used for the
    ''' first load and for re-sorts; the paging buttons pass narrower options.
    ''' </summary>
    Private Sub LoadData(Optional ByVal PagingOpt As DGPaging2.Paging = DGPaging2.Paging.RegenPagingAndGrid)
        Dim pg As DGPaging2
        ' The row handler isn't wired with Handles, so it is attached here on each call, and only
        ' when img=1; it must be in place before GenGrid binds the grid.
        If modData.NZInt(Request.QueryString("img"), 0) = 1 Then
            AddHandler Me.dgResult.ItemDataBound, AddressOf dgResult_ItemDataBound
        End If

        ' The saved search string holds terms separated by "»". A term starting with "-" is
        ' skipped, and a leading "+" is stripped before use.
        Dim strSrchStr As String = modData.ExecSQLScalar("SELECT SearchString FROM tblKBUserSearch WHERE SearchID = " & NZInt(ViewState("CSID"), 0), 240, False, "")
        Dim strCSFields As String = "Title"
        Dim strSumFields As String = "CASE WHEN LEN(Summary) > 200 THEN LEFT(Summary,197) + '...' ELSE Summary END"

        Dim rsTerms() As String = Split(strSrchStr, "»")
        Dim strTerm As String, chPrefix As String
        For Each strTerm In rsTerms
            chPrefix = Left(strTerm, 1)
            If chPrefix = "-" Then Continue For
            If Left(strTerm, 1) = "+" Then strTerm = Mid(strTerm, 2)
            ' Doubling single quotes keeps the term valid inside the SQL string literals built
            ' below.
            strTerm = Replace(strTerm, "'", "''")

            ' Each term wraps the previous expression in another Replace, so the terms "a»b" give
            ' Replace(Replace(Title,'a','<b>a</b>'),'b','<b>b</b>'). Summary is cut to 197
            ' characters plus "..." when longer than 200, before any highlighting.
            strCSFields = "Replace(" & strCSFields & ",'" & strTerm & "','<b>" & strTerm & "</b>')"
            strSumFields = "Replace(" & strSumFields & ",'" & strTerm & "','<b>" & strTerm & "</b>')"
        Next

        ' Split always returns at least one element, so this branch always runs; it shows an empty
        ' title as "[Folio <InfoID>]".
        If rsTerms.Length > 0 Then
            strCSFields = "CASE WHEN LEN(Title) < 1 THEN '[Folio ' + CONVERT(NVARCHAR, vwKBNuggetsV.InfoID) + ']' ELSE " & strCSFields & " END" & _
                            " AS Title"
        End If
        strSumFields += " AS Summary"

        pg = New DGPaging2(Me.dgResult, Me.pnlPaging, Me.lblError)
        With pg
            ' CKey joins InfoID and Version, so 42 and "1.0" give "42|1.0"; this is the same
            ' expression as strKeyField.
            .strFields = "vwKBNuggetsV.InfoID, " & strCSFields & ", vwKBNuggetsV.Version, " & _
                strSumFields & ", PercentMatch, CAST(vwKBNuggetsV.InfoID as NVARCHAR) + '|' + vwKBNuggetsV.Version as CKey" & _
                ", vsl.DispName AS CreatorName, vwKBNuggetsV.CreatedOn"
            ' Both branches join this search's results to the nugget view and the creator's
            ' display name. The non-admin branch also joins a permission subquery that limits rows
            ' to nuggets the current login may view, edit or fully secure. It also joins a
            ' subquery that keeps a nugget only if it has no Hidden or ForceShow category, or has
            ' a ForceShow one.
            If modKBCore.IsNuggetAdmin Then
                .strFrom = "vwKBNuggetsV INNER JOIN tblKBUserSearchResult ON tblKBUserSearchResult.InfoID = vwKBNuggetsV.InfoID " & _
                    "AND tblKBUserSearchResult.Version = vwKBNuggetsV.Version " & _
                    IIf(modKBCore.IsNuggetAdmin, "", "INNER JOIN (SELECT InfoID, MIN(Permission) AS HighestSecLevel FROM tblKBNuggetSecurity NS WHERE (NS.Permission = " & KBAPI.SecPermission.View & " OR NS.Permission = " & KBAPI.SecPermission.Edit & " OR NS.Permission = " & KBAPI.SecPermission.SecurityAll & ") AND " & GenerateRecipientQueryStringForLoginID(GetCurrentLoginID(), "NS.Target") & " GROUP BY InfoID) isNS ON tblKBUserSearchResult.InfoID = isNS.InfoID") & _
                    " LEFT OUTER JOIN vwKBSecLogins vsl ON vsl.LoginID = vwKBNuggetsV.CreatedBy"
            Else
                .strFrom = "vwKBNuggetsV INNER JOIN tblKBUserSearchResult ON tblKBUserSearchResult.InfoID = vwKBNuggetsV.InfoID " & _
                    "AND tblKBUserSearchResult.Version = vwKBNuggetsV.Version " & _
                    IIf(modKBCore.IsNuggetAdmin, "", "INNER JOIN (SELECT InfoID, MIN(Permission) AS HighestSecLevel FROM tblKBNuggetSecurity NS WHERE (NS.Permission = " & KBAPI.SecPermission.View & " OR NS.Permission = " & KBAPI.SecPermission.Edit & " OR NS.Permission = " & KBAPI.SecPermission.SecurityAll & ") AND " & GenerateRecipientQueryStringForLoginID(GetCurrentLoginID(), "NS.Target") & " GROUP BY InfoID) isNS ON tblKBUserSearchResult.InfoID = isNS.InfoID") & _
                    " INNER JOIN (SELECT tn.InfoID FROM tblKBNuggets tn LEFT OUTER JOIN tblKBNuggetCategory tnc INNER JOIN tblKBCategories tc ON tc.CategoryID = tnc.CategoryID AND ((tc.Flag & " & KBAPI.CatFlag.Hidden & ") > 0 OR (tc.Flag & " & KBAPI.CatFlag.ForceShow & ") > 0) ON tn.InfoID = tnc.InfoID WHERE tc.CategoryID IS NULL OR (tc.Flag & " & KBAPI.CatFlag.ForceShow & ") > 0) isNonHidden ON isNonHidden.InfoID = vwKBNuggetsV.InfoID" & _
                    " LEFT OUTER JOIN vwKBSecLogins vsl ON vsl.LoginID = vwKBNuggetsV.CreatedBy"
            End If
            ' NZInt turns a missing or non-numeric CSID into 0, which keeps the WHERE clause
            ' numeric.
            .strWhere = "SearchID = " & NZInt(ViewState("CSID"), 0)
            .strKeyField = "CAST(vwKBNuggetsV.InfoID as NVARCHAR) + '|' + vwKBNuggetsV.Version"
            ' The direction is applied to both the chosen column and the key, so ties are broken
            ' in the same direction. For example, "Title" with " DESC" gives "Title DESC,
            ' CAST(...) + '|' + Version DESC".
            .strOrderBy = ViewState("strOrderBy") & ViewState("strOrderDir") & ", CAST(vwKBNuggetsV.InfoID as NVARCHAR) + '|' + vwKBNuggetsV.Version" & ViewState("strOrderDir")

            .GenGrid(PagingOpt, False, -1)

            ' The grid is shown only when the helper has made the paging panel visible.
            Me.dgResult.Visible = Me.pnlPaging.Visible

            If Me.dgResult.Items.Count = 0 Then
                Me.lblError.Text = "No matching records found.<br>Please refine your search.<br>"
            End If
        End With
    End Sub

    Private Sub dgResult_ItemDataBound(sender As Object, e As DataGridItemEventArgs)
        ' Header, footer and pager rows have no data item, so they are skipped.
        If (e.Item.ItemType = ListItemType.AlternatingItem) Or (e.Item.ItemType = ListItemType.Item) Then
            Dim dt As DataTable = Nothing
            Dim sImgHTML As String = "No images"
            ' A row keeps "No images" when the lookup fails or returns no table; the count and
            ' size limits come from the two SearchResults settings.
            If GetImageListForNugget(NZInt(e.Item.DataItem("InfoID"), 0), NZStr(e.Item.DataItem("Version"), ""), dt, SearchResultsMaxThumbnailCount, SearchResultsMaxThumbnailImgSize) AndAlso Not dt Is Nothing Then
                sImgHTML = "<SPAN class='imgTag'>Images:</SPAN>"
                Dim iImg As Integer
                For iImg = 0 To dt.Rows.Count - 1
                    ' Each image points to the thumbnail page when thumbnails are generated on
                    ' upload, and to the full file page otherwise, passing the file ID.
                    sImgHTML &= "<img class='PreviewImg' src=""" & GetAbsPath(True, True) & "/iKB/InfoNugget/ExtFunc/" & IIf(GenerateImageThumbnailsOnUpload, "ThumbnailAccess", "FileAccess") & ".aspx?fileid=" & NZInt(dt.Rows(iImg).Item("FileID"), 0) & """/>"
                Next
            End If
            ' The row template must contain a Literal named litThumbnails; if it doesn't, the cast
            ' yields Nothing and setting Text throws.
            DirectCast(e.Item.FindControl("litThumbnails"), Literal).Text = sImgHTML
        End If
    End Sub

    Private Sub FirstPage_Click(ByVal sender As Object, ByVal e As EventArgs) Handles FirstPage.Click
        Me.LoadData(DGPaging2.Paging.GotoFirstPage)
    End Sub

    Private Sub PreviousPage_Click(ByVal sender As Object, ByVal e As EventArgs) Handles PrevPage.Click
        Me.LoadData(DGPaging2.Paging.GotoPrevPage)
    End Sub

    Private Sub NextPage_Click(ByVal sender As Object, ByVal e As EventArgs) Handles NextPage.Click
        Me.LoadData(DGPaging2.Paging.GotoNextPage)
    End Sub

    Private Sub LastPage_Click(ByVal sender As Object, ByVal e As EventArgs) Handles LastPage.Click
        Me.LoadData(DGPaging2.Paging.GotoLastPage)
    End Sub

    Private Sub cmbPage_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbPage.SelectedIndexChanged
        ' Picking a page in the drop-down re-queries only the grid and leaves the paging controls
        ' as they are.
        Me.LoadData(DGPaging2.Paging.RegenGridOnly)
    End Sub

    Private Sub ddlSortBy_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ddlSortBy.SelectedIndexChanged
        ' The drop-down value becomes the ORDER BY text directly, and any earlier direction in
        ' strOrderDir is still appended after it.
        Me.ViewState("strOrderBy") = Me.ddlSortBy.SelectedValue
        Me.LoadData()
    End Sub

    Private Sub dgResult_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles dgResult.SortCommand
        ' Clicking the current sort column flips the direction. A new column starts ascending,
        ' except percent-match columns, which start descending so the best matches come first.
        If Me.ViewState("strOrderBy") = e.SortExpression Then
            Me.ViewState("strOrderDir") = IIf(Me.ViewState("strOrderDir") = " ASC", " DESC", " ASC")
        Else
            Me.ViewState("strOrderBy") = e.SortExpression
            Me.ViewState("strOrderDir") = IIf(InStr(LCase(e.SortExpression), "percentmatch") > 0, " DESC", " ASC")
        End If

        Me.LoadData()
    End Sub
End Class
