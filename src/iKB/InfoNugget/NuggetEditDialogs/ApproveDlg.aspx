<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="ApproveDlg.aspx.vb" Inherits="iKnowledgeBase.ApproveDlg" %>
<!DOCTYPE html>
<html>
<head><title>Approval</title></head>
<body>
<form id="Form1" runat="server">
<div id="divSubApprvlInfo" runat="server">
  <h3><asp:Literal ID="litNuggetDesc" runat="server" /></h3>
  <asp:Literal ID="litApprvlInfoStats" runat="server" />
  <asp:DataGrid ID="dgApprovalInfo" runat="server" AutoGenerateColumns="false">
    <Columns>
      <asp:BoundColumn DataField="DispName" HeaderText="Approver" FooterText="No one is in the approving persons list" />
      <asp:BoundColumn HeaderText="Approved" />
      <asp:BoundColumn HeaderText="Mandatory" />
      <asp:BoundColumn HeaderText="Remarks" />
    </Columns>
  </asp:DataGrid>
</div>
<div id="divApprvDecision" runat="server">
  <asp:RadioButtonList ID="rdoApprvlDecision" runat="server" RepeatDirection="Horizontal">
    <asp:ListItem Value="1">Approve</asp:ListItem>
    <asp:ListItem Value="0">Disapprove</asp:ListItem>
  </asp:RadioButtonList>
  <asp:TextBox ID="txtApprvlDecisionRemarks" runat="server" TextMode="MultiLine" />
  <asp:LinkButton ID="lbtnSetApprvlDecision" runat="server">Save decision</asp:LinkButton>
</div>
<asp:Label ID="lblStatusBar" runat="server" Visible="false" />
<asp:Label ID="lblErrMsgs" runat="server" />
</form>
</body>
</html>
