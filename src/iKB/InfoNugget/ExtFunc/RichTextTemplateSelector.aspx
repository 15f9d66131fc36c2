<%@ Page Language="vb" AutoEventWireup="false" Inherits="iKnowledgeBase.RichTextTemplateSelector" %>
<!DOCTYPE html>
<html>
<head><title>Choose a template</title></head>
<body>
<form id="Form1" runat="server">
<asp:Repeater ID="rptTemplates" runat="server">
<ItemTemplate><a id="aTemplate" runat="server" href="#"><img id="imgTemplate" runat="server" alt="" /><br /><%# Eval("Title") %></a> </ItemTemplate>
</asp:Repeater>
</form>
</body>
</html>
