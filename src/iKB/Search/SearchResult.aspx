<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="SearchResult.aspx.vb" Inherits="iKnowledgeBase.SearchResult" %>
<!DOCTYPE html>
<html>
<head><title>Search results</title></head>
<body>
<form id="Form1" runat="server">
<asp:Panel ID="pnlPaging" runat="server">
  <asp:Label ID="lblResultCount" runat="server" /> folio versions.
  <asp:LinkButton ID="FirstPage" runat="server">First</asp:LinkButton>
  <asp:LinkButton ID="PrevPage" runat="server">Prev</asp:LinkButton>
  Page <asp:DropDownList ID="cmbPage" runat="server" AutoPostBack="true" /> of <asp:Label ID="lblTotalPages" runat="server" />
  <asp:LinkButton ID="NextPage" runat="server">Next</asp:LinkButton>
  <asp:LinkButton ID="LastPage" runat="server">Last</asp:LinkButton>
</asp:Panel>
<asp:DataGrid ID="dgResult" runat="server" AutoGenerateColumns="false" AllowSorting="true" DataKeyField="CKey">
  <Columns>
    <asp:TemplateColumn HeaderText="SL"><ItemTemplate><asp:CheckBox ID="cbxSL" runat="server" AutoPostBack="true" Checked='<%# DataBinder.Eval(Container.DataItem, "SL") = 1 %>' /></ItemTemplate></asp:TemplateColumn>
    <asp:TemplateColumn HeaderText="ID" SortExpression="vwKBNuggetsV.InfoID|OA.InfoID"><ItemTemplate><asp:Literal ID="litInfoID" runat="server" /></ItemTemplate></asp:TemplateColumn>
    <asp:TemplateColumn><ItemTemplate><asp:Literal ID="litEdit" runat="server" /></ItemTemplate></asp:TemplateColumn>
    <asp:BoundColumn DataField="Title" HeaderText="Title" SortExpression="Title|OA.Title" />
    <asp:BoundColumn DataField="LatestVer" HeaderText="Live version" />
    <asp:BoundColumn DataField="Version" HeaderText="Other version" />
    <asp:BoundColumn DataField="Summary" HeaderText="Summary" />
    <asp:BoundColumn DataField="Status" HeaderText="Status" SortExpression="Status|OA.Status" />
  </Columns>
</asp:DataGrid>
<asp:Label ID="lblError" runat="server" />
</form>
</body>
</html>
