<%@ Page Language="vb" AutoEventWireup="false" Inherits="iKnowledgeBase.ThumbnailSelector" %>
<%@ Register Assembly="Telerik.Web.UI" Namespace="Telerik.Web.UI" TagPrefix="telerik" %>
<%@ Register Assembly="iControls" Namespace="iControls" TagPrefix="ic" %>
<%@ Register Assembly="iKnowledgeBase" Namespace="iKnowledgeBase" TagPrefix="kb" %>
<!DOCTYPE html>
<html>
<head><title>Images</title><asp:Literal ID="LitCss" runat="server" /></head>
<body>
<telerik:RadStyleSheetManager ID="RadStyleSheetManager1" runat="server" />
<form id="Form1" runat="server">
<telerik:RadScriptManager ID="RadScriptManager1" runat="server" />
<telerik:RadProgressManager ID="RadProgressManager1" runat="server" />
<div id="divMainSelect" runat="server">
<asp:LinkButton ID="lbtnAttachFiles" runat="server" Text="This folio's files" /><br />
<asp:LinkButton ID="lbtnLinkFiles" runat="server" Text="Another folio's files" />
</div>
<asp:LinkButton ID="lbtnBack" runat="server" Text="Back" />
<div id="divLinkFiles" runat="server">
<kb:CategoryPickerCtrl ID="cpNuggetCat" runat="server" />
<asp:LinkButton ID="lbtnPickInfoNugget" runat="server" />
<asp:DataGrid ID="dgInfoNuggetList" runat="server" AutoGenerateColumns="false">
<Columns><asp:TemplateColumn HeaderText="Folio"><ItemTemplate><asp:LinkButton ID="lbtnSelectInfoNugget" runat="server" CommandName="Sel" /></ItemTemplate></asp:TemplateColumn></Columns>
<FooterStyle /></asp:DataGrid>
</div>
<div id="divAttachFiles" runat="server">
<div id="divAddNewFile" runat="server">
<asp:Literal ID="litFileFunc" runat="server" />
<telerik:RadUpload ID="RadUploadKB" runat="server" />
<telerik:RadProgressArea ID="RadProgressAreaKB" runat="server" />
<asp:LinkButton ID="lbtnAddFile" runat="server" Text="Upload" />
<asp:CheckBox ID="chkInsOnUpl" runat="server" Text="Insert on upload" />
</div>
</div>
<div id="divFileList" runat="server">
<asp:Label ID="lblLocalImgTitle" runat="server" Text="Files" /><br />
<asp:Label ID="lblFileInstruct" runat="server" Text="Click an image to insert it." />
<asp:DataGrid ID="dgFiles" runat="server" AutoGenerateColumns="false">
<Columns>
<asp:BoundColumn HeaderText="File" />
<asp:BoundColumn HeaderText="Size" />
<asp:TemplateColumn><ItemTemplate><ic:ConfirmationLinkButton ID="lbtnDelFile" runat="server" CommandName="Del" Text="Delete" /></ItemTemplate></asp:TemplateColumn>
</Columns></asp:DataGrid>
</div>
<asp:Label ID="lblErrMsgs" runat="server" />
</form>
</body>
</html>
