<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="QuickSearch.aspx.vb" Inherits="iKnowledgeBase.QuickSearch" %>
<%@ Register Assembly="UltimatePanel" Namespace="Karamasoft.WebControls" TagPrefix="kw" %>
<%@ Register Assembly="iControls" Namespace="iControls" TagPrefix="ic" %>
<!DOCTYPE html>
<html>
<head><title>Quick search</title>
<script type="text/javascript">
function LoadWaitPage() {
  var f = window.parent.frames['SearchResult'];
  if (f) f.document.location.href = f.document.location.href.replace(/^([^?]+)\?.*$/, '$1').replace(/[^\/]+$/, 'PleaseWait.aspx');
}
</script>
</head>
<body>
<form id="Form1" runat="server">
  <asp:TextBox ID="txtSearch" runat="server" />
  <asp:Button ID="btnSearch" runat="server" Text="Search" />
  <div id="divAdvOpts" runat="server">
    <asp:CheckBox ID="chkLiveOnly" runat="server" Text="Live versions only" Checked="true" /><br />
    <asp:CheckBox ID="chkShowImageThumbnails" runat="server" Text="Show thumbnails" />
  </div>
  <div id="divBrowseTitle" runat="server"><b>Browse by category</b></div>
  <kw:UltimatePanel ID="UP" runat="server" />
  <input type="hidden" id="hBPSearch" runat="server" />
  <input type="hidden" id="hQS" runat="server" />
  <ic:ScrollMem ID="ScrollMem1" runat="server" />
</form>
</body>
</html>
