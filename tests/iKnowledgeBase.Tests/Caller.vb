Imports System.IO
Imports System.Reflection
Imports System.Web
Imports System.Web.Hosting
Imports System.Web.SessionState

''' <summary>
''' The application inside this process, for KBAPI tests: started as Global.asax starts it, with a request
''' carrying the KBLoginID cookie and the session that SignInModule fills. Settings come from App.config
''' (web.config's, with the ConnStr services.sh writes), since System.Web outside a host finds no web.config.
''' </summary>
Partial Public Class Site
    Private Shared ReadOnly SrcDir As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../src/"))
    Private Shared ReadOnly ConfigSystem As FieldInfo = GetType(System.Configuration.ConfigurationManager).GetField("configSystem", BindingFlags.NonPublic Or BindingFlags.Static)
    Private Shared OwnConfig As Object
    Private Shared Started As Boolean

    Private Class Request
        Inherits SimpleWorkerRequest
        Private ReadOnly mLoginID As Integer
        Public Sub New(ByVal LoginID As Integer)
            MyBase.New("/kb", SrcDir, "iKB/KBHome.aspx", "", New StringWriter())
            mLoginID = LoginID
        End Sub
        Public Overrides Function GetKnownRequestHeader(ByVal index As Integer) As String
            If index = HeaderCookie Then Return "KBLoginID=" & mLoginID
            Return MyBase.GetKnownRequestHeader(index)
        End Function
        Public Overrides Function MapPath(ByVal virtualPath As String) As String
            Return Path.Combine(SrcDir, virtualPath.Substring(Math.Min(4, virtualPath.Length)).TrimStart("/"c))
        End Function
    End Class

    ''' <summary>Makes HttpContext.Current a request of LoginID with the session SignInModule fills.</summary>
    Public Shared Sub SignInHere(ByVal LoginID As Integer)
        If OwnConfig Is Nothing Then
            OwnConfig = ConfigSystem.GetValue(Nothing)
            AppDomain.CurrentDomain.SetData(".appPath", SrcDir)
            AppDomain.CurrentDomain.SetData(".appVPath", "/kb")
        End If
        Dim ctx As New HttpContext(New Request(LoginID))
        HttpContext.Current = ctx
        SessionStateUtility.AddHttpSessionStateToContext(ctx, New HttpSessionStateContainer("kb" & LoginID, New SessionStateItemCollection(), New HttpStaticObjectsCollection(), 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False))
        Dim id As Integer = IGWebAppSecure.Main.GetCurrentLoginID()   ' reading the cookie starts System.Web's configuration: then put this process's back
        ConfigSystem.SetValue(Nothing, OwnConfig)
        If Not Started Then Call New iKnowledgeBase.Global_asax().Application_Start(Nothing, EventArgs.Empty)
        Started = True
        ctx.Session("LoginID") = id
        ctx.Session("RecipientString") = IGWebAppSecure.Main.GenerateRecipientQueryStringForLoginID(id, "Target")
        ctx.Session("SkinPath") = ctx.Request.ApplicationPath
    End Sub
End Class
