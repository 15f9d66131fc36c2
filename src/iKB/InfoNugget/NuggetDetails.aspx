<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="NuggetDetails.aspx.vb" Inherits="iKnowledgeBase.NuggetDetails" %>
<%@ Register Assembly="iControls" Namespace="iControls" TagPrefix="ic" %>
<%@ Register Assembly="PetersDatePackage" Namespace="PeterBlum.PetersDatePackage" TagPrefix="pb" %>
<!DOCTYPE html>
<html>
<head><title>Folio details</title></head>
<body>
<form id="Form1" runat="server">
<h3><asp:Label ID="lblNuggetDescrip" runat="server" /> <asp:Literal ID="litTitleInfo" runat="server" /></h3>
<input type="hidden" id="hidPhase" runat="server" />
<div>
  <asp:LinkButton ID="lbtnMain" runat="server" CommandArgument="1">Main</asp:LinkButton>
  <asp:LinkButton ID="lbtnFiles" runat="server" CommandArgument="2">Files</asp:LinkButton>
  <asp:LinkButton ID="lbtnFilesViewTemplate" runat="server" CommandArgument="3">Page Layout</asp:LinkButton>
  <asp:LinkButton ID="lbtnApprvlSttg" runat="server" CommandArgument="4">Approvals</asp:LinkButton>
  <asp:LinkButton ID="lbtnSubscription" runat="server" CommandArgument="5">Subscriptions</asp:LinkButton>
  <asp:LinkButton ID="lbtnSec" runat="server" CommandArgument="6">Security</asp:LinkButton>
</div>
<h4><asp:Literal ID="litPhaseTitle" runat="server" /></h4>
<asp:Label ID="lblErrMsgs" runat="server" />
<div id="divInfoBar" runat="server"><asp:Literal ID="litInfoTitle" runat="server" /> <asp:Literal ID="litInfoBarText" runat="server" /> <asp:Literal ID="litInfo" runat="server" /></div>
<div id="divMain" runat="server">
  <table>
    <tr><td>Title</td><td><asp:Literal ID="litTitle" runat="server" /></td></tr>
    <tr><td>Keywords</td><td><asp:Literal ID="litKeywords" runat="server" /></td></tr>
    <tr><td>Summary</td><td><asp:TextBox ID="txtSummary" runat="server" TextMode="MultiLine" ReadOnly="true" /></td></tr>
    <tr><td>Created</td><td><asp:Literal ID="litCreatedBy" runat="server" />, <asp:Literal ID="litCreatedOn" runat="server" /></td></tr>
    <tr><td>Posted</td><td><asp:Literal ID="litPostedBy" runat="server" />, <asp:Literal ID="litPostedOn" runat="server" /></td></tr>
    <tr><td>Effective</td><td><asp:Literal ID="litEffFrom" runat="server" /> - <asp:Literal ID="litEffTo" runat="server" /></td></tr>
  </table>
  <div id="divFldList" runat="server">
    <asp:DataGrid ID="dgAddFlds" runat="server" AutoGenerateColumns="false">
      <Columns>
        <asp:BoundColumn DataField="FieldType" HeaderText="Type" FooterText="No data fields" />
        <asp:BoundColumn DataField="FieldName" HeaderText="Field" />
        <asp:BoundColumn DataField="FieldData" HeaderText="Data" />
      </Columns>
    </asp:DataGrid>
  </div>
  <asp:DataGrid ID="dgCategorization" runat="server" AutoGenerateColumns="false">
    <Columns><asp:BoundColumn DataField="Name" HeaderText="Category" FooterText="Not categorised" /></Columns>
  </asp:DataGrid>
</div>
<div id="divFiles" runat="server">
  <asp:RadioButtonList ID="rdoFileFilter" runat="server" AutoPostBack="true" RepeatDirection="Horizontal">
    <asp:ListItem Selected="True">Files</asp:ListItem>
    <asp:ListItem>All</asp:ListItem>
    <asp:ListItem>Images</asp:ListItem>
  </asp:RadioButtonList>
  <div id="divFilesList" runat="server">
    <asp:DataGrid ID="dgFiles" runat="server" AutoGenerateColumns="false">
      <Columns>
        <asp:BoundColumn DataField="FileType" HeaderText="Type" FooterText="No files" />
        <asp:BoundColumn DataField="FileName" HeaderText="File" />
        <asp:BoundColumn DataField="Details" HeaderText="Details" />
        <asp:BoundColumn DataField="PageOrder" HeaderText="Page" />
        <asp:BoundColumn DataField="PageName" HeaderText="Page name" />
      </Columns>
    </asp:DataGrid>
  </div>
</div>
<div id="divViewTemplate" runat="server">
  <asp:DropDownList ID="ddlViewTemplates" runat="server" />
  <ic:SingleClickConfirmationButton ID="btnLoad" runat="server" Text="Load" />
  <iframe id="ifrPageLayout" runat="server"></iframe>
</div>
<div id="divApprvlSttg" runat="server">
  <div id="divSubApprvlList" runat="server">
    Approvals required: <asp:Label ID="litReqdApprvlCnt" runat="server" />
    <asp:DataGrid ID="dgApprovalList" runat="server" AutoGenerateColumns="false">
      <Columns>
        <asp:BoundColumn DataField="DispName" HeaderText="Approver" FooterText="No approvers" />
        <asp:BoundColumn HeaderText="Mandatory" />
        <asp:BoundColumn HeaderText="Approved" />
        <asp:BoundColumn HeaderText="Remarks" />
      </Columns>
    </asp:DataGrid>
  </div>
</div>
<div id="divSubscription" runat="server">
  <div id="divSubscriptionList" runat="server">
    <asp:DataGrid ID="dgGroupSubscriptions" runat="server" AutoGenerateColumns="false">
      <Columns>
        <asp:BoundColumn DataField="ScopeID" HeaderText="Group" FooterText="No group subscriptions" />
        <asp:BoundColumn DataField="FlagDesc" HeaderText="" />
      </Columns>
    </asp:DataGrid>
    <asp:DataGrid ID="dgIndivSubscriptions" runat="server" AutoGenerateColumns="false">
      <Columns>
        <asp:BoundColumn DataField="DisplayName" HeaderText="Person" FooterText="No individual subscriptions" />
        <asp:BoundColumn DataField="FlagDesc" HeaderText="" />
      </Columns>
    </asp:DataGrid>
  </div>
</div>
<div id="divSec" runat="server">
  <table>
    <tr><td>View</td><td><asp:Literal ID="litSecView" runat="server" /></td></tr>
    <tr><td>Edit</td><td><asp:Literal ID="litSecEdit" runat="server" /></td></tr>
    <tr id="TRSecEditApproval" runat="server"><td>Edit approval</td><td><asp:Literal ID="litSecEditApproval" runat="server" /></td></tr>
    <tr id="TRSecEditSubscriptions" runat="server"><td>Edit subscriptions</td><td><asp:Literal ID="litSecSubscription" runat="server" /></td></tr>
    <tr><td>Security</td><td><asp:Literal ID="litSecSec" runat="server" /></td></tr>
  </table>
</div>
<div style="display:none"><pb:DateTextBox ID="DateTextBox1" runat="server" /><pb:DateTextBox ID="DateTextBox2" runat="server" /><asp:Literal ID="Literal1" runat="server" /></div>
<asp:Button ID="btnBack" runat="server" Text="Back" CommandArgument="-1" CssClass="Btn" />
<asp:Button ID="btnNext" runat="server" Text="Next" CommandArgument="1" CssClass="Btn" />
<asp:Button ID="btnSave" runat="server" Text="Close" />
</form>
</body>
</html>
