<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="KBSetupCategories.aspx.vb" Inherits="iKnowledgeBase.KBSetupCategories" %>
<!DOCTYPE html>
<html>
<head><title>Setup: category settings</title></head>
<body>
<form id="Form1" runat="server">
  <asp:LinkButton ID="LinkButton3" runat="server" PostBackUrl="KBSetupCategories.aspx">Category settings</asp:LinkButton> |
  <asp:LinkButton ID="lbnFilePaths" runat="server" PostBackUrl="KBSetupFilePaths.aspx">File paths</asp:LinkButton> |
  <asp:LinkButton ID="lbnExtModTemplates" runat="server" PostBackUrl="KBSetupExtModTemplates.aspx">Templates for other modules</asp:LinkButton>
  <h2>Category settings</h2>
  <asp:DataGrid ID="dgDefCats" runat="server" AutoGenerateColumns="False">
    <Columns>
      <asp:BoundColumn DataField="LookupKey" HeaderText="Setting" />
      <asp:BoundColumn DataField="Description" HeaderText="Category ID" />
      <asp:BoundColumn DataField="Name" HeaderText="Category" />
      <asp:TemplateColumn HeaderText="New category ID">
        <ItemTemplate><asp:TextBox ID="txtInfoID" runat="server" /></ItemTemplate>
      </asp:TemplateColumn>
    </Columns>
  </asp:DataGrid>
  <asp:Button ID="btnUpdate" runat="server" Text="Update" />
  <p>New setting <asp:TextBox ID="txtNewDefCatName" runat="server" /> category ID <asp:TextBox ID="txtNewCatID" runat="server" />
  <asp:Button ID="btnAdd" runat="server" Text="Add" /></p>
  <h3>Categories</h3>
  Show <asp:DropDownList ID="ddlShowAmt" runat="server" AutoPostBack="True" />
  <asp:DataGrid ID="dgCats" runat="server" />
</form>
</body>
</html>
