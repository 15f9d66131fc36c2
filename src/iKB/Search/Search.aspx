<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="Search.aspx.vb" Inherits="iKnowledgeBase.Search" %>
<!DOCTYPE html>
<html>
<head><title>Search</title></head>
<body style="margin:0">
<div id="ifrmtop" runat="server">
  <iframe id="frmTop" name="SearchBar" runat="server" src="SearchBasic.aspx" style="width:100%;height:230px;border:0"></iframe>
</div>
<iframe id="frmBottom" name="SearchResult" runat="server" src="SearchResult.aspx" style="width:100%;height:600px;border:0"></iframe>
</body>
</html>
