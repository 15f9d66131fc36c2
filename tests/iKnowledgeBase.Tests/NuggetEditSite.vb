Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions

Partial Public Class Site
    ''' <summary>Posts the last page's form back as multipart/form-data with one file in the input FileField.</summary>
    Public Function PostFile(ByVal Fields As Dictionary(Of String, String), ByVal FileField As String, ByVal FileName As String, ByVal Content As Byte()) As String
        Dim body As New MultipartFormDataContent()
        For Each m As Match In Regex.Matches(LastHtml, "<input[^>]*type=""hidden""[^>]*>", RegexOptions.IgnoreCase)
            Dim name As String = Attr(m.Value, "name")
            If name <> "" AndAlso Not Fields.ContainsKey(name) Then body.Add(New StringContent(WebUtility.HtmlDecode(Attr(m.Value, "value"))), name)
        Next
        For Each kv In Fields
            body.Add(New StringContent(kv.Value), kv.Key)
        Next
        body.Add(New ByteArrayContent(Content), FileField, FileName)
        Dim action As String = WebUtility.HtmlDecode(Attr(Regex.Match(LastHtml, "<form[^>]*>", RegexOptions.IgnoreCase).Value, "action"))
        Dim resp As HttpResponseMessage = mClient.PostAsync(New Uri(New Uri(LastUrl), action), body).Result
        LastUrl = resp.RequestMessage.RequestUri.ToString()
        LastHtml = resp.Content.ReadAsStringAsync().Result
        Return LastHtml
    End Function
End Class
