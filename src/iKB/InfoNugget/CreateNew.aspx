<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="CreateNew.aspx.vb" Inherits="iKnowledgeBase.CreateNew" %>
<!DOCTYPE html>
<html>
<head><title>Create New folio</title></head>
<body>
<form id="Form1" runat="server">
  <asp:DropDownList ID="ddlTemplates" runat="server" />
  <asp:Button ID="btnCreate" runat="server" Text="Create" />
</form>
</body>
</html>
