' Shared helpers for the web pages. One builds a client-side script that shows and hides page
' elements as a dropdown changes, and attaches it to the dropdown's onChange. Two overloads
' rebuild the site's base URL from the current request. Two select an item in a list control by
' value or by text and insert it when it is missing. Several run scalar SQL counts for the current
' login through modData.ExecSQLScalar. The URL and count helpers read HttpContext.Current and the
' session, so they must run inside a web request, and ModuleLog forwards messages to modLogging
' under one fixed source name.
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Web.Mail
Imports System.Web.HttpContext
Imports IGSecure
Imports IGWebAppSecure.Main
Imports PDPWeb.Common

Partial Module modKBCore

#Region " Local Enums, Constants "

#End Region

#Region " Misc Core Methods "
    ''' <summary>
    ''' pass the function a DDL and an array (ASP side collection) of "Tg.Values & ActualValue"
    ''' ex: Settings.Add(TriggerValueToCompare, "tr3;tr4") | this function produces javascript
    '''     to control the display (or whatever property specified) of other controls.
    ''' </summary>
    ''' <param name="ddl">
    ''' set of javascript functions
    ''' </param>
    ''' <param name="Settings"></param>
    ''' <param name="EnsureControls">
    ''' if you want the javascript generated to check the DOM first for each element's
    ''' existence before trying to manipulate it.
    ''' </param>
    ''' <param name="ToggleBy"></param>
    ''' <param name="ToggleProp"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function JSDropDownListToggle(ddl As DropDownList, ByVal Settings As SortedList, ToggleBy As DropDownListToggleBy, Optional ByVal EnsureControls As ElementCheck = ElementCheck.NoCheck, Optional ByVal ToggleProp As DropDownListToggleProp = DropDownListToggleProp.Display) As String
        ' The generated function first hides every element named anywhere in Settings, then
        ' switches on the dropdown to show only the elements listed for the current key. For
        ' example, Settings {"1": "tr3;tr4", "2": "tr5"} in Index mode hides tr3, tr4 and tr5,
        ' then case 1 shows tr3 and tr4 again. If no key matches and there is no default entry,
        ' everything stays hidden.
        Dim strJSFn, strJSFnCSSShow, strJSFnCSSHide, ToggleOnStmt, ToggleOffStmt, strJSFnCase, strJSFnBody, strElemID As String
        Dim SettingsEnum As IDictionaryEnumerator, i As Int16, Tg() As String
        Dim TgLst As ArrayList

        ' Any ToggleProp other than Display uses visibility, which hides an element but keeps its
        ' space in the layout; the show statements clear the inline value rather than setting one,
        ' so the stylesheet's value applies again.
        If ToggleProp = DropDownListToggleProp.Display Then
            ToggleOnStmt = "display='';"
            ToggleOffStmt = "display='none';"
        Else
            ToggleOnStmt = "visibility='';"
            ToggleOffStmt = "visibility='hidden';"
        End If

        ' The function name is the dropdown's ClientID plus _OC, and the same text with () serves
        ' as both the declaration head and the onChange handler, so each dropdown on a page gets
        ' its own function.
        strElemID = ddl.ClientID & "_OC()"

        ' Index mode compares the numeric selectedIndex and value mode compares the option's
        ' string value; the case labels below are quoted or left bare to match.
        strJSFnCase = "switch (document.getElementById('" & ddl.ClientID & "')." & IIf(ToggleBy = DropDownListToggleBy.Index, "selectedIndex", "value") & ") {" & vbCrLf
        strJSFn = ""
        strJSFnCSSShow = ""
        strJSFnCSSHide = ""
        TgLst = New ArrayList
        SettingsEnum = Settings.GetEnumerator()
        ' SortedList yields its entries in sorted key order rather than insertion order; since
        ' each case ends in break, this does not change which case runs.
        Do While SettingsEnum.MoveNext()
            Tg = Split(SettingsEnum.Value, ";")
            If SettingsEnum.Key <> "default" Then ' to cater for NULL case in Access
                ' In Index mode the key is written unquoted, so it must be a numeric string for
                ' the script's switch to match selectedIndex under strict comparison.
                strJSFnCase &= "case " & IIf(ToggleBy = DropDownListToggleBy.Index, SettingsEnum.Key, "'" & SettingsEnum.Key & "'") & ":" & vbCrLf
            Else
                strJSFnCase &= "default :" & vbCrLf
            End If

            ' TgLst collects each distinct target once, however many keys list it, so the hide
            ' pass below emits one statement per element.
            For i = 0 To Tg.Length - 1
                If Not TgLst.Contains(Tg(i)) Then
                    TgLst.Add(Tg(i))
                End If

                ' EnsureIndividual guards only the show statements inside the switch; the hide
                ' statements are guarded only under ExecOnlyIfAllExist.
                If EnsureControls = ElementCheck.EnsureIndividual Then
                    strJSFnCase &= "if (document.getElementById('" & Tg(i) & "')) "
                End If

                strJSFnCase &= "document.getElementById('" & Tg(i) & "').style." & ToggleOnStmt & vbCrLf
            Next

            strJSFnCase &= "break;" & vbCrLf
        Loop
        strJSFnCase &= "}"

        strJSFnBody = "if (!document.getElementById('" & ddl.ClientID & "')) return false; " ' must add a "return" command to prevent the code below from running when the browser can't find the required ddl
        For i = 0 To TgLst.Count - 1
            ' ExecOnlyIfAllExist checks each target just before hiding it, so when one is missing
            ' the function returns after hiding the ones before it and before the switch runs.
            If EnsureControls = ElementCheck.ExecOnlyIfAllExist Then
                strJSFnBody &= " if (!document.getElementById('" & TgLst(i) & "')) return false; "
            End If
            strJSFnBody &= "document.getElementById('" & TgLst(i) & "').style." & ToggleOffStmt & vbCrLf
        Next

        ' Only the onChange wiring happens here; the caller must write the returned text into the
        ' page, and the initial state is not applied until the selection changes or the function
        ' is called.
        strJSFn = "function " & strElemID & " { " & strJSFnBody & strJSFnCSSShow & strJSFnCSSHide & strJSFnCase & "}"
        ddl.Attributes.Add("onChange", strElemID)
        Return strJSFn
    End Function

    Friend Function GetAbsPath(Optional ByVal IncAppName As Boolean = True, Optional ByVal IncProtocolPortNumMachineAddr As Boolean = True) As String
        Dim strAbsPath As String = "", Req As System.Web.HttpRequest = HttpContext.Current.Request

        If IncProtocolPortNumMachineAddr Then
            strAbsPath = Req.Url.Scheme + System.Uri.SchemeDelimiter + Req.Url.Host
            If Req.Url.Scheme = "https" And Req.Url.Port <> 443 Then
                strAbsPath &= ":" & Req.Url.Port
            ElseIf Req.Url.Scheme = "http" And Req.Url.Port <> 80 Then
                strAbsPath &= ":" & Req.Url.Port
            End If
        End If

        If IncAppName Then
            strAbsPath &= Req.ApplicationPath
        End If
        ' This drops only the local reference; the request object itself is unaffected.
        Req = Nothing

        Return strAbsPath
    End Function

    ''' <summary>
    ''' Uses the same port rule as the overload above, but each part is chosen on its own. So
    ''' IncPortNum alone on http port 8080 gives just ":8080", and all flags False give an empty
    ''' string.
    ''' </summary>
    Friend Function GetAbsPath(ByVal IncAppName As Boolean, ByVal IncMachineAddr As Boolean, ByVal IncProtocol As Boolean, ByVal IncPortNum As Boolean) As String
        Dim strAbsPath As String = "", Req As System.Web.HttpRequest = HttpContext.Current.Request

        strAbsPath = IIf(IncProtocol, Req.Url.Scheme + System.Uri.SchemeDelimiter, "") & IIf(IncMachineAddr, Req.Url.Host, "")
        If IncPortNum Then
            If Req.Url.Scheme = "https" And Req.Url.Port <> 443 Then
                strAbsPath &= ":" & Req.Url.Port
            ElseIf Req.Url.Scheme = "http" And Req.Url.Port <> 80 Then
                strAbsPath &= ":" & Req.Url.Port
            End If
        End If
        If IncAppName Then
            strAbsPath &= Req.ApplicationPath
        End If
        Req = Nothing

        Return strAbsPath
    End Function

    ''' <summary>
    ''' Backslashes are doubled before quotes are escaped, because the other order would also double
    ''' the backslash added for each quote. For example, it's\x becomes it\'s\\x, ready for a
    ''' single-quoted script string.
    ''' </summary>
    Friend Function MakeJSStrSafe(ByVal str As String) As String
        Return Replace(Replace(str, "\", "\\"), "'", "\'")
    End Function

    Friend Sub AssignDDLValue(ByVal Value As Object, ByRef DDL As ListControl, Optional ByVal AddIfNotPresent As Boolean = True, Optional ByVal Text As String = "", Optional ByVal Index As Integer = 0)

        ' Any failure of the assignment jumps to ErrHandler; only error number 5 leads to an
        ' insert, and any other error ends the method with no further action.
        On Error GoTo ErrHandler
        DDL.SelectedValue = NZStr(Value)
        Exit Sub

ErrHandler:
        If AddIfNotPresent Then
            Select Case Err.Number
                Case 5
                    ' Index is clamped to the range 0 to Count, so with 3 items an Index of 7
                    ' appends at position 3 and an Index of -2 inserts at the front.
                    Index = Math.Max(Math.Min(Index, DDL.Items.Count), 0)
                    ' The new item's display text falls back to the value when Text is empty, and
                    ' the item is then selected by its position.
                    DDL.Items.Insert(Index, New ListItem(IIf(Len(Text) > 0, Text, NZStr(Value)), NZStr(Value)))
                    DDL.SelectedIndex = Index
            End Select
        End If

    End Sub

    Friend Sub AssignDDLItemText(ByVal Text As Object, ByRef DDL As ListControl, Optional ByVal AddIfNotPresent As Boolean = True, Optional ByVal Value As String = "", Optional ByVal Index As Integer = 0)

        On Error GoTo ErrHandler
        ' The match is on the item's display text; Text is an Object and is converted to String
        ' for the lookup.
        Dim Item As ListItem = DDL.Items.FindByText(Text)
        ' A text not in the list is error 5, as a missing value is in AssignDDLValue.
        If Item Is Nothing Then Err.Raise(5)
        ' Setting Selected on one item does not unselect the others, and a DropDownList with
        ' several selected items throws when rendered, so the selection is cleared first.
        DDL.ClearSelection()
        Item.Selected = True
        Exit Sub

ErrHandler:
        If AddIfNotPresent Then
            Select Case Err.Number
                Case 5
                    Index = Math.Max(Math.Min(Index, DDL.Items.Count), 0)
                    ' The roles are the reverse of AssignDDLValue: Text becomes the display text,
                    ' and Value falls back to it when empty.
                    DDL.Items.Insert(Index, New ListItem(NZStr(Text), IIf(Len(Value) > 0, Value, NZStr(Text))))
                    DDL.SelectedIndex = Index
            End Select
        End If

    End Sub

    Friend Function GenDraftsStats() As String
        Dim rstr As String, strDraftSQL As String

        ' Counts temporary rows checked out by the current login; the inner join to vwKBSecLogins
        ' drops rows whose creator has no matching login row.
        strDraftSQL = "SELECT COUNT(tkbtn.TempID) FROM tblKBTempNuggets tkbtn INNER JOIN vwKBSecLogins tslc ON tslc.LoginID = tkbtn.CreatedBy WHERE tkbtn.CheckedOutBy = " & GetCurrentLoginID()

        rstr = NZInt(modData.ExecSQLScalar(strDraftSQL, 240, False, ""), 0)
        ' The count is kept as text, and a zero becomes the word "no".
        If rstr = "0" Then rstr = "no"

        Return rstr
    End Function

    Friend Function GenPendingStats() As String
        Dim rstr As String, strPendingSQL As String

        ' Conditions actually depend on if user can create random topics or if sees only assigned topics
        strPendingSQL = "SELECT COUNT(tkbtn.InfoID) FROM tblKBNuggets tkbtn INNER JOIN tblKBNuggetVersions tkbnv ON tkbtn.InfoID = tkbnv.InfoID AND ISNULL(tkbnv.Status,'') <> " & modData.SQLQuotes(LiveStatus, modData.DBType.DBStringN) & " AND tkbnv.CreatedBy = " & GetCurrentLoginID() & _
            " LEFT OUTER JOIN tblKBTempNuggets tkbttn ON tkbttn.InfoID = tkbtn.InfoID AND tkbttn.Version = tkbnv.Version" & _
            IIf(IsNuggetAdmin(), "", " INNER JOIN (SELECT DISTINCT InfoID FROM tblKBNuggetSecurity WHERE Permission IN (" & SecPermission.SecurityAll & "," & SecPermission.Edit & ") AND " & HttpContext.Current.Session("RecipientString") & ") tkbns ON tkbtn.InfoID = tkbns.InfoID") & _
            " INNER JOIN (SELECT tn.InfoID FROM tblKBNuggets tn LEFT OUTER JOIN tblKBNuggetCategory tnc INNER JOIN tblKBCategories tc ON tc.CategoryID = tnc.CategoryID AND (tc.Flag & " & CatFlag.Hidden & ") > 0 ON tn.InfoID = tnc.InfoID WHERE tc.CategoryID IS NULL) isNonHidden ON isNonHidden.InfoID = tkbtn.InfoID WHERE tkbttn.InfoID IS NULL"

        rstr = NZInt(modData.ExecSQLScalar(strPendingSQL, 240, False, ""), 0)
        If rstr = "0" Then rstr = "no"

        Return rstr
    End Function

    Friend Function GenReviewStats() As String
        Dim rstr As String, strReviewSQL As String

        ' Both branches count approvals still awaiting a decision (DecisionOn NULL) that are
        ' assigned to the current login, for versions with no temporary row. Admins skip the
        ' permission join that limits other users to nuggets their RecipientString condition
        ' grants SecurityAll or Edit on.
        If IsNuggetAdmin() Then
            ' The isNonHidden subquery left-joins each nugget only to its Hidden-flagged
            ' categories and keeps the rows with no match, so a nugget in any Hidden category is
            ' dropped even when it is also in other categories.
            strReviewSQL = "SELECT COUNT(tkbtn.InfoID) FROM tblKBNuggets tkbtn INNER JOIN tblKBNuggetVersions tkbnv ON tkbtn.InfoID = tkbnv.InfoID INNER JOIN tblKBNuggetApproval tkbna ON tkbna.InfoID = tkbnv.InfoID AND tkbna.Version = tkbnv.Version AND tkbna.DecisionOn IS NULL" & _
                " LEFT OUTER JOIN tblKBTempNuggets tkbttn ON tkbttn.InfoID = tkbtn.InfoID AND tkbttn.Version = tkbnv.Version INNER JOIN (SELECT tn.InfoID FROM tblKBNuggets tn LEFT OUTER JOIN tblKBNuggetCategory tnc INNER JOIN tblKBCategories tc ON tc.CategoryID = tnc.CategoryID AND (tc.Flag & " & CatFlag.Hidden & ") > 0 ON tn.InfoID = tnc.InfoID WHERE tc.CategoryID IS NULL) isNonHidden ON isNonHidden.InfoID = tkbtn.InfoID WHERE tkbttn.InfoID IS NULL AND tkbna.ApprovalBy = " & GetCurrentLoginID

            rstr = NZInt(modData.ExecSQLScalar(strReviewSQL, 240, False, ""), 0)
        Else
            strReviewSQL = "SELECT COUNT(tkbtn.InfoID) FROM tblKBNuggets tkbtn INNER JOIN tblKBNuggetVersions tkbnv ON tkbtn.InfoID = tkbnv.InfoID INNER JOIN tblKBNuggetApproval tkbna ON tkbna.InfoID = tkbnv.InfoID AND tkbna.Version = tkbnv.Version AND tkbna.DecisionOn IS NULL" & _
                " LEFT OUTER JOIN tblKBTempNuggets tkbttn ON tkbttn.InfoID = tkbtn.InfoID AND tkbttn.Version = tkbnv.Version" & _
                " INNER JOIN (SELECT DISTINCT InfoID FROM tblKBNuggetSecurity WHERE Permission IN (" & SecPermission.SecurityAll & "," & SecPermission.Edit & ") AND " & HttpContext.Current.Session("RecipientString") & ") tkbns ON tkbtn.InfoID = tkbns.InfoID" & _
                " INNER JOIN (SELECT tn.InfoID FROM tblKBNuggets tn LEFT OUTER JOIN tblKBNuggetCategory tnc INNER JOIN tblKBCategories tc ON tc.CategoryID = tnc.CategoryID AND (tc.Flag & " & CatFlag.Hidden & ") > 0 ON tn.InfoID = tnc.InfoID WHERE tc.CategoryID IS NULL) isNonHidden ON isNonHidden.InfoID = tkbtn.InfoID" & _
                " WHERE tkbttn.InfoID IS NULL AND tkbna.ApprovalBy = " & GetCurrentLoginID

            rstr = NZInt(modData.ExecSQLScalar(strReviewSQL, 240, False, ""), 0)
        End If
        ' Zero becomes "no" after either branch.
        If rstr = "0" Then rstr = "no"

        Return rstr
    End Function

    Friend Function GenTemplateStats() As String
        Dim rstr As String, strTemplateSQL As String

        ' Counts nuggets that are in no category whose Flag has bit 2 set and in no category with
        ' ID 2 or 3; unlike the counts above, it returns "0" rather than "no".
        strTemplateSQL = "SELECT COUNT(InfoID) FROM tblKBNuggets WHERE InfoID NOT IN (SELECT InfoID FROM tblKBNuggetCategory tnc INNER JOIN tblKBCategories tc ON tc.CategoryID = tnc.CategoryID WHERE (tc.Flag & 2 = 2) OR (tc.CategoryID IN (2, 3)))"

        rstr = NZInt(modData.ExecSQLScalar(strTemplateSQL, 240, False, ""), 0)
        Return rstr
    End Function

    Friend Function GetIndexPagePath() As String
        ' If the key appears more than once, TOP 1 without ORDER BY returns whichever matching row
        ' the server reads first.
        Dim IndexPageFld As String = "SELECT TOP 1 Description FROM tblKBLookup WHERE LookupCat = 'KBConfig' AND LookupKey = 'IndexPagePath'"

        Return NZStr(modData.ExecSQLScalar(IndexPageFld, 240, False, ""))
    End Function

    Friend Sub ModuleLog(ByVal strData As String, Optional ByVal NotifySeverityLevel As modLogging.SeverityLvl = modLogging.SeverityLvl.ErrorNotify, Optional ByVal ForceLogToTxtFile As Boolean = False, Optional ByVal ForceDoNotLogToDB As Boolean = False)
        ' Every message is logged under the source name iKB, with ErrorNotify as the default
        ' severity.
        modLogging.Log("iKB", strData, NotifySeverityLevel, ForceLogToTxtFile, ForceDoNotLogToDB)
    End Sub

#Region " Enumerations "

    Public Enum CompleteImgSrcDescriptorMode
        None ' leave as "../../getImage.asp?img=xxxsrcLargexxx"
        ExternalAccess ' make an absolute "src=" url to the image
        Embedded ' substitute with a real-url to the image's file
    End Enum

#End Region
#End Region

End Module
