Imports System.Web
Imports System.Web.UI.WebControls
Imports KBAPI
Imports iContact
Imports BizCubeMain
Imports System.IO

''' <summary>
''' Shows one stored folio, identified by the iid query value, at the version given by vn. On the
''' first request it loads the version list, the file grid and the default page's HTML, then
''' rebuilds the action buttons on every request. It keeps the current version in view state under
''' "VerNo", and GetVerNo, SetVersion, GenCtrls and CtrlBtnClick all read or write that value.
''' </summary>
Public Class NuggetView
    Inherits System.Web.UI.Page

    Dim MainPanels As Hashtable

    Dim iColAddFldType As Short = 0
    Dim iColAddFldName As Short = 1

    ''' <summary>
    ''' Cell indexes into the dgFiles rows, read in dgFiles_ItemDataBound and ToggleFileViewMode.
    ''' They must match the grid's column order.
    ''' </summary>
    Dim iColFileDisp As Short = 0
    Dim iColFileName As Short = 1
    Dim iColFileDet As Short = 2
    ''' <summary>
    ''' Cell indexes for the approval grid handled by dgApproval_ItemDataBound. They can share the
    ''' value 2 with iColFileDet because they address a different grid.
    ''' </summary>
    Dim iColApprvlNfoMndtry As Short = 2
    Dim iColApprvlNfoRmks As Short = 3


    Private Sub Page_Init(sender As Object, e As EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#Region " Web Form Designer Generated Code "

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

#End Region

    ''' <summary>
    ''' Runs on every request, in this order: access check, version resolution, first-load data
    ''' binding, and finally GenCtrls. GenCtrls must run on postbacks too, so its dynamic buttons
    ''' exist before their Click events are raised.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim dtfi As New System.Globalization.DateTimeFormatInfo
        dtfi.DateSeparator = " "
        dtfi.ShortDatePattern = "d MM yyyy"

        ' A missing or unparsable iid is passed to NZInt with 0 as the fallback, and LoadData
        ' later exits early on 0.
        Dim iFldID As Integer = NZInt(Request.QueryString("iid"), 0)

        ' Any one of View, Edit or SecurityAll is enough to view. A positive login ID means a
        ' signed-in user, who is sent to NoAccess.aspx. Anyone else goes to the login page, with
        ' the current raw URL as the redirect target.
        If Not CanAccess(iFldID, SecPermission.View, SecPermission.Edit, SecPermission.SecurityAll) Then
            If IGWebAppSecure.Main.GetCurrentLoginID > 0 Then
                RegisterClientScriptBlock("omg", "<script>alert('You do not have access to this folio');" & IGWebAppSecure.Main.JSPopupWindowCall("NoAccess.aspx?per=" & SecPermission.View & "&iid=" & iFldID & "&vn=" & Server.UrlEncode(Request.QueryString("vn")), "_self", 1024, 768, True, True, True, True) & "</script>")
            Else
                RegisterClientScriptBlock("omg", "<script>alert('Please login to see this folio');" & IGWebAppSecure.Main.JSPopupWindowCall(GetAbsPath(True, False) & "/login.htm?Redirect=" & Server.UrlEncode(Request.RawUrl), "_self", 1024, 768, True, True, True, True) & "</script>")
            End If
        End If

        ' Without vn the page never renders directly. It redirects to itself with a version,
        ' preferring the latest live one and otherwise the latest of any kind. If the folio has no
        ' version at all, it goes to the not-found page.
        If Len(Request.QueryString("vn")) = 0 Then
            'Find the latest live version first
            Dim VerNo As String = GetLatestLiveVersion(iFldID)

            If Len(VerNo) = 0 Then
                'if there is no live version, then find the last version
                VerNo = GetLatestVersion(iFldID)
            End If

            If Len(VerNo) > 0 Then
                ' Response.Redirect with a single argument ends the response, so the code below
                ' only ever runs with vn present.
                Response.Redirect(GetAbsPath(True, True) & "/iKB/InfoNugget/NuggetView.aspx?iid=" & iFldID & "&vn=" & VerNo)
            Else
                Response.Redirect(GetAbsPath(True, True) & "/iKB/InfoNugget/NuggetNotFound.htm")
            End If
        End If

        SetCurVerCache(iFldID, Request.QueryString("vn"))

        ' Asks for a postback reference to rdoViewSel so the page emits the client postback script
        ' that the radio list's auto-postback relies on.
        Page.GetPostBackEventReference(rdoViewSel)

        ' The grid, drop-down and literals are filled only once, here; postbacks restore them from
        ' view state.
        If Not IsPostBack Then
            ''check if we have this nugget

            If Not HasNugget(iFldID) Then
                Response.Redirect("NuggetNotFound.htm")
            End If


            ' The version list is bound and preselected but hidden. GenCtrls makes ddlVersions and
            ' lbnNewVer visible again only for users with Edit or SecurityAll.
            LoadVerList(ddlVersions, iFldID)

            SetDdlVersionsTo(Request.QueryString("vn"))
            ddlVersions.Visible = False
            lbnNewVer.Visible = False       'removing the need of this feature. Since new version will carry folder versioning, lets not allow user to change the version mid way
            divNewVerPrompt.Visible = False

            IGWebAppSecure.Main.SaveReferrer(ViewState)

            ' LoadData stores vn as the current version before GenCtrls reads it through GetVerNo.
            LoadData(Request.QueryString("vn"))
            hidIID.Value = iFldID
            hidVN.Value = Request.QueryString("vn")

        End If

        GenCtrls()
    End Sub

    ''' <summary>
    ''' Binds every version of the folio, in descending order, to the given list. Text and value
    ''' both come from the Version column, so SetDdlVersionsTo can match a vn string by value.
    ''' </summary>
    Private Sub LoadVerList(ByRef ddl As DropDownList, ByVal InfoID As Integer)
        Dim dt As DataTable = Nothing

        Dim sSql As String = "SELECT Version FROM tblKBNuggetVersions WHERE InfoID = " & InfoID & " ORDER BY Version DESC"
        Dim iTimeout As Integer = 240
        Dim bOdbcSQL As Boolean = False
        Dim sErrMsg As String = ""
        ExecSQLDR(sSql, dt, iTimeout, bOdbcSQL, sErrMsg)

        ddl.DataSource = dt
        ddl.DataTextField = "Version"
        ddl.DataValueField = "Version"
        ddl.DataBind()
    End Sub

    ''' <summary>
    ''' FindByValue returns Nothing when the version is not in the list. The resulting exception is
    ''' swallowed and the current selection stays as it is.
    ''' </summary>
    Private Sub SetDdlVersionsTo(Version As String)
        Try
            ddlVersions.SelectedValue = ddlVersions.Items.FindByValue(Version).Value
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Resolves the version once and caches it in view state. The order is: a value already stored
    ''' (by SetVersion or an earlier call), then vn from the query string, then the latest version
    ''' of the folio. Len of a missing view-state entry is 0, so an absent key counts as unset.
    ''' </summary>
    Private Function GetVerNo() As String
        If Len(ViewState("VerNo")) < 1 Then
            If Len(Request.QueryString("vn")) > 0 Then
                ViewState("VerNo") = Request.QueryString("vn")
            Else
                ViewState("VerNo") = GetLatestVersion(NZInt(Request.QueryString("iid"), 0))
            End If
        End If

        Return ViewState("VerNo")
    End Function


    ''' <summary>
    ''' Loads everything shown for one version. An explicit Version argument wins; otherwise the
    ''' VerNo variable passed to GetNugget is used. Files and the default page are loaded only when
    ''' the access check passes.
    ''' </summary>
    Private Sub LoadData(Optional ByVal Version As String = "")
        Dim iFldID As Integer = NZInt(Request.QueryString("iid"), 0)

        Dim sErrMsg As String = ""
        Dim VerNo As String = ""

        If iFldID = 0 Then
            Exit Sub
        End If

        ' If GetNugget fails, LoadData stops before any version is stored. GetVerNo then falls
        ' back to the query string.
        If Not GetNugget(iFldID, "", "", "", VerNo, 0, "", lblErrMsgs.Text) Then
            Exit Sub
        End If

        If Len(Version) > 0 Then
            SetVersion(Version)
        Else
            SetVersion(VerNo)
        End If

        ' An unknown version for an existing folio goes to the not-found page instead of rendering
        ' an empty view.
        If Not HasVersion(iFldID, GetVerNo) Then
            Response.Redirect("NuggetNotFound.htm")
        End If

        If CanAccess(iFldID, SecPermission.View, SecPermission.Edit, SecPermission.SecurityAll) Then
            ' When the file list fails to load, its message is appended after any GetNugget
            ' message, and the default page is not rendered.
            If Not LoadNuggetFiles(iFldID, GetVerNo, sErrMsg) Then
                lblErrMsgs.Text = lblErrMsgs.Text & sErrMsg
                Exit Sub
            End If
        End If

        Dim dt As DataTable = Nothing

        If CanAccess(iFldID, SecPermission.View, SecPermission.Edit, SecPermission.SecurityAll) AndAlso GetNuggetDefaultPage(iFldID, GetVerNo, dt) Then
            ' The extension, upper-cased, sets the client flag NonHTML. For example, "Guide.htm"
            ' gives ".HTM" and NonHTML = 0, while "Report.pdf" gives ".PDF" and NonHTML = 1. A
            ' missing Filename gives an empty extension and therefore 1.
            Select Case UCase(Path.GetExtension(NZStr(dt.Rows(0)("Filename"), "")))
                Case ".TXT", ".HTML", ".HTM"
                    litScripts.Text = "<script>var NonHTML = 0;</script>"
                Case Else
                    litScripts.Text = "<script>var NonHTML = 1;</script>"
            End Select

            ' The default file's access URL is kept in view state. The Print branch of
            ' CtrlBtnClick strips the site root from it to get a relative path.
            ViewState("DefHTMLSrc") = GetAbsPath(True, False) & "/iKB/InfoNugget/ExtFunc/FileAccess.aspx?iid=" & iFldID & "&vn=" & GetVerNo & "&fn=" & dt.Rows(0)("Filename")
            GetFileHTML(dt.Rows(0)("FileID"), litDefHTML.Text, lblErrMsgs.Text)

            ' The HTML fetched into litDefHTML is post-processed for keywords in the context of
            ' this folio and version before it renders.
            litDefHTML.Text = InfoNuggetHTMLKeywordParse(litDefHTML.Text, iFldID, GetVerNo)
        Else
            ' With no access or no default page, the flag is set as if the content were HTML.
            litScripts.Text = "<script>var NonHTML = 0;</script>"
        End If
    End Sub

    ''' <summary>
    ''' GetNuggetFilesDT signals failure with -1. Any other result binds the grid keyed by FileID,
    ''' and the files panel shows only when at least one row was bound.
    ''' </summary>
    Private Function LoadNuggetFiles(ByVal InfoID As Integer, Version As String, ByRef ErrMsg As String) As Boolean
        Dim bRet As Boolean = False
        Dim dt As DataTable = Nothing

        If GetNuggetFilesDT(InfoID, Version, dt, False, "", ErrMsg) <> -1 Then
            dgFiles.DataSource = dt
            dgFiles.DataKeyField = "FileID"
            dgFiles.DataBind()

            divFiles.Visible = dgFiles.Items.Count > 0

            bRet = True
        End If

        Return bRet
    End Function


    ''' <summary>
    ''' Builds the action buttons from a slot array. Each slot index is a fixed button position, and
    ''' an empty slot makes no button. Dim strs(6) gives seven slots (0 to 6), and slot 6 is never
    ''' filled. The same string becomes the button's ID suffix, CSS class suffix, caption and
    ''' CommandArgument, and CtrlBtnClick dispatches on that CommandArgument.
    ''' </summary>
    Private Sub GenCtrls()
        Dim iFldID As Integer = NZInt(Request.QueryString("iid"), 0)
        Dim VerNo As String = GetVerNo()

        litInfo.Text = ""
        Dim strs(6) As String

        ' On postbacks, dgFiles.Items comes from view state, so the Files button keeps appearing
        ' as long as the grid was bound with rows.
        If dgFiles.Items.Count > 0 Then strs(0) = "Files"

        ' Editors get Details and Edit plus the version controls that Page_Load hid on the first
        ' request.
        If CanAccess(iFldID, SecPermission.SecurityAll, SecPermission.Edit) Then
            strs(1) = "Details"
            strs(2) = "Edit"
            ddlVersions.Visible = True
            lbnNewVer.Visible = True
        End If

        ' Approval and go-live actions apply only to versions that are neither live nor pre-live.
        ' For a live or pre-live version, the Else branch clears the Edit slot, so even editors
        ' see no Edit button there.
        If Not IsLive(iFldID, VerNo) And Not IsPreLive(iFldID, VerNo) Then
            'check if you are on the list to approve
            Dim dtApprovers As DataTable = Nothing

            If GetNuggetApprovalDecisionBy(iFldID, VerNo, IGWebAppSecure.Main.GetCurrentLoginID(), dtApprovers) Then
                strs(3) = "Approve"

                ' Approved is read with -1 as the fallback, so a null value counts as undecided. 0
                ' means disapproved, and any other value means approved.
                If NZInt(dtApprovers.Rows(0)("Approved"), -1) = -1 Then
                    litInfo.Text = litInfo.Text & "<LI>" & "You have been listed for comments and approval of this folio. Click on the 'Approve' button above."
                Else
                    litInfo.Text = litInfo.Text & "<LI>" & "You " & IIf(NZInt(dtApprovers.Rows(0)("Approved"), -1) = 0, "disapproved", "approved") & " this folio. Click on the 'Approve' button above to view details."
                End If
            End If

            Dim iCreateLoginID As Integer = 0
            GetNuggetVersion(iFldID, VerNo, "", iCreateLoginID, Nothing, Nothing, Nothing, Nothing, Nothing, lblErrMsgs.Text)
            ' Only the login that created this version gets slot 4. It shows GoLive when
            ' ChkIfCanGoLive passes, otherwise ReqApprvl.
            If iCreateLoginID = IGWebAppSecure.Main.GetCurrentLoginID() Then
                If ChkIfCanGoLive(iFldID, VerNo, lblErrMsgs.Text) Then
                    strs(4) = "GoLive"
                    litInfo.Text = litInfo.Text & "<LI>" & "There are no mandatory requirements for this folio to go 'Live'. You can click on the 'GoLive' button above to 'Live' this folio."
                Else
                    strs(4) = "ReqApprvl"
                    litInfo.Text = litInfo.Text & "<LI>" & "There are mandatory requirements for this folio to go 'Live'. Click on the 'ReqApprvl' button above to send an email to request for approvals."
                End If
            End If
        Else
            strs(2) = ""
        End If

        ' Slot 5 holds anchor markup instead of a plain word, so the rendered LinkButton text
        ' carries a permalink of the form /KB/{iid}/{version}. The version is path-encoded, then
        ' attribute-encoded.
        strs(5) = "<a href='" & GetAbsPath(True, True) & "/KB/" & iFldID & "/" & HttpUtility.HtmlAttributeEncode(HttpContext.Current.Server.UrlPathEncode(VerNo)) & "'>Permalink"

        Dim i As Short

        For i = 0 To strs.Length - 1
            If Len(strs(i)) > 0 Then
                Dim lbtn As LinkButton = New LinkButton
                lbtn.ID = "lbtn" & strs(i)
                lbtn.CssClass = "ViewCtrls VC" & strs(i)
                lbtn.CommandArgument = strs(i)
                lbtn.Text = strs(i)
                ' The handler has to be attached again on every request because the buttons are
                ' recreated each time.
                AddHandler lbtn.Click, AddressOf CtrlBtnClick
                divCtrls.Controls.Add(lbtn)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Dispatches on the clicked button's CommandArgument. The access is late-bound through the
    ''' untyped sender.
    ''' </summary>
    Private Sub CtrlBtnClick(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim iFldID As Integer = NZInt(Request.QueryString("iid"), 0)
        Dim VerNo As String = GetVerNo()
        Dim iNewTmpID As Integer

        If sender.CommandArgument = "Print" Then
            ' Prints the default page through its relative path, with the site root removed from
            ' the URL saved in LoadData. A positive request ID is needed before the job is
            ' fetched.
            Dim iReqID As Integer = BizCubeMain.PrintMain.RequestPrintHTML(Replace(ViewState("DefHTMLSrc"), GetAbsPath(True, False), ""), 7, False, 100, True, lblErrMsgs.Text)

            If iReqID > 0 Then BizCubeMain.PrintMain.FetchPrintJob(iReqID, True, 500, 500, "", "")

        ElseIf sender.CommandArgument = "Files" Then
            ' Only toggles the panel; the grid data is unchanged.
            divFiles.Visible = Not divFiles.Visible

        ElseIf sender.CommandArgument = "Details" Then
            RegisterClientScriptBlock("popup", "<script>" & IGWebAppSecure.Main.JSPopupWindowCall("NuggetDetails.aspx?iid=" & iFldID & "&vn=" & Server.UrlEncode(VerNo), "T" & iFldID, 900, 550, True, True, True, True) & "</script>")

        ElseIf sender.CommandArgument = "Edit" Then
            'do a checkout here

            iNewTmpID = CheckOutNugget(iFldID, VerNo, NuggetProtocol.CheckOut_with_initial_Ver_no, -1, Nothing, lblErrMsgs.Text)

            ' A positive ID means the checkout produced a temporary copy. When hidIsPopup is 1 the
            ' page is already a popup and navigates in place; otherwise the editor opens in a new
            ' window named after the temporary ID.
            If iNewTmpID > 0 Then
                If NZInt(hidIsPopup.Value, 0) = 1 Then
                    Response.Redirect("NuggetEdit.aspx?tid=" & iNewTmpID & "&apprv=" & Request.QueryString("apprv"))
                Else
                    RegisterClientScriptBlock("popup", "<script>" & IGWebAppSecure.Main.JSPopupWindowCall("NuggetEdit.aspx?tid=" & iNewTmpID & "&apprv=" & Server.UrlEncode(Request.QueryString("apprv")), "T" & iNewTmpID, 900, 650, True, True, True, True) & "</script>")
                End If
            End If
        ElseIf sender.CommandArgument = "Approve" Then
            RegisterClientScriptBlock("apprvlDlg", "<script>" & IGWebAppSecure.Main.JSPopupWindowCall("NuggetEditDialogs/ApproveDlg.aspx?iid=" & iFldID & "&vn=" & Server.UrlEncode(VerNo), "apprv", 800, 300, True, True, True, True) & "</script>")

        ElseIf sender.CommandArgument = "ReqApprvl" Then
            Dim dt As DataTable
            Dim iCreateLoginID As Integer

            Dim FldTitle As String = ""

            GetNugget(iFldID, FldTitle, "", "", "", 0, "", lblErrMsgs.Text)

            GetNuggetVersion(iFldID, VerNo, "", iCreateLoginID, Nothing, Nothing, Nothing, Nothing, Nothing, lblErrMsgs.Text)

            ' The review link put into the email points back to this page for the same folio and
            ' version.
            Dim URL As String = GetAbsPath(True, True) & "/iKB/InfoNugget/NuggetView.aspx?iid=" & iFldID & "&g=Review&pg=1&s=1&d=&vn=" & VerNo
            Dim MsgBody As String = FormatApprovalMainBody(GetApprovalMainBody(), IGWebAppSecure.Main.GetDisplayName(iCreateLoginID), URL)
            dt = Nothing

            ' Emails go only when the approval list has rows. One reminder is created per
            ' ApprovalBy login, after a single mail initialisation.
            If GetNuggetApprovalDT(iFldID, VerNo, dt, "") > 0 Then
                Dim i As Short
                Dim SendCC As String = ""
                Dim iRetCode As Short

                iContact.iContact.SendMailInit2("", "", "", 0, SendCC, "", False, "", 1)

                For i = 0 To dt.Rows.Count - 1
                    ' The per-approver results are summed. A total above zero shows the "sent"
                    ' alert; a total of zero means none of the reminders reported success.
                    iRetCode = iRetCode + iContact.iContact.CreateReminderToLoginID(NZStr(dt.Rows(i)("ApprovalBy"), ""), iContactPickerTextBox.PickerType.Email, "Request for Approval: " & FldTitle, MsgBody, "Email", Nothing, Format(Now(), "dd MMM yyyy HH:mm"), SendCC, Nothing, Nothing, Nothing, Nothing, "Default", "")
                Next

                If iRetCode > 0 Then
                    RegisterClientScriptBlock("pop", "<script>alert('Email has been sent')</script>")
                Else
                    RegisterClientScriptBlock("pop", "<script>alert('Unable to send email to approvers. They may not have an email address stored in the system.')</script>")
                End If
            Else
                RegisterClientScriptBlock("pop", "<script>alert('There is a requirement for approvals but there is currently no one in the approving persons list')</script>")
            End If

        ElseIf sender.CommandArgument = "GoLive" Then
            CanGoLive(iFldID, VerNo, "")

            ' Reassigning document.location reloads the page, so GenCtrls rebuilds the buttons for
            ' the version's new state.
            RegisterClientScriptBlock("rl", "<script>document.location = document.location</script>")
        End If
    End Sub

    ''' <summary>
    ''' Swaps the button bar for the new-version prompt and prefills a suggested number derived from
    ''' the latest version, with the bracketed text as the fallback passed in.
    ''' </summary>
    Private Sub lbnNewVer_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbnNewVer.Click
        divNewVerPrompt.Visible = True
        divCtrls.Visible = False

        txtNewVerNo.Text = FuzzyGenNewVersionNo(GetLatestVersion(NZInt(Request.QueryString("iid"), 0)), "[Please enter a new Version No]")
    End Sub

    ''' <summary>
    ''' Checks out the folio with the version number typed into the prompt. Only a positive
    ''' temporary ID opens the editor and restores the button bar; otherwise the prompt stays open.
    ''' </summary>
    Private Sub lbnEditNewVer_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbnEditNewVer.Click
        Dim iFldID As Integer = NZInt(Request.QueryString("iid"), 0)
        Dim VerNo As String = GetVerNo()

        Dim iNewTmpID As Integer

        'do a checkout here

        iNewTmpID = CheckOutNugget(iFldID, VerNo, NuggetProtocol.CheckOutLast_and_specify_a_new_Ver_no, iFldID, txtNewVerNo.Text, lblErrMsgs.Text)

        If iNewTmpID > 0 Then
            RegisterClientScriptBlock("new", "<script>" & IGWebAppSecure.Main.JSPopupWindowCall("NuggetEdit.aspx?tid=" & iNewTmpID & "&apprv=" & Server.UrlEncode(Request.QueryString("apprv")), "T" & iNewTmpID, 900, 650, True, True, True, True) & "</script>")

            divNewVerPrompt.Visible = False
            divCtrls.Visible = True
        End If
    End Sub

    Private Sub lbnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbnCancel.Click
        divNewVerPrompt.Visible = False
        divCtrls.Visible = True
    End Sub

    Private Sub ddlVersions_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlVersions.SelectedIndexChanged
        ' Navigates instead of reloading in place, so Page_Load runs the full first-load path for
        ' the chosen version.
        Response.Redirect("NuggetView.aspx?iid=" & Request.QueryString("iid") & "&vn=" & ddlVersions.SelectedValue)
    End Sub

    ''' <summary>
    ''' Overwrites the cached version that GetVerNo returns; it always reports True.
    ''' </summary>
    Private Function SetVersion(Version As String) As Boolean
        ViewState("VerNo") = Version

        Return True
    End Function

    ''' <summary>
    ''' Header, footer and other non-data rows are skipped. The link and tooltip come from the bound
    ''' row, and the details text is the parsed file size, followed by the upload date when one
    ''' exists.
    ''' </summary>
    Private Sub dgFiles_ItemDataBound(sender As Object, e As Web.UI.WebControls.DataGridItemEventArgs) Handles dgFiles.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            Dim lblFileLink As Label = e.Item.FindControl("lblFileLink")

            lblFileLink.Text = GenFileLinkHyperlinkHTML(NZInt(e.Item.DataItem("FileID"), 0), NZInt(e.Item.DataItem("InfoID"), 0), NZStr(e.Item.DataItem("Version"), ""), e.Item.Cells(iColFileName).Text)
            lblFileLink.ToolTip = NZStr(e.Item.DataItem("Details"), "")

            Dim litFileDet As Literal = e.Item.FindControl("litFileDetails")

            ' Date.MinValue serves as the "no upload date" marker, both as the NZDate fallback and
            ' in the comparison, so a null ULDate adds no date suffix.
            litFileDet.Text = ParseFileInfo(NZStr(e.Item.DataItem("FileInfo"), ""), FileNfoType.FileSize, True) & IIf(NZDate(e.Item.DataItem("ULDate"), Date.MinValue) <> Date.MinValue, " - " & Format(NZDate(e.Item.DataItem("ULDate"), Date.MinValue), "d MMM yyyy"), "")
        End If
    End Sub

    Private Sub dgApproval_ItemDataBound(sender As Object, e As Web.UI.WebControls.DataGridItemEventArgs)
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            ' Mandatory is read as text and compared with 1, so only a stored value of 1 shows the
            ' tick image in the mandatory column.
            If NZStr(e.Item.DataItem("Mandatory"), "") = 1 Then
                e.Item.Cells(iColApprvlNfoMndtry).Text = "<img src='../images/tick.gif'/>"
            End If

            e.Item.Cells(iColApprvlNfoRmks).Text = ParseTextToHTML(NZStr(e.Item.DataItem("Remarks"), ""))
        End If
    End Sub

    ''' <summary>
    ''' For the "DL" command, CommandArgument carries the file ID. The force-download flag is parsed
    ''' from the lbtnDL button's text, so that text has to convert to Boolean, for example "True" or
    ''' "False".
    ''' </summary>
    Private Sub dgFiles_ItemCommand(source As Object, e As Web.UI.WebControls.DataGridCommandEventArgs) Handles dgFiles.ItemCommand
        If e.CommandName = "DL" Then
            Dim iFileID As Integer = e.CommandArgument
            Dim bForceDL As Boolean = CType(CType(e.Item.FindControl("lbtnDL"), LinkButton).Text, Boolean)
            Dim sErrMsg As String = ""

            DownloadFile(iFileID, bForceDL, sErrMsg)
        End If
    End Sub

    Private Sub rdoViewSel_SelectedIndexChanged(sender As Object, e As EventArgs) Handles rdoViewSel.SelectedIndexChanged
        ToggleFileViewMode()
    End Sub

    ''' <summary>
    ''' Builds an anchor of the form /KB/{InfoID}/{Version}/{Caption}, with the version and caption
    ''' URL-encoded in the path. Ampersands in the caption are replaced with %26 before encoding,
    ''' and the unmodified caption is used as the link text.
    ''' </summary>
    Private Function GenFileLinkHyperlinkHTML(FileID As Integer, InfoID As Integer, Version As String, Caption As String) As String
        Dim sRet As String = "<a href='" & GetAbsPath(True, True) & "/KB/" & InfoID & "/" & System.Web.HttpUtility.UrlEncode(Version) & "/"

        sRet = sRet & System.Web.HttpUtility.UrlEncode(IIf(InStr(Caption, "&", CompareMethod.Text) > 0, Caption.Replace("&", "%26"), Caption)) & "'>" & Caption & "</a>"

        Return sRet
    End Function

    ''' <summary>
    ''' Runs on postbacks, when DataItem is no longer available, so it reads file IDs from DataKeys
    ''' and names and details from the rendered cells. An empty DataGrid cell renders as
    ''' "&amp;nbsp;", which is stripped first.
    ''' </summary>
    Private Sub ToggleFileViewMode()
        ' Index 0 shows file names with the details as tooltip. Any other index shows the details
        ' as the caption, falling back to the file name when the details are empty, and puts the
        ' name in the tooltip.
        If rdoViewSel.SelectedIndex = 0 Then 'hide details
            Dim i As Integer

            For i = 0 To dgFiles.Items.Count - 1
                Dim lblFileLink As Label = dgFiles.Items(i).FindControl("lblFileLink")
                lblFileLink.Text = GenFileLinkHyperlinkHTML(NZInt(dgFiles.DataKeys(i), 0), NZInt(Request.QueryString("iid"), 0), Request.QueryString("vn"), dgFiles.Items(i).Cells(iColFileName).Text)
                lblFileLink.ToolTip = Replace(dgFiles.Items(i).Cells(iColFileDet).Text, "&nbsp;", "")
            Next
        Else
            Dim i As Integer

            For i = 0 To dgFiles.Items.Count - 1
                Dim lblFileLink As Label = dgFiles.Items(i).FindControl("lblFileLink")
                lblFileLink.Text = GenFileLinkHyperlinkHTML(NZInt(dgFiles.DataKeys(i), 0), NZInt(Request.QueryString("iid"), 0), Request.QueryString("vn"), IIf(Len(Replace(dgFiles.Items(i).Cells(iColFileDet).Text, "&nbsp;", "")) < 1, dgFiles.Items(i).Cells(iColFileName).Text, dgFiles.Items(i).Cells(iColFileDet).Text))
                lblFileLink.ToolTip = dgFiles.Items(i).Cells(iColFileName).Text
            Next
        End If
    End Sub

    ''' <summary>
    ''' Opens the editor in the same window for the current iid and vn, passing apprv through
    ''' unchanged.
    ''' </summary>
    Private Sub lbtnEdit_Click(sender As Object, e As EventArgs)
        Response.Redirect("NuggetEdit.aspx?iid=" & Request.QueryString("iid") & "&vn=" & Request.QueryString("vn") & "&apprv=" & Request.QueryString("apprv"))
    End Sub
End Class
