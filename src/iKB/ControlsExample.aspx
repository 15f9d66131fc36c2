<%@ Page Language="vb" AutoEventWireup="false" %>
<%-- The README's example: hosts the controls that no page of the program hosts, so each can be run. --%>
<!DOCTYPE html>
<html>
<head><title>Controls example</title></head>
<body>
<form id="Form1" runat="server">
<%-- issue 6: RichTextAttachFile, RichTextEditCtrl, ThumbnailViewer --%>

<%-- issue 8: QuickAttachFile --%>

</form>
</body>
</html>
