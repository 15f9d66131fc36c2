''' <summary>
''' Pages a DataGrid over a SELECT built from its parts, and fills the paging panel.
''' </summary>
Public Class DGPaging2

    ''' <summary>
    ''' RegenPagingAndGrid and GotoFirstPage both go to page 1. RegenGridOnly keeps the page
    ''' currently selected in cmbPage. The Prev and Next options move one page from it.
    ''' </summary>
    Public Enum Paging
        RegenPagingAndGrid
        RegenGridOnly
        GotoFirstPage
        GotoPrevPage
        GotoNextPage
        GotoLastPage
    End Enum

    ''' <summary>
    ''' These parts of the inner SELECT are joined into the SQL text as they are. A blank strWhere
    ''' adds no WHERE clause at all.
    ''' </summary>
    Public strFields As String = ""
    Public strFrom As String = ""
    Public strWhere As String = ""
    ''' <summary>
    ''' When set, this is added after strOrderBy in the ROW_NUMBER ordering, so rows that tie on the
    ''' sort columns still get the same numbers on every call.
    ''' </summary>
    Public strKeyField As String = ""
    Public strOrderBy As String = ""

    'Optional outer query over the page's rows, which are aliased strOriAlias
    Public strOriAlias As String = ""
    ''' <summary>
    ''' These three parts are used only in the outer query, which wraps the numbered rows under
    ''' strOriAlias, or under PG when that is blank.
    ''' </summary>
    Public strExtFields As String = ""
    Public strExtJoin As String = ""
    Public strExtOrderBy As String = ""

    Private dg As DataGrid, pnl As Panel, lblMsg As Label

    Public Sub New(ByVal oGrid As DataGrid, ByVal oPagingPanel As Panel, ByVal oMsgLabel As Label)
        dg = oGrid
        pnl = oPagingPanel
        lblMsg = oMsgLabel
    End Sub

    ''' <summary>Counts the rows, picks the page (intPage, 1-based, when above 0), fills the panel and binds that page.</summary>
    Public Sub GenGrid(ByVal PagingOpt As Paging, Optional ByVal blnShowAll As Boolean = False, Optional ByVal intPage As Integer = -1)
        ' The panel must hold a DropDownList with ID cmbPage. Its value is the starting page and
        ' is read before the list is rebuilt.
        Dim cmbPage As DropDownList = pnl.FindControl("cmbPage")
        Dim strWhereSQL As String = IIf(Len(Trim(strWhere)) > 0, " WHERE " & strWhere, "")
        Dim strRowOrder As String = strOrderBy
        Dim lngCount, intPageSize, intPages, intCurPage As Integer
        Dim dt As DataTable = Nothing

        lblMsg.Text = ""

        lngCount = NZInt(ExecSQLScalar("SELECT COUNT(*) FROM " & strFrom & strWhereSQL), 0)
        ' With blnShowAll, or a grid PageSize below 1, the whole result is one page. Math.Max
        ' keeps the size at least 1, so the division below never divides by zero.
        intPageSize = IIf(blnShowAll Or dg.PageSize < 1, Math.Max(lngCount, 1), dg.PageSize)
        ' For example, 23 rows at size 10 gives Ceiling(2.3) = 3 pages. 0 rows still gives 1 page.
        intPages = Math.Max(Math.Ceiling(lngCount / intPageSize), 1)

        'Work out the page to show
        intCurPage = NZInt(cmbPage.SelectedValue, 1)
        Select Case PagingOpt
            Case Paging.RegenPagingAndGrid, Paging.GotoFirstPage
                intCurPage = 1
            Case Paging.GotoPrevPage
                intCurPage -= 1
            Case Paging.GotoNextPage
                intCurPage += 1
            Case Paging.GotoLastPage
                intCurPage = intPages
        End Select
        ' An explicit intPage above 0 replaces whatever page PagingOpt chose.
        If intPage > 0 Then intCurPage = intPage
        ' The page is clamped to 1..intPages. GotoPrevPage on page 1 gives 0, which becomes 1. A
        ' requested page 9 with 3 pages becomes 3.
        intCurPage = Math.Min(Math.Max(intCurPage, 1), intPages)

        'Page list, totals and navigation
        cmbPage.Items.Clear()
        For i As Integer = 1 To intPages
            cmbPage.Items.Add(New ListItem(i.ToString, i.ToString))
        Next
        cmbPage.SelectedValue = intCurPage.ToString
        SetText("lblTotalPages", intPages.ToString)
        SetText("lblResultCount", lngCount.ToString)
        SetEnabled("FirstPage", intCurPage > 1)
        SetEnabled("PrevPage", intCurPage > 1)
        SetEnabled("NextPage", intCurPage < intPages)
        SetEnabled("LastPage", intCurPage < intPages)
        pnl.Visible = lngCount > 0

        'The page's rows, numbered in sort order (key last, so pages are stable)
        If Len(Trim(strKeyField)) > 0 Then strRowOrder = IIf(Len(Trim(strRowOrder)) > 0, strRowOrder & ", ", "") & strKeyField
        Dim strAlias As String = IIf(Len(strOriAlias) > 0, strOriAlias, "PG")
        Dim strSQL As String = "SELECT " & strFields & ", ROW_NUMBER() OVER (ORDER BY " & strRowOrder & ") AS PgRowNo" &
                               " FROM " & strFrom & strWhereSQL
        ' Page 2 at size 10 keeps PgRowNo BETWEEN 11 AND 20, which is ordered by strExtOrderBy
        ' first when given.
        strSQL = "SELECT " & strAlias & ".*" & IIf(Len(strExtFields) > 0, ", " & strExtFields, "") &
                 " FROM (" & strSQL & ") " & strAlias & " " & strExtJoin &
                 " WHERE " & strAlias & ".PgRowNo BETWEEN " & ((intCurPage - 1) * intPageSize + 1) & " AND " & (intCurPage * intPageSize) &
                 " ORDER BY " & IIf(Len(strExtOrderBy) > 0, strExtOrderBy & ", ", "") & strAlias & ".PgRowNo"

        ExecSQLDR(strSQL, dt)
        dg.DataSource = dt
        dg.DataBind()
    End Sub

    ''' <summary>
    ''' A control that is missing, or is not a Label, is skipped without error.
    ''' </summary>
    Private Sub SetText(ByVal strID As String, ByVal strText As String)
        Dim ctl As Control = pnl.FindControl(strID)
        If TypeOf ctl Is Label Then CType(ctl, Label).Text = strText
    End Sub

    ''' <summary>
    ''' The panel's paging buttons are found by ID. A control that is missing, or is not a
    ''' WebControl, is left alone.
    ''' </summary>
    Private Sub SetEnabled(ByVal strID As String, ByVal blnEnabled As Boolean)
        Dim ctl As Control = pnl.FindControl(strID)
        If TypeOf ctl Is WebControl Then CType(ctl, WebControl).Enabled = blnEnabled
    End Sub

End Class
