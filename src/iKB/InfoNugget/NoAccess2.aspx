<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="NoAccess2.aspx.vb" Inherits="iKnowledgeBase.NoAccess2" %>
<!DOCTYPE html>
<html>
<head><title>No access</title></head>
<body>
<form id="Form1" runat="server">
<p>I'm sorry, you do not have the <asp:Label ID="lblPermission" runat="server">required</asp:Label> permission
for folio <asp:Label ID="lblInfoID" runat="server" />, version <asp:Label ID="lblVersion" runat="server" />.</p>
</form>
</body>
</html>
