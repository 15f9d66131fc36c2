<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="ThumbnailAccess.aspx.vb" Inherits="iKnowledgeBase.ThumbnailAccess" %>
<!DOCTYPE html>
<html>
<head><title>ThumbnailAccess</title></head>
<body>
<form id="Form1" runat="server">
</form>
</body>
</html>
