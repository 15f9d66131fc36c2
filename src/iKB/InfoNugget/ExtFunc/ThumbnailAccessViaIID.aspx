<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="ThumbnailAccessViaIID.aspx.vb" Inherits="iKnowledgeBase.ThumbnailAccessViaIID" %>
<!DOCTYPE html>
<html>
<head><title>ThumbnailAccessViaIID</title></head>
<body>
<form id="Form1" runat="server">
</form>
</body>
</html>
