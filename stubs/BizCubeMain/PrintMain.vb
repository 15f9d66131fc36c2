' Stand-in for BizCubeMain's print and report rendering: computes its HTML from its inputs.
Namespace BizCubeMain

    Public Class PrintMain

        Private Shared ReadOnly PrintJobs As New List(Of String)

        ''' <summary>Queues a print job for the page at URLPath (under the application); returns its id.</summary>
        Public Shared Function RequestPrintHTML(ByVal URLPath As String, ByVal Opt1 As Integer, ByVal Opt2 As Boolean, ByVal Opt3 As Integer, ByVal Opt4 As Boolean, ByRef ErrMsg As String) As Integer
            SyncLock PrintJobs
                PrintJobs.Add(URLPath)
                Return PrintJobs.Count
            End SyncLock
        End Function

        ''' <summary>Opens the job's page, the printable HTML, in the current response.</summary>
        Public Shared Sub FetchPrintJob(ByVal ReqID As Integer, ByVal Opt1 As Boolean, ByVal Width As Integer, ByVal Height As Integer, ByVal Opt2 As String, ByVal Opt3 As String)
            HttpContext.Current.Response.Redirect(HttpContext.Current.Request.ApplicationPath & PrintJobs(ReqID - 1))
        End Sub

        ''' <summary>
        ''' Keyword parsing of a folio's HTML: {InfoID} and {Version} become the folio's values.
        ''' </summary>
        Public Shared Function TransmorgifyText(ByVal HTML As String, ByVal ConnStr As String, ByVal InfoID As String, ByVal Version As String, ByVal Opt1 As String,
                                                ByVal Opt2 As Boolean, ByVal Opt3 As Boolean, ByVal Opt4 As Boolean, ByVal Opt5 As String, ByVal Opt6 As Boolean, ByVal Opt7 As String) As String
            Return HTML.Replace("{InfoID}", InfoID).Replace("{Version}", Version)
        End Function

        ''' <summary>
        ''' The report ReportID over the rows of quick search CSID (tblKBUserSearchResult): an HTML table of
        ''' the folios found, best match first. Empty when ReportID is empty.
        ''' </summary>
        Public Shared Function RequestGenReport(ByVal ReportID As String, ByVal ConnStr As String, ByVal CSID As String) As String
            If String.IsNullOrEmpty(ReportID) Then Return ""
            Dim dt As DataTable = Nothing
            CMSDLL.DatabaseLayer.SQLFillTable(ConnStr, "SELECT r.InfoID, r.Version, n.Title, r.PercentMatch FROM tblKBUserSearchResult r INNER JOIN tblKBNuggets n ON n.InfoID = r.InfoID WHERE r.SearchID = " & CInt(Val(CSID)) & " ORDER BY r.PercentMatch DESC, r.InfoID", dt, 240)
            Dim sb As New Text.StringBuilder("<html><body><h2>" & HttpUtility.HtmlEncode(ReportID) & "</h2><table border=""1""><tr><th>InfoID</th><th>Version</th><th>Title</th><th>Match</th></tr>")
            If dt IsNot Nothing Then
                For Each rw As DataRow In dt.Rows
                    sb.Append("<tr><td>" & rw("InfoID") & "</td><td>" & HttpUtility.HtmlEncode(rw("Version").ToString()) & "</td><td>" & HttpUtility.HtmlEncode(rw("Title").ToString()) & "</td><td>" & rw("PercentMatch") & "</td></tr>")
                Next
            End If
            Return sb.Append("</table></body></html>").ToString()
        End Function

    End Class

End Namespace
