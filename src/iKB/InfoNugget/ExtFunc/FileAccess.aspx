<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="FileAccess.aspx.vb" Inherits="iKnowledgeBase.FileAccess" %>
<!DOCTYPE html>
<html>
<head><title>FileAccess</title></head>
<body>
<form id="Form1" runat="server">
</form>
</body>
</html>
