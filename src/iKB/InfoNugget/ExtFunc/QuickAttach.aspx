<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="QuickAttach.aspx.vb" Inherits="iKnowledgeBase.QuickAttach" %>
<%@ Register Assembly="Telerik.Web.UI" Namespace="Telerik.Web.UI" TagPrefix="telerik" %>
<!DOCTYPE html>
<html>
<head><title>Quick attach</title>
<asp:Literal ID="LitCss" runat="server" />
</head>
<body>
<telerik:RadStyleSheetManager ID="RadStyleSheetManager1" runat="server" />
<form id="Form1" runat="server">
<telerik:RadScriptManager ID="RadScriptManager1" runat="server" />
<telerik:RadProgressManager ID="RadProgressManager1" runat="server" />
<div id="divFileProps" runat="server">
  <asp:TextBox ID="txtTitle" runat="server" Visible="false" />
  <asp:TextBox ID="txtKeywords" runat="server" Visible="false" />
  <asp:TextBox ID="txtSummary" runat="server" Visible="false" />
  <asp:Label ID="lblFileActionDesc" runat="server" Text="Attach file" />
  <telerik:RadUpload ID="RadUploadKB" runat="server" />
  <telerik:RadProgressArea ID="RadProgressAreaKB" runat="server" />
  Details <asp:TextBox ID="txtFileDetails" runat="server" TextMode="MultiLine" />
  <asp:Button ID="btnAttach" runat="server" Text="Attach File" />
  <asp:CheckBox ID="chkCloseWindow" runat="server" Text="Close window after upload" />
</div>
<asp:Label ID="lblErrMsgs" runat="server" />
<div id="divFileList" runat="server">
  <asp:Label ID="lblFileListDesc" runat="server" Text="Attached files" />
  <asp:DataGrid ID="dgFiles" runat="server" AutoGenerateColumns="false">
    <Columns>
      <asp:BoundColumn DataField="FileName" HeaderText="File" />
      <asp:BoundColumn HeaderText="Details" />
      <asp:BoundColumn HeaderText="Size" />
      <asp:ButtonColumn CommandName="Del" Text="Delete" />
      <asp:TemplateColumn>
        <ItemTemplate><asp:LinkButton ID="lbtnDL" runat="server" CommandName="DL" Text="Download" /></ItemTemplate>
      </asp:TemplateColumn>
    </Columns>
  </asp:DataGrid>
  <asp:Label ID="lblNoFiles" runat="server" Text="There are no files attached." Visible="false" />
</div>
</form>
</body>
</html>
