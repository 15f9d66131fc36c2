<%@ Page Language="vb" AutoEventWireup="false" %>
<%-- The README's example: hosts the controls that no page of the program hosts, so each can be run. --%>
<!DOCTYPE html>
<html>
<head><title>Controls example</title></head>
<body>
<form id="Form1" runat="server">
<%-- issue 6: RichTextAttachFile, RichTextEditCtrl, ThumbnailViewer --%>
<%@ Register Assembly="iKnowledgeBase" Namespace="iKnowledgeBase" TagPrefix="kb6" %>
<%@ Register TagPrefix="kb6" TagName="ThumbnailViewer" Src="~/iKB/ThumbnailViewer.ascx" %>
<script runat="server">
    Sub Issue6_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        If Not IsPostBack Then rtaf.InfoID = Val(Request.QueryString("iid")) : rtec.LoadNugget(Val(Request.QueryString("iid")))
    End Sub
    Sub btnRtecSave_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Not rtec.SaveFileOverwrite() Then rtec.SaveFileAsNew(txtRtecFile.Text)
    End Sub
</script>
<p>RichTextAttachFile: <kb6:RichTextAttachFile ID="rtaf" runat="server" TemplateCategory="TemplateNugget" /></p>
<p>RichTextEditCtrl: <kb6:RichTextEditCtrl ID="rtec" runat="server" ToolsFile="~/iKB/InfoNugget/KBEditorTools.xml" />
File name <asp:TextBox ID="txtRtecFile" runat="server" /> <asp:Button ID="btnRtecSave" runat="server" Text="Save" OnClick="btnRtecSave_Click" /></p>
<p>ThumbnailViewer: <kb6:ThumbnailViewer ID="tv" runat="server" /></p>

<%-- issue 8: QuickAttachFile --%>
<%@ Register TagPrefix="kb8" Namespace="iKnowledgeBase" Assembly="iKnowledgeBase" %>
<kb8:QuickAttachFile ID="QuickAttachFile1" runat="server" Text="Attach a file" ShowFileListInPopup="true" />

</form>
</body>
</html>
