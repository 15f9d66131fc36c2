' Stand-in for the host's sign-in service (IGWebAppSecure). The current login comes from the cookie KBLoginID,
' else from web.config's DefaultLoginID; the person behind it is read from the logins view vwKBSecLogins.
' No password: the host program does the real sign-in.
Imports CMSDLL.DatabaseLayer

Namespace IGWebAppSecure

    Public Module Main

        Public Enum ErrorReportMode
            None = 0
        End Enum

        Private ReadOnly Property ConnStr As String
            Get
                Return ConfigurationManager.AppSettings("ConnStr")
            End Get
        End Property

        ''' <summary>One row of vwKBSecLogins for the login, or Nothing.</summary>
        Private Function LoginRow(ByVal LoginID As Integer) As DataRow
            Dim dt As New DataTable
            SQLFillTable(ConnStr, "SELECT LoginID, LoginName, DispName, Email FROM vwKBSecLogins WHERE LoginID = " & LoginID, dt, 60)
            If dt.Rows.Count = 0 Then Return Nothing
            Return dt.Rows(0)
        End Function

        Public Function GetCurrentLoginID() As Integer
            Dim ctx As HttpContext = HttpContext.Current
            Dim strID As String = Nothing
            If ctx IsNot Nothing AndAlso ctx.Request.Cookies("KBLoginID") IsNot Nothing Then strID = ctx.Request.Cookies("KBLoginID").Value
            If String.IsNullOrEmpty(strID) Then strID = ConfigurationManager.AppSettings("DefaultLoginID")
            Dim id As Integer
            If Integer.TryParse(strID, id) Then Return id
            Return 0
        End Function

        Public Function GetCurrentUserName() As String
            Dim rw As DataRow = LoginRow(GetCurrentLoginID())
            If rw Is Nothing Then Return ""
            Return CStr(rw("LoginName"))
        End Function

        ''' <summary>Each login is one person here, so the person ID is the login ID.</summary>
        Public Function GetCurrentPersonID() As Integer
            Return GetCurrentLoginID()
        End Function

        ''' <summary>A contact role is one person here: the role ID is the login ID.</summary>
        Public Function GetPersonID(ByVal RoleID As Integer, ByRef ErrMsg As String) As Integer
            If LoginRow(RoleID) Is Nothing Then Return 0
            Return RoleID
        End Function

        Public Function GetDisplayName(ByVal LoginID As Integer) As String
            Dim rw As DataRow = LoginRow(LoginID)
            If rw Is Nothing Then Return ""
            Return CStr(rw("DispName"))
        End Function

        ''' <summary>
        ''' An SQL condition on FieldName that holds when the security target names the login as {LoginName}
        ''' (c{LoginName} for a creator), or holds {Everyone}. Empty when the login is unknown.
        ''' </summary>
        Public Function GenerateRecipientQueryStringForLoginID(ByVal LoginID As Integer, ByVal FieldName As String) As String
            Dim rw As DataRow = LoginRow(LoginID)
            If rw Is Nothing Then Return ""
            Return "(" & FieldName & " LIKE '%{Everyone}%' OR " & FieldName & " LIKE '%{" & Replace(CStr(rw("LoginName")), "'", "''") & "}%')"
        End Function

        Public Sub LogChanges(ByVal TableName As String, ByVal KeyValue As String, ByVal Action As String, Optional ByVal Details As String = "")
            Trace.WriteLine("LogChanges " & GetCurrentLoginID() & " " & TableName & " [" & KeyValue & "] " & Action & " " & Details)
        End Sub

        Public Function AppErr(ByVal ErrObj As ErrObject, ByVal Source As String, ByVal Mode As ErrorReportMode) As Boolean
            Trace.WriteLine("AppErr " & Source & ": " & ErrObj.Number & " " & ErrObj.Description)
            Return False
        End Function

        Public Function JSPopupWindowCall(ByVal URL As String, ByVal WindowName As String, ByVal Width As Integer, ByVal Height As Integer, Optional ByVal Resizable As Boolean = True, Optional ByVal Scrollbars As Boolean = True, Optional ByVal Status As Boolean = True, Optional ByVal Center As Boolean = True) As String
            Dim strFeatures As String = "width=" & Width & ",height=" & Height & ",resizable=" & IIf(Resizable, "yes", "no") & ",scrollbars=" & IIf(Scrollbars, "yes", "no") & ",status=" & IIf(Status, "yes", "no")
            Return "window.open('" & Replace(URL, "'", "\'") & "','" & WindowName & "','" & strFeatures & "');"
        End Function

        Public Function JSPopupWindowHTML(ByVal URL As String, ByVal WindowName As String, ByVal LinkText As String, ByVal Width As Integer, ByVal Height As Integer, Optional ByVal Resizable As Boolean = True, Optional ByVal Scrollbars As Boolean = True, Optional ByVal Status As Boolean = True, Optional ByVal Center As Boolean = True, Optional ByVal CssClass As String = "") As String
            Return "<a href=""#"" class=""" & CssClass & """ onclick=""" & HttpUtility.HtmlAttributeEncode(JSPopupWindowCall(URL, WindowName, Width, Height, Resizable, Scrollbars, Status, Center)) & "return false;"">" & LinkText & "</a>"
        End Function

        Public Sub SaveReferrer(ByVal ViewState As StateBag)
            If HttpContext.Current.Request.UrlReferrer IsNot Nothing Then ViewState("Referrer") = HttpContext.Current.Request.UrlReferrer.ToString()
        End Sub

        Public Enum SearchBy
            SearchByName = 0
        End Enum

        Public Enum WildCardLoc
            wcBoth = 0
        End Enum

        ''' <summary>
        ''' The IDs of the logins whose display name contains Text (wcBoth), joined by Separator;
        ''' NULL when none match, so the list can stand in an SQL IN ( ).
        ''' </summary>
        Public Function GetLoginIDs(ByVal Text As String, ByVal By As SearchBy, ByVal Separator As String, ByVal WildCard As WildCardLoc) As String
            Dim dt As New DataTable
            SQLFillTable(ConnStr, "SELECT LoginID FROM vwKBSecLogins WHERE DispName LIKE '%" & Replace(Trim(Text), "'", "''") & "%' ORDER BY LoginID", dt, 60)
            If dt.Rows.Count = 0 Then Return "NULL"
            Return String.Join(Separator, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("LoginID"))))
        End Function

    End Module

    ''' <summary>
    ''' Puts the signed-in login into the session as the host does: LoginID, RecipientString (the SQL condition
    ''' on a Target column that names the login) and SkinPath; a change of login drops the cached admin flag.
    ''' </summary>
    Public Class SignInModule
        Implements IHttpModule

        Public Sub Init(ByVal app As HttpApplication) Implements IHttpModule.Init
            AddHandler app.PostAcquireRequestState, AddressOf OnState
        End Sub

        Private Sub OnState(ByVal sender As Object, ByVal e As EventArgs)
            Dim ctx As HttpContext = CType(sender, HttpApplication).Context
            If ctx.Session Is Nothing Then Exit Sub
            Dim id As Integer = GetCurrentLoginID()
            If Equals(ctx.Session("LoginID"), id) Then Exit Sub
            ctx.Session.Remove("IsNuggetAdmin")
            ctx.Session.Remove("CurVerCache")
            ctx.Session("LoginID") = id
            ctx.Session("RecipientString") = GenerateRecipientQueryStringForLoginID(id, "Target")
            ctx.Session("SkinPath") = ctx.Request.ApplicationPath
        End Sub

        Public Sub Dispose() Implements IHttpModule.Dispose
        End Sub
    End Class

End Namespace
