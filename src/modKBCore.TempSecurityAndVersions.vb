' Manages the temporary working copies ("temp" entries, keyed by TempID) that folios are checked
' out into, plus folio version records and template listings. Subscription and security rows for a
' temp copy live in tblKBTempSubscriptions and tblKBTempNuggetSecurity, and each public editing
' routine first passes through CanAccessTemp or CanAccess before any SQL runs. Access checks read
' the session's "RecipientString" predicate, while the current-version cache is another session
' value shared by SetCurVerCache, GetCurVerCache and GetRelevantVer. Failures are reported by
' adding "<LI>"-prefixed HTML fragments to a ByRef ErrMsg, so callers can collect several messages
' into one list.
Imports ADODB

Imports System.Web
Imports System.Web.UI
Imports Telerik.Web.UI

Imports ICSharpCode

Imports System.Data.OleDb
Imports System.XML
Imports System.Xml.Serialization

Imports BizCubeMain
Imports HTML2Text
Imports iContact
Imports iContact.iContact
Imports IGWebAppSecure.Main

Partial Module modKBCore

  ''' <summary>
  ''' UpdNuggetVersionStatus compares against this value case-insensitively, so "live" or "LIVE" are
  ''' refused as well.
  ''' </summary>
  Friend Const LiveStatus As String = "Live"

  ''' <summary>
  ''' No permission check here; RemoveTempSubscription does the check before calling this. Succeeds
  ''' only when at least one row was deleted.
  ''' </summary>
  Private Function RemoveTempSubscriptionEntry(ByVal TempID As Integer, ByVal ScopeID As String, ByVal ScopeType As String) As Boolean
    Return ExecSQLNonQuery("DELETE FROM tblKBTempSubscriptions WHERE TempID = " & TempID & " AND ScopeID = " & SQLQuotes(ScopeID, DBType.DBStringN) & " AND ScopeType = " & SQLQuotes(ScopeType, DBType.DBStringN)) > 0
  End Function

  ''' <summary>
  ''' Flag is filled with the stored flag, or with 0 when there is no row. The result is True only
  ''' for a positive flag, so a row whose Flag is 0 looks the same as no row.
  ''' </summary>
  Friend Function HasTempSubscriptionEntry(ByVal TempID As Integer, ByVal ScopeID As String, ByVal ScopeType As String, Optional ByRef Flag As SubscriptionFlag = SubscriptionFlag.None) As Boolean
    Flag = NZInt(ExecSQLScalar("SELECT TOP 1 Flag FROM tblKBTempSubscriptions WHERE TempID = " & TempID _
                                                                 & " AND ScopeID = " & SQLQuotes(ScopeID, DBType.DBStringN) _
                                                                 & " AND ScopeType = " & SQLQuotes(ScopeType, DBType.DBStringN)), 0)

    Return CInt(Flag) > 0
  End Function

  ''' <summary>
  ''' Changes the flag only on an existing row. This never inserts, so a missing row returns False
  ''' with no message added.
  ''' </summary>
  Friend Function SetTempSubscriptionFlag(ByVal TempID As Integer, ByVal ScopeID As String, ByVal Type As SubscriptionType, ByVal Flag As SubscriptionFlag, Optional ByRef ErrMsg As String = "") As Boolean
    If Not CanAccessTemp(TempID, SecPermission.EditSubscription) Then
      ErrMsg &= "<li>I'm sorry, you do not have the necessary permissions to edit subscriptions for this folio. Please check with your administrator for support."
      Return False
    End If
    Dim ScopeType As String = String.Empty
    ' A ScopeID of "12" for an individual gives ScopeType "R"; any Type other than Group or
    ' Individual leaves ScopeType empty and still runs the update.
    Select Case Type
      Case SubscriptionType.Group : ScopeType = "G"
      Case SubscriptionType.Individual
        If NZInt(ScopeID, 0) < 1 Then
          ' Uses = rather than &=, so this message replaces anything the caller had already put in
          ' ErrMsg.
          ErrMsg = "<li>The specified person's roleID is invalid" : Return False
        Else
          ScopeType = "R"
        End If
    End Select
    Return ExecSQLNonQuery("UPDATE tblKBTempSubscriptions SET Flag = " & Flag _
                                                  & " WHERE TempID = " & TempID _
                                                  & " AND ScopeID = " & SQLQuotes(ScopeID, DBType.DBStringN) _
                                                  & " AND ScopeType = " & SQLQuotes(ScopeType, DBType.DBStringN)) > 0
  End Function

  ''' <summary>
  ''' Returns -1 for a non-positive TempID or when View is denied; otherwise it returns whatever
  ''' ExecSQLDR returns, with rows in dt.
  ''' </summary>
  Friend Function GetTempSubscriptions(ByVal TempID As Integer, ByVal Type As SubscriptionType, ByRef dt As DataTable, Optional ByRef ErrMsg As String = "") As Integer
    If TempID <= 0 Then Return -1
    If Not CanAccessTemp(TempID, SecPermission.View) Then
      ErrMsg &= "<li>I'm sorry, you do not have the necessary permissions to view this folio. Please check with your administrator for support."
      Return -1
    End If
    Dim SQL As String = String.Empty

    Select Case Type
      ' FlagDesc maps Flag 1 to "Subscribed" and every other value to "Exclude".
      Case SubscriptionType.Group : SQL = "SELECT ScopeID, Flag, CASE WHEN Flag = 1 THEN 'Subscribed' ELSE 'Exclude' END AS FlagDesc " _
                                          & " FROM tblKBTempSubscriptions ts WHERE ScopeType = 'G' AND TempID = " & TempID _
                                          & " ORDER BY ScopeID"
      ' The inner join on PersonID relies on CreateTempSubscription having stored the person's ID,
      ' so individual rows stored with PersonID 0 or with no matching person drop out of this
      ' list.
      Case SubscriptionType.Individual : SQL = "SELECT ScopeID, DisplayName, Flag, CASE WHEN Flag = 1 THEN 'Subscribed' ELSE 'Exclude' END AS FlagDesc" _
                                               & " FROM tblKBTempSubscriptions tkbs INNER JOIN vwKBCtcPersons vctcp ON vctcp.PersonID = tkbs.PersonID WHERE ScopeType = 'R' AND TempID = " & TempID _
                               & " ORDER BY DisplayName"
    End Select
    Return ExecSQLDR(SQL, dt)
  End Function

  Friend Function CreateTempSubscription(ByVal TempID As Integer, ByVal ScopeID As String, ByVal Type As SubscriptionType, ByVal Flag As SubscriptionFlag, Optional ByRef ErrMsg As String = "") As Boolean
    Dim bRet As Boolean = False
    If Not CanAccessTemp(TempID, SecPermission.EditSubscription) Then
      ErrMsg &= "<LI>I'm sorry, you do not have the necessary permissions to edit subscriptions for this folio. Please check with your administrator for support."
      Return False
    End If
    Dim ScopeType As String = String.Empty
    Dim PersonID As Integer
    Select Case Type
      ' Group rows carry PersonID 0, because only individual ("R") rows are joined to persons when
      ' listed.
      Case SubscriptionType.Group : ScopeType = "G" : PersonID = 0
      Case SubscriptionType.Individual
        If NZInt(ScopeID, 0) < 1 Then
          ErrMsg = "<LI>The specified person's roleID is invalid" : Return False
        Else
          ScopeType = "R"
          ' ScopeID holds a role ID, so it is converted to a person ID for the join used by
          ' GetTempSubscriptions.
          PersonID = GetPersonID(NZInt(ScopeID, 0), Nothing)
        End If
    End Select
    ' Every subscription created here uses the "Email" channel.
    bRet = AddTempSubscriptionEntry(TempID, ScopeID, ScopeType, PersonID, "Email", Flag, ErrMsg)
    Return bRet
  End Function

  ''' <summary>
  ''' Resolves the scope type the same way as CreateTempSubscription, so the delete matches the
  ''' ScopeType that was stored.
  ''' </summary>
  Friend Function RemoveTempSubscription(ByVal TempID As Integer, ByVal ScopeID As String, ByVal Type As SubscriptionType, Optional ByRef ErrMsg As String = "") As Boolean
    Dim bRet As Boolean = False
    If Not CanAccessTemp(TempID, SecPermission.EditSubscription) Then
      ErrMsg &= "<LI>I'm sorry, you do not have the necessary permissions to edit subscriptions for this folio. Please check with your administrator for support."
      Return False
    End If
    Dim ScopeType As String = String.Empty
    Select Case Type
      Case SubscriptionType.Group : ScopeType = "G"
      Case SubscriptionType.Individual
        If NZInt(ScopeID, 0) < 1 Then
          ErrMsg = "<LI>The specified person's roleID is invalid" : Return False
        Else
          ScopeType = "R"
        End If
    End Select
    bRet = RemoveTempSubscriptionEntry(TempID, ScopeID, ScopeType)
    Return bRet
  End Function

  ''' <summary>
  ''' Returns the Target text stored for one permission on a temp copy. It returns "" when TempID is
  ''' not positive or no row exists, and it performs no access check.
  ''' </summary>
  Friend Function GetTempNuggetSecurity(ByVal TempID As Integer, ByVal Permission As SecPermission) As String
    Dim Target As String = ""

    If TempID > 0 Then
      Dim SQL As String = "SELECT Target FROM tblKBTempNuggetSecurity" _
                          & " WHERE TempID = " & TempID _
                          & " AND Permission = " & Permission
      Target = NZStr(ExecSQLScalar(SQL), "")
    End If

    Return Target
  End Function

  ''' <summary>
  ''' Requires SecurityAll on the temp copy. It only updates an existing (TempID, Permission) row
  ''' and never inserts one, so a missing row ends in the "Unable to apply" message.
  ''' </summary>
  Friend Function UpdTempNuggetSecurity(ByVal TempID As Integer, ByVal Permission As SecPermission, _
                                       ByVal Target As String, _
                                       Optional ByRef ErrMsg As String = "") As Boolean
    Dim fld As String
    Dim ret As Boolean = False

    If TempID > 0 Then

      If Not CanAccessTemp(TempID, SecPermission.SecurityAll) Then
        ErrMsg &= "<LI>You do not have permissions to configure security for this folio."
      Else
        fld = String.Empty
        AddUpdField(fld, Target, "Target", DBType.DBStringN, True)

        ' If AddUpdField produced nothing, ret stays False and the failure message below is added.
        If Len(fld) > 0 Then
          If ExecSQLNonQuery("UPDATE tblKBTempNuggetSecurity SET " & fld _
                             & " WHERE TempID=" & TempID _
                             & " AND Permission=" & Permission) > 0 Then

            ret = True
            ' The key is logged as "TempID|Permission", for example "42|3".
            LogChanges("tblKBTempNuggetSecurity", TempID & "|" & Permission, "Update", "")
          End If
        End If
        If Not ret Then
          ' The permission is reported by its enum name, not its number.
          ErrMsg &= "<LI>Folio Security: Unable to apply security settings for " & [Enum].GetName(GetType(SecPermission), Permission)
        End If
      End If
    End If
    Return ret
  End Function

  ''' <summary>
  ''' The session's "RecipientString" is added to the SQL as a WHERE fragment after AND, so it must
  ''' be a complete SQL condition. When it is empty, the result is False even for an administrator,
  ''' because IsNuggetAdmin is only consulted after a failed row lookup.
  ''' </summary>
  Friend Function CanAccessTemp(ByVal TempID As Integer, ByVal Permission As SecPermission) As Boolean
    Dim SQL As String
    Dim UsrStr As String

    UsrStr = HttpContext.Current.Session("RecipientString")
    If Len(UsrStr) < 1 Then Return False

    SQL = "SELECT TOP 1 TempID FROM tblKBTempNuggetSecurity WHERE TempID=" & TempID _
          & " AND Permission=" & Permission _
          & " AND " & UsrStr
    If ExecSQLScalar(SQL) > 0 Then
      Return True
    Else
      ' A user with no matching security row may still get access as a nugget administrator.
      Return IsNuggetAdmin()
    End If
  End Function

  ''' <summary>
  ''' Same rule as the single-permission overload, but any one of the permissions is enough.
  ''' </summary>
  Friend Function CanAccessTemp(ByVal TempID As Integer, ByVal Permission As SecPermission, _
                             ByVal Permission2 As SecPermission) As Boolean
    Dim SQL As String
    Dim UsrStr As String

    UsrStr = HttpContext.Current.Session("RecipientString")
    If Len(UsrStr) < 1 Then Return False

    SQL = "SELECT TOP 1 TempID FROM tblKBTempNuggetSecurity WHERE TempID=" & TempID _
          & " AND (Permission=" & Permission _
          & " OR Permission=" & Permission2 _
          & ") AND " & UsrStr
    If ExecSQLScalar(SQL) > 0 Then
      Return True
    Else
      Return IsNuggetAdmin()
    End If
  End Function

  ''' <summary>
  ''' Three-permission variant; a row for any of the three grants access.
  ''' </summary>
  Friend Function CanAccessTemp(ByVal TempID As Integer, ByVal Permission As SecPermission, _
                             ByVal Permission2 As SecPermission, ByVal Permission3 As SecPermission) As Boolean
    Dim SQL As String
    Dim UsrStr As String

    UsrStr = HttpContext.Current.Session("RecipientString")
    If Len(UsrStr) < 1 Then Return False

    SQL = "SELECT TOP 1 TempID FROM tblKBTempNuggetSecurity WHERE TempID=" & TempID _
          & " AND (Permission=" & Permission _
          & " OR Permission=" & Permission2 _
          & " OR Permission=" & Permission3 _
          & ") AND " & UsrStr
    If ExecSQLScalar(SQL) > 0 Then
      Return True
    Else
      Return IsNuggetAdmin()
    End If
  End Function

  Friend Function GenTargetSpecialTagParserSQL(ByVal Fieldname As String, ByVal PrefixPattern As String, ByVal SuffixPattern As String) As String
    Return Replace(" CASE WHEN CHARINDEX(" & SQLQuotes(PrefixPattern, DBType.DBStringN) & ", @fld) > 0 THEN REPLACE(@fld, SUBSTRING(@fld, CHARINDEX(" & SQLQuotes(PrefixPattern, DBType.DBStringN) _
                                                        & ", @fld), CHARINDEX(" & SQLQuotes(SuffixPattern, DBType.DBStringN) _
                                                        & ", SUBSTRING(@fld, CHARINDEX(" & SQLQuotes(PrefixPattern, DBType.DBStringN) & ", @fld), LEN(@fld)))), " _
                                                        & SQLQuotes(PrefixPattern & GetCurrentUserName() & SuffixPattern, DBType.DBStringN) _
                                                        & ") " _
                                                        & " ELSE @fld END", "@fld", Fieldname)
  End Function

  ''' <summary>
  ''' A fixed form of GenTargetSpecialTagParserSQL using "c{" and "}". The SUBSTRING length is the
  ''' position of "}" counted from "c{", so the closing brace is included in the replaced text.
  ''' </summary>
  Friend Function GenCreatorParserSQL(ByVal Fieldname As String) As String
    Return Replace(" CASE WHEN CHARINDEX('c{', @fld) > 0 THEN REPLACE(@fld, SUBSTRING(@fld, CHARINDEX('c{', @fld), CHARINDEX('}', SUBSTRING(@fld, CHARINDEX('c{', @fld), LEN(@fld)))), " & SQLQuotes("c{" & GetCurrentUserName() & "}", DBType.DBStringN) & ")" & " ELSE @fld END ", "@fld", Fieldname)
  End Function

  ''' <summary>
  ''' Passing Nothing for Version writes "Version = Version", which keeps the stored version and
  ''' changes only InfoID.
  ''' </summary>
  Private Function DesignateTempSlotTo(ByVal TempID As Integer, ByVal InfoID As Integer, ByVal Version As String) As Boolean
    Return ExecSQLNonQuery("UPDATE tblKBTempNuggets SET InfoID = " & InfoID _
                       & ", Version = " & IIf(Version Is Nothing, "Version", SQLQuotes(Version, DBType.DBStringN)) _
                       & " WHERE TempID = " & TempID) > 0
  End Function

  ''' <summary>
  ''' When no row exists, InfoID and Version keep the values the caller passed in. The result is
  ''' True only when InfoID is positive and Version is not empty.
  ''' </summary>
  Friend Function ChkIfTempSlotDesignated(ByVal TempID As Integer, _
                                          Optional ByRef InfoID As Integer = -1, Optional ByRef Version As String = "", _
                                          Optional ByRef ErrMsg As String = "") As Boolean
    Dim dt As DataTable = Nothing
    If ExecSQLDR("SELECT InfoID, Version FROM tblKBTempNuggets WHERE TempID = " & TempID, dt) > 0 Then
      InfoID = NZInt(dt.Rows(0).Item("InfoID"), 0)
      Version = NZStr(dt.Rows(0).Item("Version"), "")
    End If
    Return InfoID > 0 And Len(Version) > 0
  End Function

  ''' <summary>
  ''' Lists folios in the template category (TemplateNuggetCatID). Non-admins, when WithAccessOnly
  ''' is set, see only folios where their RecipientString matches a View or Edit security row.
  ''' Titles of length 0 or 1 are shown as "[No Title]".
  ''' </summary>
  Friend Function ListTemplateNuggets(ByRef dt As DataTable, Optional ByVal WithAccessOnly As Boolean = True, Optional ByVal LiveOnly As Boolean = True) As Boolean
    Dim SQL As String
    If WithAccessOnly And Not IsNuggetAdmin() Then
      ' DISTINCT is needed because a user can match several security rows, for example both View
      ' and Edit, for the same folio.
      SQL = "SELECT DISTINCT tkbn.InfoID, (CASE WHEN len(tkbn.Title) > 1 THEN tkbn.Title ELSE '[No Title]' END) AS Title" _
            & " FROM tblKBNuggets tkbn INNER JOIN tblKBNuggetSecurity tkbns ON tkbn.InfoID = tkbns.InfoID" _
            & " AND tkbns.Permission IN (" & SecPermission.View & "," & SecPermission.Edit & ")" _
            & " AND " & HttpContext.Current.Session("RecipientString") _
            & " INNER JOIN tblKBNuggetCategory tkbnc ON tkbnc.InfoID = tkbn.InfoID" _
            & " AND tkbnc.CategoryID = " & TemplateNuggetCatID _
                    & IIf(LiveOnly, " WHERE LEN(ISNULL(tkbn.LatestVer,'')) > 0", "") _
            & " ORDER BY Title"
    Else
      SQL = "SELECT tkbn.InfoID, (CASE WHEN len(tkbn.Title) > 1 THEN tkbn.Title ELSE '[No Title]' END) AS Title" _
            & " FROM tblKBNuggets tkbn" _
            & " INNER JOIN tblKBNuggetCategory tkbnc ON tkbnc.InfoID = tkbn.InfoID" _
            & " AND tkbnc.CategoryID = " & TemplateNuggetCatID _
                    & IIf(LiveOnly, " WHERE LEN(ISNULL(tkbn.LatestVer,'')) > 0", "") _
            & " ORDER BY Title"
    End If
    Return ExecSQLDR(SQL, dt) > 0
  End Function

  ''' <summary>
  ''' Increments the last run of digits in a version string and keeps everything before and after
  ''' it. For "A9B12", the scan from the end counts "2" and "1" and stops at "B" (NoLoc 3), so
  ''' OldStr is "12" and the result is "A9B13". For "v3a", the trailing "a" is skipped and the
  ''' result is "v4a".
  ''' </summary>
  Friend Function FuzzyGenNewVersionNo(ByVal CurVersion As String, Optional ByVal DefaultNewVer As String = "[Please enter a new Version No]") As String
    Dim DigitCnt As Short = 0
    Dim NoLoc As Short = Len(CurVersion)
    While NoLoc >= 1
      If IsNumeric(Mid(CurVersion, NoLoc, 1)) Then
        DigitCnt += 1
      Else
        ' Non-digits are skipped until the first digit is found, which lets a trailing suffix
        ' survive the increment.
        If DigitCnt > 0 Then Exit While
      End If
      NoLoc -= 1
    End While

    Dim OldStr As String = Mid(CurVersion, NoLoc + 1, DigitCnt)
    ' A string with no digits, or an empty string, gives DefaultNewVer.
    If Len(OldStr) > 0 Then
      Dim NewNo As Integer = CInt(OldStr) + 1
      ' PadLeft keeps leading zeros ("09" becomes "10", "007" becomes "008") but does not
      ' truncate, so "99" becomes "100". Replace with a start position returns only the text from
      ' NoLoc+1 onward, which is why Left(CurVersion, NoLoc) is added back in front.
      Return Left(CurVersion, NoLoc) & Replace(CurVersion, OldStr, CStr(NewNo).PadLeft(Len(OldStr), "0"), NoLoc + 1)
    Else
      Return DefaultNewVer
    End If
  End Function

  ''' <summary>
  ''' Copies a folio by checking out its current version as a new-folio temp copy and then checking
  ''' that copy straight back in. The new InfoID and Version come back through the ByRef arguments.
  ''' </summary>
  Friend Function CloneNugget(ByVal CloneFromInfoID As Integer, ByRef InfoID As Integer, ByRef Version As String, ByRef ErrMsg As String) As Boolean
    Dim bRet As Boolean = False
    If Not CanAccess(CloneFromInfoID, SecPermission.Edit, SecPermission.SecurityAll) Then
      ErrMsg &= "<LI>I'm sorry you do not have permissions to attach / edit this folio. Please check with your administrator."
      ModuleLog("CloneNugget No Permission CloneFromInfoID:" & CloneFromInfoID, SeverityLvl.ErrorNotify, False, False)
    Else
      ' Passing True bypasses the session version cache, so the version is looked up fresh for
      ' this InfoID.
      Dim curVer As String = GetRelevantVer(CloneFromInfoID, True)
      Dim TempID As Integer = CheckOutNugget(CloneFromInfoID, curVer, NuggetProtocol.NewInfoNugget, -1, Nothing, ErrMsg)
      If TempID > 0 Then
        bRet = CheckInNugget(TempID, NuggetProtocol.NewInfoNugget, InfoID, Version, ErrMsg)
      Else
        ErrMsg &= "<LI>Unable to check out when creating a new folio"
      End If
    End If
    Return bRet
  End Function

  ''' <summary>
  ''' Stores "InfoID|Version" in the session; GetCurVerCache splits the same format.
  ''' </summary>
  Friend Sub SetCurVerCache(ByVal InfoID As Integer, ByVal Version As String)
    HttpContext.Current.Session("CurVerCache") = InfoID & "|" & Version
  End Sub

  ''' <summary>
  ''' Returns False, leaving InfoID and Version untouched, when the session value does not split
  ''' into exactly two parts.
  ''' </summary>
  Friend Function GetCurVerCache(ByRef InfoID As Integer, ByRef Version As String) As Boolean
    Dim ret As Boolean = False
    Dim a() As String = Split(HttpContext.Current.Session("CurVerCache"), "|")
    ret = a.Length = 2
    If Not ret Then Exit Function

    InfoID = NZInt(a(0), 0)
    Version = NZStr(a(1), "")

    Return ret
  End Function

  ''' <summary>
  ''' Order of lookup: the session cache (only when its InfoID matches), then the latest live
  ''' version, then, for users with Edit or SecurityAll, the latest version of any status. Users
  ''' without those permissions get "" when nothing is live.
  ''' </summary>
  Friend Function GetRelevantVer(ByVal InfoID As Integer, Optional ByVal bIgnoreCache As Boolean = False) As String
    Dim cInfoID As Integer
    Dim cVer As String = String.Empty

    If Not bIgnoreCache AndAlso GetCurVerCache(cInfoID, cVer) AndAlso cInfoID = InfoID Then Return cVer

    Dim Version As String = GetLatestLiveVersion(InfoID)
    If Len(Version) < 1 _
        AndAlso CanAccess(InfoID, SecPermission.Edit, SecPermission.SecurityAll) Then
      Version = GetLatestVersion(InfoID)
    End If
    Return Version
  End Function

  ''' <summary>
  ''' Requires Edit. EffectDateFrom is always written. A ToDate equal to NullDate writes an empty
  ''' EffectDateTo instead of a date, so an open-ended range can be stored.
  ''' </summary>
  Friend Function UpdNuggetVersion(ByVal InfoID As Integer, ByVal Version As String, ByVal FromDate As Date, ByVal ToDate As Date, _
                                   Optional ByRef ErrMsg As String = "") As Boolean
    Dim fld As String
    Dim bRet As Boolean = False
    If Not CanAccess(InfoID, SecPermission.Edit) Then
      ErrMsg &= "<LI>I'm sorry, you do not have the necessary permissions to edit this folio. Please check with your administrator for support."
      Return bRet
    End If

    fld = String.Empty
    AddUpdField(fld, FromDate, "EffectDateFrom", DBType.DBShortDateTime, False)
    If ToDate = NullDate Then
      AddUpdField(fld, Nothing, "EffectDateTo", DBType.DBShortDateTime, True)
    Else
      AddUpdField(fld, ToDate, "EffectDateTo", DBType.DBShortDateTime, False)
    End If

    If Len(fld) > 0 Then
      If ExecSQLNonQuery("UPDATE tblKBNuggetVersions SET " & fld _
                         & " WHERE InfoID=" & InfoID _
                         & " AND Version=" & SQLQuotes(Version, DBType.DBStringN)) > 0 Then
        bRet = True
        LogChanges("tblKBNuggetVersions", InfoID & "|" & Version, "Update", "")
      End If
    End If
    Return bRet
  End Function

  ''' <summary>
  ''' Any status except Live can be set here. Live is refused so that it can only be reached through
  ''' the approval criteria.
  ''' </summary>
  Friend Function UpdNuggetVersionStatus(ByVal InfoID As Integer, ByVal Version As String, ByVal Status As String, _
                                  Optional ByRef ErrMsg As String = "") As Boolean
    Dim fld As String
    Dim bRet As Boolean = False
    If Not CanAccess(InfoID, SecPermission.Edit) Then
      ErrMsg &= "<LI>I'm sorry, you do not have the necessary permissions to edit this folio. Please check with your administrator for support."
    ElseIf StrComp(Status, modKBCore.LiveStatus, CompareMethod.Text) = 0 Then
      ErrMsg &= "<LI>To make this folio LIVE, you have to satisfy the approval criteria first."
    Else
      fld = String.Empty
      AddUpdField(fld, Status, "Status", DBType.DBStringN, True)

      If Len(fld) > 0 Then
        If ExecSQLNonQuery("UPDATE tblKBNuggetVersions SET " & fld _
                           & " WHERE InfoID=" & InfoID _
                           & " AND Version=" & SQLQuotes(Version, DBType.DBStringN)) > 0 Then
          'live approval needs to be re-approved
          ResetNuggetApprovals(InfoID, Version, ErrMsg)

          bRet = True
          LogChanges("tblKBNuggetVersions", InfoID & "|" & Version, "Update", "")
        End If
      End If
    End If
    Return bRet
  End Function

  ''' <summary>
  ''' Either View or Edit permission is enough to read a version's details. The guard runs before
  ''' _GetNuggetVersion fills the ByRef outputs, so they stay unchanged on a non-positive InfoID or
  ''' a denied request.
  ''' </summary>
  Friend Function GetNuggetVersion(ByVal InfoID As Integer, ByVal Version As String, _
                            ByRef Status As String, ByRef CreatedBy As Integer, ByRef CreatedOn As Date, _
                            ByRef PostedBy As Integer, ByRef PostedOn As Date, _
                            ByRef EffectiveDateFrom As Date, ByRef EffectiveDateTo As Date, _
                            Optional ByRef ErrMsg As String = "") As Boolean
    If InfoID <= 0 Then Return False

    If Not CanAccess(InfoID, SecPermission.View, SecPermission.Edit) Then
      ErrMsg &= "<LI>I'm sorry, you do not have the necessary permissions to view this folio. Please check with your administrator for support."
      Return False
    End If

    Return _GetNuggetVersion(InfoID, Version, Status, CreatedBy, CreatedOn, PostedBy, PostedOn, EffectiveDateFrom, EffectiveDateTo, ErrMsg)
  End Function

End Module
