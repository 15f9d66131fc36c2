#Region "Imports"
Imports System.Web
Imports System.IO
Imports System.Data.SqlClient
Imports System.Web.Security.AntiXss
Imports System.Text.RegularExpressions

Imports BizCubeMain
Imports GlobalSearch
Imports PetersDatePackage
Imports iContact.iContact
Imports iContact.iContactPickerTextBox
Imports IGWebAppSecure.Main
Imports KBAPI
Imports System.Security.Permissions

Imports System.Net.Mail
#End Region

Partial Module modKBCore
    'Workflow status (Nugget Management)
    'Constant    Value

#Region "Application Workflow Functions - Nugget"
    ''' <summary>
    ''' Reminders go to the version's creator (CreatedBy) and to every row in the approval list. Only
    ''' the approval-list reminders decide the result: True needs at least one of them to be
    ''' created.
    ''' </summary>
    Friend Function NotifyOfLive(ByVal InfoID As Integer, ByVal VerNo As String, ByVal ApprovalBy As Integer, Optional ByRef ErrMsg As String = "") As Boolean
        NotifyOfLive = False
        Dim dt As DataTable
        Dim Subject As String, FolioLink As String
        Dim MailBody As String, Body As String


        Dim NuggetName As String = String.Empty, Type As String = "", Template As String = "", LatestVer As String = "", ReqdApprovalCnt As Short
        Call GetNugget(InfoID, NuggetName, Type, Template, LatestVer, ReqdApprovalCnt, "", ErrMsg)

        Dim CreatedBy As Integer, Status As String = "", MaskAuthor As Short, CreatedOn As Date = #12:00:00 AM#, ReviewBy As Integer = 0, PostedOn As Date = #12:00:00 AM#, EffectDateFrom As Date = #12:00:00 AM#, EffectDateTo As Date = #12:00:00 AM#
        Call GetNuggetVersion(InfoID, VerNo, Status, CreatedBy, CreatedOn, ReviewBy, PostedOn, EffectDateFrom, EffectDateTo, ErrMsg)

        FolioLink = GetAbsPath(True, True) & "/iKB/InfoNugget/NuggetView.aspx?iid=" & InfoID & "&g=Review&pg=1&s=1&d=&vn=" & VerNo
        Body = GetDisplayName(ApprovalBy) & " has approved [" & NuggetName & "] Ver. " & VerNo & " and it is now 'Live'. You may access the folio <a href='" & FolioLink & "'>here</a>"
        ' Type, Template and ReviewBy still hold values from the lookups above, so they are
        ' cleared before SendMailInit2. The reminders then use MailBody as that call leaves it.
        MailBody = String.Empty : Type = "" : Template = "" : ReviewBy = 0 : Subject = ""
        SendMailInit2("", Type, Template, ReviewBy, MailBody, Subject, False, "", 1)
        Call CreateReminderToLoginID(CreatedBy, PickerType.PersonSearch, "Notification of Live: " & NuggetName, Body,
                                     "Email", Nothing, Format(Now, "dd MMM yyyy HH:mm"), MailBody, Nothing, Nothing, Nothing, Nothing, "Default", "")

        dt = Nothing : Dim dr As DataRow
        If GetNuggetApprovalDT(InfoID, VerNo, dt, "") > 0 Then
            ' i and SentCnt are Short. More than 32,767 approval rows, or reminder results summing past
            ' that, overflow.
            Dim i As Short, SentCnt As Short = 0
            For i = 0 To dt.Rows.Count - 1
                SentCnt += CreateReminderToLoginID(NZStr(dt.Rows(i).Item("ApprovalBy")), PickerType.PersonSearch, "Notification of Live: " & NuggetName, Body,
                                            "Email", Nothing, Format(Now, "dd MMM yyyy HH:mm"), MailBody, Nothing, Nothing, Nothing, Nothing, "Default", "")
            Next
            ' Both failure branches add the same message, whether the list is empty or no reminder
            ' was created.
            If SentCnt > 0 Then
                NotifyOfLive = True
            Else
                ErrMsg = ErrMsg & "<LI>There is currently no one in the approving persons list"
            End If
        Else
            ErrMsg = ErrMsg & "<LI>There is currently no one in the approving persons list"
        End If
    End Function

    ''' <summary>Get the default body for application reminders for review/approval</summary>
    Friend Function GetApprovalMainBody() As String
        Dim strBody As String = "{DispName} has kindly requested for your comments and approval for the following folio. " & _
                        "Please view the details <a href='{URL}'>here</a>"
        ' A Description stored under ApprovalMail/MainMsg replaces the built-in text. The built-in
        ' text is used only when the lookup yields nothing.
        GetApprovalMainBody = NZStr(ExecSQLScalar("SELECT [Description] FROM tblKBLookup WHERE LookupCat = 'ApprovalMail' AND LookupKey = 'MainMsg'"), strBody)
    End Function

    ''' <summary>Formats the body of the application reminders for review/approval</summary>
    ''' <param name="Msg"></param>
    ''' <param name="Requester"></param>
    ''' <param name="URL"></param>
    ''' <returns>Formatted message</returns>
    Friend Function FormatApprovedMainBody(ByVal Msg As String, ByVal Requester As String, ByVal URL As String) As String
        ' Requester is substituted first, so a requester text containing {URL} or {URLPath} is
        ' expanded too. {URL} and {URLPath} do not overlap, so their order does not matter.
        FormatApprovedMainBody = Replace(Msg, "{DispName}", Requester)
        FormatApprovedMainBody = Replace(FormatApprovedMainBody, "{URL}", URL)
        ' {URLPath} always uses http, with AppName joined directly after AppIP.
        FormatApprovedMainBody = Replace(FormatApprovedMainBody, "{URLPath}", "http://" & AppIP & AppName)
    End Function

    ''' <summary>Get the default body for application reminders for review/approval</summary>
    Friend Function GetApprovedMainBody() As String
        Dim strBody As String = "{DispName} has kindly requested for your comments and approval for the following folio. Please view the details <a href='{URL}'>here</a><BR>" & _
                        "You may also access the folio at the following URL {URL}"
        ' This reads the same lookup row as GetApprovalMainBody. When that row exists, both return
        ' identical text; only the built-in fallback differs.
        GetApprovedMainBody = NZStr(ExecSQLScalar("SELECT [Description] FROM tblKBLookup WHERE LookupCat = 'ApprovalMail' AND LookupKey = 'MainMsg'"), strBody)
    End Function

    ''' <summary>Formats the body of the application reminders for review/approval</summary>
    ''' <param name="Msg"></param>
    ''' <param name="Requester"></param>
    ''' <param name="URL"></param>
    ''' <returns>Formatted message</returns>
    Friend Function FormatApprovalMainBody(ByVal Msg As String, ByVal Requester As String, ByVal URL As String) As String
        ' Same substitutions as FormatApprovedMainBody; keep the two in step.
        FormatApprovalMainBody = Replace(Msg, "{DispName}", Requester)
        FormatApprovalMainBody = Replace(FormatApprovalMainBody, "{URL}", URL)
        FormatApprovalMainBody = Replace(FormatApprovalMainBody, "{URLPath}", "http://" & AppIP & AppName)
    End Function
#End Region

#Region "Application Core Functions - Subscriptions"
    ''' <summary>Returns a DataTable that contains the list of people subscribed to this Nugget</summary>
    ''' <param name="InfoID">The Information Nugget</param>
    ''' <param name="ErrMsg">please add error messages here</param>
    ''' <returns>DataTable</returns>
    ''' <remarks>Possible returns
    '''-1 : Invalid InfoID
    ''' 0 : No Problem, But No results returned
    '''>0 : Number of rows returned.
    ''' </remarks>
    Friend Function GetSubscriptions(ByVal InfoID As Integer, ByVal Type As SubscriptionType, ByRef dt As DataTable, Optional ByRef ErrMsg As String = "") As Integer
        ' Returns -1 for InfoID of zero or less. Returns 0 with a message when the caller lacks
        ' View permission, before any query runs.
        GetSubscriptions = 0
        If InfoID <= 0 Then Return -1
        If Not CanAccess(InfoID, SecPermission.View) Then
            ErrMsg &= "<LI>I'm sorry, you do not have the necessary permissions to view this folio. Please check with your administrator for support."
            Exit Function
        End If
        Dim SQL As String = String.Empty
        ' Only Group and Individual build a query. For any other type, SQL stays empty when it
        ' reaches ExecSQLDR.
        Select Case Type
            Case SubscriptionType.Group
                ' Flag 1 shows as Subscribed; every other value shows as Exclude.
                SQL = "SELECT ScopeID, Flag, CASE WHEN Flag = 1 THEN 'Subscribed' ELSE 'Exclude' END AS FlagDesc  " & _
                        "FROM tblKBSubscriptions ts WHERE ScopeType = 'G' AND InfoID = " & InfoID & " " & _
                        "ORDER BY ScopeID"
            Case SubscriptionType.Individual
                ' The join is on PersonID, not ScopeID. Individual rows with no matching person in
                ' vwKBCtcPersons are left out.
                SQL = "SELECT ScopeID, DisplayName, Flag, CASE WHEN Flag = 1 THEN 'Subscribed' ELSE 'Exclude' END AS FlagDesc " & _
                        "FROM tblKBSubscriptions tkbs INNER JOIN vwKBCtcPersons vctcp ON vctcp.PersonID = tkbs.PersonID " & _
                        "WHERE ScopeType = 'R' AND InfoID = " & InfoID & " " & _
                        "ORDER BY DisplayName"
        End Select
        GetSubscriptions = ExecSQLDR(SQL, dt)
    End Function

    Friend Function UnsubscribeFromInfoNugget(ByVal InfoID As Integer) As Boolean
        UnsubscribeFromInfoNugget = False

        ' The existing row is deleted first because a second insert for the same scope fails as a
        ' duplicate. ScopeID here is the current login ID.
        RemoveSubscriptionEntry(InfoID, GetCurrentLoginID, "R")
        'Exclude each one
        AddSubscriptionEntry(InfoID, GetCurrentLoginID, "R", GetCurrentPersonID, "Email", SubscriptionFlag.Exclude)

        ' Always returns True; the outcome of the delete and the insert is not checked.
        Return True
    End Function

    ''' <summary>Add a Subscription entry</summary>
    ''' <param name="InfoID">The Information Nugget</param>
    ''' <param name="ScopeID">The Group or Individual ID (based on ScopeType)</param>
    ''' <param name="ScopeType">Scope of Subscription (System.String)
    ''' <list type="bullet">
    ''' <item>"G" - Group Login ID *</item>
    ''' <item>"R" - Person ID *</item>
    ''' <item>"F" - Within Audit trail folder path *</item>
    ''' </list>
    '''* Optionally specify in tblKBSystemSettings: [SecuritySystemName] if database is shared</param>
    ''' <param name="PersonID">The Person setting this configuration</param>
    ''' <param name="Medium">The medium in which a recipient would like to receive their updates</param>
    ''' <param name="ErrMsg">Error Messages</param>
    ''' <returns>Boolean</returns>
    Private Function AddSubscriptionEntry(ByVal InfoID As Integer, ByVal ScopeID As String, ByVal ScopeType As String, ByVal PersonID As Integer, ByVal Medium As String, Optional ByVal Flag As SubscriptionFlag = SubscriptionFlag.Include, Optional ByRef ErrMsg As String = "") As Boolean
        ' Flag is written as the enum's numeric value.
        Dim SQL As String = "INSERT INTO tblKBSubscriptions (InfoID, ScopeID, ScopeType, PersonID, Medium, Flag) VALUES (" & _
         InfoID & ", " & SQLQuotes(ScopeID) & ", " & SQLQuotes(ScopeType) & ", " & PersonID & _
         ", " & SQLQuotes(Medium) & ", " & Flag & ")"
        AddSubscriptionEntry = (ExecSQLNonQuery(SQL) > 0)
        ' A failed insert counts as a duplicate only when a matching entry is found. Any ScopeType
        ' other than "G" is reported as a person.
        If Not AddSubscriptionEntry Then
            'Cannot add duplicates
            If HasTempSubscriptionEntry(InfoID, ScopeID, ScopeType, SubscriptionFlag.None) Then
                ErrMsg &= "<LI>The " & IIf(ScopeType = "G", "group", "person") & " is already subscribed"
            Else
                ErrMsg &= "<LI>Unable to add the subscription"
            End If
        End If
    End Function

    ''' <summary>Remove a Subscription entry</summary>
    ''' <param name="InfoID">The Information Nugget</param>
    ''' <param name="ScopeID">The Group or Individual ID (based on ScopeType)</param>
    ''' <param name="ScopeType">Scope of Subscription </param>
    ''' <remarks>
    '''* Scope Type       ScopeID
    '''* "G"              Login ID
    '''* "R"              Person ID
    ''' </remarks>
    Private Function RemoveSubscriptionEntry(ByVal InfoID As Integer, ByVal ScopeID As String, ByVal ScopeType As String) As Boolean
        Dim SQL As String = "DELETE FROM tblKBSubscriptions WHERE InfoID = " & InfoID & " AND ScopeID = " & SQLQuotes(ScopeID) & _
         " AND ScopeType = " & SQLQuotes(ScopeType)
        ' False only means no row was deleted, which UnsubscribeFromInfoNugget treats as normal.
        RemoveSubscriptionEntry = (ExecSQLNonQuery(SQL) > 0)
    End Function

    ''' <summary>Check if a subscription entry exist. If Yes, return associated Flag</summary>
    ''' <param name="InfoID">The Information Nugget</param>
    ''' <param name="ScopeID">The Group or Individual ID (based on ScopeType)</param>
    ''' <param name="ScopeType">Scope of Subscription </param>
    ''' <param name="Flag">The specific recipient's subscription configuration</param>
    ''' <returns>Boolean</returns>
    Friend Function HasSubscriptionEntry(ByVal InfoID As Integer, ByVal ScopeID As String, ByVal ScopeType As String, ByRef Flag As SubscriptionFlag) As Boolean
        ' TOP 1 has no ORDER BY, so if several rows share the scope, the Flag returned is not
        ' fixed.
        Flag = NZInt(ExecSQLScalar("SELECT TOP 1 Flag FROM tblKBSubscriptions WHERE InfoID = " & InfoID & " AND ScopeID = " & SQLQuotes(ScopeID) & _
         " AND ScopeType = " & SQLQuotes(ScopeType)))
        ' Only a stored Flag above zero counts as an existing entry.
        HasSubscriptionEntry = (Flag > 0)
    End Function
#End Region

    ''' <summary>Logs the Nugget that was viewed</summary>
    ''' <param name="LoginID">The currently logged in user</param>
    ''' <param name="FileID">If the specific file id which was clicked to view</param>
    ''' <param name="InfoID">The Nugget being viewed</param>
    ''' <param name="Version">The Nugget version</param>
    Friend Sub LogUsage(ByVal LoginID As Integer, ByVal FileID As Integer, ByVal InfoID As Integer, ByVal Version As String)
        ' Needs an active request with session state, because HttpContext.Current.Session supplies
        ' the SessionID.
        Dim SQL As String = "INSERT INTO tblKBUsageLogs (LoginID, FileID, InfoID, Version, SessionID) VALUES (" _
                             & LoginID & ", " & _
                             FileID & ", " & _
                             InfoID & ", " & _
                             SQLQuotes(Version) & ", " & SQLQuotes(HttpContext.Current.Session.SessionID) & ")"
        ExecSQLNonQuery(SQL)
    End Sub

#Region "Security"

    Friend Function GetNuggetSecurity(ByVal InfoID As Integer, ByVal Permission As SecPermission) As String
        GetNuggetSecurity = ""
        ' An InfoID of zero or less returns an empty string without a query. No permission check
        ' is made here.
        If InfoID <= 0 Then Exit Function
        GetNuggetSecurity = NZStr(ExecSQLScalar("SELECT Target FROM tblKBNuggetSecurity WHERE InfoID = " & _
            InfoID & " AND Permission = " & Permission))
    End Function

    ''' <summary>Store the security settings for the Information Nugget</summary>
    ''' <param name="InfoID">The Information Nugget</param>
    ''' <param name="Permission">SecPermission</param>
    ''' <param name="Target">IGSecurity Target</param>
    ''' <param name="ErrMsg">please add error messages here</param>
    ''' <returns>Integer</returns>
    ''' <remarks>Validate
    '''	    Valid InfoID
    '''     Edit Permissions to this Nugget
    '''     Valid SecPermission value: SecPermission.SecurityView, SecPermission.SecurityEdit, SecPermission.SecurityAll are valid
    ''' </remarks>
    Friend Function UpdNuggetSecurity(ByVal InfoID As Integer, ByVal Permission As SecPermission, ByVal Target As String, Optional ByRef ErrMsg As String = "") As Boolean
        Dim SQL As String
        UpdNuggetSecurity = False
        ' An InfoID of zero or less returns False without adding a message.
        If InfoID <= 0 Then Exit Function
        If Not CanAccess(InfoID, SecPermission.SecurityAll) Then
            ErrMsg &= "<LI>You do not have permissions to configure security for this folio."
            Exit Function
        End If

        SQL = String.Empty
        ' Only an existing row is updated; no row is inserted when none exists for this InfoID and
        ' Permission.
        AddUpdField(SQL, Target, "Target", DBType.DBStringN, True)

        'FOR UPDATE
        If Len(SQL) > 0 Then
            SQL = "UPDATE tblKBNuggetSecurity SET " & SQL & " WHERE InfoID=" & InfoID & " AND Permission=" & Permission
            If ExecSQLNonQuery(SQL) > 0 Then
                UpdNuggetSecurity = True
                ' VB concatenation writes the enum as its number, so InfoID 42 with a permission
                ' of value 3 logs the key "42|3".
                LogChanges("tblKBNuggetSecurity", InfoID & "|" & Permission, "Update")
            End If
        End If

        ' Enum.GetName gives the readable permission name here, unlike the numeric value used in
        ' the SQL and the log key.
        If Not UpdNuggetSecurity Then ErrMsg &= "<LI>Folio Security: Unable to apply security settings for " & [Enum].GetName(GetType(SecPermission), Permission)
    End Function

    ''' <summary>Returns is the current user an admin</summary>
    ''' <returns>True if user is an Administrator</returns>
    ''' <remarks></remarks>
    Friend Function IsNuggetAdmin() As Boolean
        IsNuggetAdmin = False
        ' The first answer is cached in session state, False included, so admin rights granted or
        ' removed later take effect only in a new session.
        If HttpContext.Current.Session("IsNuggetAdmin") Is Nothing Then
            ' RecipientString is an SQL condition written against a Target column. Swapping
            ' "Target " for "Description " points the same condition at tblKBLookup. Only
            ' occurrences followed by a space are rewritten.
            If ExecSQLScalar("SELECT TOP 1 COUNT(LookupKey) AS AdminCnt FROM tblKBLookup WHERE LookupCat=N'NuggetSecSetting' AND LookupKey=N'Admin' AND " & _
                    Replace(HttpContext.Current.Session("RecipientString"), "Target ", "Description ")) > 0 Then IsNuggetAdmin = True
            HttpContext.Current.Session("IsNuggetAdmin") = IsNuggetAdmin
        Else
            IsNuggetAdmin = HttpContext.Current.Session("IsNuggetAdmin")
        End If
    End Function

    ''' <summary>Returns data if you can edit the Nugget</summary>
    '''<param name="InfoID">The Information Nugget</param>
    ''' <param name="Version">The version number</param>
    ''' <param name="ErrMsg">please add error messages here</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Friend Function CanEditNuggetVer(ByVal InfoID As Integer, ByVal Version As String, Optional ByRef ErrMsg As String = "") As Boolean
        CanEditNuggetVer = False
        'Step 1: Check SecPermission.Edit
        If Not CanAccess(InfoID, SecPermission.Edit) Then
            ErrMsg &= "<LI>I'm sorry, you do not have the necessary permissions to edit this folio. Please check with your administrator for support."
            Exit Function
        End If
        'Step 2: If Live = No Edit
        If NZInt(ExecSQLScalar("SELECT InfoID FROM tblKBNuggetVersions WHERE InfoID=" & InfoID & " AND Version=" & SQLQuotes(Version) & " AND Status=" & SQLQuotes(LiveStatus)), 0) > 0 Then
            ErrMsg &= "<LI>I'm sorry, you cannot edit a LIVE folio. Either create a new version or reset its status to edit this record."
            Exit Function
        End If
        'Step 3: Others allowed
        CanEditNuggetVer = True
    End Function

    ''' <summary>Returns permissions if you are allowed to access to info nugget</summary>
    ''' <param name="InfoID">Information Nugget</param>
    ''' <param name="Permission">SecPermission value to check for security</param>
    ''' <returns>True if permitted, else False</returns>
    Friend Function CanAccess(ByVal InfoID As Integer, ByVal Permission As SecPermission) As Boolean
        Dim SQL As String
        Dim strTarget As String = HttpContext.Current.Session("RecipientString")
        ' A missing or empty RecipientString denies access outright, before the admin fallback, so
        ' even an admin is refused here.
        If Len(strTarget) < 1 Then Return False
        ' RecipientString is appended with AND as a ready-made condition, so it must be valid SQL
        ' over tblKBNuggetSecurity columns.
        SQL = "SELECT TOP 1 InfoID FROM tblKBNuggetSecurity WHERE InfoID=" & InfoID & " AND Permission=" & Permission & " AND " & strTarget
        ' When no row matches, access still comes from IsNuggetAdmin. This holds for every
        ' permission, security ones included.
        If ExecSQLScalar(SQL) > 0 Then Return True Else Return IsNuggetAdmin()

    End Function

    ''' <summary>Check if the person can access some permission</summary>
    ''' <param name="InfoID">The Information Nugget</param>
    ''' <param name="Permission">SecPermission 1</param>
    ''' <param name="Permission2">SecPermission 2</param>
    ''' <returns>True if permitted, else False</returns>
    ''' <remarks></remarks>
    Friend Function CanAccess(ByVal InfoID As Integer, ByVal Permission As SecPermission, ByVal Permission2 As SecPermission) As Boolean
        Dim SQL As String
        Dim strTarget As String = HttpContext.Current.Session("RecipientString")
        If Len(strTarget) < 1 Then Return False
        SQL = "SELECT TOP 1 InfoID FROM tblKBNuggetSecurity WHERE InfoID=" & InfoID & " AND (Permission=" & Permission & " OR Permission=" & Permission2 & ") AND " & strTarget
        If ExecSQLScalar(SQL) > 0 Then Return True Else Return IsNuggetAdmin()
    End Function

    ''' <summary>Check if can access either 3 permissions, OR</summary>
    ''' <param name="InfoID">The Information Nugget</param>
    ''' <param name="Permission">SecPermission 1</param>
    ''' <param name="Permission2">SecPermission 2</param>
    ''' <param name="Permission3">SecPermission 3</param>
    ''' <returns>True if permitted, else False</returns>
    ''' <remarks></remarks>
    Friend Function CanAccess(ByVal InfoID As Integer, ByVal Permission As SecPermission, ByVal Permission2 As SecPermission, ByVal Permission3 As SecPermission) As Boolean
        Dim SQL As String
        Dim strTarget As String = HttpContext.Current.Session("RecipientString")
        If Len(strTarget) < 1 Then Return False
        SQL = "SELECT TOP 1 InfoID FROM tblKBNuggetSecurity WHERE InfoID=" & InfoID & " AND (Permission=" & Permission & " OR Permission=" & Permission2 & " OR Permission=" & Permission3 & ") AND " & strTarget
        If ExecSQLScalar(SQL) > 0 Then Return True Else Return IsNuggetAdmin()
    End Function
#End Region

    Friend Function CanAccessCategory(ByVal CategoryID As Integer) As Boolean
        'For Nugget, Categories is still global. It is therefore in the tblKBCategories
        'This may change in the future depending on client requirements
        Dim SQL As String
        Dim strTarget As String = HttpContext.Current.Session("RecipientString")
        If Len(strTarget) < 1 Then Return False
        ' RecipientString is applied unchanged, so tblKBCategories must carry the same columns the
        ' condition names, as tblKBNuggetSecurity does.
        SQL = "SELECT TOP 1 CategoryID FROM tblKBCategories WHERE CategoryID=" & _
            CategoryID & " AND " & strTarget
        If ExecSQLScalar(SQL) > 0 Then Return True Else Return IsNuggetAdmin()
    End Function

#Region "Admin Configuration"

    ''' <summary>Upload a file and add to template</summary>
    ''' <param name="TemplateID">The Template ID</param>
    ''' <param name="Filename">The original filename of the file as uploaded from the user's browser</param>
    ''' <param name="TempPath">The path to the temporary location of the file</param>
    ''' <param name="Details">The file description. It is possible to see of the file is relatively important to the template</param>
    ''' <param name="PageOrder">A number which dictates the order this file is located. It can be the pre-sequence or post-sequence of printing. However, multiple files may have the same page order. In such cases, dtAdded will be used as secondary sequence</param>
    ''' <param name="PageName">Identifies file type. Null and 1,2,3,4,5 are default values reserved for all files of the same type: Null = report file, 1 = Header, 2 = Footer, 3 = Preseq, 4 = Postseq, 5 = Mailing Label. It is also possible to string name like “Main”, “Cover”...</param>
    ''' <param name="FileType">Identifies file type. 1 = template file, 2 = report file, 3 = Preseq, 4 = Postseq, 5 = Mailing Label. 10-20 are values set aside for system purposes. User generated values should start from 21 and onwards</param>
    ''' <param name="ErrMsg">please add error messages here</param>
    ''' <returns>Integer (-1 if unable to attach or upload file, FileID)</returns>
    Friend Function AddTemplateFile(ByVal TemplateID As String, ByVal Filename As String, ByVal TempPath As String, Optional ByVal Details As String = Nothing, _
     Optional ByVal PageOrder As Short = -1, Optional ByVal PageName As String = Nothing, Optional ByVal FileType As Short = -1, Optional ByRef ErrMsg As String = "") As Integer
        AddTemplateFile = -1
        If Not IsNuggetAdmin() Then
            ErrMsg &= GetTemplateErrMsg(TemplateErrs.NoAccess, Nothing, True)
            Exit Function
        End If

        ' The file is stored before it is linked. If AssignFileToTemplate fails, -1 is returned
        ' with a message and the stored file is removed.
        Dim FileID As Integer = modFileMgmt.AddKBFile(TempPath, Filename, ErrMsg)
        ' FileID values below 1 mean the upload failed; AddKBFile reports its own errors in
        ' ErrMsg.
        If FileID >= 1 Then
            If AssignFileToTemplate(TemplateID, FileID, Details, PageOrder, PageName, FileType) Then
                AddTemplateFile = FileID
                ' The log key joins TemplateID, FileID and the acting login ID with "|".
                LogChanges("tblKBTemplateFiles", TemplateID & "|" & FileID & "|" & GetCurrentLoginID, "Insert")
            Else
                ErrMsg &= "<LI>I'm sorry, the file could not be attached to the template. Please check with your administrator for support."
                modFileMgmt.DelKBFile(FileID)
            End If
        End If
    End Function

    ''' <summary>Assigns the files to a template</summary>
    ''' <param name="TemplateID">The Template ID</param>
    ''' <param name="FileID">The File ID</param>
    ''' <param name="Details">The file description. It is possible to see of the file is relatively important to the template</param>
    ''' <param name="PageOrder">A number which dictates the order this file is located. It can be the pre-sequence or post-sequence of printing. However, multiple files may have the same page order. In such cases, dtAdded will be used as secondary sequence</param>
    ''' <param name="PageName">Identifies file type. Null and 1,2,3,4,5 are default values reserved for all files of the same type: Null = report file, 1 = Header, 2 = Footer, 3 = Preseq, 4 = Postseq, 5 = Mailing Label. It is also possible to string name like “Main”, “Cover”...</param>
    ''' <param name="FileType">Identifies file type. 1 = template file, 2 = report file, 3 = Preseq, 4 = Postseq, 5 = Mailing Label. 10-20 are values set aside for system purposes. User generated values should start from 21 and onwards</param>
    ''' <param name="Tag">Any value can be stored here to represent special behavior for the file. For instance, if the file is a template file, to be used as a Letter Template or Report Template, the TemplateType should appear here</param>
    ''' <returns>Boolean</returns>
    Private Function AssignFileToTemplate(ByVal TemplateID As String, ByVal FileID As Integer, ByVal Details As String, Optional ByVal PageOrder As Short = -1, _
     Optional ByVal PageName As String = Nothing, Optional ByVal FileType As Short = -1, Optional ByVal Tag As String = Nothing) As Boolean
        Dim strCols As String = "TemplateID, FileID, Details"
        Dim strVals As String = SQLQuotes(TemplateID) & ", " & FileID & ", " & SQLQuotes(Details)
        ' -1 means "not given": the column is left out of the insert, so the table default
        ' applies.
        If PageOrder <> -1 Then AddInsertField(strCols, strVals, PageOrder, "PageOrder", DBType.DBNumeric)
        AddInsertField(strCols, strVals, PageName, "PageName", DBType.DBStringN)
        If FileType <> -1 Then AddInsertField(strCols, strVals, FileType, "FileType", DBType.DBNumeric)
        AddInsertField(strCols, strVals, Tag, "Tag", DBType.DBStringN)
        Const SQL As String = "INSERT INTO tblKBTemplateFiles (" & _
         "{0}" & _
         ") VALUES (" & _
         "{1}" & _
         ")"
        ' The column and value lists are Format arguments, not part of the format string. Braces
        ' inside Details or PageName therefore do not disturb formatting.
        AssignFileToTemplate = (ExecSQLNonQuery(String.Format(SQL, strCols, strVals)) > 0)
    End Function

    ''' <summary>Updates the details about a file in this template</summary>
    ''' <param name="TemplateID">The Template ID</param>
    ''' <param name="FileID">The File ID</param>
    ''' <param name="Details">The file description. It is possible to see of the file is relatively important to the template</param>
    ''' <param name="PageOrder">A number which dictates the order this file is located. It can be the pre-sequence or post-sequence of printing. However, multiple files may have the same page order. In such cases, dtAdded will be used as secondary sequence</param>
    ''' <param name="PageName">Identifies file type. Null and 1,2,3,4,5 are default values reserved for all files of the same type: Null = report file, 1 = Header, 2 = Footer, 3 = Preseq, 4 = Postseq, 5 = Mailing Label. It is also possible to string name like “Main”, “Cover”...</param>
    ''' <param name="FileType">Identifies file type. 1 = template file, 2 = report file, 3 = Preseq, 4 = Postseq, 5 = Mailing Label. 10-20 are values set aside for system purposes. User generated values should start from 21 and onwards</param>
    ''' <param name="ErrMsg">please add error messages here</param>
    ''' <returns>Boolean</returns>
    Friend Function UpdTemplateFileDetails(ByVal TemplateID As String, ByVal FileID As Integer, Optional ByVal Details As String = Nothing, _
     Optional ByVal PageOrder As Short = -1, Optional ByVal PageName As String = Nothing, Optional ByVal FileType As Short = -1, _
     Optional ByRef ErrMsg As String = "") As Boolean
        UpdTemplateFileDetails = False
        If Not IsNuggetAdmin() Then
            ErrMsg &= GetTemplateErrMsg(TemplateErrs.NoAccess, Nothing, True)
            Exit Function
        End If

        Dim SQL As String = String.Empty
        AddUpdField(SQL, Details, "Details", DBType.DBStringN, False)
        ' -1 leaves the stored PageOrder or FileType unchanged.
        If PageOrder <> -1 Then AddUpdField(SQL, PageOrder, "PageOrder", DBType.DBNumeric, False)
        AddUpdField(SQL, PageName, "PageName", DBType.DBStringN, False)
        If FileType <> -1 Then AddUpdField(SQL, FileType, "FileType", DBType.DBNumeric, False)

        'FOR UPDATE
        SQL = "UPDATE tblKBTemplateFiles SET " & _
         SQL & _
         " WHERE TemplateID=" & SQLQuotes(TemplateID) & " AND FileID=" & FileID
        ' True only when a row with both this TemplateID and this FileID was updated.
        If ExecSQLNonQuery(SQL) > 0 Then
            UpdTemplateFileDetails = True
            LogChanges("tblKBTemplateFiles", TemplateID & "|" & FileID, "Update")
        End If

    End Function
#End Region

End Module
