<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="KBHomeList.aspx.vb" Inherits="iKnowledgeBase.KBHomeList" %>
<!DOCTYPE html>
<html>
<head><title>Knowledge Base work list</title></head>
<body>
<form id="Form1" runat="server">
<input type="hidden" id="hidQS" runat="server" />
<h2><asp:Literal ID="litTitle" runat="server" /></h2>
<p><asp:Literal ID="litSubTitle" runat="server" /></p>
<asp:Literal ID="litDrafts" runat="server" />
<div id="divList" runat="server">
  <asp:CheckBox ID="chkShowOnlyPers" runat="server" AutoPostBack="true" Text="Show only mine" />
  <asp:Panel ID="pnlPaging" runat="server">
    Page <asp:DropDownList ID="cmbPage" runat="server" AutoPostBack="true" /> of <asp:Label ID="lblTotalPages" runat="server" />
    (<asp:Label ID="lblResultCount" runat="server" /> results)
    <asp:LinkButton ID="FirstPage" runat="server" CausesValidation="false">First</asp:LinkButton>
    <asp:LinkButton ID="PrevPage" runat="server" CausesValidation="false">Previous</asp:LinkButton>
    <asp:LinkButton ID="NextPage" runat="server" CausesValidation="false">Next</asp:LinkButton>
    <asp:LinkButton ID="LastPage" runat="server" CausesValidation="false">Last</asp:LinkButton>
  </asp:Panel>
  <asp:DataGrid ID="dgList" runat="server" AutoGenerateColumns="false" AllowSorting="true">
    <Columns>
      <asp:BoundColumn DataField="Title" HeaderText="Title" SortExpression="tkbtn.Title" />
      <asp:BoundColumn DataField="Version" HeaderText="Version" />
      <asp:BoundColumn DataField="CreatedDte" HeaderText="Created" />
      <asp:BoundColumn DataField="Creator" HeaderText="Creator" />
      <asp:BoundColumn DataField="PostedOn" HeaderText="Last Updated" />
      <asp:ButtonColumn CommandName="Cancel" Text="Cancel" />
    </Columns>
  </asp:DataGrid>
</div>
<div id="divNew" runat="server">
  <asp:DropDownList ID="ddlTemplates" runat="server" />
  <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="ddlTemplates" ErrorMessage="Choose a template" EnableClientScript="false">*</asp:RequiredFieldValidator>
  <asp:Button ID="btnCreate" runat="server" Text="Create" />
  <asp:ValidationSummary ID="ValidationSummary1" runat="server" EnableClientScript="false" />
</div>
<asp:Literal ID="litErrMsgs" runat="server" />
</form>
</body>
</html>
