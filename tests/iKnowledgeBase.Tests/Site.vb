Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports Npgsql

''' <summary>
''' The running application as test.sh starts it (ports from KB_HTTP_PORT and KB_PG_PORT): pages over HTTP
''' as a browser posts them, with the login in the KBLoginID cookie, and the database for set-up and checks.
''' </summary>
Partial Public Class Site
    Public Shared ReadOnly BaseUrl As String = "http://127.0.0.1:" & If(Environment.GetEnvironmentVariable("KB_HTTP_PORT"), "8080") & "/kb/"
    Public Shared ReadOnly ConnStr As String = "Host=127.0.0.1;Port=" & If(Environment.GetEnvironmentVariable("KB_PG_PORT"), "55432") & ";Database=ikb;Username=postgres"

    Private ReadOnly mClient As HttpClient
    Public LastUrl As String
    Public LastHtml As String

    ''' <summary>A browser session signed in as LoginID.</summary>
    Public Sub New(ByVal LoginID As Integer)
        Dim cookies As New CookieContainer()
        cookies.Add(New Uri(BaseUrl), New Cookie("KBLoginID", CStr(LoginID)))
        mClient = New HttpClient(New HttpClientHandler With {.CookieContainer = cookies, .AllowAutoRedirect = True}) With {.Timeout = TimeSpan.FromMinutes(5)}
    End Sub

    Public Function [Get](ByVal Path As String) As String
        Dim resp As HttpResponseMessage = mClient.GetAsync(New Uri(New Uri(BaseUrl), Path)).Result
        LastUrl = resp.RequestMessage.RequestUri.ToString()
        LastHtml = resp.Content.ReadAsStringAsync().Result
        Return LastHtml
    End Function

    ''' <summary>Posts the last page's form back with its hidden fields, the given fields and the event target or button.</summary>
    Public Function PostBack(ByVal Fields As Dictionary(Of String, String), Optional ByVal EventTarget As String = "", Optional ByVal EventArgument As String = "") As String
        Dim values As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(LastHtml, "<input[^>]*type=""hidden""[^>]*>", RegexOptions.IgnoreCase)
            Dim name As String = Attr(m.Value, "name")
            If name <> "" Then values(name) = WebUtility.HtmlDecode(Attr(m.Value, "value"))
        Next
        values("__EVENTTARGET") = EventTarget
        values("__EVENTARGUMENT") = EventArgument
        If Fields IsNot Nothing Then
            For Each kv In Fields
                values(kv.Key) = kv.Value
            Next
        End If
        Dim action As String = WebUtility.HtmlDecode(Attr(Regex.Match(LastHtml, "<form[^>]*>", RegexOptions.IgnoreCase).Value, "action"))
        Dim resp As HttpResponseMessage = mClient.PostAsync(New Uri(New Uri(LastUrl), action), New FormUrlEncodedContent(values)).Result
        LastUrl = resp.RequestMessage.RequestUri.ToString()
        LastHtml = resp.Content.ReadAsStringAsync().Result
        Return LastHtml
    End Function

    Private Shared Function Attr(ByVal Tag As String, ByVal Name As String) As String
        Return Regex.Match(Tag, "\b" & Name & "=""([^""]*)""", RegexOptions.IgnoreCase).Groups(1).Value
    End Function

    ''' <summary>Runs SQL with @p0, @p1... parameters and returns the first value of the first row (Nothing when none).</summary>
    Public Shared Function Db(ByVal SQL As String, ParamArray Values() As Object) As Object
        Using conn As New NpgsqlConnection(ConnStr)
            conn.Open()
            Using cmd As New NpgsqlCommand(SQL, conn)
                For i As Integer = 0 To Values.Length - 1
                    cmd.Parameters.AddWithValue("p" & i, Values(i))
                Next
                Dim o As Object = cmd.ExecuteScalar()
                Return If(IsDBNull(o), Nothing, o)
            End Using
        End Using
    End Function

    ''' <summary>Posts the last page's form as multipart/form-data with its hidden fields, the given fields and one file.</summary>
    Public Function PostFile(ByVal Fields As Dictionary(Of String, String), ByVal FileField As String, ByVal FileName As String, ByVal Bytes As Byte()) As String
        Dim content As New MultipartFormDataContent()
        For Each m As Match In Regex.Matches(LastHtml, "<input[^>]*type=""hidden""[^>]*>", RegexOptions.IgnoreCase)
            Dim name As String = Attr(m.Value, "name")
            If name <> "" AndAlso Not Fields.ContainsKey(name) Then content.Add(New StringContent(WebUtility.HtmlDecode(Attr(m.Value, "value"))), name)
        Next
        For Each kv In Fields
            content.Add(New StringContent(kv.Value), kv.Key)
        Next
        content.Add(New ByteArrayContent(Bytes), FileField, FileName)
        Dim action As String = WebUtility.HtmlDecode(Attr(Regex.Match(LastHtml, "<form[^>]*>", RegexOptions.IgnoreCase).Value, "action"))
        Dim resp As HttpResponseMessage = mClient.PostAsync(New Uri(New Uri(LastUrl), action), content).Result
        LastUrl = resp.RequestMessage.RequestUri.ToString()
        LastHtml = resp.Content.ReadAsStringAsync().Result
        Return LastHtml
    End Function

    ''' <summary>Sends the page at Path as the Referer of the requests that follow.</summary>
    Public Sub Referrer(ByVal Path As String)
        mClient.DefaultRequestHeaders.Referrer = New Uri(New Uri(BaseUrl), Path)
    End Sub

    Public Function GetBytes(ByVal Path As String) As Byte()
        Return mClient.GetByteArrayAsync(New Uri(New Uri(BaseUrl), Path)).Result
    End Function
    ''' <summary>Form fields from name, value pairs.</summary>
    Public Shared Function Fields(ParamArray KeyValues() As String) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        For i As Integer = 0 To KeyValues.Length - 1 Step 2
            d(KeyValues(i)) = KeyValues(i + 1)
        Next
        Return d
    End Function
End Class
