Imports IGWebAppSecure
Imports BizCubeNotifications
Imports System.Web.UI.WebControls
Imports System.Security.Cryptography
Imports System.Web.Configuration
Imports System.Web
Imports iKnowledgeBase.modKBCore
Imports System.Text.RegularExpressions

Partial Class KBHomeList
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' These are fixed positions in dgList.Columns, used by the Load...SQL methods and the
    ''' ItemDataBound handlers. They must match the column order in the page markup.
    ''' </summary>
    Dim iColTitle As Int16 = 0, iColVer As Int16 = 1, iColLastUpdDte As Int16 = 4, iColCmd As Int16 = 5
    Dim LookForNugSecPerms() As Int32 = {KBAPI.SecPermission.Edit, KBAPI.SecPermission.SecurityAll, KBAPI.SecPermission.View}
    Dim ShowEditLinkForNugSecPerms() As Int32 = {KBAPI.SecPermission.Edit, KBAPI.SecPermission.SecurityAll}
    Dim ShowViewLinkForNugSecPerms() As Int32 = {KBAPI.SecPermission.View}
    ''' <summary>
    ''' This HTML is appended after a row's title link whenever that row's TemplateFlag value is
    ''' above 0.
    ''' </summary>
    Dim TemplateFlag As String = "<SPAN class='TmpltFlag'>(Template)</SPAN>"
#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(sender As System.Object, e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Defaults are set only on the first request, and later postbacks keep them in ViewState.
    ''' OrderBy is a column index, so 1 means sort by the second grid column. The original Version
    ''' header is saved because LoadTemplatesSQL overwrites it and the other lists put it back.
    ''' </summary>
    Private Sub Page_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        If Not IsPostBack Then
            'Set view defaults
            ViewState("OrderBy") = 1
            ViewState("OrderDir") = " ASC"
            ViewState("OrigVerHdrCaption") = dgList.Columns(iColVer).HeaderText

            'Set lhs link and title
            If LoadBookmarkQS() Then
                ' LoadBookmarkQS returns True only when the query string has a g value and the
                ' group is not New. The grid is bound only then, and the bookmark string is
                ' rebuilt afterwards from the state just loaded.
                LoadData(DGPaging2.Paging.RegenPagingAndGrid)
            End If

            'Save current grid state data
            GenBookmarkQS()
        End If

        'Handle 'Hilight On Mouse Over'
        HighlightRowOnHover(dgList, Not IsPostBack)
    End Sub

    ''' <summary>
    ''' Event wiring is not kept between requests. So the ItemDataBound handler for the current
    ''' group is attached here on each call, before GenGrid binds the grid.
    ''' </summary>
    Private Sub LoadData(Optional ByVal PagingOpt As DGPaging2.Paging = DGPaging2.Paging.RegenPagingAndGrid)
        Dim strResultCount As Label
        Dim acDGPA2 As DGPaging2

        'Handle special field formatting [rather than hardcode into relevant Load...SQL() procedure]
        Select Case ViewState("CurGroup")
            Case "Drafts"
                AddHandler dgList.ItemDataBound, AddressOf Me.dgListDrafts_ItemDataBound

            ' Pending and Review rows share one handler, because both link to a specific version.
            Case "Pending"
                AddHandler dgList.ItemDataBound, AddressOf Me.dgListPending_ItemDataBound

            Case "Review"
                AddHandler dgList.ItemDataBound, AddressOf Me.dgListPending_ItemDataBound

            Case "Templates"
                AddHandler dgList.ItemDataBound, AddressOf Me.dgListTemplates_ItemDataBound

            Case "Subscriptions"
                AddHandler dgList.ItemDataBound, AddressOf Me.dgListSubscriptions_ItemDataBound

        End Select

        ' This label is never added to the page, so any message DGPaging2 writes to it is not
        ' shown.
        strResultCount = New Label

        'Create the DG wrapper object
        acDGPA2 = New DGPaging2(dgList, pnlPaging, strResultCount)

        'Load features up from the View's properties
        acDGPA2.strFields = ViewState("strFields")
        acDGPA2.strFrom = ViewState("strFrom")
        acDGPA2.strWhere = ViewState("strWhere")
        acDGPA2.strKeyField = ViewState("strKeyField")
        acDGPA2.strOrderBy = ViewState("strOrderBy")

        ' When the bookmark gave a page above 0, it is passed as intPage. GenGrid then uses it in
        ' place of the page PagingOpt would have chosen.
        If NZInt(ViewState("BkMarkPg"), 0) > 0 Then
            'Rebind data (with paging)
            acDGPA2.GenGrid(PagingOpt,
                            False,
                            NZInt(ViewState("BkMarkPg"), 0))
        Else
            'Rebind data (with paging)
            acDGPA2.GenGrid(PagingOpt)
        End If

        'Show results
        dgList.Visible = pnlPaging.Visible

        'Show resultcount status
        If dgList.Items.Count = 0 Then
            ' An empty grid also has its paging panel hidden by GenGrid, so this text is the only
            ' feedback the user sees.
            litErrMsgs.Text = "<LI>No matching records found." &
                                "<br>Please refine your search." &
                                "<br>"
        End If

        'Handle 'Hilight On Mouse Over'
        HighlightRowOnHover(dgList)
    End Sub

    ''' <summary>
    ''' The four buttons map directly onto the paging options. GenGrid clamps the result, so
    ''' stepping past either end stays on the first or last page.
    ''' </summary>
    Private Sub FirstPage_Click(sender As Object, e As System.EventArgs) Handles FirstPage.Click
        LoadData(DGPaging2.Paging.GotoFirstPage)
    End Sub

    Private Sub PreviousPage_Click(sender As Object, e As System.EventArgs) Handles PrevPage.Click
        LoadData(DGPaging2.Paging.GotoPrevPage)
    End Sub

    Private Sub NextPage_Click(sender As Object, e As System.EventArgs) Handles NextPage.Click
        LoadData(DGPaging2.Paging.GotoNextPage)
    End Sub

    Private Sub LastPage_Click(sender As Object, e As System.EventArgs) Handles LastPage.Click
        LoadData(DGPaging2.Paging.GotoLastPage)
    End Sub

    ''' <summary>
    ''' RegenGridOnly keeps the page the user just picked in cmbPage.
    ''' </summary>
    Private Sub cmbPage_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles cmbPage.SelectedIndexChanged
        LoadData(DGPaging2.Paging.RegenGridOnly)
    End Sub

    ''' <summary>
    ''' The previous sort expression is read before OrderBy changes, so a second click on the same
    ''' column can be detected. If no column's SortExpression matches, OrderBy stays unchanged.
    ''' </summary>
    Private Sub dgList_SortCommand(source As Object, e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles dgList.SortCommand
        Dim PrevSortBy As String = GetSortBy(NZInt(ViewState("OrderBy"), 0))
        'Determine which column to sort by
        For idx As Int16 = 0 To dgList.Columns.Count - 1
            If dgList.Columns(idx).SortExpression = e.SortExpression Then
                ViewState("OrderBy") = idx

                Exit For
            End If
        Next

        'Reverse the sort order
        If PrevSortBy = e.SortExpression Then
            ' Clicking the same column twice goes ASC, then DESC, then ASC. The leading space lets
            ' the value be appended straight after the column expression.
            ViewState("OrderDir") = IIf(ViewState("OrderDir") = " ASC", " DESC", " ASC")
        Else
            ViewState("OrderDir") = " ASC"
        End If

        ' This rebuilt order has no key column, unlike the one LoadDraftsSQL builds. DGPaging2
        ' still appends strKeyField when it numbers the rows.
        ViewState("strOrderBy") = GetSortBy(NZInt(ViewState("OrderBy"), 0)) & ViewState("OrderDir")

        ' A new sort starts again from page 1, unless a bookmarked page overrides it.
        LoadData(DGPaging2.Paging.RegenPagingAndGrid)
    End Sub

    ''' <summary>
    ''' Only the Cancel command is handled. For Drafts it discards the draft, and for Subscriptions
    ''' it does nothing. In every Cancel case the grid is then rebound on the same page.
    ''' </summary>
    Private Sub dgList_ItemCommand(source As Object, e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgList.ItemCommand
        Select Case e.CommandName
            Case "Cancel"
                Select Case ViewState("CurGroup")
                    Case "Subscriptions"

                    Case "Drafts"
                        'Discard changes to this draft nugget
                        DiscardNuggetChanges(NZInt(dgList.DataKeys(e.Item.ItemIndex), 0))

                End Select

                LoadData(DGPaging2.Paging.RegenGridOnly)
        End Select
    End Sub

    ''' <summary>
    ''' The header row is bound before any item rows, so the BkmrkQS stored there is already current
    ''' when each row's link is built. Each Drafts title becomes a popup link to NuggetEdit.aspx
    ''' with the row's TempID.
    ''' </summary>
    Private Sub dgListDrafts_ItemDataBound(sender As Object, e As DataGridItemEventArgs)
        If (e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item) Then
            Dim xcell As TableCell

            xcell = e.Item.Cells(iColTitle)
            ' The already-bound title text becomes the link text. The popup name is made from the
            ' TempID.
            xcell.Text = JSPopupWindowHTML("NuggetEdit.aspx?tid=" & NZInt(e.Item.DataItem("TempID"), 0) & "&" & ViewState("BkmrkQS"),
                                         "T" & NZInt(e.Item.DataItem("TempID"), 0),
                                             e.Item.Cells(iColTitle).Text, 900, 650,) &
                            IIf(NZInt(e.Item.DataItem("TemplateFlag"), 0) > 0,
                                TemplateFlag,
                                "")
        ElseIf (e.Item.ItemType = ListItemType.Header) Then
            'Store the current permutation
            ViewState("BkmrkQS") = GenBookmarkQS()

            ' The bookmark string is written to the module log at debug level each time the Drafts
            ' header is bound.
            ModuleLog("KBHomeList » dgListDrafts_ItemDataBound » ViewState('BkmrkQS') » " & ViewState("BkmrkQS"),
                      modLogging.SeverityLvl.DebugInfo)
        Else
            'Do nothing
        End If
    End Sub

    ''' <summary>
    ''' Each title becomes a link to NuggetView.aspx. It carries the InfoID, the current bookmark
    ''' string and the row's Version, so the exact pending version is opened.
    ''' </summary>
    Private Sub dgListPending_ItemDataBound(sender As Object, e As DataGridItemEventArgs)
        If (e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item) Then
            Dim xcell As TableCell

            xcell = e.Item.Cells(iColTitle)
            xcell.Text = "<a href=NuggetView.aspx?iid=" & e.Item.DataItem("InfoID") & "&" & ViewState("BkmrkQS") & "&vn=" & e.Item.DataItem("Version") & ">" & e.Item.Cells(iColTitle).Text & "</a>" &
                            IIf(NZInt(e.Item.DataItem("TemplateFlag"), 0) > 0,
                                TemplateFlag,
                                "")
        ElseIf (e.Item.ItemType = ListItemType.Header) Then
            'Store the current permutation
            ViewState("BkmrkQS") = GenBookmarkQS()
        Else
            'Do nothing
        End If
    End Sub

    ''' <summary>
    ''' Template rows link by InfoID only, with no version, because this list shows the latest
    ''' version of each template.
    ''' </summary>
    Private Sub dgListTemplates_ItemDataBound(sender As Object, e As DataGridItemEventArgs)
        If (e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item) Then
            Dim xcell As TableCell

            xcell = e.Item.Cells(iColTitle)

            xcell.Text = "<a href=NuggetView.aspx?iid=" & e.Item.DataItem("InfoID") & "&" & ViewState("BkmrkQS") & ">" & e.Item.Cells(iColTitle).Text & "</a>" &
                            IIf(NZInt(e.Item.DataItem("TemplateFlag"), 0) > 0,
                                TemplateFlag,
                                "")
        ElseIf (e.Item.ItemType = ListItemType.Header) Then
            'Store the current permutation
            ViewState("BkmrkQS") = GenBookmarkQS()
        Else
            'Do nothing
        End If
    End Sub

    ''' <summary>
    ''' Each subscription title links to NuggetView.aspx with the row's Version. LoadSubscriptionSQL
    ''' limits that version to the nugget's latest.
    ''' </summary>
    Private Sub dgListSubscriptions_ItemDataBound(sender As Object, e As DataGridItemEventArgs)
        If (e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item) Then
            Dim xcell As TableCell

            xcell = e.Item.Cells(iColTitle)

            xcell.Text = "<a href=NuggetView.aspx?iid=" & e.Item.DataItem("InfoID") & "&" & ViewState("BkmrkQS") & "&vn=" & e.Item.DataItem("Version") & ">" & e.Item.Cells(iColTitle).Text & "</a>" &
                            IIf(NZInt(e.Item.DataItem("TemplateFlag"), 0) > 0,
                                TemplateFlag,
                                "")
        ElseIf (e.Item.ItemType = ListItemType.Header) Then
            'Store the current permutation
            ViewState("BkmrkQS") = GenBookmarkQS()
        Else
            'Do nothing
        End If
    End Sub

    ''' <summary>
    ''' The creator filter is built into strFrom, so the Pending SQL must be rebuilt before
    ''' rebinding. Rebinding starts again from page 1.
    ''' </summary>
    Private Sub chkShowOnlyPers_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkShowOnlyPers.CheckedChanged
        Call LoadPendingSQL()
        Call LoadData(DGPaging2.Paging.RegenPagingAndGrid)
    End Sub

    ''' <summary>
    ''' Drafts are the temp nuggets checked out by the current login. DataKeyField is TempID so that
    ''' the Cancel command can find which draft to discard.
    ''' </summary>
    Private Sub LoadDraftsSQL()
        ' Each list names the Version column by its own table alias, so the sort expression is
        ' reset per list.
        dgList.Columns(iColVer).SortExpression = "tkbtn.Version"
        dgList.Columns(iColVer).HeaderText = ViewState("OrigVerHdrCaption")
        dgList.Columns(iColCmd).Visible = True
        dgList.Columns(iColLastUpdDte).Visible = False
        dgList.DataKeyField = "TempID"

        ViewState("strFields") =
            "tkbtn.TempID, " &
            "tkbtn.InfoID, " &
            "tkbtn.Version, " &
            "(CASE WHEN len(tkbtn.Title) > 1 THEN tkbtn.Title ELSE '[No Title]' END) AS Title, " &
            "CONVERT(nvarchar, tkbtn.CreatedOn, 106) AS CreatedDte, " &
            "tkbtn.PostedOn, " &
            "ISNULL(tslc.DispName,'') AS Creator, " &
            "ISNULL(tkbtnc.CategoryID, 0) AS TemplateFlag"

        ' The LEFT JOIN against the template category yields that CategoryID when the draft is in
        ' the template category, and NULL otherwise. ISNULL then turns NULL into the 0 that the
        ' handlers test against.
        ViewState("strFrom") = "tblKBTempNuggets tkbtn " &
            "LEFT OUTER JOIN vwKBSecLogins tslc " &
                "ON tkbtn.CreatedBy = tslc.LoginID " &
            "LEFT OUTER JOIN tblKBTempNuggetCategory tkbtnc " &
                "ON tkbtnc.TempID = tkbtn.TempID " &
                    "AND tkbtnc.CategoryID = " & TemplateNuggetCatID

        ViewState("strWhere") = "tkbtn.CheckedOutBy = " & Main.GetCurrentLoginID()

        ViewState("strKeyField") = "tkbtn.TempID"

        ' The TempID added here is a tie-break inside strOrderBy. DGPaging2 adds strKeyField,
        ' which is also TempID, after it.
        ViewState("strOrderBy") = GetSortBy(NZInt(ViewState("OrderBy"), 0)) & ViewState("OrderDir") & ", tkbtn.TempID"
    End Sub

    ''' <summary>
    ''' Review lists versions whose approval row for the current login has no decision yet. Versions
    ''' that also exist in the temp table are excluded by the IS NULL check on tkbttn in strWhere.
    ''' </summary>
    Private Sub LoadReviewSQL()
        dgList.Columns(iColVer).SortExpression = "tkbnv.Version"
        dgList.Columns(iColVer).HeaderText = ViewState("OrigVerHdrCaption")
        dgList.Columns(iColCmd).Visible = False
        dgList.Columns(iColLastUpdDte).Visible = False
        dgList.DataKeyField = "InfoID"

        ViewState("strFields") = "tkbtn.InfoID, " &
              "tkbnv.Version, " &
              "(CASE WHEN len(tkbtn.Title) > 1 THEN tkbtn.Title ELSE '[No Title]' END) AS Title, " &
              "CONVERT(nvarchar, tkbnv.CreatedOn, 106) AS CreatedDte, " &
              "tkbnv.PostedOn, " &
              "ISNULL(tslc.DispName,'') AS Creator, " &
              "ISNULL(tkbnc.CategoryID, 0) AS TemplateFlag"

        ' In the isNonHidden subquery, the nested join pairs each nugget only with categories
        ' flagged Hidden. So tc.CategoryID IS NULL keeps just the nuggets that are in no hidden
        ' category.
        ViewState("strFrom") = "tblKBNuggets tkbtn " &
                        "INNER JOIN tblKBNuggetVersions tkbnv " &
                            "ON tkbtn.InfoID = tkbnv.InfoID " &
                        "INNER JOIN tblKBNuggetApproval tkbna " &
                            "ON tkbna.InfoID = tkbnv.InfoID " &
                                "AND tkbna.Version = tkbnv.Version " &
                                "AND tkbna.DecisionOn IS NULL " &
                        "LEFT OUTER JOIN vwKBSecLogins tslc " &
                            "ON tkbnv.CreatedBy = tslc.LoginID " &
                        "LEFT OUTER JOIN (SELECT InfoID, Version FROM tblKBTempNuggets) tkbttn " &
                            "ON tkbttn.InfoID = tkbtn.InfoID " &
                                "AND tkbttn.Version = tkbnv.Version " &
                        "LEFT OUTER JOIN tblKBNuggetCategory tkbnc " &
                            "ON tkbnc.InfoID = tkbtn.InfoID " &
                                "AND tkbnc.CategoryID = " & TemplateNuggetCatID &
                        " INNER JOIN (" &
                            "SELECT tn.InfoID " &
                                "FROM tblKBNuggets tn " &
                                    "LEFT OUTER JOIN tblKBNuggetCategory tnc " &
                                        "INNER JOIN tblKBCategories tc " &
                                            "ON tc.CategoryID = tnc.CategoryID " &
                                                "AND tc.Flag = " & CatFlag.Hidden &
                                            " ON tn.InfoID = tnc.InfoID " &
                                    "WHERE tc.CategoryID IS NULL) isNonHidden" &
                                " ON isNonHidden.InfoID = tkbtn.InfoID"

        ' Non-admins see only nuggets with an Edit or View security row that matches the session's
        ' RecipientString predicate. DISTINCT keeps one row per nugget, so this join does not
        ' repeat rows.
        If Not IsNuggetAdmin() Then
            ViewState("strFrom") &= " INNER JOIN (SELECT DISTINCT InfoID " &
                                       "FROM tblKBNuggetSecurity " &
                                       "WHERE Permission IN (" & KBAPI.SecPermission.Edit & "," &
                                                                 KBAPI.SecPermission.View &
                                                            ") AND " & HttpContext.Current.Session("RecipientString") &
                                           ") tkbns ON tkbtn.InfoID = tkbns.InfoID"
        End If

        ViewState("strWhere") = "tkbttn.InfoID IS NULL AND tkbna.ApprovalBy = " & Main.GetCurrentLoginID()

        ' One nugget can appear once per version, so the key joins InfoID and Version into one
        ' string. For example, InfoID 42 with Version 3 gives 42|3.
        ViewState("strKeyField") = "CONVERT(nvarchar,tkbtn.InfoID) + '|' + tkbnv.Version"

        ViewState("strOrderBy") = GetSortBy(NZInt(ViewState("OrderBy"), 0)) & ViewState("OrderDir")
    End Sub

    ''' <summary>
    ''' Pending lists versions whose Status is not Live and that have no temp copy. With
    ''' chkShowOnlyPers ticked, it lists only versions created by the current login.
    ''' </summary>
    Private Sub LoadPendingSQL()
        dgList.Columns(iColVer).SortExpression = "tkbnv.Version"
        dgList.Columns(iColVer).HeaderText = ViewState("OrigVerHdrCaption")
        dgList.Columns(iColCmd).Visible = False
        dgList.Columns(iColLastUpdDte).Visible = False
        dgList.DataKeyField = "InfoID"

        ViewState("strFields") = "tkbtn.InfoID, " &
              "tkbnv.Version, " &
              "(CASE WHEN len(tkbtn.Title) > 1 THEN tkbtn.Title ELSE '[No Title]' END) AS Title, " &
              "CONVERT(nvarchar, tkbnv.CreatedOn, 106) AS CreatedDte, " &
              "tkbnv.PostedOn, " &
              "ISNULL(tslc.DispName,'') AS Creator, " &
              "ISNULL(tkbnc.CategoryID, 0) AS TemplateFlag"

        ' ISNULL makes a version with no Status count as not Live.
        ViewState("strFrom") = "tblKBNuggets tkbtn " &
                        "INNER JOIN tblKBNuggetVersions tkbnv " &
                            "ON tkbtn.InfoID = tkbnv.InfoID " &
                                "AND ISNULL(tkbnv.Status,'') <> " & SQLQuotes("Live", DBType.DBStringN) &
                                IIf(chkShowOnlyPers.Checked, "AND tkbnv.CreatedBy = " & Main.GetCurrentLoginID(), "") &
                        " LEFT OUTER JOIN vwKBSecLogins tslc " &
                            "ON tkbnv.CreatedBy = tslc.LoginID " &
                        "LEFT OUTER JOIN (SELECT InfoID, Version FROM tblKBTempNuggets) tkbttn " &
                            "ON tkbttn.InfoID = tkbtn.InfoID " &
                                "AND tkbttn.Version = tkbnv.Version " &
                        "LEFT OUTER JOIN tblKBNuggetCategory tkbnc " &
                            "ON tkbnc.InfoID = tkbtn.InfoID " &
                                "AND tkbnc.CategoryID = " & TemplateNuggetCatID &
                        " INNER JOIN (" &
                            "SELECT tn.InfoID " &
                                "FROM tblKBNuggets tn " &
                                    "LEFT OUTER JOIN tblKBNuggetCategory tnc " &
                                        "INNER JOIN tblKBCategories tc " &
                                            "ON tc.CategoryID = tnc.CategoryID " &
                                                "AND tc.Flag = " & CatFlag.Hidden &
                                            " ON tn.InfoID = tnc.InfoID " &
                                    "WHERE tc.CategoryID IS NULL) isNonHidden" &
                                " ON isNonHidden.InfoID = tkbtn.InfoID"

        If Not IsNuggetAdmin() Then
            ViewState("strFrom") &= " INNER JOIN (SELECT DISTINCT InfoID " &
                                       "FROM tblKBNuggetSecurity " &
                                       "WHERE Permission IN (" & KBAPI.SecPermission.Edit & "," &
                                                                 KBAPI.SecPermission.View &
                                                            ") AND " & HttpContext.Current.Session("RecipientString") &
                                                        ") tkbns ON tkbtn.InfoID = tkbns.InfoID"
        End If

        ViewState("strWhere") = "tkbttn.InfoID IS NULL"

        ViewState("strKeyField") = "CONVERT(nvarchar,tkbtn.InfoID) + '|' + tkbnv.Version"

        ViewState("strOrderBy") = GetSortBy(NZInt(ViewState("OrderBy"), 0)) & ViewState("OrderDir")
    End Sub

    ''' <summary>
    ''' Subscriptions shows each subscribed nugget at its LatestVer. It is shown once whether the
    ''' login subscribes directly as a person or through a role tag with ScopeType G, because UNION
    ''' removes the duplicates.
    ''' </summary>
    Private Sub LoadSubscriptionSQL()
        dgList.Columns(iColVer).SortExpression = "tkbnv.Version"
        dgList.Columns(iColVer).HeaderText = ViewState("OrigVerHdrCaption")
        dgList.Columns(iColCmd).Visible = False
        dgList.Columns(iColLastUpdDte).Visible = True
        dgList.DataKeyField = "InfoID"

        ViewState("strFields") = "tkbtn.InfoID, " &
              "tkbnv.Version, " &
              "(CASE WHEN len(tkbtn.Title) > 1 THEN tkbtn.Title ELSE '[No Title]' END) AS Title, " &
              "CONVERT(nvarchar, tkbnv.CreatedOn, 106) AS CreatedDte, " &
              "tkbnv.PostedOn, " &
              "ISNULL(tslc.DispName,'') AS Creator, " &
              "ISNULL(tkbnc.CategoryID, 0) AS TemplateFlag"

        ViewState("strFrom") = "tblKBNuggets tkbtn " &
                        "INNER JOIN tblKBNuggetVersions tkbnv " &
                            "ON tkbtn.InfoID = tkbnv.InfoID " &
                                "AND tkbnv.Version = tkbtn.LatestVer " &
                        "LEFT OUTER JOIN vwKBSecLogins tslc " &
                            "ON tkbnv.CreatedBy = tslc.LoginID " &
                        "LEFT OUTER JOIN tblKBNuggetCategory tkbnc " &
                            "ON tkbnc.InfoID = tkbtn.InfoID " &
                                "AND tkbnc.CategoryID = " & TemplateNuggetCatID &
                        " INNER JOIN (" &
                            "SELECT tkbs.InfoID FROM tblKBSubscriptions tkbs " &
                                "INNER JOIN vwKBCtcPersons tcp " &
                                    "ON tkbs.PersonID = tcp.PersonID " &
                                        "AND tcp.LoginID = " & Main.GetCurrentLoginID() &
                                " UNION " &
                            "SELECT DISTINCT tkbs.InfoID FROM tblKBSubscriptions tkbs " &
                                "INNER JOIN vwKBCtcRoleTags tcrt " &
                                    "ON tkbs.ScopeID = tcrt.TagName " &
                                        "AND tkbs.ScopeType = 'G' " &
                                "INNER JOIN vwKBCtcRoles tcr " &
                                    "ON tcr.RoleID = tcrt.RoleID " &
                                "INNER JOIN vwKBCtcPersons tcp " &
                                    "ON tcp.PersonID = tcr.PersonID " &
                                        "AND tcp.LoginID = " & Main.GetCurrentLoginID() & ") isSubNugs" &
                                " ON isSubNugs.InfoID = tkbtn.InfoID"

        If Not IsNuggetAdmin() Then
            ViewState("strFrom") &= " INNER JOIN (SELECT DISTINCT InfoID " &
                                       "FROM tblKBNuggetSecurity " &
                                       "WHERE Permission IN (" & KBAPI.SecPermission.Edit & "," &
                                                                 KBAPI.SecPermission.View &
                                                            ") AND " & HttpContext.Current.Session("RecipientString") &
                                                        ") tkbns ON tkbtn.InfoID = tkbns.InfoID"
        End If

        ' A blank strWhere makes DGPaging2 omit the WHERE clause.
        ViewState("strWhere") = ""

        ViewState("strKeyField") = "CONVERT(nvarchar,tkbtn.InfoID) + '|' + tkbnv.Version"

        ViewState("strOrderBy") = GetSortBy(NZInt(ViewState("OrderBy"), 0)) & ViewState("OrderDir")
    End Sub

    ''' <summary>
    ''' Templates are nuggets in the template category, shown with their highest version from
    ''' MAX(Version). TemplateFlag is the constant 1, so every row gets the template marker.
    ''' </summary>
    Private Sub LoadTemplatesSQL()
        dgList.Columns(iColVer).SortExpression = "tkbnv.Version"
        ' This header is replaced here. The other lists put back the caption that Page_Load saved.
        dgList.Columns(iColVer).HeaderText = "Latest Version"
        dgList.Columns(iColCmd).Visible = False
        dgList.Columns(iColLastUpdDte).Visible = False
        dgList.DataKeyField = "InfoID"

        ViewState("strFields") = "tkbtn.InfoID, " &
              "(CASE WHEN len(tkbtn.Title) > 1 THEN tkbtn.Title ELSE '[No Title]' END) AS Title , " &
              "tkbnlv.LatestVersion AS Version, " &
              "CONVERT(nvarchar, tkbnv.CreatedOn, 106) AS CreatedDte, " &
              "tkbtn.PostedOn, " &
              "ISNULL(vslc.DispName,'') AS Creator, " &
              "1 as TemplateFlag"

        ' The two branches differ only in the security join: admins see every template, and others
        ' only those they hold Edit or View on.
        If IsNuggetAdmin() Then
            ViewState("strFrom") = "tblKBNuggets tkbtn " &
                                    "INNER JOIN tblKBNuggetCategory tkbnc " &
                                        "ON tkbnc.InfoID = tkbtn.InfoID " &
                                            "AND tkbnc.CategoryID = " & TemplateNuggetCatID &
                                    " INNER JOIN (SELECT InfoID, MAX(Version) AS LatestVersion " &
                                                    "FROM tblKBNuggetVersions " &
                                                    "GROUP BY InfoID) tkbnlv " &
                                         "ON tkbnlv.InfoID = tkbtn.InfoID " &
                                    "INNER JOIN tblKBNuggetVersions tkbnv " &
                                        "ON tkbnv.InfoID = tkbnlv.InfoID " &
                                            "AND tkbnv.Version = tkbnlv.LatestVersion " &
                                    "LEFT OUTER JOIN vwKBSecLogins vslc " &
                                        "ON tkbnv.CreatedBy = vslc.LoginID"
        Else
            ViewState("strFrom") = "tblKBNuggets tkbtn " &
                                    "INNER JOIN (SELECT DISTINCT InfoID " &
                                                    "FROM tblKBNuggetSecurity " &
                                                    "WHERE Permission IN (" & KBAPI.SecPermission.Edit & "," &
                                                                              KBAPI.SecPermission.View &
                                                                         ") AND " & HttpContext.Current.Session("RecipientString") &
                                                 ") tkbns ON tkbtn.InfoID = tkbns.InfoID " &
                                    "INNER JOIN tblKBNuggetCategory tkbnc " &
                                        "ON tkbnc.InfoID = tkbtn.InfoID " &
                                            "AND tkbnc.CategoryID = " & TemplateNuggetCatID &
                                    " INNER JOIN (SELECT InfoID, MAX(Version) AS LatestVersion " &
                                                    "FROM tblKBNuggetVersions " &
                                                    "GROUP BY InfoID) tkbnlv " &
                                         "ON tkbnlv.InfoID = tkbtn.InfoID " &
                                    "INNER JOIN tblKBNuggetVersions tkbnv " &
                                        "ON tkbnv.InfoID = tkbnlv.InfoID " &
                                            "AND tkbnv.Version = tkbnlv.LatestVersion " &
                                    "LEFT OUTER JOIN vwKBSecLogins vslc " &
                                        "ON tkbnv.CreatedBy = vslc.LoginID"
        End If

        ViewState("strWhere") = ""

        ViewState("strKeyField") = "tkbtn.InfoID"

        ViewState("strOrderBy") = GetSortBy(NZInt(ViewState("OrderBy"), 0)) & ViewState("OrderDir")
    End Sub

    ''' <summary>
    ''' This creates a new draft from the selected template's latest version. On success it opens
    ''' the editor in a popup through a script block. On failure it shows the returned error text.
    ''' </summary>
    Private Sub btnCreate_Click(sender As Object, e As EventArgs) Handles btnCreate.Click
        'Check if form has been filled out properly
        Page.Validate()
        If Not Page.IsValid Then
            Exit Sub
        End If

        'Check out a new nugget from the template
        Dim strErr As String = ""
        Dim lngNewTempID, lngTemplateID As Int32
        Dim strTemplateVersion As String

        ' The blank first item added by LoadTemplates converts to 0.
        lngTemplateID = NZInt(ddlTemplates.SelectedValue, 0)
        strTemplateVersion = GetLatestVersion(lngTemplateID)

        lngNewTempID = CheckOutNugget(lngTemplateID,
                                      strTemplateVersion,
                                      NuggetProtocol.NewInfoNugget,
                                      -1,
                                      Nothing,
                                      strErr)

        ' A positive ID means the check-out succeeded. Otherwise strErr holds the message to show.
        If lngNewTempID > 0 Then
            'Open the new temp nugget for editing...
            RegisterClientScriptBlock("new",
                                      "<script>" &
                                      JSPopupWindowCall("NuggetEdit.aspx?tid=" & lngNewTempID,
                                                        "T" & lngNewTempID,
                                                        900, 650) &
                                      "</script>")
        Else
            litErrMsgs.Text = strErr
        End If
    End Sub

    ''' <summary>
    ''' On success, a blank first item means no template is preselected. Without templates, a
    ''' placeholder item is shown and the Create button is disabled.
    ''' </summary>
    Private Sub LoadTemplates()
        Dim oTbl As DataTable = Nothing

        If ListTemplateNuggets(oTbl) Then
            ddlTemplates.DataSource = oTbl
            ddlTemplates.DataTextField = "Title"
            ddlTemplates.DataValueField = "InfoID"
            ddlTemplates.DataBind()
            ddlTemplates.Items.Insert(0, New ListItem("", ""))

            btnCreate.Enabled = True
        Else
            ddlTemplates.Items.Add("-- No Templates Available --")

            btnCreate.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' The list section shows for the five grid groups, and the create section only for New. The
    ''' personal filter checkbox applies only to Pending.
    ''' </summary>
    Private Sub ToggleView()
        divList.Visible = (ViewState("CurGroup") = "Drafts" _
                   Or ViewState("CurGroup") = "Pending" _
                   Or ViewState("CurGroup") = "Templates" _
                   Or ViewState("CurGroup") = "Review" _
                   Or ViewState("CurGroup") = "Subscriptions")

        divNew.Visible = ViewState("CurGroup") = "New"

        chkShowOnlyPers.Visible = ViewState("CurGroup") = "Pending"
    End Sub

    ''' <summary>
    ''' This encodes group, page, sort column index and trimmed direction, for example
    ''' g=Drafts&amp;pg=2&amp;s=1&amp;d=ASC. The same string is kept in hidQS and returned for the
    ''' row links.
    ''' </summary>
    Private Function GenBookmarkQS() As String
        Dim str As String = "g=" & Uri.EscapeDataString(Convert.ToString(ViewState("CurGroup"))) &
                                "&pg=" & Uri.EscapeDataString(Convert.ToString(cmbPage.SelectedValue)) &
                                "&s=" & Uri.EscapeDataString(Convert.ToString(ViewState("OrderBy"))) &
                                "&d=" & Uri.EscapeDataString(Trim(Convert.ToString(ViewState("OrderDir"))))
        hidQS.Value = str
        Return str
    End Function

    ''' <summary>
    ''' This is the reverse of GenBookmarkQS, and it acts only when the query string has a g value.
    ''' It sets titles and the group's SQL, and returns whether a grid should be bound.
    ''' </summary>
    Private Function LoadBookmarkQS() As Boolean
        Dim LoadData As Boolean = False

        If Len(Request.QueryString("g")) > 0 Then
            'Bookmark restore
            ViewState("CurGroup") = Request.QueryString("g")
            ' A missing or non-numeric pg becomes 0, which means no page override.
            ViewState("BkMarkPg") = NZInt(Request.QueryString("pg"), 0)
            ViewState("OrderBy") = NZInt(Request.QueryString("s"), 1)
            ' Any value other than DESC, in any letter case, becomes ascending.
            ViewState("OrderDir") = IIf(UCase(Trim(Request.QueryString("d"))) = "DESC", " DESC", " ASC")

            LoadData = True

            Select Case ViewState("CurGroup")
                Case "Drafts"
                    litTitle.Text = "Drafts / Editing"
                    litSubTitle.Text = "Folios I am currently editing"

                    LoadDraftsSQL()

                Case "Templates"
                    litTitle.Text = "Templates"
                    litSubTitle.Text = "Folio Templates I have access to"

                    LoadTemplatesSQL()

                Case "Review"
                    litTitle.Text = "For Review"
                    litSubTitle.Text = "Folios pending my review"

                    LoadReviewSQL()

                Case "Pending"
                    litTitle.Text = "Pending"
                    litSubTitle.Text = "Folios that are not being edited but have yet to go 'Live'"

                    LoadPendingSQL()

                Case "New"
                    litTitle.Text = "Create New folio"
                    litSubTitle.Text = "Create a new folio from an existing template"

                    LoadTemplates()

                    LoadData = False

                Case "Subscriptions"
                    litTitle.Text = "My Subscriptions"
                    litSubTitle.Text = "Folios that I am subscribed to"

                    LoadSubscriptionSQL()

                ' An unrecognised group loads the Drafts query and titles, but CurGroup keeps the
                ' value as given.
                Case Else 'Drafts
                    litTitle.Text = "Drafts / Editing"
                    litSubTitle.Text = "Folios I am currently editing"

                    LoadDraftsSQL()
            End Select

            ToggleView()
        End If

        Return LoadData
    End Function

    ''' <summary>
    ''' The index must lie within dgList.Columns. The value restored from the s query value is used
    ''' here as it is.
    ''' </summary>
    Private Function GetSortBy(ByVal index As Int16) As String
        Return dgList.Columns(index).SortExpression
    End Function
End Class
