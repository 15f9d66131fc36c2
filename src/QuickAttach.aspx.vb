Imports System.IO
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI

''' <summary>
''' Lets a popup page attach an uploaded file to an info record (a "nugget") or replace one of its
''' files, with the mode decided afresh from the query string on every call. On the first request,
''' Page_Load checks the parameters and edit permission, stores the record's latest version in
''' ViewState("Version") and binds the file list. btnAttach_Click clones a template record when no
''' record id was given, then uploads or replaces the file and emits script that updates the opener
''' window. The grid's command handler deletes or downloads listed files, and every file call reads
''' the same ViewState("Version").
''' </summary>
Public Class QuickAttach
    Inherits System.Web.UI.Page

#Region " Module-wide Declarations "

    ''' <summary>
    ''' ToggleMode only handles Update and CompleteLockDown, so passing Attach leaves the layout
    ''' unchanged.
    ''' </summary>
    Enum FileActionMode
        Attach
        Update
        CompleteLockDown
    End Enum

    ''' <summary>
    ''' Indexes into dgFiles.Columns and each item's Cells, so they must follow the grid's column
    ''' order.
    ''' </summary>
    Private iColFileName As Short = 0
    Private iColFileDetails As Short = 1
    Private iColFilesize As Short = 2
    Private iColDelCmd As Short = 3
    Private iColDlCmd As Short = 4
    ''' <summary>
    ''' Start with &lt;li&gt; because lblErrMsgs collects its messages as list items.
    ''' </summary>
    Private ULSuccessMsg As String = "<li>File uploaded successfully"
    Private ULRPSuccessMsg As String = "<li>File replaced successfully"

#End Region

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
        ' Sits outside the IsPostBack check, so the stylesheet links are rebuilt from
        ' Session("SkinPath") on every request, postbacks included.
        LitCss.Text = "<LINK href=" & """" & Session("SkinPath") & "/CSS/BizCube.css"" type=""text/css"" rel=""stylesheet"">" & vbCrLf &
            vbTab & vbTab & "<LINK href=" & """" & Session("SkinPath") & "/CSS/tables.css"" type=""text/css"" rel=""stylesheet"">" & vbCrLf &
            vbTab & vbTab & "<LINK href=" & """" & Session("SkinPath") & "/CSS/Paging.css"" type=""text/css"" rel=""stylesheet"">" & vbCrLf &
            vbTab & vbTab & "<LINK href=" & """" & Session("SkinPath") & "/CSS/Tabs.css"" type=""text/css"" rel=""stylesheet"">" & vbCrLf &
            vbTab & vbTab & "<LINK href=" & """" & Session("SkinPath") & "/CSS/iKB/ThumbnailSelector.css"" type=""text/css"" rel=""stylesheet"">"


        If Not IsPostBack Then

            ' On failure the message is already in the label and the form is locked down, so
            ' nothing is loaded.
            If Not CheckModeParamIntegrity(lblErrMsgs.Text) Then Exit Sub

            ' A missing or non-numeric iid gives 0, which is also what makes InNewMode true.
            Dim iIID As Integer = NZInt(Request.QueryString("iid"), 0)
            Dim sMsg As String = String.Empty


            divFileList.Visible = InShowFileListMode()

            ' In new mode no record exists yet, so ViewState("Version") stays unset until the
            ' click handler clones the template.
            If Not InNewMode() Then
                ' Relabels the form and hides the grid's action columns before the single file to
                ' replace is bound.
                If InReplaceMode() Then ToggleMode(FileActionMode.Update)

                Dim strTitle As String = ""
                Dim strKeyWords As String = ""
                Dim strSummary As String = ""
                Dim sLatestVer As String = ""
                Dim iReqdApprovalCnt As Short = 0
                Dim sTemplateID As String = ""

                ' Only success matters here; the title, keywords and other values returned through
                ' the arguments are not used.
                If GetNugget(iIID, strTitle, strKeyWords, strSummary, sLatestVer, iReqdApprovalCnt, sTemplateID, lblErrMsgs.Text) Then
                    ' Set the current version
                    ViewState("Version") = GetLatestVersion(iIID)

                    ' Load list of currently attached files
                    LoadNuggetFiles(iIID, CStr(ViewState("Version")), lblErrMsgs.Text)
                Else
                    ' A generic message is added only when GetNugget left none; both branches lock
                    ' the form down.
                    If Len(lblErrMsgs.Text) < 1 Then
                        lblErrMsgs.Text &= "<LI>Unable to find attachments for InfoID " & iIID
                        ToggleMode(FileActionMode.CompleteLockDown)
                    Else
                        ToggleMode(FileActionMode.CompleteLockDown)
                    End If
                End If
            End If

            ' Check for "Upload Successful Msg")
            If NZInt(Request.QueryString("rpst"), 0) = 1 And Len(lblErrMsgs.Text) < 1 Then
                ' rpst=1 comes from the redirect that FileAttachCtrlPostBack builds after a new
                ' record is created, so the reloaded popup shows success and still honours the
                ' close-window checkbox.
                lblErrMsgs.Text = ULSuccessMsg
                lblErrMsgs.CssClass = "success"
                UploadMessage()
            End If
        End If
    End Sub

#Region " File Handling Code "

    'The following subroutine is used to load file information into the edit fields
    '	so that files can be updated or viewed
    Private Function LoadNuggetFiles(ByVal InfoID As Integer, ByVal Version As String, ByRef ErrMsg As String, Optional ByRef NewFileID As Integer = -1) As Boolean
        Dim fOK As Boolean = False

        ' When neither the list nor a replacement is wanted, nothing is bound and the call counts
        ' as success.
        If Not InShowFileListMode() And Not InReplaceMode() Then Return True

        Dim dtFiles As DataTable = Nothing

        ' Retrieve the data
        If InReplaceMode() Then
            ' -1 means "take the id from rplc"; after a replacement the caller passes the new
            ' FileID so that the list shows the new file.
            If NewFileID = -1 Then NewFileID = NZInt(Request.QueryString("rplc"), 0)

            ' Replace mode needs at least one matching row, while list mode accepts zero rows (any
            ' result but -1) and then shows lblNoFiles.
            fOK = GetNuggetFileDT(InfoID, Version, NewFileID, dtFiles, ErrMsg) > 0
        Else
            fOK = GetNuggetFilesDT(InfoID, Version, dtFiles, , , ErrMsg) <> -1 ' iKB0003
        End If

        ' Check results
        If fOK Then
            dgFiles.DataSource = dtFiles
            dgFiles.DataKeyField = "FileID"
            dgFiles.DataBind()

            ' Decided from the bound items, so an empty table hides the grid and shows the "no
            ' files" label.
            lblNoFiles.Visible = (dgFiles.Items.Count = 0)
            dgFiles.Visible = Not lblNoFiles.Visible

            fOK = True
        Else
            ' A failed load locks the whole form rather than showing a partial list.
            ToggleMode(FileActionMode.CompleteLockDown)
        End If

        Return fOK
    End Function

    Private Sub ToggleMode(ByVal Action As FileActionMode)
        Select Case Action
            Case FileActionMode.Update
                lblFileActionDesc.Text = "Replace existing file with"
                lblFileListDesc.Text = "Existing file info"
                btnAttach.Text = "Replace File"

                ' Delete and download are hidden so that only the file being replaced is shown,
                ' with no actions on it.
                dgFiles.Columns(iColDelCmd).Visible = False
                dgFiles.Columns(iColDlCmd).Visible = False

            Case FileActionMode.CompleteLockDown
                divFileList.Visible = False
                divFileProps.Visible = False
        End Select
    End Sub

    Private Sub btnAttach_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAttach.Click
        Dim fInfoIDChanged As Boolean = False
        Dim iInfoID, iFileID As Integer
        Dim upldMsg As String

        If InNewMode() Then
            ' New mode creates a record by cloning the template named by tid, and the id and
            ' version used below come from that clone.
            Dim iTemplateInfoID As Integer = GetNuggetTemplateInfoID(Request.QueryString("tid"))

            If iTemplateInfoID < 1 Then
                lblErrMsgs.Text = "<LI>Unable to load template. If this persists, please contact your system administrator."
                Exit Sub
            End If

            CloneNugget(iTemplateInfoID, iInfoID, ViewState("Version"), lblErrMsgs.Text)
        Else
            iInfoID = NZInt(Request.QueryString("iid"), 0)
        End If

        If InReplaceMode() Then
            Dim sFNOrig As String = String.Empty
            ' sFNOrig starts empty and is passed on with the returned stored name to the replace
            ' call.
            Dim sFNUniq As String = UploadFile(RadUploadKB, sFNOrig)

            iFileID = ReplaceNuggetFileNoDuplicateCheck(iInfoID, CStr(ViewState("Version")), NZInt(Request.QueryString("rplc"), 0), sFNOrig, sFNUniq, txtFileDetails.Text, , , 1, lblErrMsgs.Text)
            upldMsg = ULRPSuccessMsg
        Else
            iFileID = UploadNuggetFileNoDuplicateCheck(RadUploadKB, iInfoID, CStr(ViewState("Version")), txtFileDetails.Text, , , 1, lblErrMsgs.Text)
            upldMsg = ULSuccessMsg

            ' Marks a newly created record, e.g. iid absent and clone id 57 gives "57" <> "" =
            ' True, so the opener must receive the new id.
            If iInfoID.ToString <> Request.QueryString("iid") Then fInfoIDChanged = True
        End If

        ' On failure the helpers' error text stays in the label and the list is not reloaded.
        If iFileID > 0 Then
            lblErrMsgs.Text = upldMsg
            lblErrMsgs.CssClass = "success"
            txtFileDetails.Text = ""
            UploadMessage()

            If Len(Request.QueryString("fsfn")) > 0 Then
                Dim sExt As String = ""
                ' A fsfn with no extension borrows the stored file's, e.g. "Report" plus ".pdf"
                ' from the saved path.
                If Len(Path.GetExtension(Request.QueryString("fsfn"))) < 1 Then sExt = Path.GetExtension(GetKBFilePath(iFileID))
                UpdKBFileName(iFileID, Request.QueryString("fsfn") & sExt)
            End If

            'iKB0004
            Dim i_UpdCtcEntityID As Integer = NZInt(Request.QueryString("UpdCtcEntityID"), 0)
            ' Links the person's lowest-numbered role that has no organisation to this record; the
            ' ISNULL(InfoID,0)<> condition leaves it untouched when it is already linked.
            If i_UpdCtcEntityID > 0 And iInfoID > 0 Then
                Dim s_UpdRId_SQL As String = "UPDATE tblCtcRoles SET InfoID=" & iInfoID & " WHERE RoleID=(SELECT TOP 1 MIN(RoleID) FROM tblCtcRoles WHERE LEN(ISNULL(Organisation,'')) = 0 AND PersonID=" & i_UpdCtcEntityID & ") AND ISNULL(InfoID,0)<>" & iInfoID
                ExecSQLNonQuery(s_UpdRId_SQL)
            End If

            ' A fsfn value also means the popup closes after the upload.
            FileAttachCtrlPostBack(iInfoID, fInfoIDChanged, iFileID, Len(Request.QueryString("fsfn")) > 0)
            LoadNuggetFiles(iInfoID, CStr(ViewState("Version")), lblErrMsgs.Text, iFileID)
        End If
    End Sub

    ''' <summary>
    ''' Builds script for the popup that writes FileID into the opener's hidden field (fid with $
    ''' turned into _, plus "_hfilefld") and, when needed, posts the opener back or calls a named
    ''' callback.
    ''' </summary>
    Private Sub FileAttachCtrlPostBack(ByVal InfoID As Integer, ByVal InfoIDChanged As Boolean, ByVal FileID As Integer, ByVal CloseWinAfterUpload As Boolean)
        ' NOTE: If we'd prefer for this to run in NEW MODE then I'd use this: 
        '       ""window.opener.__doPostBack('tryPostBack', '');"""

        Dim sFilefld As String = NZStr(Request.QueryString("fid"))
        ' OnlyAlphaNum keeps the callback name to letters and digits because it is inserted into
        ' the script without quotes.
        Dim sParentUpdJS As String = OnlyAlphaNum(NZStr(Request.QueryString("RefreshJS")))
        Dim sPostBack As String = String.Empty
        Dim sClose As String = String.Empty

        If Len(sFilefld) > 0 Then
            sPostBack = "window.opener.document.forms[0]['" & System.Web.HttpUtility.JavaScriptStringEncode(Replace(sFilefld, "$", "_") & "_hfilefld") & "'].value='" & FileID & "';"

            ' The opener posts back only when PB=1 or when a new record was created.
            If NZInt(Request.QueryString("PB"), 0) = 1 Or InfoIDChanged Then ' Don't need to refresh the parent when the file is attached to existing nugget
                sPostBack &= "window.opener.__doPostBack('" & System.Web.HttpUtility.JavaScriptStringEncode(sFilefld) & "','" & System.Web.HttpUtility.JavaScriptStringEncode(NZStr(Request.QueryString("iid"))) & "');"
            End If

            If InfoIDChanged Then
                ' For a new record, the record id goes into the opener's "_hfld" field first, and
                ' the popup reloads on itself with the new id and rpst=1 so that later uploads go
                ' to the same record.
                sPostBack = "window.opener.document.forms[0]['" & System.Web.HttpUtility.JavaScriptStringEncode(Replace(sFilefld, "$", "_") & "_hfld") & "'].value='" & InfoID & "';" & sPostBack
                sClose = "document.location.href='QuickAttach.aspx?" & System.Web.HttpUtility.JavaScriptStringEncode(GenQuickAddQS("QuickAdd", InfoID, sFilefld, NZInt(Request.QueryString("PB"), 0), NZStr(Request.QueryString("FL"), "") = "1", NZInt(Request.QueryString("rplc"), -1), Request.QueryString("fsfn"), NZInt(Request.QueryString("PUA"), 0)) & "&rpst=1") & "'"
            End If
        End If

        If Len(sParentUpdJS) > 0 Then
            ' Placed first, so the callback runs before the hidden fields are written.
            sPostBack = "if ((window.opener) && (typeof (window.opener." & sParentUpdJS & ") === ""function"")) window.opener." & sParentUpdJS & "({ FileID:" & FileID & ", IID:" & InfoID & " });" & vbCrLf & sPostBack
        End If

        ' Closing overrides the redirect built for a new record.
        If CloseWinAfterUpload Then sClose = "self.close()"

        ' Registered under the "pstbck" key, so only one such block is emitted per request.
        ClientScript.RegisterClientScriptBlock(GetType(String), "pstbck", "<script>" & sPostBack & vbCrLf & sClose & "</script>")

    End Sub

#End Region

#Region " File List Code "

    Private Sub dgFiles_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgFiles.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            ' Details are converted to HTML and the size is parsed out of FileInfo; a missing
            ' FileInfo is passed on as a string through NZStr.
            e.Item.Cells(iColFileDetails).Text = ParseTextToHTML(e.Item.DataItem("Details"))
            e.Item.Cells(iColFilesize).Text = ParseFileInfo(NZStr(e.Item.DataItem("FileInfo")), FileNfoType.FileSize)

            Dim lnkbtn As LinkButton = e.Item.FindControl("lbtnDL")
            ' The download link carries FilePath, but the DL command below looks the file up by
            ' DataKeys instead.
            lnkbtn.CommandArgument = e.Item.DataItem("FilePath")
        End If
    End Sub

    Private Sub dgFiles_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgFiles.ItemCommand
        ' Delete goes by the row's FileID key, then rebinds; strErrMsg reaches the label only when
        ' the delete or the reload fails.
        If e.CommandName = "Del" Then
            Dim strErrMsg As String = ""
            Dim iFileID As Integer
            Dim fOK As Boolean = True
            Dim iInfoID As Integer = NZInt(Request.QueryString("iid"), 0)

            iFileID = NZInt(dgFiles.DataKeys(e.Item.ItemIndex), 0)

            If DelNuggetFile(iInfoID, CStr(ViewState("Version")), iFileID, strErrMsg) Then
                fOK = LoadNuggetFiles(iInfoID, CStr(ViewState("Version")), strErrMsg)
            Else
                fOK = False
            End If

            If Not fOK Then lblErrMsgs.Text &= strErrMsg
        ElseIf e.CommandName = "DL" Then
            Dim FileID As Integer = NZInt(dgFiles.DataKeys(e.Item.ItemIndex), 0)
            Dim fDownLoad As Boolean = False
            Dim filePath As String = ""

            ' fDownLoad and filePath are passed in with their defaults and are not read
            ' afterwards.
            DownloadFile(FileID, fDownLoad, filePath)
        End If
    End Sub

#End Region

    Private Sub UploadMessage()
        'Check to see if Close Window CheckBox was checked true, then close window
        If chkCloseWindow.Checked Then
            ' Closes the popup only when the user ticked the close-window box.
            Page.ClientScript.RegisterClientScriptBlock(Me.GetType, "OnLoad", "<script> self.close(); </script>")
        End If
    End Sub

#Region " Security "

    Private Function CheckModeParamIntegrity(ByRef ErrMsg As String) As Boolean
        ' Replacing needs an existing record, so a replace request without iid is refused before
        ' any other check runs.
        If NZInt(Request.QueryString("iid"), 0) = 0 And InReplaceMode() Then
            ErrMsg &= "<LI>Unable to replace file. The Info ID is invalid for file replacement"
            ToggleMode(FileActionMode.CompleteLockDown)
            Return False
        End If

        If InNewMode() Then
            ' New mode requires edit permission on the template record that will be cloned.
            If CanAccess(GetNuggetTemplateInfoID(Request.QueryString("tid")), KBAPI.SecPermission.Edit) Then
                ViewState("CreateNewNugget") = True
            Else
                ErrMsg &= "<LI>I'm sorry you do not have permissions to quick attach files. Please check with your administrator."
                ToggleMode(FileActionMode.CompleteLockDown)
                Return False
            End If
        End If

        Return True
    End Function

#End Region

#Region " Mode Handling "
    Private Function InNewMode() As Boolean
        ' Any iid below 1, including a missing one, counts as new.
        Return (NZInt(Request.QueryString("iid"), 0) < 1)
    End Function

    Private Function InReplaceMode() As Boolean
        Return (NZInt(Request.QueryString("rplc"), 0) > 0)
    End Function

    Private Function InShowFileListMode() As Boolean
        Return (NZInt(Request.QueryString("FL"), 0) = 1)
    End Function
#End Region

End Class
