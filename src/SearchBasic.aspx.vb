Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.UI.WebControls
Imports IGWebAppSecure
Imports IGWebAppSecure.Main

''' <summary>
''' Runs a staged search over the items of vwKBNuggetsV and stores each user's results as rows of
''' tblKBShortlist. SearchID 0 holds the saved shortlist, and SearchID 1, 2, … hold successive
''' search stages, with the latest stage kept in the hidden field hCSID. Page_Load fills the
''' criteria lists, restores cookie defaults and clears old stages. btnSearch_Click builds a WHERE
''' clause and inserts the matches as a new stage, narrowed by the previous stage when refining. The
''' shortlist buttons save, subtract or intersect the current stage against SearchID 0, and each
''' such handler ends with SendData to load the results page again.
''' </summary>
Public Class SearchBasic
    Inherits System.Web.UI.Page


    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        '
        ' CODEGEN: This method call is required by the Web Form Designer
        ' Do not modify it using the code editor.
        '
        InitializeComponent()
    End Sub

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' First request only: on postbacks hCSID, ViewState and the list items come back from the
        ' posted form and view state, so repeating this would reset the stage count and the user's
        ' selections.
        If Not IsPostBack Then
            hCSID.Value = 0
            ' ViewState("CID") prefixes every cookie key in UserSettings, so it must be set before
            ' UserSettings(False) runs below.
            ViewState("CID") = "KBS"
            ' True only when the query string has Admin=1; it keeps the save, remove and intersect
            ' buttons hidden after a search.
            ViewState("Admin") = (Request.QueryString("Admin") = "1")
            ' The client scripts below swap this page name for PleaseWait.aspx in the SearchResult
            ' frame's address while a postback runs, and SendData swaps it back.
            ViewState("BP") = Request.QueryString("bp")
            ' Toggles the panel purely on the client; returning false stops the postback.
            btnViewTog.Attributes.Add("onClick", "ChangeDisplay(this);return false;")
            ' Each of these buttons first shows PleaseWait.aspx in the results frame and then
            ' posts back, so its handler must call SendData or the frame stays on the wait page.
            btnClearSL.Attributes.Add("onClick", "window.parent.frames['SearchResult'].document.location.href = window.parent.frames['SearchResult'].document.location.href.replace('" & HttpUtility.JavaScriptStringEncode(ViewState("BP")) & "','PleaseWait.aspx')")
            btnViewSL.Attributes.Add("onClick", "window.parent.frames['SearchResult'].document.location.href = window.parent.frames['SearchResult'].document.location.href.replace('" & HttpUtility.JavaScriptStringEncode(ViewState("BP")) & "','PleaseWait.aspx')")
            btnSaveSL.Attributes.Add("onClick", "window.parent.frames['SearchResult'].document.location.href = window.parent.frames['SearchResult'].document.location.href.replace('" & HttpUtility.JavaScriptStringEncode(ViewState("BP")) & "','PleaseWait.aspx')")
            btnRemoveSL.Attributes.Add("onClick", "window.parent.frames['SearchResult'].document.location.href = window.parent.frames['SearchResult'].document.location.href.replace('" & HttpUtility.JavaScriptStringEncode(ViewState("BP")) & "','PleaseWait.aspx')")
            btnIntersectSL.Attributes.Add("onClick", "window.parent.frames['SearchResult'].document.location.href = window.parent.frames['SearchResult'].document.location.href.replace('" & HttpUtility.JavaScriptStringEncode(ViewState("BP")) & "','PleaseWait.aspx')")
            btnSearch.Attributes.Add("onClick", "window.parent.frames['SearchResult'].document.location.href = window.parent.frames['SearchResult'].document.location.href.replace('" & HttpUtility.JavaScriptStringEncode(ViewState("BP")) & "','PleaseWait.aspx')")

            ddlSearch1.ConnectionString = ConnStr
            ddlSearch2.ConnectionString = ConnStr
            ddlSearch3.ConnectionString = ConnStr
            ddlSearch4.ConnectionString = ConnStr
            ddlStatus.ConnectionString = ConnStr

            ddlSearch1.Populate()
            ddlSearch2.Populate()
            ddlSearch3.Populate()
            ddlSearch4.Populate()
            ddlStatus.Populate()

            ' Inserted after Populate so the placeholder with value -1 comes first;
            ' btnSearch_Click treats -1 as no category chosen, and for ddlStatus as any status.
            ddlSearch1.Items.Insert(0, New ListItem("Select Search Category", "-1"))
            ddlSearch2.Items.Insert(0, New ListItem("Select Search Category", "-1"))
            ddlSearch3.Items.Insert(0, New ListItem("Select Search Category", "-1"))
            ddlSearch4.Items.Insert(0, New ListItem("Select Search Category", "-1"))
            ddlStatus.Items.Insert(0, New ListItem("All", "-1"))

            ' Cookie defaults are applied after the placeholders exist, so a saved -1 can still be
            ' selected; ResetSearch then runs with hCSID at 0 and removes every search stage,
            ' leaving only the saved shortlist.
            UserSettings(False)
            ResetSearch()
        End If

        ' Runs on every request. GetNextNo returns the count plus one, so 1 is subtracted: with
        ' three saved rows the query yields 4 and the label shows 3.
        lblSL.Text = CStr(modData.GetNextNo("Count(LoginID)", "tblKBShortlist", "WHERE (LoginID = " & GetCurrentLoginID() & " AND SearchID = 0)") - 1)
    End Sub

    ''' <summary>
    ''' A CSID above 0 adds &amp;csid=CSID to the results address, 0 adds nothing, and -1 adds
    ''' &amp;csid=0 so the saved shortlist is shown.
    ''' </summary>
    Private Sub SendData(Optional ByVal CSID As Integer = -1)
        UpdateDisplay(cbxAHide.Checked)

        If (CSID <> -1) Then
            ' The script drops the results frame's query string, swaps PleaseWait.aspx back to the
            ' BP page, appends the SearchBar frame's own query string and the csid part, and turns
            ' the first & into ? when no ? is left. For example, PleaseWait.aspx?x=1 with BP
            ' Results.aspx, an empty search bar query and CSID 3 becomes Results.aspx?csid=3.
            ' location.replace adds no history entry.
            RegisterStartupScript("ShowResult", "<script>var newpage = window.parent.frames['SearchResult'].document.location.href.replace(/^(.+)\?.+$/,'$1').replace('PleaseWait.aspx','" & HttpUtility.JavaScriptStringEncode(ViewState("BP")) & "') + window.parent.frames['SearchBar'].document.location.search" & IIf(CSID > 0, " + '&csid=" & CSID & "'", "") & ";window.parent.frames['SearchResult'].document.location.replace((newpage.indexOf('?')==-1)?newpage.replace(/\&/,'?'):newpage);</script>")
        Else
            RegisterStartupScript("ShowResult", "<script>var newpage = window.parent.frames['SearchResult'].document.location.href.replace(/^(.+)\?.+$/,'$1').replace('PleaseWait.aspx','" & HttpUtility.JavaScriptStringEncode(ViewState("BP")) & "') + window.parent.frames['SearchBar'].document.location.search + '&csid=0';window.parent.frames['SearchResult'].document.location.replace((newpage.indexOf('?')==-1)?newpage.replace(/\&/,'?'):newpage);</script>")
        End If
    End Sub
    Private Sub UpdateDisplay(Optional ByVal hide As Boolean = False)
        If hide Then
            btnViewTog.Text = "Show"
            pnSearch.Style.Add("display", "none")
            ' Also sets the parent page's frmTop height to 50 once the page loads in the browser.
            RegisterStartupScript("HidePanel", "<script>window.parent.document.getElementById('frmTop').style.height = '50';</script>")
        Else
            btnViewTog.Text = "Hide"
            pnSearch.Style.Remove("display")
        End If
    End Sub
    Private Sub ResetSearch()
        ' Deletes this user's rows for stages beyond hCSID; with hCSID at 0 that is every search
        ' stage, while the saved shortlist in SearchID 0 stays. Val reads an empty or non-numeric
        ' field as 0.
        modData.ExecSQLNonQuery("DELETE FROM tblKBShortlist WHERE (SearchID > " & Val(hCSID.Value) & ") AND LoginID = " & GetCurrentLoginID())
    End Sub

    ''' <summary>
    ''' Saving writes the six list choices and the hide checkbox into the cookie named iContact plus
    ''' the login ID, under keys prefixed by CID such as KBSdd1; loading reads the same keys back.
    ''' </summary>
    Private Sub UserSettings(ByVal Save As Boolean)
        ' A stored value missing from its list makes that SelectedValue assignment fail; execution
        ' skips the failing line and restores the rest.
        On Error Resume Next
        Dim cookie As HttpCookie

        If Save Then
            cookie = Request.Cookies("iContact" & GetCurrentLoginID())
            If cookie Is Nothing Then cookie = New HttpCookie("iContact" & GetCurrentLoginID())

            cookie.Values.Item(ViewState("CID") & "dd1") = ddlSearch1.SelectedValue
            cookie.Values.Item(ViewState("CID") & "dd2") = ddlSearch2.SelectedValue
            cookie.Values.Item(ViewState("CID") & "dd3") = ddlSearch3.SelectedValue
            cookie.Values.Item(ViewState("CID") & "dd4") = ddlSearch4.SelectedValue
            cookie.Values.Item(ViewState("CID") & "dd5") = ddlStatus.SelectedValue
            cookie.Values.Item(ViewState("CID") & "dd6") = ddlTitleFilter.SelectedValue
            cookie.Values.Item(ViewState("CID") & "cbxa") = cbxAHide.Checked

            ' The fifty-year expiry keeps the defaults across browser sessions.
            cookie.Expires = Date.Now.AddYears(50)
            Response.Cookies.Add(cookie)
        Else
            cookie = Request.Cookies("iContact" & GetCurrentLoginID())
            If Not cookie Is Nothing Then
                ddlSearch1.SelectedValue = cookie.Values.Item(ViewState("CID") & "dd1")
                ddlSearch2.SelectedValue = cookie.Values.Item(ViewState("CID") & "dd2")
                ddlSearch3.SelectedValue = cookie.Values.Item(ViewState("CID") & "dd3")
                ddlSearch4.SelectedValue = cookie.Values.Item(ViewState("CID") & "dd4")
                ddlStatus.SelectedValue = cookie.Values.Item(ViewState("CID") & "dd5")
                ddlTitleFilter.SelectedValue = cookie.Values.Item(ViewState("CID") & "dd6")

                cbxAHide.Checked = cookie.Values.Item(ViewState("CID") & "cbxa")
            End If
        End If
        cookie = Nothing
    End Sub

    Private Sub lbnDefault_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbnDefault.Click
        ' Stores the current choices as this user's defaults and shows the panel. No SendData is
        ' needed because this link never switches the results frame to the wait page.
        UserSettings(True)
        UpdateDisplay()
    End Sub
    Private Sub btnSearch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSearch.Click
        ' And binds tighter than Or, so the search runs when any category has non-blank text, a
        ' status is chosen, or the title filter holds a single character.
        If ddlSearch1.SelectedValue <> "-1" And Trim(txtSearch1.Text) <> "" Or ddlSearch2.SelectedValue <> "-1" And Trim(txtSearch2.Text) <> "" Or ddlSearch3.SelectedValue <> "-1" And Trim(txtSearch3.Text) <> "" Or ddlSearch4.SelectedValue <> "-1" And Trim(txtSearch4.Text) <> "" Or ddlStatus.SelectedValue <> "-1" Or Len(ddlTitleFilter.SelectedValue) = 1 Then
            Dim ddl As DropDownList
            Dim lloop As Integer
            Dim strTN() As String, strSQL As String
            Dim iCnt As Integer
            Dim strDT As String, strFN As String, sSearch As String
            Dim txtField As TextBox

            strFN = ""
            strDT = ""

            For lloop = 1 To 4
                ' Rows are found by name, so the controls must stay named ddlSearch1 to ddlSearch4
                ' and txtSearch1 to txtSearch4.
                ddl = Me.Page.FindControl("ddlSearch" & lloop)
                txtField = Me.Page.FindControl("txtSearch" & lloop)
                If ddl.SelectedValue <> "-1" And Trim(txtField.Text) <> "" Then
                    ' The first four characters of the category value choose how the rest of the
                    ' value is used.
                    sSearch = Left(ddl.SelectedValue, 4)
                    If sSearch = "tlk|" Then
                        ' For tlk| the rest, split on |, goes with the text to GetStrWhere, and
                        ' its condition is ANDed in.
                        strFN = CStr(strFN & IIf(strFN <> "", " AND ", "") & GetStrWhere(Regex.Split(Right(ddl.SelectedValue, Len(ddl.SelectedValue) - 4), "\|"), txtField.Text))
                    ElseIf sSearch = "igs|" Then
                        ' For igs| the rest is a column name, tested against the comma-joined
                        ' login IDs that GetLoginIDs finds for the text with wildcards on both
                        ' sides, for example (col IN (3,7)).
                        strFN = CStr(strFN & IIf(strFN <> "", " AND ", "") & "(" & Right(ddl.SelectedValue, Len(ddl.SelectedValue) - 4) & " IN (" & IGWebAppSecure.Main.GetLoginIDs(txtField.Text, Main.SearchBy.SearchByName, ",", Main.WildCardLoc.wcBoth) & "))")
                    ElseIf sSearch = "tfn|" OrElse sSearch = "fns|" Then
                        ' For tfn| and fns| the rest is fieldname|type; tfn| matches FieldName
                        ' exactly and fns| with LIKE. The parenthesis opened here is closed by
                        ' each type case below.
                        strTN = Regex.Split(Right(ddl.SelectedValue, Len(ddl.SelectedValue) - 4), "\|")
                        strDT = CStr(strDT & IIf(strDT <> "", " AND ", "") & "(FieldName " & IIf(Left(ddl.SelectedValue, 4) = "tfn|", "=", "LIKE") & " " & SQLQuotes(strTN(0)))
                        ' Type 1 matches date-like text by its MMM yyyy form and other text by
                        ' containment. Type 2 matches exactly. Type 5 strips spaces, * and / from
                        ' both sides, so 12 / 34* matches a stored 12/34. Any other code matches
                        ' by containment.
                        Select Case CInt(strTN(1))
                            Case 1
                                If IsDate(Trim(txtField.Text)) Then
                                    strDT = strDT & " AND FieldData like " & SQLQuotes("%" & Format(CDate(txtField.Text), "MMM yyyy") & "%") & ")"
                                Else
                                    strDT = strDT & " AND FieldData like " & SQLQuotes("%" & txtField.Text & "%") & ")"
                                End If
                            Case 2
                                strDT = strDT & " AND FieldData = " & SQLQuotes(txtField.Text) & ")"
                            Case 5
                                strDT = strDT & " AND REPLACE(REPLACE(REPLACE(FieldData,' ',''),'*',''),'/','') like " & SQLQuotes(Trim(Replace(Replace(Replace(txtField.Text, "/", ""), " ", ""), "*", ""))) & ")"
                            Case Else
                                strDT = strDT & " AND FieldData like " & SQLQuotes("%" & txtField.Text & "%") & ")"
                        End Select
                    End If
                End If
            Next
            ' The field-data clauses go into one subquery over tblKBNuggetData, which is matched
            ' to the view by the text key InfoID|Version, for example 42|3.
            If strDT <> "" Then strFN = CStr(strFN & IIf(strFN <> "", " AND ", "") & "(CAST(vwKBNuggetsV.InfoID as NVARCHAR) + '|' + vwKBNuggetsV.Version IN (SELECT CAST(InfoID AS NVARCHAR) + '|' + Version FROM tblKBNuggetData WHERE " & strDT & "))")

            If ddlStatus.SelectedValue <> "-1" Then strFN = CStr(strFN & IIf(strFN <> "", " AND ", "") & "(Status LIKE " & SQLQuotes(ddlStatus.SelectedValue) & ")")
            If Len(ddlTitleFilter.SelectedValue) = 1 Then strFN = CStr(strFN & IIf(strFN <> "", " AND ", "") & "(Title Like '" & ddlTitleFilter.SelectedValue & "%')")
            ' Option 1 is a fresh search: hCSID drops to 0, so ResetSearch clears every stage and
            ' the insert below starts again at stage 1. Otherwise the new stage refines the
            ' current one.
            If rblSearchOptions.SelectedValue = 1 Then hCSID.Value = 0

            ResetSearch()

            ' The hidden field holds text, and VB's + with a number adds numerically, so 2 becomes
            ' 3.
            hCSID.Value += 1
            ' Stage 1 reads the whole view. Later stages inner join this user's rows from the
            ' previous stage, so each refinement keeps only items that matched before; after three
            ' refining searches, stage 3 holds items matching all three.
            strSQL = "INSERT INTO tblKBShortlist (LoginID, InfoID, Version, SearchID) (SELECT " & GetCurrentLoginID() & ", vwKBNuggetsV.InfoID, vwKBNuggetsV.Version, " & hCSID.Value & " FROM vwKBNuggetsV" & IIf(hCSID.Value = 1, "", " INNER JOIN tblKBShortlist ON tblKBShortlist.InfoID = vwKBNuggetsV.InfoID AND tblKBShortlist.Version = vwKBNuggetsV.Version AND tblKBShortlist.LoginID = " & GetCurrentLoginID() & " AND tblKBShortlist.SearchID = " & hCSID.Value - 1) & " WHERE " & strFN & ")"
            iCnt = modData.ExecSQLNonQuery(strSQL)
            ' With zero or one match a further refinement has nothing to narrow, so the option
            ' switches back to a fresh search.
            If iCnt < 2 Then rblSearchOptions.SelectedValue = 1


            ' Shortlist actions appear only when the stage has rows and the page is not in admin
            ' mode.
            btnSaveSL.Visible = (iCnt <> 0 And Not ViewState("Admin"))
            btnRemoveSL.Visible = (iCnt <> 0 And Not ViewState("Admin"))
            btnIntersectSL.Visible = (iCnt <> 0 And Not ViewState("Admin"))

            SendData(hCSID.Value)
        Else
            ' SendData still runs after the alert because the button's client script has already
            ' switched the results frame to PleaseWait.aspx.
            RegisterClientScriptBlock("ErrorSearch", "<script>alert('Please select a search criteria to perform search');</script>")
            SendData(hCSID.Value)
        End If
    End Sub

    Private Sub btnClearSL_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnClearSL.Click
        ' Clears only this user's saved shortlist; the search stages remain.
        modData.ExecSQLNonQuery("DELETE FROM tblKBShortlist WHERE LoginID = " & GetCurrentLoginID() & " AND SearchID = 0")
        SendData(hCSID.Value)
    End Sub

    Private Sub btnViewSL_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnViewSL.Click
        ' -1 makes SendData add csid=0, so the results frame shows the saved shortlist.
        SendData(-1)
    End Sub

    Private Sub btnSaveSL_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSaveSL.Click
        Dim strSQL As String
        ' Copies the current stage's items into the saved shortlist and skips any whose
        ' InfoID|Version key is already saved, so no item is added twice. The column list gives no
        ' SearchID.
        strSQL = "INSERT INTO tblKBShortlist (LoginID, InfoID, Version) (SELECT " & GetCurrentLoginID() & ", InfoID, Version FROM tblKBShortlist WHERE (LoginID = " & GetCurrentLoginID() & " AND SearchID = " & Val(hCSID.Value) & ") AND CAST(InfoID AS NVARCHAR) + '|' + Version NOT IN (SELECT CAST(InfoID AS NVARCHAR) + '|' + Version From tblKBShortlist WHERE LoginID = " & GetCurrentLoginID() & " AND SearchID = 0))"
        modData.ExecSQLNonQuery(strSQL)
        SendData(hCSID.Value)
    End Sub

    Private Sub btnRemoveSL_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRemoveSL.Click
        Dim strSQL As String
        ' Removes from the saved shortlist every item that is also in the current stage.
        strSQL = "DELETE FROM tblKBShortlist WHERE (LoginID = " & GetCurrentLoginID() & " AND SearchID = 0) AND CAST(InfoID AS NVARCHAR) + '|' + Version IN (SELECT CAST(InfoID AS NVARCHAR) + '|' + Version From tblKBShortlist WHERE LoginID = " & GetCurrentLoginID() & " AND SearchID = " & Val(hCSID.Value) & ")"
        modData.ExecSQLNonQuery(strSQL)
        SendData(hCSID.Value)
    End Sub

    Private Sub btnIntersectSL_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnIntersectSL.Click
        Dim strSQL As String
        ' Keeps in the saved shortlist only the items also in the current stage, which is the
        ' intersection of the two sets.
        strSQL = "DELETE FROM tblKBShortlist WHERE (LoginID = " & GetCurrentLoginID() & " AND SearchID = 0) AND CAST(InfoID AS NVARCHAR) + '|' + Version NOT IN (SELECT CAST(InfoID AS NVARCHAR) + '|' + Version From tblKBShortlist WHERE LoginID = " & GetCurrentLoginID() & " AND SearchID = " & Val(hCSID.Value) & ")"
        modData.ExecSQLNonQuery(strSQL)
        SendData(hCSID.Value)
    End Sub
End Class
