<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="KBSetupDependencies.aspx.vb" Inherits="iKnowledgeBase.KBSetupDependencies" %>
<!DOCTYPE html>
<html>
<head><title>Setup: dependencies</title><style>.warning { color: red; }</style></head>
<body>
<form id="Form1" runat="server">
  <asp:LinkButton ID="LinkButton3" runat="server" PostBackUrl="KBSetupCategories.aspx">Category settings</asp:LinkButton> |
  <asp:LinkButton ID="lbnFilePaths" runat="server" PostBackUrl="KBSetupFilePaths.aspx">File paths</asp:LinkButton> |
  <asp:LinkButton ID="lbnExtModTemplates" runat="server" PostBackUrl="KBSetupExtModTemplates.aspx">Templates for other modules</asp:LinkButton>
  <h2>Dependencies</h2>
  <table>
    <tr><td>GStyleSearchExcludeListPattern</td><td><asp:Literal ID="litGStyleSearchExcludeListPattern" runat="server" /></td></tr>
    <tr><td>GStyleSearchExcludeCharPattern</td><td><asp:Literal ID="litGStyleSearchExcludeCharPattern" runat="server" /></td></tr>
    <tr><td>Telerik</td><td><asp:Literal ID="litTelerik" runat="server" /></td></tr>
    <tr><td>KB_FileRootDir</td><td id="tdRoot"><asp:Literal ID="litKB_FileRootDir" runat="server" /></td></tr>
    <tr><td>KB_FileTempDir</td><td id="tdTemp"><asp:Literal ID="litKB_FileTempDir" runat="server" /></td></tr>
    <tr><td>ThumbnailsOnUpload</td><td><asp:Literal ID="litThumbsOnUpload" runat="server" /></td></tr>
    <tr><td>ThumbnailsWidth</td><td><asp:Literal ID="litThumbsWidth" runat="server" /></td></tr>
    <tr><td>ThumbnailsHeight</td><td><asp:Literal ID="litThumbsHeight" runat="server" /></td></tr>
    <tr><td>iContact AppIP</td><td><asp:Literal ID="litiCtcAppID" runat="server" /></td></tr>
    <tr><td>iContact AppName</td><td><asp:Literal ID="litiCtcAppName" runat="server" /></td></tr>
  </table>
  <asp:Button ID="btnResync" runat="server" Text="ReSync" />
</form>
</body>
</html>
