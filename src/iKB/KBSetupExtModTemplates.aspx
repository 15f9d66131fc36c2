<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="KBSetupExtModTemplates.aspx.vb" Inherits="iKnowledgeBase.KBSetupExtModTemplates" %>
<!DOCTYPE html>
<html>
<head><title>Setup: templates for other modules</title></head>
<body>
<form id="Form1" runat="server">
  <asp:LinkButton ID="LinkButton3" runat="server" PostBackUrl="KBSetupCategories.aspx">Category settings</asp:LinkButton> |
  <asp:LinkButton ID="lbnFilePaths" runat="server" PostBackUrl="KBSetupFilePaths.aspx">File paths</asp:LinkButton> |
  <asp:LinkButton ID="lbnExtModTemplates" runat="server" PostBackUrl="KBSetupExtModTemplates.aspx">Templates for other modules</asp:LinkButton>
  <h2>Templates for other modules</h2>
  <asp:DataGrid ID="dgExtModTemplate" runat="server" AutoGenerateColumns="False">
    <Columns>
      <asp:BoundColumn DataField="LookupKey" HeaderText="Template" />
      <asp:BoundColumn DataField="Description" HeaderText="InfoID" />
      <asp:TemplateColumn HeaderText="New InfoID">
        <ItemTemplate><asp:TextBox ID="txtInfoID" runat="server" /></ItemTemplate>
      </asp:TemplateColumn>
    </Columns>
  </asp:DataGrid>
  <asp:Button ID="btnUpdate" runat="server" Text="Update" />
  <p>New template <asp:TextBox ID="txtNewTemplateName" runat="server" /> InfoID <asp:TextBox ID="txtNewInfoID" runat="server" />
  <asp:Button ID="btnAdd" runat="server" Text="Add" /></p>
  <h3>Folios</h3>
  Show <asp:DropDownList ID="ddlShowAmt" runat="server" AutoPostBack="True" />
  <asp:DataGrid ID="dgNuggets" runat="server" AutoGenerateColumns="False">
    <Columns>
      <asp:BoundColumn DataField="InfoID" HeaderText="InfoID" />
      <asp:BoundColumn DataField="Title" HeaderText="Title" />
      <asp:TemplateColumn HeaderText="Files" />
    </Columns>
  </asp:DataGrid>
</form>
</body>
</html>
