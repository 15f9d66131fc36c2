<%@ Page Language="vb" AutoEventWireup="false" %>
<%-- The README's example: hosts the controls that no page of the program hosts, so each can be run. --%>
<!DOCTYPE html>
<html>
<head><title>Controls example</title></head>
<body>
<form id="Form1" runat="server">
<%-- issue 6: RichTextAttachFile, RichTextEditCtrl, ThumbnailViewer --%>

<%-- issue 8: QuickAttachFile --%>
<%@ Register TagPrefix="kb8" Namespace="iKnowledgeBase" Assembly="iKnowledgeBase" %>
<kb8:QuickAttachFile ID="QuickAttachFile1" runat="server" Text="Attach a file" ShowFileListInPopup="true" />

</form>
</body>
</html>
