' Builds report HTML with PrintMain.RequestGenReport from the hidden report id, the connection
' string and the CSID query value (NZInt, default 0), and returns it as the whole response.
Imports BizCubeMain
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ClosedXML.Excel
Imports GlobalSearch
Imports System.Web.HttpContext


Public Class SearchResultCustomReportID
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim strCSID As String = NZInt(Request.QueryString("CSID"), 0)

        Dim strReportHTML As String = PrintMain.RequestGenReport(hdReportID.Value, ConnStr, strCSID)

        If Len(strReportHTML) > 0 AndAlso strReportHTML IsNot Nothing Then
            ' Response.End stops the page after the report, and when the HTML is empty the page
            ' renders as usual.
            Response.Clear() : Response.Write(strReportHTML) : Response.End()
        End If

    End Sub

End Class
