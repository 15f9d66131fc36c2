<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="QuickResult.aspx.vb" Inherits="iKnowledgeBase.QuickResult" %>
<!DOCTYPE html>
<html>
<head><title>Search results</title></head>
<body>
<form id="Form1" runat="server">
<asp:Panel ID="pnlPaging" runat="server">
  <asp:Label ID="lblResultCount" runat="server" /> folios.
  Sort by <asp:DropDownList ID="ddlSortBy" runat="server" AutoPostBack="true">
    <asp:ListItem Value="PercentMatch DESC, vwKBNuggetsV.Title">Best match</asp:ListItem>
    <asp:ListItem Value="vwKBNuggetsV.Title">Title</asp:ListItem>
    <asp:ListItem Value="vwKBNuggetsV.CreatedOn DESC, vwKBNuggetsV.Title">Newest</asp:ListItem>
  </asp:DropDownList>
  <asp:LinkButton ID="FirstPage" runat="server">First</asp:LinkButton>
  <asp:LinkButton ID="PrevPage" runat="server">Prev</asp:LinkButton>
  Page <asp:DropDownList ID="cmbPage" runat="server" AutoPostBack="true" /> of <asp:Label ID="lblTotalPages" runat="server" />
  <asp:LinkButton ID="NextPage" runat="server">Next</asp:LinkButton>
  <asp:LinkButton ID="LastPage" runat="server">Last</asp:LinkButton>
</asp:Panel>
<asp:DataGrid ID="dgResult" runat="server" AutoGenerateColumns="false" AllowSorting="true" DataKeyField="CKey">
  <Columns>
    <asp:TemplateColumn HeaderText="Title" SortExpression="vwKBNuggetsV.Title"><ItemTemplate>
      <a href='../InfoNugget/NuggetView.aspx?iid=<%# Eval("InfoID") %>&amp;vn=<%# Server.UrlEncode(Eval("Version").ToString()) %>' target="_blank"><%# Eval("Title") %></a>
      <div><%# Eval("Summary") %></div>
      <asp:Literal ID="litThumbnails" runat="server" />
    </ItemTemplate></asp:TemplateColumn>
    <asp:BoundColumn DataField="Version" HeaderText="Version" />
    <asp:BoundColumn DataField="PercentMatch" HeaderText="Match" SortExpression="PercentMatch" />
    <asp:BoundColumn DataField="CreatorName" HeaderText="Created by" SortExpression="vsl.DispName" />
    <asp:BoundColumn DataField="CreatedOn" HeaderText="Created on" SortExpression="vwKBNuggetsV.CreatedOn" DataFormatString="{0:d}" />
  </Columns>
</asp:DataGrid>
<asp:Label ID="lblError" runat="server" />
</form>
</body>
</html>
