<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="SearchResultCustomReportID.aspx.vb" Inherits="iKnowledgeBase.SearchResultCustomReportID" %>
<!DOCTYPE html>
<html>
<head><title>Search report</title></head>
<body>
<form id="form1" runat="server">
  <input type="hidden" id="hdReportID" runat="server" value="Search Report" />
  <p>No report.</p>
</form>
</body>
</html>
