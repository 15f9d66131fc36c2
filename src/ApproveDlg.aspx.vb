Imports IGWebAppSecure

Public Class ApproveDlg
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Zero-based cell indexes into each grid row; these must be kept in step with the grid's
    ''' column order, or the icons and remarks are written into the wrong cells.
    ''' </summary>
    Private iColApprvlNfoApprvl As Int16 = 1 'approval decision
    Private iColApprvlNfoMndtry As Int16 = 2 'mandatory approval
    Private iColApprvlNfoRmks As Int16 = 3 'remarks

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
        If Not IsPostBack Then
            Dim iInfoID As Int32 = NZInt(Request.QueryString("iid"))
            GetNugget(iInfoID, litNuggetDesc.Text, "", "", "", 0, "", lblErrMsgs.Text)
            litNuggetDesc.Text = HttpUtility.HtmlEncode(litNuggetDesc.Text) & " (" & HttpUtility.HtmlEncode(GetVerNo(iInfoID)) & ")"
            ' GetVerNo caches the version in ViewState on its first call, so the second call here
            ' reuses that value rather than reading it again.
            Me.LoadApprovals(iInfoID, GetVerNo(iInfoID), lblErrMsgs.Text)
        End If
    End Sub

    ''' <summary>
    ''' Returns False only when GetNuggetApprovalDT returns -1. The decision panel is hidden before
    ''' binding so that ItemDataBound can show it again only when one bound row belongs to the
    ''' current login.
    ''' </summary>
    Private Function LoadApprovals(ByVal InfoID As Int32, ByVal Version As String, ByRef ErrMsg As String) As Boolean
        Dim dt As DataTable = Nothing
        If GetNuggetApprovalDT(InfoID, Version, dt, ErrMsg) <> -1 Then
            divApprvDecision.Visible = False

            dgApprovalInfo.DataSource = dt
            dgApprovalInfo.DataKeyField = "ApprovalBy"
            dgApprovalInfo.DataBind()

            ' The footer is shown only when no rows were bound. For example, 0 items gives True
            ' and 2 items gives False.
            dgApprovalInfo.ShowFooter = (dgApprovalInfo.Items.Count < 1)
            Return True
        Else
            Return False
        End If
    End Function

    Private Sub SetApprovalInfoApprvlCnt(ByVal ReqdApprovalCnt As Int16)
        ' With ReqdApprovalCnt = 3 this reads "requires a total of 3 approval(s)".
        litApprvlInfoStats.Text = "This folio requires a total of " & ReqdApprovalCnt & " approval(s) before it can go 'Live'"
    End Sub

    Private Sub dgApprovalInfo_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgApprovalInfo.ItemDataBound
        ' Only data rows are handled, so header and footer cells keep their own content.
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
            If NZInt(e.Item.DataItem("Mandatory")) = 1 Then
                e.Item.Cells(iColApprvlNfoMndtry).Text = "<img src='" & Request.ApplicationPath & "/styles/default/images/iKB/tick.gif'/>"
            End If
            Dim sDecision As String = NZStr(e.Item.DataItem("ApprovedDesc"))
            ' Only the exact texts "Yes" and "No" get an icon; any other decision text stays as
            ' bound.
            If sDecision = "Yes" Then
                e.Item.Cells(iColApprvlNfoApprvl).Text = "<img src='" & Request.ApplicationPath & "/styles/default/images/iKB/tick.gif'/>"
            ElseIf sDecision = "No" Then
                e.Item.Cells(iColApprvlNfoApprvl).Text = "<img src='" & Request.ApplicationPath & "/styles/default/images/iKB/del.gif'/>"
            End If
            ' Remarks are HTML-encoded before ParseTextToHTML, so markup the user typed is shown
            ' as text.
            e.Item.Cells(iColApprvlNfoRmks).Text = ParseTextToHTML(HttpUtility.HtmlEncode(NZStr(e.Item.DataItem("Remarks"))))

            ' This matches the row for the logged-in user and rejects an ApprovalBy of 0, so a
            ' zero login ID never matches a row. The radio is preset from that row: Approved = 1
            ' selects index 0 (approve), and anything else selects index 1 (disapprove).
            If (NZInt(e.Item.DataItem("ApprovalBy")) = IGWebAppSecure.Main.GetCurrentLoginID) And Not NZInt(e.Item.DataItem("ApprovalBy")) = 0 Then
                'looks like the user needs to give his/her decision
                rdoApprvlDecision.SelectedIndex = IIf(NZInt(e.Item.DataItem("Approved")) = 1, 0, 1)
                txtApprvlDecisionRemarks.Text = NZStr(e.Item.DataItem("Remarks"))
                divApprvDecision.Visible = True
            End If

        End If
    End Sub

    Private Sub lbtnSetApprvlDecision_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbtnSetApprvlDecision.Click
        Dim iInfoID As Int32 = NZInt(Request.QueryString("iid"))
        Dim sVersion As String = GetVerNo(iInfoID)
        Dim sErrMsg As String = ""
        Dim bIsLive As Boolean
        ' If no radio is selected (index -1), no case runs. Nothing is saved, but the grid and the
        ' opener are still reloaded below.
        Select Case rdoApprvlDecision.SelectedIndex
            Case 0 'approve

                If Not ApproveNugget(iInfoID, sVersion, txtApprvlDecisionRemarks.Text, bIsLive, sErrMsg) Then
                    lblErrMsgs.Text &= sErrMsg
                    Exit Sub
                Else
                    lblStatusBar.Text = "Approval decision saved"
                    ' When this approval makes the folio Live, only the Live notification is sent,
                    ' not the approval notification.
                    If bIsLive Then
                        lblStatusBar.Text = "Approval criteria has been met. Folio is now 'Live'"
                        NotifyOfLive(iInfoID, sVersion, IGWebAppSecure.Main.GetCurrentLoginID)
                    Else
                        NotifyOfApproval(iInfoID, sVersion, IGWebAppSecure.Main.GetCurrentLoginID, True, txtApprvlDecisionRemarks.Text)
                    End If
                End If

            Case 1 'disapprove
                If Not DisapproveNugget(iInfoID, sVersion, txtApprvlDecisionRemarks.Text, sErrMsg) Then
                    lblErrMsgs.Text &= sErrMsg
                    Exit Sub
                Else
                    NotifyOfApproval(iInfoID, sVersion, IGWebAppSecure.Main.GetCurrentLoginID, False, txtApprvlDecisionRemarks.Text)
                    lblStatusBar.Text = "Disapproval decision saved"
                End If
        End Select

        ' The status bar is made visible only when one of the success branches set a message.
        If Len(lblStatusBar.Text) > 0 Then
            lblStatusBar.Visible = True
        End If
        ' Rebinding shows the saved decision and decides again whether the decision panel is
        ' shown.
        Me.LoadApprovals(iInfoID, sVersion, lblErrMsgs.Text)
        ' This reloads the window that opened this dialog so that it shows the new approval state.
        RegisterClientScriptBlock("rlParent", "<script>window.opener.location = window.opener.location</script>")
    End Sub

    ''' <summary>
    ''' A "vn" query value wins over the latest version. Once stored in ViewState, the same version
    ''' is used for the rest of the page's life, including postbacks, even if a newer version
    ''' appears.
    ''' </summary>
    Private Function GetVerNo(ByVal InfoID As Int32) As String
        If Len(ViewState("VerNo")) < 1 Then
            If Len(Request.QueryString("vn")) > 0 Then
                ViewState("VerNo") = Request.QueryString("vn")
            Else
                ViewState("VerNo") = GetLatestVersion(InfoID)
            End If
        End If
        Return ViewState("VerNo")
    End Function

End Class
