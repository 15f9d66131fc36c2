<%@ Page Language="vb" AutoEventWireup="false" Inherits="iKnowledgeBase.PageLayout" %>
<%@ Register Assembly="Telerik.Web.UI" Namespace="Telerik.Web.UI" TagPrefix="telerik" %>
<%@ Register Assembly="iControls" Namespace="iControls" TagPrefix="ic" %>
<%@ Register Assembly="iKnowledgeBase" Namespace="iKnowledgeBase" TagPrefix="kb" %>
<!DOCTYPE html>
<html>
<head><title>Page Layout</title>
<script type="text/javascript">function SaveOK() { alert('The page layout is saved.'); }</script>
</head>
<body>
<form id="Form1" runat="server">
<telerik:RadScriptManager ID="RadScriptManager1" runat="server" />
Layout: <asp:DropDownList ID="ddlViewTemplates" runat="server" />
<ic:SingleClickConfirmationButton ID="btnLoad" runat="server" Text="Load" />
<input type="button" value="Save" onclick="__doPostBack('edtRT','save')" />
<telerik:RadEditor ID="edtRT" runat="server" ToolsFile="~/iKB/InfoNugget/KBEditorTools.xml" />
<kb:ThumbnailCtrl ID="tbcThumbnails" runat="server" RichTextEditorClientID="edtRT" />
<asp:Label ID="lblErrMsgs" runat="server" />
<asp:Label ID="lblAddFldErrNew" runat="server" /><asp:RadioButton ID="rbnNewFieldName" runat="server" />
<asp:Label ID="lblAddFldErrExisting" runat="server" /><asp:LinkButton ID="lbtn" runat="server" /><asp:LinkButton ID="lbtnAdd" runat="server" />
</form>
</body>
</html>
