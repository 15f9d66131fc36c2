<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="SearchLR.aspx.vb" Inherits="iKnowledgeBase.SearchLR" %>
<!DOCTYPE html>
<html>
<head><title>Quick search</title>
<asp:Literal ID="litIndexPagePath" runat="server" />
</head>
<body style="margin:0">
<input type="hidden" id="hSearchResult" runat="server" value="QuickResult.aspx" />
<table style="width:100%;height:100%"><tr>
  <td style="width:230px;vertical-align:top"><div id="ifrmtop" runat="server">
    <iframe id="frmTop" name="SearchBar" runat="server" src="QuickSearch.aspx" style="width:230px;height:700px;border:0"></iframe>
  </div></td>
  <td style="vertical-align:top">
    <iframe id="frmBottom1" runat="server" visible="false"></iframe>
    <iframe id="frmBottom" name="SearchResult" runat="server" style="width:100%;height:700px;border:0"></iframe>
  </td>
</tr></table>
<script type="text/javascript">document.getElementById("frmBottom").onload = function () { try { writetosearch(); } catch (e) { } };</script>
</body>
</html>
