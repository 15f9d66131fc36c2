<%@ Control Language="vb" AutoEventWireup="false" Inherits="iKnowledgeBase.ThumbnailViewer" %>
<%@ Register Assembly="Telerik.Web.UI" Namespace="Telerik.Web.UI" TagPrefix="telerik" %>
<%@ Register Assembly="iControls" Namespace="iControls" TagPrefix="ic" %>
<%@ Register Assembly="iKnowledgeBase" Namespace="iKnowledgeBase" TagPrefix="kb" %>
<telerik:RadStyleSheetManager ID="RadStyleSheetManager1" runat="server" />
<telerik:RadScriptManager ID="RadScriptManager1" runat="server" />
<telerik:RadProgressManager ID="RadProgressManager1" runat="server" />
<div id="divFilesList" runat="server">
<kb:CategoryPickerCtrl ID="cpNuggetCat" runat="server" />
<asp:LinkButton ID="lbtnPickInfoNugget" runat="server" />
<asp:DataGrid ID="dgInfoNuggetList" runat="server" AutoGenerateColumns="false">
<Columns><asp:TemplateColumn HeaderText="Folio"><ItemTemplate><asp:LinkButton ID="lbtnSelectInfoNugget" runat="server" CommandName="Sel" /></ItemTemplate></asp:TemplateColumn></Columns>
</asp:DataGrid>
<asp:Label ID="lblFileInstruct" runat="server" Text="Click an image to insert it." />
<asp:DataGrid ID="dgFiles" runat="server" AutoGenerateColumns="false">
<Columns>
<asp:BoundColumn HeaderText="File" />
<asp:BoundColumn HeaderText="Size" />
<asp:TemplateColumn><ItemTemplate><ic:ConfirmationLinkButton ID="lbtnDelFile" runat="server" CommandName="Del" Text="Delete" /> <asp:LinkButton ID="lbtnUpdFile" runat="server" CommandName="Upd" Text="Update" /></ItemTemplate></asp:TemplateColumn>
</Columns></asp:DataGrid>
<asp:LinkButton ID="lbtnUpl" runat="server" Text="Upload a file" />
</div>
<div id="divAddNewFile" runat="server">
<asp:Literal ID="litFileFunc" runat="server" />
<telerik:RadUpload ID="RadUploadKB" runat="server" />
<telerik:RadProgressArea ID="RadProgressAreaKB" runat="server" />
Details: <asp:TextBox ID="txtFileDetails" runat="server" />
<asp:CheckBox ID="chkFileSupporting" runat="server" Text="Supporting file" />
Page order: <asp:TextBox ID="txtFilePageOrder" runat="server" />
<asp:RangeValidator ID="RangeValidator1" runat="server" ControlToValidate="txtFilePageOrder" Type="Integer" MinimumValue="0" MaximumValue="255" ErrorMessage="Page order is 0 to 255" />
Page name: <asp:TextBox ID="txtFilePageName" runat="server" />
<asp:LinkButton ID="lbtnAddFile" runat="server" Text="Upload" />
<asp:LinkButton ID="lbtnCancelFileAdd" runat="server" Text="Cancel" />
</div>
<asp:Label ID="lblErrMsgs" runat="server" />
