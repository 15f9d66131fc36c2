' Lists the current login's shortlist rows for one search id taken from the csid query value, in a
' sortable, paged grid driven by DGPaging2. On first load, Page_Load stores the popup flag and
' default sort in ViewState and calls LoadData, and every paging, page-list and sort event calls
' LoadData again with its own paging option. While rows bind, a View link is built from the row's
' permissions, and rows with the same InfoID as the row above are grouped using LastPID and
' LastItemClass in ViewState. Each row's checkbox adds its InfoID and Version to tblKBShortlist or
' removes them.
Imports BizCubeMain
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ClosedXML.Excel
Imports GlobalSearch
Imports System.Web.HttpContext

Public Class SearchResult
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Cleared on every request so the message only shows this request's outcome.
        lblError.Text = ""

        ' Removed before any postback event runs, so grouping in ItemDataBound starts afresh with
        ' each bind and the first row always shows its InfoID.
        ViewState.Remove("LastPID")

        If Not IsPostBack Then
            ' For example, ipp=1 gives a popup, while ipp=0, a non-number or no ipp value gives
            ' none.
            If IsNumeric(Request.QueryString("ipp")) Then
                ViewState("IsPopup") = (Request.QueryString("ipp") <> 0)
            Else
                ViewState("IsPopup") = False
            End If

            ' Without csid the grid is never bound on first load, and csid must convert to an
            ' integer because CInt is used on it here and in LoadData.
            If Request.QueryString("csid") <> "" Then
                ViewState("CSID") = Request.QueryString("csid")
                If CInt(ViewState("CSID")) > 0 Then
                    RegisterClientScriptBlock("ForceUpward", "<script>window.parent.frames['SearchBar'].document.getElementById('hCSID').value = " & ViewState("CSID") & ";</script>")
                End If

                ' Both halves are needed: LoadData uses the part before '|' in the inner query and
                ' the part after it against alias OA, so any grid SortExpression must carry both
                ' parts.
                ViewState("strOrderBy") = "vwKBNuggetsV.InfoID|OA.InfoID"
                ViewState("strOrderDir") = " ASC"

                LoadData(DGPaging2.Paging.RegenPagingAndGrid)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds an inner query and an outer extension joined under alias OA, then lets GenGrid apply
    ''' PagingOpt.
    ''' </summary>
    Private Sub LoadData(Optional ByVal PagingOpt As DGPaging2.Paging = DGPaging2.Paging.RegenPagingAndGrid)
        Dim PagingDG As New DGPaging2(dgResult, pnlPaging, lblError)

        With PagingDG
            ' SL is 1 when the same InfoID|Version pair is also in the login's SearchID 0 rows.
            ' Exactly one of LatestVer and Version is filled, depending on whether the row is the
            ' latest version. A Summary over 100 characters becomes its first 97 plus "...", so it
            ' never exceeds 100.
            .strFields = "CASE WHEN CAST(vwKBNuggetsV.InfoID as NVARCHAR) + '|' + vwKBNuggetsV.Version IN (SELECT CAST(InfoID AS NVARCHAR) + '|' + Version FROM tblKBShortlist WHERE (LoginID = " & IGWebAppSecure.Main.GetCurrentLoginID & " AND SearchID = 0)) THEN 1 ELSE 0 END as SL, vwKBNuggetsV.InfoID, Title, CASE WHEN LatestVer = vwKBNuggetsV.Version THEN vwKBNuggetsV.Version ELSE NULL END AS LatestVer, CASE WHEN LatestVer <> vwKBNuggetsV.Version THEN vwKBNuggetsV.Version ELSE NULL END AS Version, CASE WHEN LEN(Summary) > 100 THEN LEFT(Summary,97) + '...' ELSE Summary END as Summary, Status, CAST(vwKBNuggetsV.InfoID as NVARCHAR) + '|' + vwKBNuggetsV.Version as CKey"
            .strFrom = "vwKBNuggetsV INNER JOIN tblKBShortlist ON tblKBShortlist.InfoID = vwKBNuggetsV.InfoID AND tblKBShortlist.Version = vwKBNuggetsV.Version"
            .strWhere = "SearchID = " & CInt(ViewState("CSID")) & " AND tblKBShortlist.LoginID = " & IGWebAppSecure.Main.GetCurrentLoginID
            ' Matches CKey, and slChanged splits these keys at the first '|' to get InfoID and
            ' Version back.
            .strKeyField = "CAST(vwKBNuggetsV.InfoID as NVARCHAR) + '|' + vwKBNuggetsV.Version"
            ' The key is added as a tie-breaker in the same direction, giving for example
            ' "vwKBNuggetsV.InfoID ASC, CAST(...) + '|' + Version ASC".
            .strOrderBy = Split(ViewState("strOrderBy"), "|")(0) & ViewState("strOrderDir") & ", CAST(vwKBNuggetsV.InfoID as NVARCHAR) + '|' + vwKBNuggetsV.Version" & ViewState("strOrderDir")

            .strOriAlias = "OA"
            .strExtFields = "ISNULL(NS1.InfoID,0) as CanView, ISNULL(NS2.InfoID,0) AS CanEdit"
            ' Replace puts each join's alias on every "Target" in the session recipient condition,
            ' ignoring case, so NS1 and NS2 each test their own rows; CanView and CanEdit are
            ' nonzero only when a matching row exists.
            .strExtJoin =
                " LEFT OUTER JOIN tblKBNuggetSecurity NS1 ON OA.InfoID = NS1.InfoID AND NS1.Permission = " & KBAPI.SecPermission.View & " AND " & Replace(Session("recipientstring"), "Target", "NS1.Target", , , CompareMethod.Text) &
                " LEFT OUTER JOIN tblKBNuggetSecurity NS2 ON OA.InfoID = NS2.InfoID AND NS2.Permission = " & KBAPI.SecPermission.Edit & " AND " & Replace(Session("recipientstring"), "Target", "NS2.Target", , , CompareMethod.Text)
            .strExtOrderBy = Split(ViewState("strOrderBy"), "|")(1) & ViewState("strOrderDir")

            .GenGrid(PagingOpt)
        End With

        ' The grid is shown only when the paging panel is visible after GenGrid.
        dgResult.Visible = pnlPaging.Visible

        If dgResult.Items.Count = 0 Then
            lblError.Text = "No matching records found.<br>Please refine your search.<br>"
        End If


    End Sub

    Private Sub dgResult_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgResult.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            Dim cbView As Boolean = (e.Item.DataItem("CanView") > 0)
            Dim cbEdit As Boolean = (e.Item.DataItem("CanEdit") > 0)

            ' In the popup branch the target is "_self", while here each row gets a name built
            ' from "View" and its CKey; without View permission the cell gets a greyed-out label
            ' instead of a link.
            If ViewState("IsPopup") Then
                ' CKey "42|1.3" with InfoID 42 gives vn=1.3. In a popup, window.open becomes
                ' top.opener.open, so the view opens from the opener window.
                CType(e.Item.FindControl("litEdit"), Literal).Text = Replace(IIf(cbView, IGWebAppSecure.Main.JSPopupWindowHTML("../InfoNugget/NuggetView.aspx?iid=" & e.Item.DataItem("InfoID") & "&vn=" & Replace(e.Item.DataItem("CKey"), e.Item.DataItem("InfoID") & "|", "", 1, 1), "_self", "View", 1024, 728, True, True, True, True, ""), "<span class='DisableStyle'>View</span>"), "window.open", "top.opener.open")
            Else
                CType(e.Item.FindControl("litEdit"), Literal).Text = IIf(cbView, IGWebAppSecure.Main.JSPopupWindowHTML("../InfoNugget/NuggetView.aspx?iid=" & e.Item.DataItem("InfoID") & "&vn=" & Replace(e.Item.DataItem("CKey"), e.Item.DataItem("InfoID") & "|", "", 1, 1), "View" & e.Item.DataItem("CKey"), "View", 1024, 728, True, True, True, True, ""), "<span class='DisableStyle'>View</span>")
            End If

            ' Grouping only merges neighbouring rows, so it relies on the sort keeping equal
            ' InfoIDs together. For InfoIDs 42, 42, 57: the second 42 row gets blank cells 3 and 6
            ' and class dgItemA, and 57 switches to dgItemD.
            If ViewState("LastPID") Is Nothing Then
                CType(e.Item.FindControl("litInfoID"), Literal).Text = e.Item.DataItem("InfoID")
                ViewState("LastPID") = e.Item.DataItem("InfoID")
                ViewState("LastItemClass") = "dgItemA"
            Else
                If ViewState("LastPID") <> e.Item.DataItem("InfoID") Then
                    CType(e.Item.FindControl("litInfoID"), Literal).Text = e.Item.DataItem("InfoID")
                    ViewState("LastPID") = e.Item.DataItem("InfoID")

                    ViewState("LastItemClass") = IIf(ViewState("LastItemClass") = "dgItemA", "dgItemD", "dgItemA")
                Else
                    e.Item.Cells(3).Text = "&nbsp;"
                    e.Item.Cells(6).Text = "&nbsp;"
                End If

                e.Item.CssClass = ViewState("LastItemClass")
            End If
        End If

    End Sub

    ''' <summary>
    ''' The four arrow buttons pass Goto options, while the page list passes RegenGridOnly.
    ''' </summary>
    Private Sub FirstPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FirstPage.Click
        LoadData(DGPaging2.Paging.GotoFirstPage)
    End Sub

    Private Sub PreviousPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PrevPage.Click
        LoadData(DGPaging2.Paging.GotoPrevPage)
    End Sub

    Private Sub NextPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NextPage.Click
        LoadData(DGPaging2.Paging.GotoNextPage)
    End Sub

    Private Sub LastPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LastPage.Click
        LoadData(DGPaging2.Paging.GotoLastPage)
    End Sub

    Private Sub cmbPage_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbPage.SelectedIndexChanged
        LoadData(DGPaging2.Paging.RegenGridOnly)
    End Sub

    ''' <summary>
    ''' ItemCreated also runs when rows are rebuilt from ViewState on postback, so the handler is
    ''' attached before the checkbox change events are raised.
    ''' </summary>
    Private Sub dgResult_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgResult.ItemCreated
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            AddHandler CType(e.Item.FindControl("cbxSL"), CheckBox).CheckedChanged, AddressOf slChanged
        End If
    End Sub

    Private Sub slChanged(sender As Object, e As EventArgs)
        ' Parent.Parent reaches the DataGridItem only if the checkbox sits directly in its cell.
        Dim IsOnSL As Boolean = CType(sender, CheckBox).Checked, ItemIndex As Integer = CType(CType(sender, CheckBox).Parent.Parent, DataGridItem).ItemIndex
        ' For the key "42|1.3", p is 3, so PID is 42 and Ver is the last 6 - 3 = 3 characters,
        ' "1.3".
        Dim p As Integer = InStr(dgResult.DataKeys(ItemIndex), "|", CompareMethod.Text)
        Dim PID As Integer = Left(dgResult.DataKeys(ItemIndex), (p - 1))
        Dim Ver As String = Right(dgResult.DataKeys(ItemIndex), (Len(dgResult.DataKeys(ItemIndex)) - p))

        Dim strSQL As String

        If IsOnSL = True Then
            strSQL = "INSERT INTO tblKBShortlist (LoginID, InfoID, Version) VALUES(" & IGWebAppSecure.Main.GetCurrentLoginID() & ", " & PID & ", " & SQLQuotes(Ver, DBType.DBStringN) & ")"
            ExecSQLNonQuery(strSQL)
        Else
            ' Only the SearchID 0 row is deleted, so the same pair stored under this search's own
            ' SearchID stays listed.
            strSQL = "DELETE FROM tblKBShortlist Where (LoginID = " & IGWebAppSecure.Main.GetCurrentLoginID() & " AND SearchID = 0) AND InfoID = " & PID & " AND Version = " & SQLQuotes(Ver, DBType.DBStringN)
            ExecSQLNonQuery(strSQL)
        End If
    End Sub

    Private Sub dgResult_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles dgResult.SortCommand
        ' Clicking the same column again switches between ASC and DESC, while a new column starts
        ' at ASC.
        If ViewState("strOrderBy") = e.SortExpression Then
            ViewState("strOrderDir") = IIf(ViewState("strOrderDir") = " ASC", " DESC", " ASC")
        Else
            ViewState("strOrderBy") = e.SortExpression
            ViewState("strOrderDir") = " ASC"
        End If

        LoadData(DGPaging2.Paging.RegenPagingAndGrid)
    End Sub
End Class
