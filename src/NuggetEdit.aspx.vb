Imports System.IO
Imports System.Web
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI
Imports IGWebAppSecure.Main
Imports System.Text.RegularExpressions
Imports PeterBlum.PetersDatePackage

Partial Public Class NuggetEdit
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' Runs during Init, before ViewState is restored, and only calls the empty designer routine
    ''' above; page state is not available here.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

#Region "Declarations & Constants"
    ' ===========================================================================================================
    ' User Interface Positional When Wizard Through Progress
    ' ===========================================================================================================
    Public Enum Phase As Integer
        ''' <summary>
        ''' The numeric values are the phase numbers. PhaseLbtnClick converts a tab's
        ''' CommandArgument to one of them, ToggleUIForUserAccess appends them to
        ''' ViewState("PhaseArray") in ascending order, and DirBtnClick clamps against FirstPhase
        ''' and LastPhase by comparing numbers. Renumbering changes navigation order.
        ''' </summary>
        Main = 1
        FilesSub = 2
        FilesViewTemplate = 3
        ApprovalSettings = 4
        Subscription = 5
        Security = 6
    End Enum
    ''' <summary>
    ''' Wizard bounds for the current request only. The defaults cover every phase until
    ''' LoadPhaseControlLimits replaces them from ViewState("PhaseArray"). They are not persisted,
    ''' so each postback must call LoadPhaseControlLimits before DirBtnClick, TogglePhase or
    ''' SaveNugget reads them.
    ''' </summary>
    Private FirstPhase As Phase = Phase.Main
    Private LastPhase As Phase = Phase.Security
    ' ===========================================================================================================
    ' dgAddFlds - Additional Details DataGrid Assignments
    ' ===========================================================================================================
    Public Enum AddFieldFlag As Integer
        ''' <summary>
        ''' A bit mask tested against a detail row's Flag value. When the bit is set,
        ''' CreateEasyEditControl puts an inline editor in the row and hides its Edit link, and
        ''' SaveAddFlds writes that editor's value back.
        ''' </summary>
        EasyEditEnabled = 1 << 0
    End Enum
    Public Enum AddFieldTypeValues As Integer
        ''' <summary>
        ''' These codes match the FieldType column of the field-name lookup and of the detail grid.
        ''' They choose the editor in SetFieldValue and CreateEasyEditControl, the value source in
        ''' GetFieldValue, and the check in VerifyAddFldData.
        ''' </summary>
        [Date] = 1
        Numeric = 2
        Currency = 3
        Text = 4
        List = 5
    End Enum
    ''' <summary>
    ''' Cell positions in dgAddFlds. RecreateAddFldsCtrls and SaveAddFlds read the flag, type and
    ''' name back from these cells on postback, so the indexes must follow the grid's column order.
    ''' </summary>
    Private iColAddFldFlag As Int16 = 0
    Private iColAddFldType As Int16 = 1
    Private iColAddFldName As Int16 = 2
    Private iColAddFldData As Int16 = 3
    Private iColAddFldCmd As Int16 = 4
    Private FldNameNewIndx As Int16 = 1
    ' ===========================================================================================================
    ' dgFiles - Files DataGrid Assignments
    ' ===========================================================================================================
    Private iColFType As Int16 = 0
    ''' <summary>
    ''' Cell positions in dgFiles. ToggleFilesListUI reads them to prefill the edit panel from the
    ''' selected row, and the file-name cell is rewritten in dgFiles_ItemDataBound.
    ''' </summary>
    Private iColFName As Int16 = 1
    Private iColFDet As Int16 = 2
    Private iColFPgOrder As Int16 = 3
    Private iColFPgName As Int16 = 4
    Private iColFCmds As Int16 = 5
    ' ===========================================================================================================
    ' dgCategorization - Infonugget Categories datagrid Assignments
    ' ===========================================================================================================
    Private iColXfer As Int16 = 2
    ' ===========================================================================================================
    ' Show only files with file types (ext) as in the constant: rdoFileFilter
    ' ===========================================================================================================
    Private iShowImagesIndx As Int16 = 2
    ''' <summary>
    ''' Bounding box in pixels that dgFiles_ItemDataBound uses when it computes a scale factor for
    ''' image rows.
    ''' </summary>
    Private MaxW As Int16 = 50
    Private MaxH As Int16 = 50
    ' ===========================================================================================================
    ' dgApprovalList - Infonugget Approval List datagrid Assignments
    ' ===========================================================================================================
    Private iColApprvlLstMndtry As Int16 = 1
    ''' <summary>
    ''' Cell positions in dgApprovalList. The Mandatory cell holds the text "Yes" written in
    ''' dgApprovalList_ItemDataBound, and ToggleApprovalListUI reads that text back to set
    ''' chkMndtry.
    ''' </summary>
    Private iColApprvlLstApprvl As Int16 = 2
    Private iColApprvlLstRemarks As Int16 = 3
    Private iColApprvlLstCmd As Int16 = 4
    Private MndtryCnt As Int16
#End Region

#Region "Main Functionality"
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The stylesheet links are rebuilt on every request from the session skin path, so a skin
        ' change in the session takes effect on the next postback.
        LitCss.Text = "<LINK href=""" & HttpContext.Current.Session("SkinPath") & "/CSS/BizCube.css"" type=""text/css"" rel=""stylesheet"">" & ControlChars.NewLine & ControlChars.Tab & ControlChars.Tab & _
                        "<LINK href=""" & HttpContext.Current.Session("SkinPath") & "/CSS/tables.css"" type=""text/css"" rel=""stylesheet"">" & ControlChars.NewLine & ControlChars.Tab & ControlChars.Tab & _
                        "<LINK href=""" & HttpContext.Current.Session("SkinPath") & "/CSS/Paging.css"" type=""text/css"" rel=""stylesheet"">" & ControlChars.NewLine & ControlChars.Tab & ControlChars.Tab & _
                        "<LINK href=""" & HttpContext.Current.Session("SkinPath") & "/CSS/Tabs.css"" type=""text/css"" rel=""stylesheet"">" & ControlChars.NewLine & ControlChars.Tab & ControlChars.Tab & _
                        "<LINK href=""" & HttpContext.Current.Session("SkinPath") & "/CSS/PDate.css"" type=""text/css"" rel=""stylesheet"">" & ControlChars.NewLine & ControlChars.Tab & ControlChars.Tab & _
                        "<LINK href=""" & HttpContext.Current.Session("SkinPath") & "/CSS/iKB/NuggetEdit.css"" type=""text/css"" rel=""stylesheet"">"

        ' The date format info goes onto each date box on every request, before any handler reads
        ' or writes an xDate value.
        txtDateData.xDateTimeFormatInfo = dtfi
        txtEffFrom.xDateTimeFormatInfo = dtfi
        txtEffTo.xDateTimeFormatInfo = dtfi

        ' First-request setup. Everything in this branch must survive postbacks through ViewState
        ' or control state.
        If Not IsPostBack Then

            ' Seeds the date box visibility flag. SetFieldValue and ToggleAdditionalFieldsUI later
            ' overwrite it, and the end of Page_Load applies it each request.
            ViewState("txtDateDataVis") = True

            SaveReferrer(ViewState)

            ' The tid query-string value identifies the temporary editing slot. Every handler
            ' re-reads it the same way, with 0 as the fallback.
            Dim TempID As Integer = NZInt(Request.QueryString("tid"), 0)

            Dim InfoID As Integer
            Dim Version As String = ""

            ' ChkIfTempSlotDesignated is given InfoID and Version as well as TempID. The header
            ' label shows them only when the call returns True.
            If ChkIfTempSlotDesignated(TempID, InfoID, Version) Then
                lblNuggetDescrip.Text = "InfoID: " & InfoID & " - " & Version
            Else
                lblNuggetDescrip.Text = "New folio"
            End If

            ' Delete is shown only when three things hold: the current login created the edited
            ' version, that version is not live, and InfoID is positive. btnDel_Click checks the
            ' creator again before it deletes anything.
            btnDel.Visible = (GetEditedVersionCreator(TempID) = GetCurrentLoginID()) And (Not IsLive(InfoID, Version) And InfoID > 0)

            ' Binds the field-name list and builds the client-side type arrays once. The script
            ' text is kept in ViewState("ArryFldType") so later requests can register it again
            ' without querying.
            LoadFieldNames(ddlFieldNames)
            LoadContactGroups(iddlContactGroups)

            ' -------------------------------------------------------------------------------------------------------
            ' Grant Editing Permission According to User
            ' -------------------------------------------------------------------------------------------------------
            ToggleUIForUserAccess(TempID)

            ' -------------------------------------------------------------------------------------------------------
            ' Load up first stage of wizard
            ' -------------------------------------------------------------------------------------------------------
            TogglePhase(FirstPhase)

            ' By now ToggleUIForUserAccess has derived FirstPhase from the user's permissions, and
            ' TogglePhase has shown that phase. The security boxes, version header and categories
            ' load whatever phase is visible, because SaveNugget saves them from any phase.
            LoadSecSettings(TempID)

            ' If the main info cannot be read, this call redirects away, so the category load
            ' below does not run for a missing draft.
            LoadVersionRelatedInfo(TempID)

            LoadNuggetCats(TempID, lblErrMsgs.Text)

        Else
            ' The inline editors are dynamic controls, so they must be rebuilt with the same IDs
            ' on each postback. ASP.NET then applies their posted values, and SaveAddFlds and the
            ' grid events can find them.
            RecreateAddFldsCtrls()
            ' Restores FirstPhase and LastPhase from ViewState, because the fields reset to their
            ' defaults on every request.
            LoadPhaseControlLimits()
        End If

        ' Script registrations are not kept between requests. While the add/edit detail panel is
        ' open, the type array and the dropdown onchange wiring are registered again. Regeneration
        ' is requested only on the first request.
        If divAddNewFld.Visible Then
            RegisterClientScriptBlock("arryFldType", ViewState("ArryFldType"))
            SetAddFieldValueUIToggling(ddlFieldNames, txtTextData, txtDateData, ddlAddDetListValue, Not IsPostBack)
        End If

        ' A hidden field mirrors the current phase so client script can read it. It is 0 when no
        ' phase has been stored.
        hidPhase.Value = NZInt(ViewState("CurPhase"), 0)

        ' ViewState holds a Boolean here. Visual Basic converts it for the comparison with the
        ' string "True", so both True and "True" show the date box.
        txtDateData.Visible = (ViewState("txtDateDataVis") = "True")

        ' Requesting a postback reference makes the page emit the client __doPostBack script, even
        ' when no other control on the page would need it.
        Page.GetPostBackEventReference(txtTextData)

    End Sub

    Private Sub TogglePhase(ByVal SetPhase As Phase)

        ' The temp slot ID is re-read from the query string, because no page field keeps it.
        Dim TempID As Integer = NZInt(Request.QueryString("tid"), 0)

        ' ---------------------------------------------------------------------------------------------------------------
        ' Toggle Phases
        ' ---------------------------------------------------------------------------------------------------------------
        divMain.Visible = False
        ' Every panel is hidden and every tab reset to "Phase" first, so exactly one panel and one
        ' "CurPhase" tab are shown after the Select below.
        lbtnMain.CssClass = "Phase"
        divFiles.Visible = False
        divViewTemplate.Visible = False
        lbtnFiles.CssClass = "Phase"
        lbtnFilesViewTemplate.CssClass = "Phase"
        divApprvlSttg.Visible = False
        lbtnApprvlSttg.CssClass = "Phase"
        divSubscription.Visible = False
        lbtnSubscription.CssClass = "Phase"
        divSec.Visible = False
        lbtnSec.CssClass = "Phase"

        ' Back and Next are disabled at the permitted bounds. For example, with bounds
        ' Main..Files, Back is disabled on Main and Next on Files.
        lbtnBack.Enabled = (SetPhase <> FirstPhase)
        ' Any "Disabled" suffix is stripped before it is re-appended, so repeated toggles do not
        ' pile it up. For example, "NavDisabled" becomes "Nav", then becomes "NavDisabled" again
        ' only when disabled.
        lbtnBack.CssClass = Replace(lbtnBack.CssClass, "Disabled", "")
        If Not lbtnBack.Enabled Then lbtnBack.CssClass &= "Disabled"
        lbtnNext.Enabled = (SetPhase <> LastPhase)
        lbtnNext.CssClass = Replace(lbtnNext.CssClass, "Disabled", "")
        If Not lbtnNext.Enabled Then lbtnNext.CssClass &= "Disabled"

        Select Case SetPhase
            Case Phase.Main
                divMain.Visible = True
                lbtnMain.CssClass = "CurPhase"
                litPhaseTitle.Text = "Main Details"
                ' Entering Main reloads the detail grid. LoadNuggetData first saves any inline
                ' edits, then rebinds, then the add/edit panel is closed.
                LoadNuggetData(TempID, lblErrMsgs.Text)
                ToggleAdditionalFieldsUI(False)
            Case Phase.FilesViewTemplate
                divViewTemplate.Visible = True
                lbtnFilesViewTemplate.CssClass = "CurPhase"
                litPhaseTitle.Text = "Page Layout"
                ToggleFilesListUI(False)
            Case Phase.FilesSub
                divFiles.Visible = True
                lbtnFiles.CssClass = "CurPhase"
                litPhaseTitle.Text = "Files"
                ' The file list is rebound on entry, using the current rdoFileFilter choice.
                LoadNuggetFiles(TempID, lblErrMsgs.Text)
                ToggleFilesListUI(False)
            Case Phase.ApprovalSettings
                divApprvlSttg.Visible = True
                lbtnApprvlSttg.CssClass = "CurPhase"
                litPhaseTitle.Text = "Approval Settings"
                LoadNuggetApprovalSettings(TempID, lblErrMsgs.Text)
                ToggleApprovalListUI(False)
            Case Phase.Subscription
                divSubscription.Visible = True
                lbtnSubscription.CssClass = "CurPhase"
                litPhaseTitle.Text = "Subscription"
                ' Both subscription grids are rebound. Passing SubscriptionType.None closes the
                ' add panel and clears both grid selections.
                LoadSubscriptions()
                ToggleSubscriptionUI(False, KBAPI.SubscriptionType.None)
            Case Phase.Security
                divSec.Visible = True
                lbtnSec.CssClass = "CurPhase"
                litPhaseTitle.Text = "Security"
        End Select

        ' The current phase is kept in ViewState. btnAddFile_Click, ToggleFilesListUI and
        ' DirBtnClick branch on it in later requests.
        ViewState("CurPhase") = SetPhase

        hidPhase.Value = NZInt(ViewState("CurPhase"), 0)

    End Sub

    Private Sub ToggleMainButtons(ByVal Enabled As Boolean)

        ' Next and Back are blocked through the HTML disabled attribute rather than Enabled. This
        ' leaves intact the Enabled state that TogglePhase set for the first or last phase, so it
        ' comes back when the panel closes.
        If Enabled Then
            lbtnNext.Attributes.Remove("disabled")
            lbtnBack.Attributes.Remove("disabled")
        Else
            lbtnNext.Attributes("disabled") = "disabled"
            lbtnBack.Attributes("disabled") = "disabled"
        End If

        lbtnSave.Enabled = Enabled
        lbtnCancelEdit.Enabled = Enabled
        lbtnSaveDraft.Enabled = Enabled
        lbtnFinish.Enabled = Enabled
        lbtnMain.Enabled = Enabled
        lbtnFilesViewTemplate.Enabled = Enabled
        lbtnFiles.Enabled = Enabled
        lbtnApprvlSttg.Enabled = Enabled
        lbtnSec.Enabled = Enabled
        lbtnSubscription.Enabled = Enabled

    End Sub

    Private Sub ToggleUIForUserAccess(ByVal TempID As Integer)

        ' Builds ViewState("PhaseArray") as a colon-prefixed list in ascending phase order. For
        ' example, Edit plus SecurityAll gives ":1:2:3:6". Tabs the user may not use are hidden
        ' instead of being added.
        If CanAccessTemp(TempID, KBAPI.SecPermission.Edit) Then
            ViewState("PhaseArray") &= ":" & Phase.Main & ":" & Phase.FilesSub & ":" & Phase.FilesViewTemplate
        Else
            lbtnMain.Visible = False
            lbtnFiles.Visible = False
            lbtnFilesViewTemplate.Visible = False
        End If

        ' Approval and subscription phases are considered only when DMPlus is on. Without it,
        ' their tabs keep their markup visibility here, and Page_PreRender hides them.
        If DMPlus Then
            If CanAccessTemp(TempID, KBAPI.SecPermission.EditApproval) Then
                ViewState("PhaseArray") &= ":" & Phase.ApprovalSettings
            Else
                lbtnApprvlSttg.Visible = False
            End If
        End If

        If DMPlus Then
            If CanAccessTemp(TempID, KBAPI.SecPermission.EditSubscription) Then
                ViewState("PhaseArray") &= ":" & Phase.Subscription
            Else
                lbtnSubscription.Visible = False
            End If
        End If

        ' Security is appended last, so it becomes LastPhase only for users with the SecurityAll
        ' permission. SaveNugget relies on that.
        If CanAccessTemp(TempID, KBAPI.SecPermission.SecurityAll) Then
            ViewState("PhaseArray") &= ":" & Phase.Security
        Else
            lbtnSec.Visible = False
        End If

        ' Turns the list just built into FirstPhase and LastPhase, before Page_Load calls
        ' TogglePhase(FirstPhase).
        LoadPhaseControlLimits()

    End Sub

    Private Sub LoadPhaseControlLimits()

        ' Splitting on ":" yields a leading empty element. For example, ":1:2:3" gives {"", "1",
        ' "2", "3"}.
        Dim strArray As Array = Split(ViewState("PhaseArray"), ":")
        ' An empty list splits into one element, so with no permitted phase the field defaults
        ' Main..Security stay in place.
        If strArray.Length < 2 Then Exit Sub

        ' Element 1 is the first permitted phase and the last element is the last permitted phase.
        ' For ":1:2:3", FirstPhase is Main and LastPhase is FilesViewTemplate.
        FirstPhase = strArray(1)
        LastPhase = strArray(strArray.Length - 1)

    End Sub

    ''' <summary>
    ''' Locks or unlocks the editing controls on every panel together and shows a lock icon in the
    ''' title when they are locked. Command columns are hidden rather than disabled.
    ''' </summary>
    Private Sub ToggleEdit(ByVal Enabled As Boolean)

        ' -------------------------------------------------------------------------------------------------------
        ' Toggle UI accordingly according to whether user is allowed to edit
        ' -------------------------------------------------------------------------------------------------------
        litTitleInfo.Text = IIf(Enabled, "", "<SPAN class='imgLocked'></SPAN>")
        If Enabled Then
            btnLoad.Attributes.Remove("disabled")
        Else
            btnLoad.Attributes("disabled") = "disabled"
        End If
        ddlViewTemplates.Enabled = Enabled
        lbtnUpl.Enabled = Enabled
        dgFiles.Columns(iColFCmds).Visible = Enabled
        lbtnAddDetails.Enabled = Enabled
        dgAddFlds.Columns(iColAddFldCmd).Visible = Enabled
        lbtnAddNewApprover.Enabled = Enabled
        txtReqdApprvlCnt.Enabled = Enabled
        dgApprovalList.Columns(iColApprvlLstCmd).Visible = Enabled

    End Sub

    ''' <summary>
    ''' Fills the header fields from the first row of the temp slot's main info, then points the
    ''' layout frame at the slot. If the info cannot be read, the browser is sent to a not-found
    ''' page instead.
    ''' </summary>
    Private Function LoadVersionRelatedInfo(ByVal TempID As Integer) As Boolean

        LoadVersionRelatedInfo = False

        Dim dt As DataTable = Nothing

        If GetTempNuggetMainInfo(TempID, dt, lblErrMsgs.Text) Then
            txtTitle.Text = NZStr(dt.Rows(0).Item("Title"), "")
            txtKeywords.Text = NZStr(dt.Rows(0).Item("Keywords"), "")
            txtSummary.Text = NZStr(dt.Rows(0).Item("Summary"), "")
            txtReqdApprvlCnt.Text = NZInt(dt.Rows(0).Item("ReqdApprovalCnt"), 0)
            litCreatedBy.Text = IGWebAppSecure.Main.GetDisplayName(NZInt(dt.Rows(0).Item("CreatedBy"), 0))
            litCreatedOn.Text = Format(NZDate(dt.Rows(0).Item("CreatedOn"), Nothing), "dd MMM yyyy")
            litPostedBy.Text = IGWebAppSecure.Main.GetDisplayName(NZInt(dt.Rows(0).Item("PostedBy"), 0))
            ' CDate(Nothing) is the minimum DateTime, which serves as the "no date" marker for the
            ' posted-on value.
            Dim postedonDate As Date = NZDate(dt.Rows(0).Item("PostedOn"), CDate(Nothing))
            ' An unposted draft shows "-". Otherwise the date is shown as a two-digit day,
            ' abbreviated month and four-digit year.
            litPostedOn.Text = IIf(postedonDate = CDate(Nothing), "-", Format(postedonDate, "dd MMM yyyy"))
            txtEffFrom.xDate = NZDate(dt.Rows(0).Item("EffectDateFrom"), Nothing)
            txtEffTo.xDate = NZDate(dt.Rows(0).Item("EffectDateTo"), Nothing)

            ' The layout page runs in an iframe and gets the same tid, so it edits the same temp
            ' slot.
            LoadPageLayout(TempID)

        Else
            ' Response.Redirect ends the response here, so Page_Load's later loads do not run for
            ' this request.
            Response.Redirect("DraftNotFound.htm")
        End If

    End Function

#Region "Infonugget Category Assignments"
    Private Function LoadNuggetCats(ByVal TempID As Integer, ByRef ErrMsg As String) As Boolean

        LoadNuggetCats = False

        Dim dt As DataTable = Nothing

        ' A return of -1 is treated as failure, and the grid then keeps its previous binding. Any
        ' other value binds the table.
        If GetTempNuggetCategories(TempID, dt, ErrMsg) <> -1 Then
            dgCategorization.DataSource = dt
            dgCategorization.DataKeyField = "CategoryID"
            dgCategorization.DataBind()
            ' The footer serves as the empty-list row. It is shown only when no category is
            ' assigned.
            dgCategorization.ShowFooter = (dgCategorization.Items.Count < 1)
            ' Only nugget admins see the transfer column.
            dgCategorization.Columns(iColXfer).Visible = IsNuggetAdmin()

            ' The preview-image row appears only if at least one assigned category has the
            ' PreviewEnabled bit. The loop stops at the first such category.
            trPreviewImg.Visible = False
            For Each dr As DataRow In dt.Rows
                If (NZInt(dr("CatFlag"), 0) And KBAPI.CatFlag.PreviewEnabled) = KBAPI.CatFlag.PreviewEnabled Then
                    trPreviewImg.Visible = True
                    ' The label depends on whether a file named with the "TemplatePreview." prefix
                    ' already exists. btnAddFile_Click gives an uploaded preview image that name.
                    lbtnPreviewImg.Text = IIf(ChkTempNuggetHasFilename(TempID, "TemplatePreview.", -1, True), "Replace", "Add")
                    Exit For
                End If
            Next

            LoadNuggetCats = True
        End If

    End Function

    Private Function SaveNuggetCats(ByVal TempID As Integer, ByVal ErrMsg As String) As Boolean

        SaveNuggetCats = False

        ' DataKeys and Items are indexed by the same row position because both come from the last
        ' bind. Each row writes NonTransferrable or None from its checkbox. Errors go to an empty
        ' message, not to the page label.
        For Ctr As Integer = 0 To dgCategorization.Items.Count - 1 Step 1
            Dim chkNonTrans As CheckBox = dgCategorization.Items(Ctr).FindControl("chkNonTrans")
            UpdTempNuggetCategory(TempID, dgCategorization.DataKeys(Ctr), IIf(chkNonTrans.Checked, KBAPI.NuggetCatFlag.NonTransferrable, KBAPI.NuggetCatFlag.None), "")
        Next

    End Function

    Private Sub cpNuggetCat_OnCategoryIDChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles cpNuggetCat.OnCategoryIDChange
        ' A CategoryID of 0 or less means nothing was picked.
        If cpNuggetCat.CategoryID > 0 Then
            Dim TempID As Integer = NZInt(Request.QueryString("tid"), 0)
            If AddTempNuggetToCategory(TempID, cpNuggetCat.CategoryID, lblErrMsgs.Text) Then
                LoadNuggetCats(TempID, lblErrMsgs.Text)
            End If
            ' The picker is reset to -1 in both branches, so the next pick raises a change event
            ' even when the same category is chosen again.
            cpNuggetCat.CategoryID = -1
        Else
            cpNuggetCat.CategoryID = -1
            lblErrMsgs.Text = "<LI>Please select a category to assign the folio."
        End If
    End Sub

    Private Sub dgCategorization_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgCategorization.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            Dim lbtnRemFromCat As iControls.ConfirmationLinkButton = e.Item.FindControl("lbtnRemFromCat")
            Dim chkNonTrans As CheckBox = e.Item.FindControl("chkNonTrans")
            ' The uncategorised category cannot be removed or flagged, so its remove link and
            ' checkbox are hidden.
            If NZInt(e.Item.DataItem("CategoryID"), 0) <> UnCategorisedCatID Then
                lbtnRemFromCat.ConfirmationMessage = "Remove this folio from '" & e.Item.DataItem("Name") & "'?"
                lbtnRemFromCat.Visible = True
                chkNonTrans.Visible = True
            Else
                lbtnRemFromCat.Visible = False
                chkNonTrans.Visible = False
            End If
            ' The checkbox reflects the NonTransferrable bit of the row's Flag. SaveNuggetCats
            ' writes it back on save.
            chkNonTrans.Checked = (NZInt(e.Item.DataItem("Flag"), 0) And KBAPI.NuggetCatFlag.NonTransferrable) > 0
        End If
    End Sub

    Private Sub dgCategorization_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgCategorization.ItemCommand
        Dim TempID As Integer = NZInt(Request.QueryString("tid"), 0)
        If e.CommandName = "Del" Then
            ' The category key comes from DataKeys by row index, and the grid is rebound only when
            ' the delete succeeds.
            If DelTempNuggetFromCategory(TempID, dgCategorization.DataKeys(e.Item.ItemIndex), lblErrMsgs.Text) Then
                LoadNuggetCats(TempID, lblErrMsgs.Text)
            End If
        End If
    End Sub
#End Region

#Region "Additional Details Assignments"
    Private Function LoadNuggetData(ByVal TempID As Integer, ByRef ErrMsg As String) As Boolean

        LoadNuggetData = False

        Dim dt As DataTable = Nothing

        ' Inline edits are saved before the grid is rebound. Otherwise values typed into easy-edit
        ' rows would be replaced by the stored data.
        SaveAddFlds()

        If GetTempNuggetDataDT(TempID, dt, ErrMsg) <> -1 Then

            dgAddFlds.DataSource = dt
            dgAddFlds.DataKeyField = "FieldName"
            dgAddFlds.DataBind()
            ' The footer is the empty-list row, so it is shown only when there are no details.
            dgAddFlds.ShowFooter = (dgAddFlds.Items.Count = 0)

            LoadNuggetData = True
        End If

    End Function
#Region "Add Details UI Related"
    Private Sub LoadFieldNames(ByRef iddl As iControls.iDropDownList)

        ' FieldKey joins the name and the numeric type with "|". For example, a Date field
        ' "Expiry" gets "Expiry|1". AddDetail takes the type back from the text after the last
        ' "|".
        Dim SQL As String = "SELECT tfn.FieldName, tfn.FieldType, tfn.FieldName + '|' + CONVERT(nvarchar, tfn.FieldType) AS FieldKey, " & _
                            "    tl.[Description] AS FieldTypeDesc " & _
                            "FROM tblKBFieldNames tfn" & _
                            " INNER JOIN tblKBLookup tl ON CONVERT(nvarchar, tfn.FieldType) = tl.LookupKey and tl.LookupCat = 'FieldDataType' " & _
                            "ORDER BY FieldName"

        Dim dt As DataTable = Nothing
        Dim FldTypeVal As String = ""
        Dim FldTypeVal_V As String = ""

        ' The lists are bound only when the query returns rows. Otherwise the dropdown keeps just
        ' the placeholder inserted below, and the script arrays hold only their fixed entries.
        If ExecSQLDR(SQL, dt, 240, False, "") > 0 Then
            iddl.DataSource = dt
            iddl.DataTextField = "FieldName"
            iddl.DataValueField = "FieldKey"
            iddl.DataBind()

            ' Each row adds a quoted, comma-terminated entry to the description list and to the
            ' type-code list, in the same order as the dropdown items.
            For rn As Int16 = 0 To dt.Rows.Count - 1
                FldTypeVal &= "'" & dt.Rows(rn).Item("FieldTypeDesc") & "',"
                FldTypeVal_V &= "'" & dt.Rows(rn).Item("FieldType") & "',"
            Next

        End If

        ' Index 0 of each array ('-- NA --' and '0') lines up with the placeholder item inserted
        ' at index 0. The trailing '' absorbs the last comma. For rows A and B, this gives
        ' Array('-- NA --','A','B','').
        ViewState("ArryFldType") = "<script>var arryFldType = new Array('-- NA --'," & FldTypeVal & "''); var arryFldTypeV = new Array('0'," & FldTypeVal_V & "'');</script>"

        ' Inserting the placeholder shifts the bound items up by one. AddDetail treats
        ' SelectedIndex 0 as "no field chosen".
        iddl.Items.Insert(0, "-- Select a field --")

    End Sub

    Private Function GetFieldValue(ByVal FieldType As Int16) As String
        ' A Date field is read from the date box and formatted as two-digit day, abbreviated month
        ' and four-digit year. Every other type, List included, is read from txtTextData.
        Select Case FieldType
            Case AddFieldTypeValues.Date
                Return Format(txtDateData.xDate, "dd MMM yyyy")
            Case Else
                Return txtTextData.Text
        End Select
    End Function
    Private Sub SetFieldValue(ByVal FieldType As Int16, ByVal FieldData As String, ByVal FieldName As String)

        Select Case FieldType
            ' A Date value is parsed into the date box, and both the text box and the list are
            ' hidden.
            Case AddFieldTypeValues.Date
                txtDateData.xDate = NZDate(FieldData, Nothing)
                txtTextData.Visible = False
                ddlAddDetListValue.Visible = False
            ' List values are reloaded from the field's option list, split on "|", before the
            ' stored value is selected.
            Case AddFieldTypeValues.List
                ddlAddDetListValue.Items.Clear()
                GetFieldValueList(FieldName, ddlAddDetListValue, "|")
                ' If the stored value is not among the options, the SelectedValue assignment
                ' throws. The exception is swallowed, so the previous selection stays and
                ' txtTextData is not set.
                Try
                    ddlAddDetListValue.SelectedValue = FieldData
                    txtTextData.Text = FieldData
                Catch ex As Exception

                End Try
                ' The text box stays Visible but is hidden with CSS. This keeps it rendered and
                ' posted, because GetFieldValue reads List values from txtTextData.
                ddlAddDetListValue.Visible = True
                txtTextData.Visible = True
                txtTextData.Style("display") = "none"
                txtDateData.Visible = False
                ViewState("txtDateDataVis") = False
            Case Else
                ' Grid cells show "&nbsp;" for empty data, which is stripped here so an empty
                ' field edits as an empty box.
                txtTextData.Text = Replace(FieldData, "&nbsp;", "")
                ViewState("txtDateDataVis") = False
                txtDateData.Visible = False
                ddlAddDetListValue.Visible = False
        End Select

        ' Enum.GetName returns Nothing for a code outside AddFieldTypeValues, which shows as
        ' "Unknown".
        Dim fldTypeDesc As String = System.Enum.GetName(GetType(AddFieldTypeValues), FieldType)
        spnFldType.Text = NZStr(fldTypeDesc, "Unknown")

    End Sub

    Private Sub SetAddFieldValueUIToggling(ByVal iddl As iControls.iDropDownList, ByVal TxtBox As TextBox, ByVal DateTextBox As DateTextBox, ByVal ddl As DropDownList, Optional ByVal Regen As Boolean = False)
        If Not divAddNewFld.Visible Then Exit Sub
        ' On change, the dropdown runs a client function named after its ClientID with "_OC", then
        ' ToggleFldType(1). The startup script runs that same function once on load, so the UI
        ' matches the current selection.
        iddl.Attributes("onchange") = iddl.ClientID & "_OC();ToggleFldType(1)"
        Page.RegisterStartupScript("ddlOCInit", "<script>" & iddl.ClientID & "_OC()</script>")
    End Sub

    ''' <summary>
    ''' The check runs against the string that will be stored. Because FieldData is ByRef, a
    ''' Currency value is also rewritten for the caller.
    ''' </summary>
    Private Function VerifyAddFldData(ByVal FieldType As Int16, ByRef FieldData As String) As Boolean
        Select Case FieldType
            Case AddFieldTypeValues.Date
                'txtDateData.xDate is tested like in this function when page is validated!
                Return IsDate(FieldData)
            Case AddFieldTypeValues.Numeric
                Return IsNumeric(FieldData)
            Case AddFieldTypeValues.Currency
                Dim Valid As Boolean = IsNumeric(FieldData)
                If Valid Then
                    ' A "$" is inserted after an optional leading "-" or "(", unless the next
                    ' character is already "$". For example, "12" becomes "$12", "-12.5" becomes
                    ' "-$12.5", and "$12" is unchanged. In the replacement, "$$" is a literal
                    ' dollar sign.
                    FieldData = Regex.Replace(FieldData, "^([\-\(])?([^$])", "$1$$$2")
                End If
                Return Valid
            Case Else
                Return True
        End Select
    End Function

    Private Sub ToggleAdditionalFieldsUI(ByVal AddUI As Boolean)
        divAddNewFld.Visible = AddUI
        divFldList.Visible = (Not AddUI)
        ' While the panel is open the main navigation is disabled, so the user cannot leave the
        ' phase with the panel half filled.
        ToggleMainButtons(Not AddUI)
        If AddUI Then
            RegisterClientScriptBlock("arryFldType", ViewState("ArryFldType"))
            SetAddFieldValueUIToggling(ddlFieldNames, txtTextData, txtDateData, ddlAddDetListValue, True)
            ' A SelectedIndex of -1 means add mode. Edit mode instead prefills the panel from the
            ' selected grid row.
            If dgAddFlds.SelectedIndex = -1 Then
                'New field mode
                ddlFieldNames.Visible = True
                litEditedFldName.Visible = False
                txtTextData.Visible = True
                txtDateData.Visible = True
                ddlAddDetListValue.Visible = True
                ddlAddDetListValue.Style.Remove("display")
                ViewState("txtDateDataVis") = True
                btnAddFld.Text = "Add"
                litFunc.Text = "Add"
                txtTextData.Text = ""
                txtDateData.Text = ""
                ddlFieldNames.SelectedIndex = 0
            Else
                'Edit field mode
                ddlFieldNames.Visible = False
                litEditedFldName.Visible = True
                btnAddFld.Text = "Update"
                litFunc.Text = "Edit"
                With dgAddFlds.Items(dgAddFlds.SelectedIndex)
                    ' The row's type and data cells feed SetFieldValue, and the grid's data key
                    ' supplies the field name used to load List options.
                    SetFieldValue(NZInt(.Cells(iColAddFldType).Text, 0), .Cells(iColAddFldData).Text, dgAddFlds.DataKeys(dgAddFlds.SelectedIndex))
                    litEditedFldName.Text = .Cells(iColAddFldName).Text
                End With
            End If
        Else
            ' Closing the panel clears the selection, so the next open starts in add mode.
            dgAddFlds.SelectedIndex = -1
        End If
    End Sub

    Private Function AddDetail(ByVal TempID As Integer, ByRef ErrMsg As String) As Boolean

        AddDetail = False

        Dim FieldData As String
        Dim FldName As String = ""
        ' The type code is the text after the last "|" in FieldKey. For "Expiry|1" this is 1,
        ' which is Date. The placeholder has no "|", so InStrRev gives 0 and the whole text is
        ' parsed, falling back to 0.
        Dim FldTypeVal As Int16 = NZInt(Mid(ddlFieldNames.SelectedValue, InStrRev(ddlFieldNames.SelectedValue, "|") + 1), 0)

        FieldData = GetFieldValue(FldTypeVal)

        ' Index 0 is the placeholder. When it is chosen, FldName stays empty and the check below
        ' rejects it.
        If ddlFieldNames.SelectedIndex <> 0 Then
            FldName = ddlFieldNames.SelectedItem.Text
        End If

        ' A name made only of spaces is treated as missing.
        If Len(Replace(FldName, " ", "")) < 1 Then
            ErrMsg &= "<LI>Please indicate a fieldname"
            lblFldNmeErr.Visible = True
            Exit Function
        End If

        ' VerifyAddFldData can rewrite FieldData, for example by adding the currency sign, before
        ' it is stored.
        If VerifyAddFldData(FldTypeVal, FieldData) Then

            If AddTempNuggetData(TempID, FldName, FieldData, ErrMsg) Then
                LoadNuggetData(TempID, ErrMsg)
                ToggleAdditionalFieldsUI(False)
                AddDetail = True
            End If
        Else
            ErrMsg &= "<LI>Field data type does not match field type"
            lblFldDataErr.Visible = True
        End If

    End Function

    Private Function UpdDetail(ByVal TempID As Integer, ByRef ErrMsg As String) As Boolean

        UpdDetail = False

        ' In edit mode the type comes from the selected row's type cell, because the field-name
        ' dropdown is hidden.
        Dim FldTypeVal As Int16 = NZInt(dgAddFlds.Items(dgAddFlds.SelectedIndex).Cells(iColAddFldType).Text, 0)
        Dim FieldData As String = GetFieldValue(FldTypeVal)

        If Not VerifyAddFldData(FldTypeVal, FieldData) Then
            ErrMsg &= "<LI>Field data type does not match field type"
            lblFldDataErr.Visible = True
            Exit Function
        End If

        ' The selected row's data key (the field name) identifies the record to update.
        UpdDetail = UpdTempNuggetData(TempID, dgAddFlds.DataKeys(dgAddFlds.SelectedIndex), FieldData, ErrMsg)

    End Function

    Private Sub dgAddFlds_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgAddFlds.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            Dim lbtnDelAddFld As iControls.ConfirmationLinkButton = e.Item.FindControl("lbtnDelAddFld")
            lbtnDelAddFld.ConfirmationMessage = "Delete the additional field '" & e.Item.DataItem("FieldName") & "'?"
            ' Each bound row gets its inline editor or its plain text from the stored data. The
            ' delete confirmation names the field.
            CreateEasyEditControl(e.Item, NZInt(e.Item.DataItem("Flag"), 0), NZInt(e.Item.DataItem("FieldType"), 0), NZStr(e.Item.DataItem("FieldName"), ""), True, NZStr(e.Item.DataItem("FieldData"), Nothing))
        End If
    End Sub

    Private Sub CreateEasyEditControl(ByRef dgItem As DataGridItem, ByVal Flag As Int16, ByVal FieldType As Int16, ByVal FieldName As String, Optional ByVal Initalise As Boolean = False, Optional ByVal FieldData As String = Nothing)
        Dim lbtnEdit As LinkButton = dgItem.FindControl("lbtnEdit")
        ' When the EasyEditEnabled bit is set, the value is edited in the row and the Edit link is
        ' hidden. Otherwise the link opens the add/edit panel.
        If Flag And AddFieldFlag.EasyEditEnabled Then
            lbtnEdit.Visible = False
            Select Case FieldType
                Case AddFieldTypeValues.Text, AddFieldTypeValues.Numeric, AddFieldTypeValues.Currency
                    Dim txtbox As New TextBox
                    txtbox.CssClass = "txtbox " & FieldName
                    ' The control ID is the field name. SaveAddFlds finds the control again with
                    ' FindControl on the name cell, so names must be unique within the grid.
                    txtbox.ID = FieldName
                    If FieldData IsNot Nothing Then txtbox.Text = FieldData
                    dgItem.Cells(iColAddFldData).Controls.Add(txtbox)
                Case AddFieldTypeValues.Date
                    Dim dtxtbox As New DateTextBox
                    dtxtbox.CssClass = "dtxtbox " & FieldName
                    dtxtbox.xPopupCalendar.xAutoSharedCalendarB = True
                    dtxtbox.xDateTimeFormatInfo = dtfi
                    dtxtbox.xAllowMonthNames = CType(2, AllowMonthNames)
                    dtxtbox.ID = FieldName
                    If FieldData IsNot Nothing Then dtxtbox.xDate = NZDate(FieldData, Nothing)
                    dgItem.Cells(iColAddFldData).Controls.Add(dtxtbox)
                Case AddFieldTypeValues.List
                    Dim dropDown As New DropDownList
                    dropDown.CssClass = "ddl " & FieldName
                    dropDown.ID = FieldName

                    GetFieldValueList(FieldName, dropDown, "|")
                    ' Existing data is selected in the list only on the first bind. When the
                    ' control is rebuilt on postback, FieldData is Nothing and the posted
                    ' selection is applied instead.
                    If FieldData IsNot Nothing Then AssignDDLValue(FieldData, dropDown, False, "", 0)

                    dgItem.Cells(iColAddFldData).Controls.Add(dropDown)
            End Select
        Else
            ' An empty value is written as "&nbsp;" so the cell still renders. SetFieldValue
            ' strips it again.
            If FieldData IsNot Nothing Then dgItem.Cells(iColAddFldData).Text = IIf(Len(FieldData) < 1, "&nbsp;", FieldData)
            lbtnEdit.Visible = True
        End If
    End Sub

    Private Sub RecreateAddFldsCtrls()
        With dgAddFlds
            For ctr As Int16 = 0 To dgAddFlds.Items.Count - 1
                ' Flag, type and name are read from the grid cells, which were restored from
                ' ViewState. No FieldData is passed, so the recreated controls take their posted
                ' values.
                CreateEasyEditControl(.Items(ctr), NZInt(.Items(ctr).Cells(iColAddFldFlag).Text, 0), NZInt(.Items(ctr).Cells(iColAddFldType).Text, 0), .Items(ctr).Cells(iColAddFldName).Text)
            Next
        End With
    End Sub

    ''' <summary>
    ''' Writes every inline editor's current value to the temp slot. It runs before the detail grid
    ''' is rebound and on each save path, and it relies on RecreateAddFldsCtrls having rebuilt the
    ''' controls on this postback. Failures go to an empty message.
    ''' </summary>
    Private Sub SaveAddFlds()

        Dim TempID As Integer = NZInt(Request.QueryString("tid"), 0)

        With dgAddFlds
            For ctr As Int16 = 0 To dgAddFlds.Items.Count - 1
                If NZInt(.Items(ctr).Cells(iColAddFldFlag).Text, 0) And AddFieldFlag.EasyEditEnabled Then
                    Select Case NZInt(.Items(ctr).Cells(iColAddFldType).Text, 0)
                        Case AddFieldTypeValues.Text, AddFieldTypeValues.Numeric, AddFieldTypeValues.Currency
                            UpdTempNuggetData(TempID, .Items(ctr).Cells(iColAddFldName).Text, CType(.Items(ctr).FindControl(.Items(ctr).Cells(iColAddFldName).Text), TextBox).Text, "")
                        Case AddFieldTypeValues.Date
                            ' The date editor is saved through its Text property, as the user
                            ' typed it.
                            UpdTempNuggetData(TempID, .Items(ctr).Cells(iColAddFldName).Text, CType(.Items(ctr).FindControl(.Items(ctr).Cells(iColAddFldName).Text), DateTextBox).Text, "")
                        Case AddFieldTypeValues.List
                            UpdTempNuggetData(TempID, .Items(ctr).Cells(iColAddFldName).Text, CType(.Items(ctr).FindControl(.Items(ctr).Cells(iColAddFldName).Text), DropDownList).SelectedValue, "")
                    End Select
                End If
            Next
        End With
    End Sub
#End Region

    Private Sub dgAddFlds_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgAddFlds.ItemCommand
        Dim ErrMsgs As String = ""
        Dim DgFldsLoadOK As Boolean = True
        Dim TempID As Integer = NZInt(Request.QueryString("tid"), 0)

        If e.CommandName = "Del" Then
            ' The field name key is passed as a string. Error text is collected locally and shown
            ' only if the delete or the reload fails.
            If DelTempNuggetData(TempID, CStr(dgAddFlds.DataKeys(e.Item.ItemIndex)), ErrMsgs) Then
                DgFldsLoadOK = LoadNuggetData(TempID, ErrMsgs)
            Else
                DgFldsLoadOK = False
            End If
            If Not DgFldsLoadOK Then
                lblErrMsgs.Text &= ErrMsgs
            End If
        ElseIf e.CommandName = "Edit" Then
            ' Selecting the row before opening the panel puts ToggleAdditionalFieldsUI into edit
            ' mode for that row.
            dgAddFlds.SelectedIndex = e.Item.ItemIndex
            ToggleAdditionalFieldsUI(True)
        End If
    End Sub

    Private Sub lbtnAddDetails_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbtnAddDetails.Click
        ToggleAdditionalFieldsUI(True)
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ToggleAdditionalFieldsUI(False)
    End Sub

    Private Sub btnAddFld_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddFld.Click

        Dim TempID As Integer = NZInt(Request.QueryString("tid"), 0)

        ' Adding or updating needs a real temp slot, so a missing or non-positive tid does
        ' nothing.
        If TempID <= 0 Then Exit Sub

        ' The grid selection decides between AddDetail and UpdDetail. When either fails, its error
        ' stays shown and the panel stays open.
        If dgAddFlds.SelectedIndex = -1 Then
            If Not AddDetail(TempID, lblErrMsgs.Text) Then
                Exit Sub
            End If
        Else
            If Not UpdDetail(TempID, lblErrMsgs.Text) Then
                Exit Sub
            End If
        End If

        ToggleAdditionalFieldsUI(False)
        LoadNuggetData(TempID, lblErrMsgs.Text)

    End Sub
#End Region

#Region "Files Assignments"
    Private Function LoadNuggetFiles(ByVal TempID As Integer, ByRef ErrMsg As String) As Boolean

        LoadNuggetFiles = False

        Dim dt As DataTable = Nothing
        ' Index 0 of the filter shows all files. Any other index sets the image-only flag, and
        ' only the images index also passes an extension list.
        Dim ImgOnly As Boolean = rdoFileFilter.SelectedIndex > 0
        ' The extension list is sent only for the images filter. The middle option sends an empty
        ' list.
        Dim ImgExt As String = IIf(rdoFileFilter.SelectedIndex = iShowImagesIndx, "jpg,gif,png,jpeg,bmp", "")

        If GetTempNuggetFilesInfo(TempID, dt, ImgOnly, ImgExt, KBAPI.TempFileFlag.Normal, lblErrMsgs.Text) <> -1 Then
            dgFiles.DataSource = dt
            dgFiles.DataKeyField = "FileID"
            dgFiles.DataBind()
            dgFiles.ShowFooter = (dgFiles.Items.Count = 0)
            LoadNuggetFiles = True
        End If
    End Function

    Private Sub rdoFileFilter_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rdoFileFilter.SelectedIndexChanged
        Dim TempID As Integer = NZInt(Request.QueryString("tid"), 0)
        LoadNuggetFiles(TempID, lblErrMsgs.Text)
    End Sub

    Private Sub dgFiles_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgFiles.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then

            Dim FileID As Integer = NZInt(e.Item.DataItem("FileID"), 0)
            Dim FileInfo As String

            ' Image previews are built only when the filter is on images. Otherwise the name cell
            ' is just the encoded file name.
            If rdoFileFilter.SelectedIndex = iShowImagesIndx Then
                FileInfo = NZStr(e.Item.DataItem("FileInfo"), "")
                Dim w As Int16 = NZInt(ParseFileInfo(FileInfo, FileNfoType.ImgWidth, False), 0)
                Dim h As Int16 = NZInt(ParseFileInfo(FileInfo, FileNfoType.ImgHeight, False), 0)
                ' The width and height parsed from the stored file info must both be positive to
                ' use an inline image. A file without them gets a small popup link instead.
                If w > 0 And h > 0 Then
                    Dim f As Double = Math.Min(Math.Min(MaxW / w, MaxH / h), 1)

                    ' The image comes from ThumbnailAccess when thumbnails are generated on upload
                    ' and from FileAccess otherwise. Both take the file and temp IDs, and the file
                    ' name is HTML-encoded into the title.
                    e.Item.Cells(iColFName).Text = "<img class='clickimg' title='" & HttpUtility.HtmlEncode(NZStr(e.Item.DataItem("Filename"), "")) & " (" & w & " x " & h & ")" & "' src='" & GetAbsPath(True, True) & "/iKB/InfoNugget/ExtFunc/" & IIf(GenerateImageThumbnailsOnUpload, "ThumbnailAccess", "FileAccess") & ".aspx?fileid=" & FileID & "&tid=" & NZInt(e.Item.DataItem("TempID"), 0) & "' unselectable='on'/>"
                Else
                    e.Item.Cells(iColFName).Text = JSPopupWindowHTML(GetAbsPath(True, True) & "/iKB/InfoNugget/ExtFunc/FileAccess.aspx?fileid=" & FileID & "&tid=" & NZInt(e.Item.DataItem("TempID"), 0), "FileID", HttpUtility.HtmlEncode(NZStr(e.Item.DataItem("Filename"), "")), 100, 100, True, True, True, True, "")
                End If
            Else
                e.Item.Cells(iColFName).Text = HttpUtility.HtmlEncode(NZStr(e.Item.DataItem("Filename"), ""))
            End If

            Dim litView As Literal = e.Item.FindControl("litView")
            ' The View link always opens the full file in an 800 by 600 popup, whatever the
            ' filter.
            litView.Text = JSPopupWindowHTML(GetAbsPath(True, True) & "/iKB/InfoNugget/ExtFunc/FileAccess.aspx?fileid=" & FileID & "&tid=" & NZInt(e.Item.DataItem("TempID"), 0), "FileID", "View", 800, 600, True, True, True, True, "")
            Dim lbtnDelFile As iControls.ConfirmationLinkButton = e.Item.FindControl("lbtnDelFile")
            lbtnDelFile.ConfirmationMessage = "Do you want to remove the file " & e.Item.DataItem("FileName") & " from the list?"
        End If
    End Sub

    Private Sub dgFiles_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgFiles.ItemCommand
        If e.CommandName = "Del" Then

            Dim ErrMsgs As String = ""
            Dim FileID As Integer
            Dim DgFilesLoadOK As Boolean = True
            Dim TempID As Integer = NZInt(Request.QueryString("tid"), 0)

            FileID = NZInt(dgFiles.DataKeys(e.Item.ItemIndex), 0)

            If DelTempNuggetFile(TempID, FileID, "") Then
                ' The check for the "TemplatePreview." prefix is case-insensitive. Deleting that
                ' file switches the preview button on the Main phase back to "Add".
                If InStr(dgFiles.Items(e.Item.ItemIndex).Cells(iColFName).Text, "TemplatePreview.", CompareMethod.Text) <> 0 Then
                    lbtnPreviewImg.Text = "Add"
                End If
                DgFilesLoadOK = LoadNuggetFiles(TempID, ErrMsgs)
            Else
                DgFilesLoadOK = False
            End If
            If Not DgFilesLoadOK Then
                lblErrMsgs.Text &= ErrMsgs
            End If
        ElseIf e.CommandName = "Upd" Then
            ' Selecting the row puts ToggleFilesListUI into update mode for that file.
            dgFiles.SelectedIndex = e.Item.ItemIndex
            ToggleFilesListUI(True)
        End If
    End Sub

    ''' <summary>
    ''' This handles both the upload link and the preview-image link. ToggleFilesListUI decides
    ''' which form to show from the current phase.
    ''' </summary>
    Private Sub lbtnUpl_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbtnUpl.Click, lbtnPreviewImg.Click
        ToggleFilesListUI(True)
    End Sub

    Private Sub btnCancelFileAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancelFileAdd.Click
        ToggleFilesListUI(False)
    End Sub

    Private Sub btnAddFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddFile.Click

        ' The page is validated explicitly before anything is uploaded.
        Me.Validate()
        If Not Me.IsValid Then Exit Sub

        Dim Filename As String = ""
        Dim FileID As Integer
        Dim result As Boolean
        Dim TempID As Integer = NZInt(Request.QueryString("tid"), 0)

        ' UploadFile returns the stored path and fills Filename. An empty path means no file was
        ' sent, which the branches below treat as a metadata-only update.
        Dim fullpath As String = UploadFile(RadUploadKB, Filename)

        ' The target file depends on the phase. Main uses the preview-image ID stored by
        ' ToggleFilesListUI, Files uses the selected grid row, and any other phase leaves FileID
        ' at 0, so the file is added.
        Select Case CInt(ViewState("CurPhase"))
            Case Phase.Main
                FileID = ViewState("TPIFileID")
            Case Phase.FilesSub
                If dgFiles.SelectedIndex <> -1 Then
                    FileID = NZInt(dgFiles.DataKeys(dgFiles.SelectedIndex), 0)
                End If
        End Select

        ' There are three cases. With an existing file and an upload, the file is replaced. With
        ' an existing file and no upload, only its details change. Without an existing file, it is
        ' added. A blank or non-numeric page order becomes 255.
        If FileID > 0 Then
            If Len(fullpath) > 0 Then
                ' ReplaceTempNuggetFile returns the file's new ID, which the rename below uses,
                ' and a positive value counts as success.
                FileID = ReplaceTempNuggetFile(TempID, FileID, Filename, fullpath, txtFileDetails.Text, NZInt(txtFilePageOrder.Text, 255), txtFilePageName.Text, CShort(IIf(chkFileSupporting.Checked, 1, 0)), False, lblErrMsgs.Text)
                result = FileID > 0
            Else
                result = UpdTempNuggetFile(TempID, FileID, txtFileDetails.Text, NZInt(txtFilePageOrder.Text, 255), txtFilePageName.Text, CShort(IIf(chkFileSupporting.Checked, 1, 0)), lblErrMsgs.Text)
            End If
        Else
            FileID = AddTempNuggetFile(TempID, Filename, fullpath, txtFileDetails.Text, NZInt(txtFilePageOrder.Text, 255), txtFilePageName.Text, CShort(IIf(chkFileSupporting.Checked, 1, 0)), lblErrMsgs.Text)
            result = FileID > 0
        End If

        If result Then
            ToggleFilesListUI(False)
            Select Case CInt(ViewState("CurPhase"))
                Case Phase.Main
                    Dim fileExt As String = ""
                    fileExt = Path.GetExtension(fullpath)
                    ' A newly uploaded preview is renamed to "TemplatePreview" plus its extension,
                    ' so "shot.png" becomes "TemplatePreview.png". LoadNuggetCats and
                    ' dgFiles_ItemCommand look for this prefix.
                    If Len(fullpath) > 0 Then UpdKBFileName(FileID, "TemplatePreview" & fileExt)
                    lbtnPreviewImg.Text = "Replace"
                Case Phase.FilesSub
                    LoadNuggetFiles(TempID, lblErrMsgs.Text)
            End Select
        End If
    End Sub

    Private Sub ToggleFilesListUI(ByVal AddUI As Boolean)

        divAddNewFile.Visible = AddUI
        ToggleMainButtons(Not AddUI)
        ' The same upload panel serves two purposes, chosen by the phase in ViewState: the
        ' template preview image on Main, and the file list on Files.
        Select Case CInt(ViewState("CurPhase"))
            Case Phase.Main
                divMainDetails.Visible = Not AddUI
                ' On Main the uploaded image is always marked as supporting, and the checkbox is
                ' hidden so it cannot be changed.
                chkFileSupporting.Checked = True
                chkFileSupporting.Style("display") = "none"
                If AddUI Then
                    btnAddFile.Attributes.Remove("onclick")

                    Dim dt As New DataTable
                    Dim TempID As Integer = NZInt(Request.QueryString("tid"), 0)
                    ' This looks for an existing preview image with any of the listed extensions.
                    ' Finding one switches the panel to update mode and prefills it.
                    Dim rowcount As Integer = GetTempNuggetFileInfo(TempID, dt, "TemplatePreview", "jpg,gif,png,jpeg,bmp", KBAPI.TempFileFlag.Normal, lblErrMsgs.Text)
                    If rowcount <= 0 Then
                        txtFileDetails.Text = ""
                        txtFilePageName.Text = ""
                        txtFilePageOrder.Text = "255"
                        btnAddFile.Text = "Upload"
                        litFileFunc.Text = "Upload a Template Preview Image"
                    Else
                        With dt.Rows(0)
                            ' The preview file's ID is remembered so that btnAddFile_Click updates
                            ' or replaces this file instead of adding another.
                            ViewState("TPIFileID") = NZInt(.Item("FileID"), 0)
                            txtFileDetails.Text = Replace(NZStr(.Item("Details"), ""), "&nbsp;", "")
                            txtFilePageName.Text = Replace(NZStr(.Item("PageName"), ""), "&nbsp;", "")
                            txtFilePageOrder.Text = NZInt(NZStr(.Item("PageOrder"), ""), 255)
                            litFileFunc.Text = "Update Template Preview Image:<BR><DIV class='UpdFileName'>" & Replace(NZStr(.Item("FileName"), ""), "&nbsp;", "") & "</DIV>"
                        End With
                    End If
                End If
            Case Phase.FilesSub
                divFilesList.Visible = Not AddUI
                chkFileSupporting.Style("display") = ""
                If AddUI Then
                    btnAddFile.Attributes.Remove("onclick")
                    ' On Files, a SelectedIndex of -1 means a new upload with default values.
                    ' Otherwise the panel is prefilled from the selected row, with "&nbsp;"
                    ' stripped.
                    If dgFiles.SelectedIndex = -1 Then
                        txtFileDetails.Text = ""
                        txtFilePageName.Text = ""
                        txtFilePageOrder.Text = "255"
                        chkFileSupporting.Checked = True
                        btnAddFile.Text = "Upload"
                        litFileFunc.Text = "Upload a File"
                    Else
                        With dgFiles.Items(dgFiles.SelectedIndex)
                            txtFileDetails.Text = Replace(.Cells(iColFDet).Text, "&nbsp;", "")
                            txtFilePageName.Text = Replace(.Cells(iColFPgName).Text, "&nbsp;", "")
                            txtFilePageOrder.Text = NZInt(.Cells(iColFPgOrder).Text, 255)
                            ' The supporting checkbox is ticked for any nonzero type cell. A cell
                            ' that is not numeric counts as 1.
                            chkFileSupporting.Checked = (NZInt(.Cells(iColFType).Text, 1) <> 0)
                            litFileFunc.Text = "Update File:<BR><DIV class='UpdFileName'>" & Replace(.Cells(iColFName).Text, "&nbsp;", "") & "</DIV>"
                        End With
                        btnAddFile.Text = "Update"
                    End If
                Else
                    ' Closing the panel clears the selection, so the next upload starts as a new
                    ' file.
                    dgFiles.SelectedIndex = -1
                End If
        End Select
    End Sub
#End Region

#Region "Approvals Settings Related"
    Private Function LoadNuggetApprovalSettings(ByVal TempID As Integer, ByRef ErrMsg As String) As Boolean

        LoadNuggetApprovalSettings = False

        Dim dt As DataTable = Nothing

        If GetTempNuggetApprovalDT(TempID, dt, ErrMsg) <> -1 Then

            dgApprovalList.DataSource = dt
            ' Rows are keyed by the approver's login ID. Delete and edit use that key.
            dgApprovalList.DataKeyField = "ApprovalBy"
            dgApprovalList.DataBind()
            ' The footer is the empty-list row, so it is shown only when there are no approvers.
            dgApprovalList.ShowFooter = (dgApprovalList.Items.Count = 0)

            LoadNuggetApprovalSettings = True
        End If

    End Function

    Private Sub ToggleApprovalListUI(ByVal AddUI As Boolean)

        divAddNewApprvl.Visible = AddUI
        divSubApprvlList.Visible = Not AddUI
        ToggleMainButtons(Not AddUI)

        If AddUI Then
            ' A SelectedIndex of -1 means add mode with an empty person picker. In edit mode the
            ' person is fixed and only the mandatory flag can change.
            If dgApprovalList.SelectedIndex = -1 Then
                'Add Mode
                pptxtApprvlPerson.LoginID = -1
                chkMndtry.Checked = False
                pptxtApprvlPerson.ReadOnly = False
                btnAddApprvl.Text = "Add"
                litMode.Text = "Add"
            Else
                'Edit field mode
                pptxtApprvlPerson.LoginID = NZInt(dgApprovalList.DataKeys(dgApprovalList.SelectedIndex), 0)
                ' This reads back the "Yes" text that dgApprovalList_ItemDataBound writes for
                ' mandatory approvers.
                chkMndtry.Checked = (dgApprovalList.Items(dgApprovalList.SelectedIndex).Cells(iColApprvlLstMndtry).Text = "Yes")
                ' The login ID is the row key, so the person cannot be changed in edit mode.
                pptxtApprvlPerson.ReadOnly = True
                btnAddApprvl.Text = "Update"
                litMode.Text = "Edit"
            End If
        Else
            dgApprovalList.SelectedIndex = -1
        End If
    End Sub

    Private Sub dgApprovalList_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgApprovalList.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            ' The mandatory cell shows "Yes" only for the value 1. ToggleApprovalListUI depends on
            ' this exact text.
            e.Item.Cells(iColApprvlLstMndtry).Text = IIf(NZInt(e.Item.DataItem("Mandatory"), 0) = 1, "Yes", "")

            Dim lbtnDel As iControls.ConfirmationLinkButton = e.Item.FindControl("lbtnDel")
            lbtnDel.ConfirmationMessage = "Do you want to remove " & e.Item.DataItem("DispName") & " from the list?"

            Dim approvalStatus As String = NZStr(e.Item.DataItem("ApprovedDesc"), "")
            ' "Yes" shows the tick image and "No" shows the cross image. Any other status leaves
            ' the cell as bound.
            If approvalStatus = "Yes" Then
                e.Item.Cells(iColApprvlLstApprvl).Text = "<img src='" & Request.ApplicationPath & "/styles/default/images/iKB/tick.gif'/>"
            ElseIf approvalStatus = "No" Then
                e.Item.Cells(iColApprvlLstApprvl).Text = "<img src='" & Request.ApplicationPath & "/styles/default/images/iKB/del.gif'/>"
            End If

            ' Remarks are HTML-encoded before ParseTextToHTML formats them. An empty result is
            ' shown as "-".
            e.Item.Cells(iColApprvlLstRemarks).Text = ParseTextToHTML(HttpUtility.HtmlEncode(NZStr(e.Item.DataItem("Remarks"), "")))
            If Len(e.Item.Cells(iColApprvlLstRemarks).Text) < 1 Then
                e.Item.Cells(iColApprvlLstRemarks).Text = "-"
            End If
        End If
    End Sub

    Private Sub dgApprovalList_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgApprovalList.ItemCommand
        If e.CommandName = "Del" Then
            Dim ApprvlPerson As Integer
            Dim ErrMsgs As String = ""
            Dim DgApprovalLstLoadOK As Boolean = True
            Dim TempID As Integer = NZInt(Request.QueryString("tid"), 0)

            ' The approver's login ID is the grid data key of the clicked row.
            ApprvlPerson = NZInt(dgApprovalList.DataKeys(e.Item.ItemIndex), 0)

            If DelTempNuggetApprovalBy(TempID, ApprvlPerson, ErrMsgs) Then
                DgApprovalLstLoadOK = LoadNuggetApprovalSettings(TempID, lblErrMsgs.Text)
                ' After a delete, the required approval count is reset to the number of approvers
                ' left. For example, removing one of three gives 2.
                txtReqdApprvlCnt.Text = dgApprovalList.Items.Count
            Else
                DgApprovalLstLoadOK = False
            End If
            If Not DgApprovalLstLoadOK Then
                lblErrMsgs.Text &= ErrMsgs
            End If
        ElseIf e.CommandName = "Upd" Then
            dgApprovalList.SelectedIndex = e.Item.ItemIndex
            ToggleApprovalListUI(True)
        End If
    End Sub

    Private Sub btnAddNewApprover_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbtnAddNewApprover.Click
        ToggleApprovalListUI(True)
    End Sub

    Private Sub btnCancelApprvl_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancelApprvl.Click
        ToggleApprovalListUI(False)
    End Sub

    Private Sub btnAddApprvl_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddApprvl.Click
        Dim result As Boolean
        Dim TempID As Integer = NZInt(Request.QueryString("tid"), 0)

        ' The picker uses -1 for "no person chosen".
        If pptxtApprvlPerson.LoginID = -1 Then
            'Ensure person has been selected

            lblErrMsgs.Text &= "<LI>Please select the person you wish to add to the list of approving persons"
            lblPersErr.Visible = True
        Else
            If dgApprovalList.SelectedIndex = -1 Then
                result = AddTempNuggetApprovalBy(TempID, pptxtApprvlPerson.LoginID, CInt(IIf(chkMndtry.Checked, 1, 0)), lblErrMsgs.Text)

                If result Then
                    ToggleApprovalListUI(False)
                    LoadNuggetApprovalSettings(TempID, lblErrMsgs.Text)
                    ' Adding an approver sets the required count to the new list size. Updating
                    ' below leaves the count alone.
                    txtReqdApprvlCnt.Text = dgApprovalList.Items.Count
                Else
                    lblPersErr.Visible = True
                End If
            Else
                ' An update changes only the mandatory flag for the person already in the row.
                result = UpdTempNuggetApprovalBy(TempID, pptxtApprvlPerson.LoginID, CInt(IIf(chkMndtry.Checked, 1, 0)), lblErrMsgs.Text)
                If result Then
                    ToggleApprovalListUI(False)
                    LoadNuggetApprovalSettings(TempID, lblErrMsgs.Text)
                End If
            End If
        End If
    End Sub

#End Region

#Region "Subscription Related"
    ''' <summary>
    ''' The group grid is bound first, then the individual grid. Each loads independently and is
    ''' left unchanged if its load fails.
    ''' </summary>
    Private Sub LoadSubscriptions()
        LoadGroupSubscriptions()
        LoadIndividualSubscriptions()
    End Sub
    Private Sub LoadGroupSubscriptions()
        Dim dt As DataTable = Nothing
        Dim TempID As Integer = NZInt(Request.QueryString("tid"), 0)

        If GetTempSubscriptions(TempID, KBAPI.SubscriptionType.Group, dt, "") <> -1 Then

            dgGroupSubscriptions.DataSource = dt
            ' For both grids the key is ScopeID, which is the group description or the person's
            ' role ID given to CreateTempSubscription.
            dgGroupSubscriptions.DataKeyField = "ScopeID"
            dgGroupSubscriptions.DataBind()
            dgGroupSubscriptions.ShowFooter = (dgGroupSubscriptions.Items.Count = 0)
        End If
    End Sub
    Private Sub LoadIndividualSubscriptions()
        Dim dt As DataTable = Nothing
        Dim TempID As Integer = NZInt(Request.QueryString("tid"), 0)

        If GetTempSubscriptions(TempID, KBAPI.SubscriptionType.Individual, dt, "") <> -1 Then

            dgIndivSubscriptions.DataSource = dt
            dgIndivSubscriptions.DataKeyField = "ScopeID"
            dgIndivSubscriptions.DataBind()
            dgIndivSubscriptions.ShowFooter = (dgIndivSubscriptions.Items.Count = 0)
        End If
    End Sub
    Private Sub LoadContactGroups(ByVal iddl As iControls.iDropDownList)
        Dim SQL As String = "SELECT [Description] FROM vwKBCtcContactGroups ORDER BY [Description]"
        iddl.SQLString = SQL
        iddl.DataTextField = "Description"
        iddl.DataValueField = "Description"
        iddl.ConnectionString = ConnStr
        ' The group description is both the text and the value. The placeholder's value is empty,
        ' which btnAddSubscription_Click treats as "no group chosen".
        iddl.Populate(True, "-- Select Group --", "")
    End Sub
    Private Sub ToggleSubscriptionUI(ByVal AddUI As Boolean, ByVal Mode As KBAPI.SubscriptionType)
        divAddSubscription.Visible = AddUI
        divSubscriptionList.Visible = Not AddUI
        ToggleMainButtons(Not AddUI)

        ' The mode picks which picker the add panel shows. Closing in a given mode clears only
        ' that grid's selection.
        Select Case Mode
            Case KBAPI.SubscriptionType.Group
                If AddUI Then
                    litAddSubscription.Text = "Group"
                    iddlContactGroups.Visible = True
                    ictcpContactRole.Visible = False
                Else
                    dgGroupSubscriptions.SelectedIndex = -1
                End If
            Case KBAPI.SubscriptionType.Individual
                If AddUI Then
                    litAddSubscription.Text = "Individual"
                    iddlContactGroups.Visible = False
                    ictcpContactRole.Visible = True
                Else
                    dgIndivSubscriptions.SelectedIndex = -1
                End If
            ' None, used when closing after a save or cancel, clears both selections.
            Case Else
                dgIndivSubscriptions.SelectedIndex = -1
                dgGroupSubscriptions.SelectedIndex = -1
        End Select

    End Sub


    Private Sub dgGroupSubscriptions_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgGroupSubscriptions.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then

            Dim lbtnToggleGroupSubscription As LinkButton
            lbtnToggleGroupSubscription = e.Item.FindControl("lbtnToggleGroupSubscription")

            ' The link offers the opposite of the current flag: "Exclude" when the row is Include,
            ' and "Subscribe" otherwise. ItemCommand maps this text back to a flag, so the two
            ' must match.
            lbtnToggleGroupSubscription.Text = IIf(NZInt(e.Item.DataItem("Flag"), 0) = KBAPI.SubscriptionFlag.Include, "Exclude", "Subscribe")
        End If
    End Sub
    Private Sub dgGroupSubscriptions_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgGroupSubscriptions.ItemCommand
        If e.CommandName = "Remove" Then
            Dim TempID As Integer = NZInt(Request.QueryString("tid"), 0)
            If RemoveTempSubscription(TempID, dgGroupSubscriptions.DataKeys(e.Item.ItemIndex), KBAPI.SubscriptionType.Group, lblErrMsgs.Text) Then
                LoadGroupSubscriptions()
            End If
        ElseIf e.CommandName = "Toggle" Then
            Dim Action As KBAPI.SubscriptionFlag
            ' The clicked link's text decides the new flag. "Exclude" sets Exclude and "Subscribe"
            ' sets Include.
            Select Case CType(e.CommandSource, LinkButton).Text
                Case "Exclude"
                    Action = KBAPI.SubscriptionFlag.Exclude
                Case "Subscribe"
                    Action = KBAPI.SubscriptionFlag.Include
            End Select
            Dim TempID As Integer = NZInt(Request.QueryString("tid"), 0)
            If SetTempSubscriptionFlag(TempID, dgGroupSubscriptions.DataKeys(e.Item.ItemIndex), KBAPI.SubscriptionType.Group, Action, lblErrMsgs.Text) Then
                LoadGroupSubscriptions()
            End If
        End If
    End Sub
    Private Sub dgIndivSubscriptions_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgIndivSubscriptions.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then

            Dim lbtnToggleIndivSubscription As LinkButton
            lbtnToggleIndivSubscription = e.Item.FindControl("lbtnToggleIndivSubscription")

            lbtnToggleIndivSubscription.Text = IIf(NZInt(e.Item.DataItem("Flag"), 0) = KBAPI.SubscriptionFlag.Include, "Exclude", "Subscribe")
        End If
    End Sub
    Private Sub dgIndivSubscriptions_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgIndivSubscriptions.ItemCommand
        If e.CommandName = "Remove" Then
            Dim TempID As Integer = NZInt(Request.QueryString("tid"), 0)
            If RemoveTempSubscription(TempID, NZInt(dgIndivSubscriptions.DataKeys(e.Item.ItemIndex), 0), KBAPI.SubscriptionType.Individual, lblErrMsgs.Text) Then
                LoadIndividualSubscriptions()
            End If
        ElseIf e.CommandName = "Toggle" Then
            Dim Action As KBAPI.SubscriptionFlag
            Select Case CType(e.CommandSource, LinkButton).Text
                Case "Exclude"
                    Action = KBAPI.SubscriptionFlag.Exclude
                Case "Subscribe"
                    Action = KBAPI.SubscriptionFlag.Include
            End Select
            Dim TempID As Integer = NZInt(Request.QueryString("tid"), 0)
            If SetTempSubscriptionFlag(TempID, dgIndivSubscriptions.DataKeys(e.Item.ItemIndex), KBAPI.SubscriptionType.Individual, Action, lblErrMsgs.Text) Then
                LoadIndividualSubscriptions()
            End If
        End If
    End Sub

    Private Sub lbtnAddGroupSubscription_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbtnAddGroupSubscription.Click
        ToggleSubscriptionUI(True, KBAPI.SubscriptionType.Group)
    End Sub
    Private Sub lbtnAddIndivSubscription_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbtnAddIndivSubscription.Click
        ToggleSubscriptionUI(True, KBAPI.SubscriptionType.Individual)
    End Sub
    Private Sub btnAddSubscription_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddSubscription.Click
        Dim flag As KBAPI.SubscriptionFlag
        Dim TempID As Integer = NZInt(Request.QueryString("tid"), 0)

        ' A selected value of 1 subscribes. Any other value creates an exclusion.
        If rdolstSubscriptionType.SelectedValue = 1 Then
            flag = KBAPI.SubscriptionFlag.Include
        Else
            flag = KBAPI.SubscriptionFlag.Exclude
        End If
        ' The visible picker, set by ToggleSubscriptionUI, decides whether a group or an
        ' individual subscription is created.
        If iddlContactGroups.Visible Then
            If Len(iddlContactGroups.SelectedValue) < 1 Then
                lblErrMsgs.Text = "<LI>Please select a contact group"
                Exit Sub
            End If
            If Not CreateTempSubscription(TempID, iddlContactGroups.SelectedValue, KBAPI.SubscriptionType.Group, flag, lblErrMsgs.Text) Then Exit Sub
            LoadGroupSubscriptions()
        Else
            ' A role ID below 1 means no person was chosen.
            If ictcpContactRole.RoleID < 1 Then
                lblErrMsgs.Text = "<LI>Please select a person"
                Exit Sub
            End If

            If Not CreateTempSubscription(TempID, ictcpContactRole.RoleID, KBAPI.SubscriptionType.Individual, flag, lblErrMsgs.Text) Then Exit Sub
            LoadIndividualSubscriptions()
        End If
        ToggleSubscriptionUI(False, KBAPI.SubscriptionType.None)
    End Sub
    Private Sub btnCancelAddSubscription_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancelAddSubscription.Click
        ToggleSubscriptionUI(False, KBAPI.SubscriptionType.None)
    End Sub
#End Region

#Region "Security Assignments"
    Private Function SaveSecSettings(ByVal TempID As Integer, ByRef ErrMsg As String) As Boolean

        SaveSecSettings = True

        ' The five permission lists are written in order: Edit, View, EditApproval,
        ' EditSubscription, SecurityAll. Each one is written only if the previous update
        ' succeeded, so the first failure skips the rest, and its message is added to ErrMsg.
        If Not UpdTempNuggetSecurity(TempID, KBAPI.SecPermission.Edit, tptxtEdit.Text, ErrMsg) Then
        Else
            If Not UpdTempNuggetSecurity(TempID, KBAPI.SecPermission.View, tptxtView.Text, ErrMsg) Then
            Else
                If Not UpdTempNuggetSecurity(TempID, KBAPI.SecPermission.EditApproval, tptxtEditApproval.Text, ErrMsg) Then
                Else
                    If Not UpdTempNuggetSecurity(TempID, KBAPI.SecPermission.EditSubscription, tptxtEditSubscriptions.Text, ErrMsg) Then
                    Else
                        If Not UpdTempNuggetSecurity(TempID, KBAPI.SecPermission.SecurityAll, tptxtSec.Text, ErrMsg) Then
                        End If
                    End If
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Each security text box is filled from the stored list for its permission. The same five
    ''' boxes are written back by SaveSecSettings.
    ''' </summary>
    Private Sub LoadSecSettings(ByVal TempID As Integer)
        tptxtEdit.Text = GetTempNuggetSecurity(TempID, KBAPI.SecPermission.Edit)
        tptxtView.Text = GetTempNuggetSecurity(TempID, KBAPI.SecPermission.View)
        tptxtEditApproval.Text = GetTempNuggetSecurity(TempID, KBAPI.SecPermission.EditApproval)
        tptxtEditSubscriptions.Text = GetTempNuggetSecurity(TempID, KBAPI.SecPermission.EditSubscription)
        tptxtSec.Text = GetTempNuggetSecurity(TempID, KBAPI.SecPermission.SecurityAll)
    End Sub
#End Region

#Region "Nugget View & Layout"
    Private Sub LoadPageLayout(ByVal TempID As Integer)
        ' The layout editor is a separate page in the iframe, bound to the same temp slot through
        ' tid.
        ifrPageLayout.Attributes("src") = "NuggetEditDialogs/PageLayout.aspx?tid=" & TempID
    End Sub
#End Region

#Region "Procedures Related to Main Navigation"
    Private Sub PhaseLbtnClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbtnMain.Click, lbtnApprvlSttg.Click, lbtnFiles.Click, lbtnFilesViewTemplate.Click, lbtnSec.Click, lbtnSubscription.Click
        Dim lbtnSender As LinkButton = sender
        ' The tab's CommandArgument holds its phase number. A value that does not convert falls
        ' back to 1, which is Main.
        TogglePhase(NZInt(lbtnSender.CommandArgument, 1))
    End Sub

    Private Sub DirBtnClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbtnNext.Click, lbtnBack.Click
        ' newpage starts at the current phase, so an unusable step leaves the user where they are.
        Dim MoveDir As LinkButton = sender, newpage As Int16 = NZInt(ViewState("CurPhase"), 0)
        Dim PhaseArray As Array = Split(ViewState("PhaseArray"), ":"), ctr As Int16

        ' Finds the current phase's position in the permitted list. If it is absent, the loop ends
        ' with ctr equal to the list length.
        For ctr = 0 To PhaseArray.Length - 1
            If NZInt(PhaseArray(ctr), 0) = NZInt(ViewState("CurPhase"), 0) Then Exit For
        Next

        ' The button's CommandArgument is added as a step. For the list {"", "1", "2", "3", "6"}
        ' with current phase 3 at position 3, a step of 1 gives position 4, which is phase 6
        ' (Security).
        ctr += NZInt(MoveDir.CommandArgument, 0)
        ' Position 0 is the empty element from the leading ":", so it is skipped, as is any
        ' position past the end.
        If ctr > 0 And ctr < PhaseArray.Length Then newpage = PhaseArray(ctr)

        ' The result is clamped to the permitted bounds restored in Page_Load.
        If newpage > LastPhase Then newpage = LastPhase
        If newpage < FirstPhase Then newpage = FirstPhase

        TogglePhase(newpage)

    End Sub

    Private Sub lbtnCancelEdit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbtnCancelEdit.Click

        Dim TempID As Integer = NZInt(Request.QueryString("tid"), 0)

        ' Draft changes are discarded before the window closes. 0 and an empty version tell the
        ' opener that no particular nugget changed.
        DiscardNuggetChanges(TempID)

        CloseWindow(0, "")

    End Sub

    Private Sub SaveNugget()

        Dim TempID As Integer = NZInt(Request.QueryString("tid"), 0)

        ' The main fields are always saved. The sixth argument is passed as Nothing, and the
        ' effective dates come straight from the date boxes.
        UpdTempNuggetMainInfo(TempID, txtTitle.Text, txtKeywords.Text, txtSummary.Text, NZInt(txtReqdApprvlCnt.Text, 0), _
                              Nothing, txtEffFrom.xDate, txtEffTo.xDate, lblErrMsgs.Text)

        ' Category flags are saved from the grid as it currently stands.
        SaveNuggetCats(TempID, lblErrMsgs.Text)

        ' Security is written only when LastPhase is Security. LoadPhaseControlLimits takes that
        ' value from the permitted list, or keeps the field default when the list is empty.
        If LastPhase < Phase.Security Then Exit Sub

        SaveSecSettings(TempID, lblErrMsgs.Text)

    End Sub

    Private Sub lbtnFinish_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbtnFinish.Click
        SubmitDraft()
    End Sub

    Private Sub lbtnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbtnSave.Click

        SaveNugget()

        ' Inline detail edits are saved after the main info. The same pair of calls appears on
        ' every save path.
        SaveAddFlds()

    End Sub

    Private Sub SubmitDraft()

        ' The draft is saved in full before it is checked in, so the check-in sees the current
        ' edits.
        SaveNugget()

        SaveAddFlds()

        Dim InfoID As Integer
        Dim Version As String = ""
        Dim TempID As Integer = NZInt(Request.QueryString("tid"), 0)
        ' InfoID and Version are passed in to CheckInNugget and then used to refresh the opener
        ' and to build the view address.
        CheckInNugget(TempID, KBAPI.NuggetProtocol.SaveModifications, InfoID, Version, lblErrMsgs.Text)
        ' The client script refreshes the parent window for this nugget, then moves this window to
        ' the view page for the checked-in version.
        RegisterClientScriptBlock("redirect", "<script>RefreshParentWin(" & InfoID & ", '" & Version & "');window.location='NuggetView.aspx?iid=" & InfoID & "&vn=" & Version & "';</script>")

    End Sub

    Private Sub lbtnSaveDraft_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbtnSaveDraft.Click

        SaveNugget()

        SaveAddFlds()

        ' Saving a draft closes the window without naming a nugget. The startup script then
        ' reloads the opener's current address.
        CloseWindow(0, "")
        ClientScript.RegisterStartupScript(GetType(String), "DraftSaved", "<script type='text/javascript'>window.opener.location.href = window.opener.location.href;</script>")


    End Sub

    Private Sub btnDel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDel.Click

        Dim InfoID As Integer
        Dim Version As String = ""
        Dim TempID As Integer = NZInt(Request.QueryString("tid"), 0)
        Dim creatorLoginId As Integer
        Dim currentUserLoginId As Integer

        ' The slot's nugget and version are fetched again here, rather than taken from the header
        ' label.
        ChkIfTempSlotDesignated(TempID, InfoID, Version, "")

        creatorLoginId = GetVersionCreator(InfoID, Version)
        currentUserLoginId = GetCurrentLoginID()

        ' The creator check is repeated on the server, so a hidden button alone does not decide
        ' whether the version is deleted.
        If creatorLoginId = currentUserLoginId Then

            DiscardNuggetChanges(TempID)
            DelNuggetVersion(InfoID, Version, lblErrMsgs.Text)
            ' When the deleted version was the last one, the nugget itself is deleted too.
            If CountVersions(InfoID) = 0 Then
                DeleteNugget(InfoID, lblErrMsgs.Text)
            End If
            CloseWindow(InfoID, Version)
        End If

    End Sub

    Private Sub CloseWindow(ByVal InfoID As Integer, ByVal Version As String)
        ' The parent window is refreshed for the given nugget and version before this window
        ' closes itself. InfoID 0 is passed when there is nothing specific to show.
        RegisterClientScriptBlock("close", "<script>RefreshParentWin(" & InfoID & ", '" & Version & "');self.close();</script>")
    End Sub
#End Region

#End Region

    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        ' PreRender runs after every handler. ANDing with the current visibility keeps any hiding
        ' done for permissions, and DMPlus off hides these tabs and security rows regardless.
        lbtnApprvlSttg.Visible = DMPlus And lbtnApprvlSttg.Visible
        lbtnSubscription.Visible = DMPlus And lbtnSubscription.Visible
        TRSecEditApproval.Visible = DMPlus
        TRSecEditSubscriptions.Visible = DMPlus
    End Sub

End Class
