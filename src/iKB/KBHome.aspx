<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="KBHome.aspx.vb" Inherits="iKnowledgeBase.KBHome" %>
<!DOCTYPE html>
<html>
<head><title>Knowledge Base</title></head>
<body>
<form id="Form1" runat="server">
<div id="divMain" runat="server">
  <h2>Knowledge Base</h2>
  <table>
    <tr><td>My drafts</td><td><asp:Literal ID="litDrafts" runat="server" /></td>
        <td><asp:HyperLink ID="hlnkDrafts" runat="server" NavigateUrl="InfoNugget/KBHomeList.aspx?g=Drafts">Drafts</asp:HyperLink></td></tr>
    <tr><td>My versions pending approval</td><td><asp:Literal ID="litPendOthersApprvl" runat="server" /></td>
        <td><asp:HyperLink ID="hlnkPending" runat="server" NavigateUrl="InfoNugget/KBHomeList.aspx?g=Pending">Pending</asp:HyperLink></td></tr>
    <tr><td>Waiting for my approval</td><td><asp:Literal ID="litPendYourApprvl" runat="server" /></td>
        <td><asp:HyperLink ID="hlnkReview" runat="server" NavigateUrl="InfoNugget/KBHomeList.aspx?g=Review">Review</asp:HyperLink></td></tr>
    <tr><td>Folios</td><td><asp:Literal ID="litNuggetCount" runat="server" /></td>
        <td><asp:LinkButton ID="lbnMainNew" runat="server" OnClientClick="location.href='InfoNugget/KBHomeList.aspx?g=New';return false;">New folio</asp:LinkButton></td></tr>
  </table>
  <asp:DropDownList ID="ddlTemplates" runat="server" Visible="false" />
  <asp:Button ID="btnCreate" runat="server" Visible="false" />
</div>
<iframe id="ifrContent" runat="server" visible="false"></iframe>
</form>
</body>
</html>
