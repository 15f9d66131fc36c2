<%@ Page Language="vb" AutoEventWireup="false" Inherits="iKnowledgeBase.RichTextAttach" %>
<%@ Register Assembly="Telerik.Web.UI" Namespace="Telerik.Web.UI" TagPrefix="telerik" %>
<%@ Register Assembly="iControls" Namespace="iControls" TagPrefix="ic" %>
<%@ Register Assembly="iKnowledgeBase" Namespace="iKnowledgeBase" TagPrefix="kb" %>
<!DOCTYPE html>
<html>
<head><title>Edit file</title></head>
<body>
<form id="Form1" runat="server">
<telerik:RadScriptManager ID="RadScriptManager1" runat="server" />
<h3><asp:Literal ID="litFileName" runat="server" /></h3>
<div id="divCtrls" runat="server">
Template: <asp:DropDownList ID="ddlViewTemplates" runat="server" />
<ic:SingleClickConfirmationButton ID="btnLoad" runat="server" Text="Load" />
<asp:LinkButton ID="lbtnRevert" runat="server" Text="Revert" />
<asp:LinkButton ID="lbtnSave" runat="server" Text="Save" />
<asp:LinkButton ID="lbtnSaveNClose" runat="server" Text="Save and close" />
<asp:Label ID="lblStatus" runat="server" Visible="false" />
</div>
<asp:Label ID="lblErrMsgs" runat="server" />
<asp:ValidationSummary ID="ValidationSummary1" runat="server" />
<telerik:RadEditor ID="edtRT" runat="server" ToolsFile="~/iKB/InfoNugget/KBEditorTools.xml" />
<kb:ThumbnailCtrl ID="tbcThumbnails" runat="server" RichTextEditorClientID="edtRT" />
</form>
</body>
</html>
