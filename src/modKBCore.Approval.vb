' Runs the approval workflow for versioned knowledge-base folios and also loads per-field value
' lists from the lookup table. Each approver has one row in tblKBNuggetApproval, keyed by InfoID,
' Version and ApprovalBy, which carries the decision, remarks and a Mandatory flag. ApproveNugget
' and DisapproveNugget record the current login's decision. An approval then runs CanGoLive, which
' publishes the version only when ChkIfCanGoLive's three checks all pass. A disapproval instead
' clears every earlier approval for the version through ResetNuggetApprovals. Edits to the
' approver list need the EditApproval permission, and NotifyOfApproval emails the outcome to the
' other approvers.
Imports ClosedXML
Imports ClosedXML.Excel
Imports Telerik.Web.UI

Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Imports IGWebAppSecure
Imports iControls.iForms
Imports BizCubeMain
Imports CubeSearchHelper


Partial Module modKBCore

    ''' <summary>
    ''' Status that CanGoLive writes instead of LiveStatus when the version's EffectDateFrom is
    ''' still in the future.
    ''' </summary>
    Friend Const PreLiveStatus As String = "PreLive"

#Region "Field Data Value List"
    ''' <summary>
    ''' Fills the given list from the Description text stored under LookupKey = Fieldname, split on
    ''' Delimiter. Items are appended and existing items are kept. An empty Fieldname returns False
    ''' without querying; otherwise the result is True once the split values are added, whatever
    ''' their count.
    ''' </summary>
    Friend Function GetFieldValueList(Fieldname As String, ByRef ddl As DropDownList, Optional Delimiter As String = "|") As Boolean
        GetFieldValueList = False
        Dim sSQL As String
        Dim sValueList As String
        Dim aryValueList() As String
        Dim i As Int16
        If Len(Fieldname) < 1 Then Exit Function

        sSQL = "SELECT Description FROM tblKBLookup WHERE LookupCat = 'FieldDataValueList' AND LookupKey = " & _
               SQLQuotes(Fieldname, DBType.DBStringN)
        sValueList = NZStr(ExecSQLScalar(sSQL))
        ' For example, "Open|Closed" with the default delimiter adds two items, "Open" and
        ' "Closed".
        aryValueList = Split(sValueList, Delimiter)
        For i = 0 To aryValueList.Length - 1
            ddl.Items.Add(aryValueList(i))
        Next
        GetFieldValueList = True
    End Function

    ''' <summary>
    ''' Returns the same lookup text unsplit, so callers can apply their own delimiter. TOP 1 means
    ''' only one row's text is used even if the key appears more than once.
    ''' </summary>
    Friend Function GetFieldValueList(Fieldname As String) As String
        Dim sValueList As String
        Dim sSQL As String = "SELECT TOP 1 Description FROM tblKBLookup WHERE LookupCat ='FieldDataValueList' AND LookupKey = " _
                             & SQLQuotes(Fieldname, DBType.DBStringN)
        sValueList = NZStr(ExecSQLScalar(sSQL))
        Return sValueList
    End Function
#End Region

#Region "Approval"
    ''' <summary>
    ''' Records an approval by the current login and may then publish the version. GoneLive reports
    ''' whether CanGoLive changed its status. Errors are added to ErrMsg as "&lt;LI&gt;" items so
    ''' callers can show them as an HTML list.
    ''' </summary>
    Friend Function ApproveNugget(InfoID As Integer, Version As String, Remarks As String,
                                  Optional ByRef GoneLive As Boolean = False, Optional ByRef ErrMsg As String = "") As Boolean
        ApproveNugget = False
        ' A version checked out for editing cannot be decided on, so nothing is written.
        If IsCheckedOut(InfoID, Version) Then
            ErrMsg &= "<LI>Unable to approve folio as it has been checked for editing"
            Exit Function
        End If
        ' The ApprovalBy filter limits the update to the caller's own row. A login that is not on
        ' the approver list updates zero rows and gets the error message below.
        Dim sSQL As String = "UPDATE tblKBNuggetApproval SET DecisionOn=GETDATE(), Approved=1, Remarks=" _
                             & SQLQuotes(Remarks, DBType.DBStringN) & " WHERE InfoID=" & InfoID _
                             & " AND Version=" & SQLQuotes(Version, DBType.DBStringN) _
                             & " AND ApprovalBy=" & GetCurrentLoginID()
        If ExecSQLNonQuery(sSQL) > 0 Then
            ApproveNugget = True
            LogChanges("tblKBNuggetApproval", InfoID & "|" & Version & "|" & GetCurrentLoginID(), "Update", "Approve")

            ' Each approval re-evaluates the go-live rules, so the last approval needed publishes
            ' the version straight away.
            GoneLive = CanGoLive(InfoID, Version, ErrMsg)
        Else
            ErrMsg &= "<LI>Unable to approve folio. If this occurs again, please feedback to your administrator for support."
        End If
    End Function

    ''' <summary>
    ''' Records a disapproval by the current login. Unlike approval, it never publishes the version.
    ''' </summary>
    Friend Function DisapproveNugget(InfoID As Integer, Version As String, Remarks As String, Optional ByRef ErrMsg As String = "") As Boolean
        DisapproveNugget = False
        If IsCheckedOut(InfoID, Version) Then
            ErrMsg &= "<LI>Unable to disapprove folio as it has been checked for editing"
            Exit Function
        End If
        Dim sSQL As String = "UPDATE tblKBNuggetApproval SET DecisionOn=GETDATE(), Approved=0, Remarks=" _
                             & SQLQuotes(Remarks, DBType.DBStringN) & " WHERE InfoID=" & InfoID _
                             & " AND Version=" & SQLQuotes(Version, DBType.DBStringN) _
                             & " AND ApprovalBy=" & GetCurrentLoginID()
        If ExecSQLNonQuery(sSQL) > 0 Then
            ' Runs after the caller's row is set to Approved=0. The reset only clears rows with
            ' Approved=1, so this disapproval survives it. If the caller lacks Edit permission,
            ' the reset is skipped and ErrMsg gains a message, yet the disapproval is still kept
            ' and True is returned.
            Call ResetNuggetApprovals(InfoID, Version, ErrMsg)
            DisapproveNugget = True
            LogChanges("tblKBNuggetApproval", InfoID & "|" & Version & "|" & GetCurrentLoginID(), "Update", "Disapprove")
        Else
            ErrMsg &= "<LI>Unable to disapprove folio. If this occurs again, please feedback to your administrator for support."
        End If
    End Function

    ''' <summary>
    ''' Publishes the version when ChkIfCanGoLive passes and returns True once the status row is
    ''' updated. A failed check returns False and adds nothing to ErrMsg.
    ''' </summary>
    Friend Function CanGoLive(InfoID As Integer, Version As String, Optional ByRef ErrMsg As String = "") As Boolean
        CanGoLive = False
        If Not ChkIfCanGoLive(InfoID, Version) Then Exit Function

        ' The CASE picks the status on the server. A NULL or past EffectDateFrom gives LiveStatus;
        ' a future date gives PreLiveStatus. PostedBy and PostedOn are stamped either way.
        Dim sSQL As String = "UPDATE tblKBNuggetVersions SET Status = CASE WHEN EffectDateFrom <= GetDate() OR EffectDateFrom IS NULL THEN " & SQLQuotes(LiveStatus, DBType.DBStringN) & " ELSE " & SQLQuotes(PreLiveStatus, DBType.DBStringN) & " END, PostedBy = " & GetCurrentLoginID() _
                & ", PostedOn = GetDate() WHERE InfoID=" & InfoID & " AND Version=" & SQLQuotes(Version, DBType.DBStringN)
        If ExecSQLNonQuery(sSQL) > 0 Then
            ' IsLive re-reads the row to find which branch of the CASE was applied, so the log
            ' records the status that was actually written.
            LogChanges("tblKBNuggetVersions", InfoID & "|" & Version, IIf(IsLive(InfoID, Version), LiveStatus, PreLiveStatus), "")
            CanGoLive = True

            Call RefreshNuggetLatestVer(InfoID, ErrMsg)
        End If
    End Function

    ''' <summary>
    ''' Applies three rules in turn and stops at the first one that fails. ErrMsg is never added to
    ''' here, so a False result carries no reason.
    ''' </summary>
    Friend Function ChkIfCanGoLive(InfoID As Integer, Version As String, Optional ByRef ErrMsg As String = "") As Boolean
        ChkIfCanGoLive = False
        '2. have at least one approving person's item with approved ticked
        '1. all mandatory approval approved
        '3. item has not been disapproved by any approving persons

        Dim sSQL As String = "SELECT COUNT(ApprovalBy) AS Cnt FROM tblKBNuggetApproval tkbna WHERE tkbna.Mandatory = 1 AND " _
                             & "(tkbna.Approved <> 1 OR tkbna.Approved IS NULL) AND tkbna.Version = " & SQLQuotes(Version, DBType.DBStringN) _
                             & " AND tkbna.InfoID = " & InfoID
        ' Rule: any mandatory approver whose Approved is not 1, whether pending (NULL) or
        ' disapproved, blocks go-live.
        If ExecSQLScalar(sSQL) > 0 Then
            Exit Function
        End If

        ' Rule: the approvals still needed must be zero or less. The RIGHT OUTER JOIN keeps the
        ' folio row even when no approvals match, and COUNT of the joined column then gives 0. For
        ' example, ReqdApprovalCnt=3 with two Approved=1 rows gives CntLeft=1, which blocks
        ' go-live; three or more approvals give 0 or less and pass.
        sSQL = "SELECT tkbn.ReqdApprovalCnt - COUNT(tkbna.ApprovalBy) AS CntLeft FROM tblKBNuggetApproval tkbna " _
               & "RIGHT OUTER JOIN tblKBNuggets tkbn ON tkbn.InfoID = tkbna.InfoID AND tkbna.Approved = 1 AND " _
               & "tkbna.Version = " & SQLQuotes(Version, DBType.DBStringN) & " WHERE tkbn.InfoID = " & InfoID & _
               " GROUP BY tkbn.ReqdApprovalCnt"
        If ExecSQLScalar(sSQL) > 0 Then
            Exit Function
        End If

        sSQL = "SELECT COUNT(ApprovalBy) AS Cnt FROM tblKBNuggetApproval tkbna WHERE tkbna.Version = " & SQLQuotes(Version, DBType.DBStringN) & _
               " AND tkbna.InfoID = " & InfoID & " AND tkbna.Approved = 0"
        ' Rule: a single Approved=0 from any approver, mandatory or not, blocks go-live.
        If ExecSQLScalar(sSQL) > 0 Then
            Exit Function
        End If
        ChkIfCanGoLive = True
    End Function

    ''' <summary>
    ''' True when the version's status is LiveStatus. The selected InfoID must be positive for the
    ''' check to report True.
    ''' </summary>
    Friend Function IsLive(InfoID As Integer, Version As String) As Boolean
        Dim sSQL As String = "SELECT InfoID FROM tblKBNuggetVersions WHERE InfoID = " & InfoID & " AND Version = " &
            SQLQuotes(Version, DBType.DBStringN) & " AND Status = " & SQLQuotes(LiveStatus, DBType.DBStringN)
        IsLive = NZInt(ExecSQLScalar(sSQL)) > 0
    End Function

    ''' <summary>
    ''' Same check against PreLiveStatus, for versions that are approved but not yet effective.
    ''' </summary>
    Friend Function IsPreLive(InfoID As Integer, Version As String) As Boolean
        Dim sSQL As String = "SELECT InfoID FROM tblKBNuggetVersions WHERE InfoID = " & InfoID & " AND Version = " &
            SQLQuotes(Version, DBType.DBStringN) & " AND Status = " & SQLQuotes(PreLiveStatus, DBType.DBStringN)
        IsPreLive = NZInt(ExecSQLScalar(sSQL)) > 0
    End Function

    ''' <summary>
    ''' Adds an approver to a version. The caller needs EditApproval permission, and a person
    ''' already on the list is refused, so each person has at most one row per version. Mandatory is
    ''' written as given; ChkIfCanGoLive treats only 1 as mandatory.
    ''' </summary>
    Friend Function AddNuggetApprovalBy(InfoID As Integer, Version As String, ApprovalBy As Integer, Mandatory As Integer, Optional ByRef ErrMsg As String = "") As Boolean
        AddNuggetApprovalBy = False
        If Not CanAccess(InfoID, KBAPI.SecPermission.EditApproval) Then
            ErrMsg &= "<LI>I'm sorry, you do not have the necessary permissions to edit the approval setting of this folio. Please check with your administrator for support."
            Exit Function
        End If
        If ChkNuggetApprovalBy(InfoID, Version, ApprovalBy) Then
            ErrMsg &= "<LI>This person is already in the approving persons list for this folio."
            Exit Function
        End If
        Dim sSQL As String = "INSERT INTO tblKBNuggetApproval (InfoID, Version, ApprovalBy, Mandatory) VALUES (" & InfoID &
            ", " & SQLQuotes(Version, DBType.DBStringN) & ", " & ApprovalBy & ", " & Mandatory & ")"
        If ExecSQLNonQuery(sSQL) > 0 Then
            AddNuggetApprovalBy = True
            LogChanges("tblKBNuggetApproval", InfoID & "|" & Version & "|" & ApprovalBy, "Insert", "")
        End If
    End Function

    ''' <summary>
    ''' True when the person already has a row for this version. InfoID below 1 returns False
    ''' without querying, and an ApprovalBy that is not positive also reads as False.
    ''' </summary>
    Friend Function ChkNuggetApprovalBy(InfoID As Integer, Version As String, ApprovalBy As Integer) As Boolean
        ChkNuggetApprovalBy = False
        If InfoID < 1 Then Exit Function
        Dim sSQL As String = "SELECT TOP 1 ApprovalBy FROM tblKBNuggetApproval WHERE InfoID = " & InfoID &
            " AND Version = " & SQLQuotes(Version, DBType.DBStringN) & " AND ApprovalBy = " & ApprovalBy
        If NZInt(ExecSQLScalar(sSQL)) > 0 Then
            ChkNuggetApprovalBy = True
        End If
    End Function

    ''' <summary>
    ''' Changes only the Mandatory flag of an existing approver row. The decision and remarks are
    ''' left as they are, and zero matching rows returns False.
    ''' </summary>
    Friend Function UpdNuggetApprovalBy(InfoID As Integer, Version As String, ApprovalBy As Integer, Mandatory As Integer, Optional ByRef ErrMsg As String = "") As Boolean
        UpdNuggetApprovalBy = False
        If Not CanAccess(InfoID, KBAPI.SecPermission.EditApproval) Then
            ErrMsg &= "<LI>I'm sorry, you do not have the necessary permissions to edit the approval setting of this folio. Please check with your administrator for support."
            Exit Function
        End If
        Dim sSQL As String = "UPDATE tblKBNuggetApproval SET Mandatory=" & Mandatory & " WHERE InfoID=" & InfoID &
            " AND Version=" & SQLQuotes(Version, DBType.DBStringN) & " AND ApprovalBy=" & ApprovalBy
        If ExecSQLNonQuery(sSQL) > 0 Then
            UpdNuggetApprovalBy = True
            LogChanges("tblKBNuggetApproval", InfoID & "|" & Version & "|" & ApprovalBy, "Update", "")
        End If
    End Function

    ''' <summary>
    ''' Removes an approver row under the same EditApproval permission. Removing a mandatory
    ''' approver who has not yet decided removes that block from ChkIfCanGoLive.
    ''' </summary>
    Friend Function DelNuggetApprovalBy(InfoID As Integer, Version As String, ApprovalBy As Integer, Optional ByRef ErrMsg As String = "") As Boolean
        DelNuggetApprovalBy = False
        If Not CanAccess(InfoID, KBAPI.SecPermission.EditApproval) Then
            ErrMsg &= "<LI>I'm sorry, you do not have the necessary permissions to edit the approval setting of this folio. Please check with your administrator for support."
            Exit Function
        End If
        Dim sSQL As String = "DELETE FROM tblKBNuggetApproval WHERE InfoID=" & InfoID & " AND Version=" & SQLQuotes(Version, DBType.DBStringN) &
            " AND ApprovalBy=" & ApprovalBy
        If ExecSQLNonQuery(sSQL) > 0 Then
            DelNuggetApprovalBy = True
            LogChanges("tblKBNuggetApproval", InfoID & "|" & Version & "|" & ApprovalBy, "Delete", "")
        End If
    End Function

    ''' <summary>
    ''' Clears DecisionOn and Approved on approved rows only. Disapprovals and pending rows stay as
    ''' they are. It returns False when no approved rows existed, as well as when Edit permission is
    ''' missing.
    ''' </summary>
    Friend Function ResetNuggetApprovals(InfoID As Integer, Version As String, Optional ByRef ErrMsg As String = "") As Boolean
        ResetNuggetApprovals = False
        If Not CanAccess(InfoID, KBAPI.SecPermission.Edit) Then
            ErrMsg &= "<LI>I'm sorry, you do not have the necessary permissions to edit this folio. Please check with your administrator for support."
            Exit Function
        End If
        Dim sSQL As String = "UPDATE tblKBNuggetApproval SET DecisionOn=NULL, Approved=NULL WHERE InfoID=" & InfoID &
            " AND Version=" & SQLQuotes(Version, DBType.DBStringN) & " AND Approved=1"
        If ExecSQLNonQuery(sSQL) > 0 Then
            ResetNuggetApprovals = True
            LogChanges("tblKBNuggetApproval", InfoID & "|" & Version, "Updates", "ResetApprovals")
        End If
    End Function

    ''' <summary>
    ''' Loads every approver of the version into dt, ordered by display name, and returns
    ''' ExecSQLDR's result, which NotifyOfApproval treats as a row count. ApprovedDesc maps NULL to
    ''' "-", 1 to "Yes" and any other value to "No". The LEFT JOIN keeps approvers with no
    ''' vwKBSecLogins row, showing an empty DispName.
    ''' </summary>
    Friend Function GetNuggetApprovalDT(InfoID As Integer, Version As String, ByRef dt As DataTable, Optional ByRef ErrMsg As String = "") As Integer
        Dim sSQL As String = "SELECT tkbna.ApprovalBy, tkbna.DecisionOn, tkbna.Remarks, tkbna.Approved, CASE WHEN tkbna.Approved IS NULL THEN '-' " _
                             & "WHEN tkbna.Approved = 1 THEN 'Yes' ELSE 'No' END AS ApprovedDesc, tkbna.Mandatory, ISNULL(vsl.DispName,'') AS DispName " _
                             & "FROM tblKBNuggetApproval tkbna LEFT OUTER JOIN vwKBSecLogins vsl ON tkbna.ApprovalBy = vsl.LoginID " _
                             & "WHERE tkbna.InfoID = " & InfoID & " AND Version = " & SQLQuotes(Version, DBType.DBStringN) & " ORDER BY vsl.DispName"
        Return ExecSQLDR(sSQL, dt)
    End Function

    ''' <summary>
    ''' Loads one approver's row with the same columns. The result is True only when ExecSQLDR
    ''' reports more than zero, and False otherwise.
    ''' </summary>
    Friend Function GetNuggetApprovalDecisionBy(InfoID As Integer, Version As String, ApproverLoginID As Integer, ByRef dt As DataTable) As Boolean
        Dim sSQL As String = "SELECT tkbna.ApprovalBy, tkbna.DecisionOn, tkbna.Remarks, tkbna.Approved, CASE WHEN tkbna.Approved IS NULL THEN '-' " _
                             & "WHEN tkbna.Approved = 1 THEN 'Yes' ELSE 'No' END AS ApprovedDesc, tkbna.Mandatory, ISNULL(vsl.DispName,'') AS DispName " _
                             & "FROM tblKBNuggetApproval tkbna LEFT OUTER JOIN vwKBSecLogins vsl ON tkbna.ApprovalBy = vsl.LoginID " _
                             & "WHERE tkbna.InfoID = " & InfoID & " AND Version = " & SQLQuotes(Version, DBType.DBStringN) _
                             & " AND ApprovalBy = " & ApproverLoginID
        If ExecSQLDR(sSQL, dt) > 0 Then
            Return True
        End If
    End Function

    ''' <summary>
    ''' Counts approver rows for the version, whether or not they have decided.
    ''' </summary>
    Friend Function ApprovalCount(InfoID As Integer, Version As String) As Int16
        Dim sSQL As String
        sSQL = "SELECT COUNT(ApprovalBy) AS Cnt FROM tblKBNuggetApproval WHERE InfoID = " & InfoID & " AND Version = " & SQLQuotes(Version, DBType.DBStringN)
        ApprovalCount = NZInt(ExecSQLScalar(sSQL))
    End Function

    ''' <summary>
    ''' Emails the decision to the recipient read from GetNuggetVersion and to every other approver.
    ''' The True result depends only on the approver sends; the first send does not count toward it.
    ''' </summary>
    Friend Function NotifyOfApproval(InfoID As Integer, VerNo As String, ApprovalBy As Integer, Approved As Boolean,
                                     Comments As String, Optional ByRef ErrMsg As String = "") As Boolean
        NotifyOfApproval = False
        Dim sNuggetName As String = String.Empty
        Dim iRcp As Integer, dtApp As DataTable
        Dim sContent As String, sFolioLink As String, iCntChk As Int16 = 0
        Dim sEncodedBy As String
        Call GetNugget(InfoID, sNuggetName, "", "", "", 0, "", ErrMsg)
        Call GetNuggetVersion(InfoID, VerNo, "", iRcp, Nothing, 0, Nothing, Nothing, Nothing, ErrMsg)

        ' The version number is URL-encoded because it sits inside the query string.
        sFolioLink = GetAbsPath(True, True) & "/iKB/InfoNugget/NuggetView.aspx?iid=" & InfoID & "&g=Review&pg=1&s=1&d=&vn=" & System.Web.HttpUtility.UrlEncode(VerNo)

        ' The approver name, folio name, version and comments are HTML-encoded before being placed
        ' in the message body, and the link is encoded again inside the href attribute. Empty
        ' comments are shown as "None".
        sContent = System.Web.HttpUtility.HtmlEncode(GetDisplayName(ApprovalBy)) & " has " & IIf(Approved, "approved", "disapproved") & " [" & System.Web.HttpUtility.HtmlEncode(sNuggetName) & "] Ver. " _
                   & System.Web.HttpUtility.HtmlEncode(VerNo) & ". Comments: " & IIf(Len(Comments) < 1, "None", System.Web.HttpUtility.HtmlEncode(Comments)) & ". You may access the folio <a href='" _
                   & System.Web.HttpUtility.HtmlEncode(sFolioLink) & "'>here</a>"
        sEncodedBy = String.Empty
        ' Mail setup runs once, and the same sEncodedBy value is then passed to every reminder
        ' call below.
        Call iContact.iContact.SendMailInit2("", "", "", 0, sEncodedBy, "", False, "", 1)
        Call iContact.iContact.CreateReminderToLoginID(iRcp, iContact.iContactPickerTextBox.PickerType.Email,
                                              "Notification of Approval: " & sNuggetName, sContent,
                                              "Email", , Format(Now, "dd MMM yyyy HH:mm"), sEncodedBy)

        dtApp = Nothing
        Dim i As Int16
        If GetNuggetApprovalDT(InfoID, VerNo, dtApp) > 0 Then
            For i = 0 To dtApp.Rows.Count - 1
                ' The approver who made the decision is skipped, so only the others are notified.
                If NZInt(dtApp.Rows(i)("ApprovalBy")) <> ApprovalBy Then
                    ' The values returned by CreateReminderToLoginID are summed, so iCntChk stays
                    ' 0 when no other approver produced a reminder.
                    iCntChk += iContact.iContact.CreateReminderToLoginID(NZStr(dtApp.Rows(i)("ApprovalBy")), iContact.iContactPickerTextBox.PickerType.Email,
                                                                  "Notification of Approval: " & sNuggetName, sContent,
                                                                  "Email", , Format(Now(), "dd MMM yyyy HH:mm"), sEncodedBy)
                End If
            Next
            ' For example, with three approvers the decider is skipped and up to two reminders add
            ' to iCntChk. If the decider is the only approver, the count stays 0 and the "no one
            ' else" message is added.
            If iCntChk > 0 Then
                NotifyOfApproval = True
            Else
                ErrMsg &= "<LI>There is currently no one else in the approving persons list to notify"
            End If
        Else
            ErrMsg &= "<LI>There is currently no one in the approving persons list"
        End If
    End Function
#End Region

End Module
