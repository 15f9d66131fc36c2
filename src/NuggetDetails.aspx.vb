Imports System.Web
Imports System.Text.RegularExpressions

''' <summary>
''' Code-behind for a paged details view of one item, picked by the iid and vn query-string values:
''' each phase panel is loaded on demand when shown, and the phase sequence allowed to the current
''' user is kept in ViewState across postbacks.
''' </summary>
Public Class NuggetDetails
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Lookup keys for added-field data types; VerifyAddFldData switches on these numbers and
    ''' SetAddFieldValueUIToggling keys its client toggle on the Date value.
    ''' </summary>
    Enum AddFieldTypeValues
        [Date] = 1
        Numeric = 2
        Currency = 3
        Text = 4
        List = 5
    End Enum

    Enum AddFieldFlag
        EasyEditEnabled = 1
    End Enum
    ''' <summary>
    ''' Cell indexes into the added-fields grid, plus the starting index for new field names.
    ''' </summary>
    Dim iColAddFldType As Int16 = 0, iColAddFldName As Int16 = 1, iColAddFldData As Int16 = 2
    Dim FldNameNewIndx As Int16 = 1

    ''' <summary>
    ''' Cell indexes into dgFiles; only iColFName is written in this class, by
    ''' dgFiles_ItemDataBound.
    ''' </summary>
    Dim iColFType As Int16 = 0, iColFName As Int16 = 1, iColFDet As Int16 = 2, iColFPgOrder As Int16 = 3, iColFPgName As Int16 = 4
    ''' <summary>
    ''' Index of the rdoFileFilter option that limits the list to image extensions and switches the
    ''' name cell to thumbnails.
    ''' </summary>
    Dim iShowImagesIndx As Int16 = 2
    ''' <summary>
    ''' Bounding box in pixels that image thumbnails are scaled down into, never up.
    ''' </summary>
    Dim MaxW As Int16 = 50, MaxH As Int16 = 50
    ''' <summary>
    ''' Cell indexes into dgApprovalList that dgApprovalList_ItemDataBound overwrites.
    ''' </summary>
    Dim iColApprvlLstMndtry As Int16 = 1, iColApprvlLstApprvl As Int16 = 2, iColApprvlLstRemarks As Int16 = 3

    Dim MndtryCnt As Int16
    ''' <summary>
    ''' Numbers run 1 to 6 in wizard order; DirBtnClick clamps by comparing them numerically, and
    ''' PhaseArray stores them as text, so reordering or renumbering changes navigation.
    ''' </summary>
    Enum Phase
        Main = 1
        FilesSub
        FilesViewTemplate
        ApprovalSettings
        Subscription
        Security
    End Enum

    ''' <summary>
    ''' Instance fields reset on every request; until LoadPhaseControlLimits narrows them they span
    ''' every phase.
    ''' </summary>
    Dim FirstPhase As Phase = Phase.Main, LastPhase As Phase = Phase.Security

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    Private designerPlaceholderDeclaration As System.Object

#End Region

#Region " Page Load Related "

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' First request only: build the user's phase list before TogglePhase, because TogglePhase
        ' enables Back and Next from the FirstPhase and LastPhase that ToggleUIForUserAccess
        ' derives.
        If Not Page.IsPostBack Then
            Me.ViewState("txtDateDataVis") = True
            'save referrer so you can redirect back
            IGWebAppSecure.Main.SaveReferrer(Me.ViewState)

            ' The item id is read through NZInt with 0 as the fallback, so a missing or
            ' non-numeric iid gives 0.
            Dim InfoID As Int32 = modData.NZInt(Request.QueryString("iid"), 0)
            Dim VersionNo As String = Request.QueryString("vn")

            ' The raw version string comes from the query string, so it is HTML-encoded before
            ' going into the label.
            lblNuggetDescrip.Text = "InfoID: " & InfoID & " - " & HttpUtility.HtmlEncode(VersionNo)
            ToggleUIForUserAccess(InfoID)

            TogglePhase(Phase.Main)

            LoadSecSettings(InfoID)
            LoadVersionRelatedInfo(InfoID, VersionNo)
            LoadNuggetCats(InfoID, lblErrMsgs.Text)

        Else
            ' On postback the limits are rebuilt from ViewState here, in Load, because the
            ' Next/Back click handlers run after Load and compare against FirstPhase and
            ' LastPhase.
            LoadPhaseControlLimits()
        End If
        ' On postback this still holds the old phase; a click handler that calls TogglePhase later
        ' in the request overwrites it.
        hidPhase.Value = modData.NZInt(Me.ViewState("CurPhase"), 0)
    End Sub

    ''' <summary>
    ''' Hides every phase panel and resets every phase link to the plain style, then shows and loads
    ''' only the chosen panel, so exactly one panel is visible afterwards.
    ''' </summary>
    Private Sub TogglePhase(ByVal SetPhase As Phase)
        Dim InfoID As Int32 = modData.NZInt(Request.QueryString("iid"), 0)
        Dim VersionNo As String = Request.QueryString("vn")

        divMain.Visible = False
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

        ' Back is disabled on the first allowed phase and Next on the last one.
        btnBack.Enabled = Not (SetPhase = FirstPhase)
        ' All "Disabled" text is stripped before it may be appended again, so repeated toggles
        ' never stack it: "Btn" becomes "BtnDisabled" and then "Btn" again.
        btnBack.CssClass = Replace(btnBack.CssClass, "Disabled", "")
        If Not btnBack.Enabled Then btnBack.CssClass &= "Disabled"

        btnNext.Enabled = Not (SetPhase = LastPhase)
        btnNext.CssClass = Replace(btnNext.CssClass, "Disabled", "")
        If Not btnNext.Enabled Then btnNext.CssClass &= "Disabled"

        Select Case SetPhase

            Case Phase.Main
                divMain.Visible = True
                lbtnMain.CssClass = "CurPhase"
                litPhaseTitle.Text = "Main Details"
                ' Main, Files, Approval Settings and Subscription rebind their grids each time
                ' they are shown; Page Layout and Security rely on content loaded on the first
                ' request.
                LoadNuggetData(InfoID, VersionNo, lblErrMsgs.Text)

            Case Phase.FilesViewTemplate
                divViewTemplate.Visible = True
                lbtnFilesViewTemplate.CssClass = "CurPhase"
                litPhaseTitle.Text = "Page Layout"

            Case Phase.FilesSub
                divFiles.Visible = True
                lbtnFiles.CssClass = "CurPhase"
                litPhaseTitle.Text = "Files"
                LoadNuggetFiles(InfoID, VersionNo, lblErrMsgs.Text)

            Case Phase.ApprovalSettings
                divApprvlSttg.Visible = True
                lbtnApprvlSttg.CssClass = "CurPhase"
                litPhaseTitle.Text = "Approval Settings"
                LoadNuggetApprovalSettings(InfoID, VersionNo, lblErrMsgs.Text)

            Case Phase.Subscription
                divSubscription.Visible = True
                lbtnSubscription.CssClass = "CurPhase"
                litPhaseTitle.Text = "Subscription"
                LoadSubscriptions()

            Case Phase.Security
                divSec.Visible = True
                lbtnSec.CssClass = "CurPhase"
                litPhaseTitle.Text = "Security"

        End Select

        ' The chosen phase is kept in ViewState for DirBtnClick and mirrored into the hidden field
        ' for client script.
        Me.ViewState("CurPhase") = SetPhase
        hidPhase.Value = modData.NZInt(Me.ViewState("CurPhase"), 0)

    End Sub

    ''' <summary>
    ''' Next and Back get the raw HTML disabled attribute rather than Enabled, so TogglePhase's
    ''' Enabled flags and CSS classes are left as they were.
    ''' </summary>
    Private Sub ToggleMainButtons(ByVal Enabled As Boolean)

        If Enabled Then
            btnNext.Attributes.Remove("disabled")
            btnBack.Attributes.Remove("disabled")
        Else
            btnNext.Attributes("disabled") = "disabled"
            btnBack.Attributes("disabled") = "disabled"
        End If

        btnSave.Enabled = Enabled

        lbtnMain.Enabled = Enabled
        lbtnFilesViewTemplate.Enabled = Enabled
        lbtnFiles.Enabled = Enabled
        lbtnApprvlSttg.Enabled = Enabled
        lbtnSec.Enabled = Enabled

    End Sub

    ''' <summary>
    ''' Appends to ViewState PhaseArray one ":"-prefixed phase number per phase the user may edit
    ''' and hides the links of the others. Concatenating onto an empty ViewState entry starts from
    ''' an empty string, so full access gives ":1:2:3:4:5:6".
    ''' </summary>
    Private Sub ToggleUIForUserAccess(ByVal InfoID As Int32)
        If CanAccess(InfoID, KBAPI.SecPermission.Edit) Then
            Me.ViewState("PhaseArray") &= ":" & Phase.Main & ":" & Phase.FilesSub & ":" & Phase.FilesViewTemplate
        Else
            lbtnMain.Visible = False
            lbtnFiles.Visible = False
            lbtnFilesViewTemplate.Visible = False
        End If

        ' The approval and subscription phases are offered only when DMPlus is set, and then only
        ' with the matching permission.
        If DMPlus Then
            If CanAccess(InfoID, KBAPI.SecPermission.EditApproval) Then
                Me.ViewState("PhaseArray") &= ":" & Phase.ApprovalSettings
            Else
                lbtnApprvlSttg.Visible = False
            End If
        End If

        If DMPlus Then
            If CanAccess(InfoID, KBAPI.SecPermission.EditSubscription) Then
                Me.ViewState("PhaseArray") &= ":" & Phase.Subscription
            Else
                lbtnSubscription.Visible = False
            End If
        End If

        If CanAccess(InfoID, KBAPI.SecPermission.SecurityAll) Then
            Me.ViewState("PhaseArray") &= ":" & Phase.Security
        Else
            lbtnSec.Visible = False
        End If

        LoadPhaseControlLimits()

    End Sub

    ''' <summary>
    ''' The leading ":" makes element 0 an empty string, so element 1 is the first allowed phase and
    ''' the last element is the last. With ":1:2:3:6" the limits become Main and Security. With
    ''' fewer than two elements, meaning no phase was allowed, the defaults stay.
    ''' </summary>
    Private Sub LoadPhaseControlLimits()
        Dim ArryPhase() As String = Split(Me.ViewState("PhaseArray"), ":")

        If ArryPhase.Length < 2 Then
            Exit Sub
        End If

        FirstPhase = CType(ArryPhase(1), Phase)
        LastPhase = CType(ArryPhase(ArryPhase.Length - 1), Phase)
    End Sub

    Private Sub ToggleEdit(ByVal Enabled As Boolean)
        ' IIf evaluates both branches, which is harmless here because both are constant strings.
        litTitleInfo.Text = IIf(Enabled, "", "<SPAN class='imgLocked'></SPAN>")

        If Enabled Then
            btnLoad.Attributes.Remove("disabled")
        Else
            btnLoad.Attributes("disabled") = "disabled"
        End If

        ddlViewTemplates.Enabled = Enabled

    End Sub

    Private Function LoadVersionRelatedInfo(ByVal InfoID As Int32, ByVal Version As String) As Boolean
        Dim rtnVal As Boolean = False
        Dim ReqdApprovalCnt As Int16, _
        CreatedBy As Int32, _
        CreatedOn As Date, _
        PostedBy As Int32, _
        EffFrom As Date, _
        EffTo As Date, _
        PostedOn As Date
        ' The title and keywords are encoded after GetNugget fills them, since a Literal writes
        ' its Text out unchanged.
        If GetNugget(InfoID, litTitle.Text, litKeywords.Text, txtSummary.Text, "", ReqdApprovalCnt, "", lblErrMsgs.Text) Then
            litReqdApprvlCnt.Text = ReqdApprovalCnt
            litTitle.Text = HttpUtility.HtmlEncode(litTitle.Text)
            litKeywords.Text = HttpUtility.HtmlEncode(litKeywords.Text)
            If GetNuggetVersion(InfoID, Version, "", CreatedBy, CreatedOn, PostedBy, PostedOn, EffFrom, _
                                  EffTo, lblErrMsgs.Text) Then

                litCreatedBy.Text = IGWebAppSecure.Main.GetDisplayName(CreatedBy)
                litCreatedOn.Text = Format(CreatedOn, "dd MMM yyyy")

                litPostedBy.Text = IGWebAppSecure.Main.GetDisplayName(PostedBy)
                ' A Date equal to Nothing is the default DateTime, shown as "-" for posted-on and
                ' " ... " for the effective range.
                litPostedOn.Text = IIf(PostedOn = Nothing, "-", Format(PostedOn, "dd MMM yyyy"))

                litEffFrom.Text = IIf(EffFrom = Nothing, " ... ", Format(EffFrom, "dd MMM yyyy"))
                litEffTo.Text = IIf(EffTo = Nothing, " ... ", Format(EffTo, "dd MMM yyyy"))

                ' The page-layout frame is pointed at its file only when both the item and its
                ' version load.
                LoadPageLayout(InfoID, Version)

            End If


        End If
        Return rtnVal
    End Function

    Private Function LoadNuggetCats(ByVal InfoID As Int32, ByRef ErrMsg As String) As Boolean
        Dim rtnVal As Boolean = False, Dt As DataTable = Nothing

        ' Any result other than -1 counts as success, including an empty table.
        If GetNuggetCategories(InfoID, Dt, ErrMsg) <> -1 Then
            dgCategorization.DataSource = Dt
            dgCategorization.DataKeyField = "CategoryID"
            dgCategorization.DataBind()
            ' The footer is shown only when no category rows were bound; the other grids on this
            ' page use the same rule.
            dgCategorization.ShowFooter = (dgCategorization.Items.Count < 1)
            rtnVal = True
        End If

        Return rtnVal
    End Function

    Private Function LoadNuggetData(ByVal InfoID As Int32, ByVal Version As String, ByRef ErrMsg As String) As Boolean
        Dim rtnVal As Boolean = False, Dt As DataTable = Nothing

        If GetNuggetDataDT(InfoID, Version, Dt, ErrMsg) <> -1 Then
            dgAddFlds.DataSource = Dt
            dgAddFlds.DataKeyField = "FieldName"
            dgAddFlds.DataBind()
            dgAddFlds.ShowFooter = (dgAddFlds.Items.Count = 0)
            rtnVal = True
        End If

        Return rtnVal
    End Function

    Private Sub LoadFieldTypes(ByRef iddl As iControls.iDropDownList)
        iddl.SQLString = "SELECT [Description], LookupKey FROM tblKBLookup WHERE LookupCat = 'FieldDataType' ORDER BY [Description]"
        iddl.ConnectionString = ConnStr
        iddl.DataTextField = "Description"
        iddl.DataValueField = "LookupKey"
        ' The grid's values come from the lookup table's FieldDataType rows, sorted by
        ' description.
        iddl.Populate(True, "", "")
    End Sub


    ''' <summary>
    ''' Fills the list with every field name and writes a matching client array of field types, so
    ''' the client can look up a field's type by its position in the list.
    ''' </summary>
    Private Sub LoadFieldNames(ByRef iddl As iControls.iDropDownList)
        Dim SQL As String, Dt As DataTable, I As Int16, ScriptArryFldType As String

        SQL = "SELECT FieldName, FieldType FROM tblKBFieldNames ORDER BY FieldName"
        Dt = Nothing

        ScriptArryFldType = ""
        If ExecSQLDR(SQL, Dt, 240, False, "") > 0 Then
            iddl.DataSource = Dt
            iddl.DataTextField = "FieldName"
            iddl.DataValueField = "FieldName"
            iddl.DataBind()

            For I = 0 To Dt.Rows.Count - 1
                ' Each type is quoted and followed by a comma; the closing "'')" in the script
                ' absorbs the trailing comma.
                ScriptArryFldType &= "'" & Dt.Rows(I)("FieldType") & "',"
            Next
        End If

        ' The two leading '0' entries pad for the two items inserted at the top, so list index and
        ' array index line up. Types 1 and 4 give new Array('0','0','1','4','').
        Me.ViewState("ArryFldType") = "<script>var arryFldType = new Array('0','0'," & ScriptArryFldType & "'');</script>"
        iddl.Items.Insert(0, "-- New Field --")
        ' Inserted last at position 0, so the order is "-- Select a field --", then "-- New Field
        ' --", then the field names.
        iddl.Items.Insert(0, "-- Select a field --")

    End Sub

    Private Sub SetAddFieldValueUIToggling(ByVal iddl As iControls.iDropDownList, _
                                           ByVal TxtBox As Web.UI.WebControls.TextBox, _
                                           ByVal DateTextBox As PeterBlum.PetersDatePackage.DateTextBox, _
                                           Optional ByVal Regen As Boolean = False)

        Dim SL As SortedList

        ' The toggle script is built only when Regen is set and is cached in ViewState; later
        ' calls re-register the cached text, so the first call on a page must pass Regen.
        If Regen Then
            SL = New SortedList

            ' Selecting the Date type shows the date box and its popup toggle element (the _PU_TG
            ' suffix); every other value shows the plain text box.
            SL.Add(CStr(AddFieldTypeValues.Date), DateTextBox.ClientID & ";" & DateTextBox.ClientID & "_PU_TG")
            SL.Add("default", TxtBox.ClientID)

            Me.ViewState("ToggleAddFldVal") = JSDropDownListToggle(iddl, _
                                                      SL, _
                                                      DropDownListToggleBy.Value, _
                                                      ElementCheck.ExecOnlyIfAllExist, _
                                                      DropDownListToggleProp.Display)

        End If

        Page.RegisterClientScriptBlock("ddlOC", "<script>" & Me.ViewState("ToggleAddFldVal") & "</script>")
        ' The startup call runs the list's ClientID plus "_OC" function once when the page loads.
        Page.RegisterStartupScript("ddlOCInit", "<script>" & iddl.ClientID & "_OC()</script>")

    End Sub

    ''' <summary>
    ''' FieldData is ByRef because the Currency case rewrites it for the caller. Date and Numeric
    ''' are only checked, and List, Text and any unknown type are accepted as they are.
    ''' </summary>
    Private Function VerifyAddFldData(ByVal FieldType As Int16, _
                                      ByRef FieldData As String) As Boolean
        Dim rtnVal As Boolean

        Select Case FieldType
            Case AddFieldTypeValues.Date
                rtnVal = IsDate(FieldData)
            Case AddFieldTypeValues.Numeric
                rtnVal = IsNumeric(FieldData)
            Case AddFieldTypeValues.Currency
                rtnVal = IsNumeric(FieldData)
                If rtnVal Then
                    ' Puts "$" after an optional leading "-" or "(" when the next character is not
                    ' already "$": "12.5" becomes "$12.5", "-5" becomes "-$5", "(3)" becomes
                    ' "($3)", and "$4" is unchanged.
                    FieldData = Regex.Replace(FieldData, "^([\-\(])?([^$])", "$1$$$2")
                End If
            Case Else
                rtnVal = True
        End Select

        Return rtnVal
    End Function

    Private Function LoadNuggetFiles(ByVal InfoID As Int32, _
                                ByVal Version As String, _
                                ByRef ErrMsg As String) As Boolean
        Dim rtnVal As Boolean = False, Dt As DataTable = Nothing

        ' Any filter choice other than the first asks for filtering, but an extension list is
        ' passed only for the images option; other filters pass an empty list.
        If GetNuggetFilesDT(InfoID, _
                            Version, _
                            Dt, _
                            (rdoFileFilter.SelectedIndex > 0), _
                            IIf(rdoFileFilter.SelectedIndex = iShowImagesIndx, "jpg,gif,png,jpeg,bmp", ""), _
                            lblErrMsgs.Text _
                             ) <> -1 Then

            dgFiles.DataSource = Dt
            dgFiles.DataKeyField = "FileID"
            dgFiles.DataBind()
            dgFiles.ShowFooter = (dgFiles.Items.Count = 0)
            rtnVal = True
        End If

        Return rtnVal
    End Function

    Private Sub rdoFileFilter_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rdoFileFilter.SelectedIndexChanged
        Dim InfoID As Int32 = modData.NZInt(Request.QueryString("iid"), 0)
        Dim VersionNo As String = Request.QueryString("vn")
        LoadNuggetFiles(InfoID, VersionNo, lblErrMsgs.Text)
    End Sub

    ''' <summary>
    ''' Header and footer rows are skipped because only item rows carry a DataItem.
    ''' </summary>
    Private Sub dgFiles_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgFiles.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or _
           e.Item.ItemType = ListItemType.Item Then

            Dim FileID As Int32 = modData.NZInt(e.Item.DataItem("FileID"), 0)
            Dim FileInfo As String, hSize As Int16, wSize As Int16, CorrRatio As Double
            If rdoFileFilter.SelectedIndex = iShowImagesIndx Then
                FileInfo = modData.NZStr(e.Item.DataItem("FileInfo"), "")
                wSize = modData.NZInt(modFileMgmt.ParseFileInfo(FileInfo, _
                                                                FileNfoType.ImgWidth, False), 0)

                hSize = modData.NZInt(modFileMgmt.ParseFileInfo(FileInfo, _
                                                                FileNfoType.ImgHeight, False), 0)

                If wSize > 0 And hSize > 0 Then
                    ' The scale is the smaller of the two box ratios, capped at 1. A 200x100 image
                    ' gives min(0.25, 0.5, 1) = 0.25, drawn at 50x25 px; a 40x30 image keeps ratio
                    ' 1 and its own size.
                    CorrRatio = Math.Min(Math.Min(MaxW / wSize, MaxH / hSize), 1)
                    e.Item.Cells(iColFName).Text = "<img class='clickimg' title='" & HttpUtility.HtmlEncode(modData.NZStr(e.Item.DataItem("Filename"), "")) & " (" & wSize & " x " & hSize & ")' src='" & modKBCore.GetAbsPath(True, True) & "/iKB/InfoNugget/ExtFunc/FileAccess.aspx?fileid=" & FileID & "' style='width:" & wSize * CorrRatio & "px;height:" & hSize * CorrRatio & "px' unselectable='on'/>"
                Else
                    ' When the file info has no usable width or height, the cell falls back to a
                    ' popup link on the encoded file name.
                    e.Item.Cells(iColFName).Text = IGWebAppSecure.Main.JSPopupWindowHTML(modKBCore.GetAbsPath(True, True) & "/iKB/InfoNugget/ExtFunc/FileAccess.aspx?fileid=" & FileID, "FileID", HttpUtility.HtmlEncode(modData.NZStr(e.Item.DataItem("Filename"), "")), 100, 100, True, True, True, True, "")
                End If
            Else
                e.Item.Cells(iColFName).Text = HttpUtility.HtmlEncode(modData.NZStr(e.Item.DataItem("Filename"), ""))
            End If

        End If
    End Sub

#End Region

#Region " Nugget Settings "

    ''' <summary>
    ''' Fills one literal per permission level with the item's security text from GetNuggetSecurity.
    ''' </summary>
    Private Sub LoadSecSettings(ByVal InfoID As Int32)
        litSecEdit.Text = GetNuggetSecurity(InfoID, KBAPI.SecPermission.Edit)
        litSecView.Text = GetNuggetSecurity(InfoID, KBAPI.SecPermission.View)

        litSecSubscription.Text = GetNuggetSecurity(InfoID, KBAPI.SecPermission.EditSubscription)
        litSecEditApproval.Text = GetNuggetSecurity(InfoID, KBAPI.SecPermission.EditApproval)

        litSecSec.Text = GetNuggetSecurity(InfoID, KBAPI.SecPermission.SecurityAll)
    End Sub

    Private Sub LoadPageLayout(ByVal InfoID As Int32, ByVal Version As String)
        Dim Dt As DataTable = Nothing
        If GetNuggetDefaultPage(InfoID, Version, Dt) Then
            ' The frame shows the file from the first row returned; the version is URL-encoded
            ' because it is copied from the query string.
            ifrPageLayout.Attributes("src") = "ExtFunc/FileAccess.aspx?iid=" & InfoID & "&vn=" & HttpUtility.UrlEncode(Version) & "&FileID=" & modData.NZInt(Dt.Rows(0)("FileID"), 0)
        End If
    End Sub

    Private Sub PhaseLbtnClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbtnMain.Click _
        , lbtnFiles.Click _
        , lbtnApprvlSttg.Click _
        , lbtnSubscription.Click _
        , lbtnFilesViewTemplate.Click _
        , lbtnSec.Click

        Dim Sndr As LinkButton = CType(sender, LinkButton)
        ' The clicked link's CommandArgument is taken as the phase number, with Phase.Main passed
        ' to NZInt as the fallback.
        TogglePhase(modData.NZInt(Sndr.CommandArgument, Phase.Main))

    End Sub

    Private Sub DirBtnClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnNext.Click, btnBack.Click
        Dim Sndr As Button = CType(sender, Button), CurPhase As Int16 = modData.NZInt(Me.ViewState("CurPhase"), 0)
        ' Finds the current phase's position in PhaseArray, moves by the button's CommandArgument,
        ' and accepts the new position only between 1 and the last index, since index 0 is the
        ' empty entry. With ":1:2:3:6", phase 3 and a step of 1 give position 4, which is
        ' Security.
        Dim ArryPhase As Array = Split(Me.ViewState("PhaseArray"), ":"), I As Int16

        For I = 0 To ArryPhase.Length - 1
            If modData.NZInt(ArryPhase(I), 0) = modData.NZInt(Me.ViewState("CurPhase"), 0) Then
                Exit For
            End If
        Next
        I = I + modData.NZInt(Sndr.CommandArgument, 0)

        If I > 0 And I < ArryPhase.Length Then
            CurPhase = ArryPhase(I)
        End If

        'enforce First and last Phase
        If CurPhase > LastPhase Then CurPhase = LastPhase
        If CurPhase < FirstPhase Then CurPhase = FirstPhase

        ' TogglePhase also resets the hidden field and ViewState to the new phase.
        TogglePhase(CurPhase)

    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        ' Only emits a script that closes the browser window on the next render.
        RegisterClientScriptBlock("close", "<script>self.close();</script>")
    End Sub

#End Region

    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        ' PreRender runs after every click handler, so these ANDs hide the approval and
        ' subscription links without DMPlus, whatever the earlier steps set.
        lbtnApprvlSttg.Visible = DMPlus And lbtnApprvlSttg.Visible
        lbtnSubscription.Visible = DMPlus And lbtnSubscription.Visible
        TRSecEditApproval.Visible = DMPlus
        TRSecEditSubscriptions.Visible = DMPlus
    End Sub

#Region " Approval Settings "

    Private Function LoadNuggetApprovalSettings(ByVal InfoID As Int32, _
                                                ByVal Version As String, _
                                                ByRef ErrMsg As String) As Boolean
        Dim rtnVal As Boolean = False, Dt As DataTable = Nothing

        If GetNuggetApprovalDT(InfoID, Version, Dt, ErrMsg) <> -1 Then
            dgApprovalList.DataSource = Dt
            ' Rows are keyed by ApprovalBy.
            dgApprovalList.DataKeyField = "ApprovalBy"
            dgApprovalList.DataBind()
            dgApprovalList.ShowFooter = (dgApprovalList.Items.Count = 0)
            rtnVal = True
        End If

        Return rtnVal
    End Function

    Private Sub dgApprovalList_ItemDataBound(ByVal sender As Object, _
                                             ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgApprovalList.ItemDataBound
        Dim ApprvStr As String
        If e.Item.ItemType = ListItemType.AlternatingItem Or _
           e.Item.ItemType = ListItemType.Item Then

            ' Mandatory prints "Yes" only for the value 1; anything else, or no value, leaves the
            ' cell empty.
            e.Item.Cells(iColApprvlLstMndtry).Text = IIf(modData.NZInt(e.Item.DataItem("Mandatory"), 0) = 1, "Yes", "")

            ApprvStr = modData.NZStr(e.Item.DataItem("ApprovedDesc"), "")
            ' Only the exact texts "Yes" and "No" become tick and cross images; any other
            ' description keeps the cell as bound.
            If ApprvStr = "Yes" Then
                e.Item.Cells(iColApprvlLstApprvl).Text = _
                    "<img src='" & Request.ApplicationPath & "/styles/default/images/iKB/tick.gif'/>"
            ElseIf ApprvStr = "No" Then

                e.Item.Cells(iColApprvlLstApprvl).Text = _
                      "<img src='" & Request.ApplicationPath & "/styles/default/images/iKB/del.gif'/>"
            End If

            ' Remarks are HTML-encoded before ParseTextToHTML, so the stored text cannot add tags
            ' of its own.
            e.Item.Cells(iColApprvlLstRemarks).Text = _
                modKBCore.ParseTextToHTML(HttpUtility.HtmlEncode(modData.NZStr(e.Item.DataItem("Remarks"), "")))

            ' An empty result shows "-" rather than a blank cell.
            If Len(e.Item.Cells(iColApprvlLstRemarks).Text) < 1 Then
                e.Item.Cells(iColApprvlLstRemarks).Text = "-"
            End If

        End If
    End Sub

#End Region

#Region " Subscriptions "
    ''' <summary>
    ''' Group and individual subscriptions bind to separate grids, both keyed by ScopeID and both
    ''' for the iid in the query string.
    ''' </summary>
    Private Sub LoadSubscriptions()
        LoadGroupSubscriptions()
        LoadIndividualSubscriptions()
    End Sub

    Private Sub LoadGroupSubscriptions()
        Dim Dt As DataTable = Nothing
        ' An error message is not kept; on a -1 result the grid simply keeps its earlier contents.
        If GetSubscriptions(NZInt(Request.QueryString("iid"), 0), KBAPI.SubscriptionType.Group, Dt, "") <> -1 Then
            dgGroupSubscriptions.DataSource = Dt
            dgGroupSubscriptions.DataKeyField = "ScopeID"
            dgGroupSubscriptions.DataBind()
            dgGroupSubscriptions.ShowFooter = (dgGroupSubscriptions.Items.Count = 0)
        End If
    End Sub

    Private Sub LoadIndividualSubscriptions()
        Dim Dt As DataTable = Nothing
        If GetSubscriptions(NZInt(Request.QueryString("iid"), 0), KBAPI.SubscriptionType.Individual, Dt, "") <> -1 Then
            dgIndivSubscriptions.DataSource = Dt
            dgIndivSubscriptions.DataKeyField = "ScopeID"
            dgIndivSubscriptions.DataBind()
            dgIndivSubscriptions.ShowFooter = (dgIndivSubscriptions.Items.Count = 0)
        End If
    End Sub

#End Region

End Class
