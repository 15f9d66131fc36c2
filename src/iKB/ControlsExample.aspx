<%@ Page Language="vb" AutoEventWireup="false" %>
<%-- The README's example: hosts the controls that no page of the program hosts, so each can be run. --%>
<%@ Register Assembly="iKnowledgeBase" Namespace="iKnowledgeBase" TagPrefix="kb" %>
<%@ Register TagPrefix="kb" TagName="ThumbnailViewer" Src="~/iKB/ThumbnailViewer.ascx" %>
<!DOCTYPE html>
<html>
<head><title>Controls example</title></head>
<body>
<form id="Form1" runat="server">
<script runat="server">
    Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        If Not IsPostBack Then rtaf.InfoID = Val(Request.QueryString("iid")) : rtec.LoadNugget(Val(Request.QueryString("iid")))
    End Sub
    Sub btnRtecSave_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Not rtec.SaveFileOverwrite() Then rtec.SaveFileAsNew(txtRtecFile.Text)
    End Sub
</script>
<%-- ThumbnailViewer's images call InsertImg(html): its host pastes the HTML into the editor. --%>
<script type="text/javascript">function InsertImg(html) { getRadEditorObject('<%= rtec.ClientID %>_rte').pasteHtml(html); }</script>
<p>RichTextAttachFile: <kb:RichTextAttachFile ID="rtaf" runat="server" TemplateCategory="TemplateNugget" /></p>
<p>RichTextEditCtrl: <kb:RichTextEditCtrl ID="rtec" runat="server" ToolsFile="~/iKB/InfoNugget/KBEditorTools.xml" />
File name <asp:TextBox ID="txtRtecFile" runat="server" /> <asp:Button ID="btnRtecSave" runat="server" Text="Save" OnClick="btnRtecSave_Click" /></p>
<p>ThumbnailViewer: <kb:ThumbnailViewer ID="tv" runat="server" /></p>
<kb:QuickAttachFile ID="QuickAttachFile1" runat="server" Text="Attach a file" ShowFileListInPopup="true" />

</form>
</body>
</html>
