<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="NuggetEdit.aspx.vb" Inherits="iKnowledgeBase.NuggetEdit" %>
<%@ Register Assembly="Telerik.Web.UI" Namespace="Telerik.Web.UI" TagPrefix="telerik" %>
<%@ Register Assembly="iControls" Namespace="iControls" TagPrefix="ic" %>
<%@ Register Assembly="PetersDatePackage" Namespace="PeterBlum.PetersDatePackage" TagPrefix="pdp" %>
<%@ Register Assembly="IGWebAppSecure" Namespace="IGWebAppSecure" TagPrefix="igs" %>
<%@ Register Assembly="iContact" Namespace="iContact" TagPrefix="ctc" %>
<%@ Register Assembly="iKnowledgeBase" Namespace="iKnowledgeBase" TagPrefix="kb" %>
<!DOCTYPE html>
<html>
<head>
<title>Edit folio</title>
<asp:Literal ID="LitCss" runat="server" />
<script type="text/javascript">
function RefreshParentWin(iid, vn) { try { if (window.opener && !window.opener.closed) window.opener.location.reload(); } catch (e) { } }
function ToggleFldType(n) {
  var ddl = document.getElementById('ddlFieldNames'); if (!ddl || typeof arryFldTypeV == 'undefined') return;
  var t = arryFldTypeV[ddl.selectedIndex], dt = document.getElementById('txtDateData'), tx = document.getElementById('txtTextData'), sp = document.getElementById('spnFldType');
  if (dt) dt.style.display = (t == '1') ? '' : 'none';
  if (tx) tx.style.display = (t == '1') ? 'none' : '';
  if (sp) sp.innerHTML = arryFldType[ddl.selectedIndex];
}
function ddlFieldNames_OC() { ToggleFldType(0); }
</script>
</head>
<body>
<form id="Form1" runat="server">
<telerik:RadStyleSheetManager ID="RadStyleSheetManager1" runat="server" />
<telerik:RadScriptManager ID="RadScriptManager1" runat="server" />
<telerik:RadProgressManager ID="RadProgressManager1" runat="server" />
<div>
  <asp:Label ID="lblNuggetDescrip" runat="server" />
  <ic:SingleClickConfirmationButton ID="btnDel" runat="server" Text="Delete" ShowMessage="True" ConfirmationMessage="Delete this version of the folio?" />
</div>
<div>
  <asp:LinkButton ID="lbtnMain" runat="server" CommandArgument="1">Main Details</asp:LinkButton> |
  <asp:LinkButton ID="lbtnFiles" runat="server" CommandArgument="2">Files</asp:LinkButton> |
  <asp:LinkButton ID="lbtnFilesViewTemplate" runat="server" CommandArgument="3">Page Layout</asp:LinkButton> |
  <asp:LinkButton ID="lbtnApprvlSttg" runat="server" CommandArgument="4">Approval Settings</asp:LinkButton> |
  <asp:LinkButton ID="lbtnSubscription" runat="server" CommandArgument="5">Subscription</asp:LinkButton> |
  <asp:LinkButton ID="lbtnSec" runat="server" CommandArgument="6">Security</asp:LinkButton>
  <input type="hidden" id="hidPhase" runat="server" />
</div>
<div>
  <asp:LinkButton ID="lbtnSaveDraft" runat="server">Save Draft</asp:LinkButton> |
  <asp:LinkButton ID="lbtnSave" runat="server">Save</asp:LinkButton> |
  <asp:LinkButton ID="lbtnCancelEdit" runat="server" OnClientClick="if (!confirm('Discard the changes to this draft?')) return false;">Cancel</asp:LinkButton> |
  <asp:LinkButton ID="lbtnBack" runat="server" CommandArgument="-1">&lt; Back</asp:LinkButton> |
  <asp:LinkButton ID="lbtnNext" runat="server" CommandArgument="1">Next &gt;</asp:LinkButton> |
  <asp:LinkButton ID="lbtnFinish" runat="server">Finish</asp:LinkButton>
</div>
<h3><asp:Literal ID="litTitleInfo" runat="server" /><asp:Literal ID="litPhaseTitle" runat="server" /></h3>
<asp:Label ID="lblErrMsgs" runat="server" CssClass="ErrMsgs" EnableViewState="false" />

<div id="divMain" runat="server">
  <div id="divMainDetails" runat="server">
    <table>
      <tr><td>Title</td><td><asp:TextBox ID="txtTitle" runat="server" Columns="60" /></td></tr>
      <tr><td>Keywords</td><td><asp:TextBox ID="txtKeywords" runat="server" Columns="60" /></td></tr>
      <tr><td>Summary</td><td><asp:TextBox ID="txtSummary" runat="server" TextMode="MultiLine" Rows="4" Columns="60" /></td></tr>
      <tr><td>Created</td><td><asp:Literal ID="litCreatedBy" runat="server" />, <asp:Literal ID="litCreatedOn" runat="server" /></td></tr>
      <tr><td>Posted</td><td><asp:Literal ID="litPostedBy" runat="server" />, <asp:Literal ID="litPostedOn" runat="server" /></td></tr>
      <tr><td>Effective from</td><td><pdp:DateTextBox ID="txtEffFrom" runat="server" /> to <pdp:DateTextBox ID="txtEffTo" runat="server" /></td></tr>
      <tr id="trPreviewImg" runat="server"><td>Template preview image</td><td><asp:LinkButton ID="lbtnPreviewImg" runat="server">Add</asp:LinkButton></td></tr>
    </table>
    <div id="divFldList" runat="server">
      <h4>Additional details <asp:LinkButton ID="lbtnAddDetails" runat="server">Add</asp:LinkButton></h4>
      <asp:DataGrid ID="dgAddFlds" runat="server" AutoGenerateColumns="false" ShowFooter="true">
        <Columns>
          <asp:BoundColumn DataField="Flag" Visible="false" />
          <asp:BoundColumn DataField="FieldType" Visible="false" />
          <asp:BoundColumn DataField="FieldName" HeaderText="Field" />
          <asp:BoundColumn HeaderText="Data" />
          <asp:TemplateColumn>
            <ItemTemplate>
              <asp:LinkButton ID="lbtnEdit" runat="server" CommandName="Edit">Edit</asp:LinkButton>
              <ic:ConfirmationLinkButton ID="lbtnDelAddFld" runat="server" CommandName="Del">Delete</ic:ConfirmationLinkButton>
            </ItemTemplate>
            <FooterTemplate>No additional details</FooterTemplate>
          </asp:TemplateColumn>
        </Columns>
      </asp:DataGrid>
      <h4>Categories</h4>
      <kb:CategoryPickerCtrl ID="cpNuggetCat" runat="server" />
      <asp:DataGrid ID="dgCategorization" runat="server" AutoGenerateColumns="false" ShowFooter="true">
        <Columns>
          <asp:BoundColumn DataField="Name" HeaderText="Category" />
          <asp:TemplateColumn>
            <ItemTemplate><ic:ConfirmationLinkButton ID="lbtnRemFromCat" runat="server" CommandName="Del">Remove</ic:ConfirmationLinkButton></ItemTemplate>
            <FooterTemplate>Not in any category</FooterTemplate>
          </asp:TemplateColumn>
          <asp:TemplateColumn HeaderText="Non-transferable">
            <ItemTemplate><asp:CheckBox ID="chkNonTrans" runat="server" /></ItemTemplate>
          </asp:TemplateColumn>
        </Columns>
      </asp:DataGrid>
    </div>
  </div>
  <div id="divAddNewFld" runat="server" visible="false">
    <h4><asp:Literal ID="litFunc" runat="server" /> additional detail</h4>
    <table>
      <tr><td>Field</td><td><ic:iDropDownList ID="ddlFieldNames" runat="server" /><asp:Literal ID="litEditedFldName" runat="server" />
        <asp:Label ID="lblFldNmeErr" runat="server" Visible="false" EnableViewState="false">*</asp:Label></td></tr>
      <tr><td>Type</td><td><asp:Label ID="spnFldType" runat="server" /></td></tr>
      <tr><td>Data</td><td><asp:TextBox ID="txtTextData" runat="server" Columns="50" /><pdp:DateTextBox ID="txtDateData" runat="server" />
        <asp:DropDownList ID="ddlAddDetListValue" runat="server" onchange="document.getElementById('txtTextData').value=this.value" />
        <input type="hidden" id="hidAddDetListValueSrc" runat="server" />
        <asp:Label ID="lblFldDataErr" runat="server" Visible="false" EnableViewState="false">*</asp:Label></td></tr>
    </table>
    <asp:Button ID="btnAddFld" runat="server" Text="Add" /> <asp:Button ID="btnCancel" runat="server" Text="Cancel" />
  </div>
</div>

<div id="divFiles" runat="server">
  <div id="divFilesList" runat="server">
    <asp:LinkButton ID="lbtnUpl" runat="server">Upload a file</asp:LinkButton>
    <asp:RadioButtonList ID="rdoFileFilter" runat="server" AutoPostBack="true" RepeatDirection="Horizontal">
      <asp:ListItem Value="0" Selected="True">Main files</asp:ListItem>
      <asp:ListItem Value="1">All files</asp:ListItem>
      <asp:ListItem Value="2">Images</asp:ListItem>
    </asp:RadioButtonList>
    <asp:DataGrid ID="dgFiles" runat="server" AutoGenerateColumns="false" ShowFooter="true">
      <Columns>
        <asp:BoundColumn DataField="FileType" Visible="false" />
        <asp:BoundColumn DataField="FileName" HeaderText="File" />
        <asp:BoundColumn DataField="Details" HeaderText="Details" />
        <asp:BoundColumn DataField="PageOrder" HeaderText="Page order" />
        <asp:BoundColumn DataField="PageName" HeaderText="Page name" />
        <asp:TemplateColumn>
          <ItemTemplate>
            <asp:Literal ID="litView" runat="server" />
            <asp:LinkButton ID="lbtnUpdFile" runat="server" CommandName="Upd">Update</asp:LinkButton>
            <ic:ConfirmationLinkButton ID="lbtnDelFile" runat="server" CommandName="Del">Delete</ic:ConfirmationLinkButton>
          </ItemTemplate>
          <FooterTemplate>No files</FooterTemplate>
        </asp:TemplateColumn>
      </Columns>
    </asp:DataGrid>
  </div>
</div>
<div id="divAddNewFile" runat="server" visible="false">
  <h4><asp:Literal ID="litFileFunc" runat="server" /></h4>
  <telerik:RadUpload ID="RadUploadKB" runat="server" />
  <telerik:RadProgressArea ID="RadProgressAreaKB" runat="server" />
  <table>
    <tr><td>Details</td><td><asp:TextBox ID="txtFileDetails" runat="server" Columns="50" /></td></tr>
    <tr><td>Main file</td><td><asp:CheckBox ID="chkFileSupporting" runat="server" /></td></tr>
    <tr><td>Page order</td><td><asp:TextBox ID="txtFilePageOrder" runat="server" Columns="4" />
      <asp:RangeValidator ID="RangeValidator1" runat="server" ControlToValidate="txtFilePageOrder" Type="Integer" MinimumValue="0" MaximumValue="255" EnableClientScript="false" ErrorMessage="0 to 255" /></td></tr>
    <tr><td>Page name</td><td><asp:TextBox ID="txtFilePageName" runat="server" Columns="30" /></td></tr>
  </table>
  <asp:Button ID="btnAddFile" runat="server" Text="Upload" /> <asp:Button ID="btnCancelFileAdd" runat="server" Text="Cancel" CausesValidation="false" />
</div>

<div id="divViewTemplate" runat="server">
  <iframe id="ifrPageLayout" runat="server" width="100%" height="500" frameborder="0"></iframe>
</div>

<div id="divApprvlSttg" runat="server">
  <div id="divSubApprvlList" runat="server">
    Approvals required: <asp:TextBox ID="txtReqdApprvlCnt" runat="server" Columns="3" />
    <asp:LinkButton ID="lbtnAddNewApprover" runat="server">Add approver</asp:LinkButton>
    <asp:DataGrid ID="dgApprovalList" runat="server" AutoGenerateColumns="false" ShowFooter="true">
      <Columns>
        <asp:BoundColumn DataField="DispName" HeaderText="Approver" />
        <asp:BoundColumn HeaderText="Mandatory" />
        <asp:BoundColumn DataField="ApprovedDesc" HeaderText="Approved" />
        <asp:BoundColumn HeaderText="Remarks" />
        <asp:TemplateColumn>
          <ItemTemplate>
            <asp:LinkButton ID="lbtnUpd" runat="server" CommandName="Upd">Edit</asp:LinkButton>
            <ic:ConfirmationLinkButton ID="lbtnDel" runat="server" CommandName="Del">Delete</ic:ConfirmationLinkButton>
          </ItemTemplate>
          <FooterTemplate>No approvers</FooterTemplate>
        </asp:TemplateColumn>
      </Columns>
    </asp:DataGrid>
  </div>
  <div id="divAddNewApprvl" runat="server" visible="false">
    <h4><asp:Literal ID="litMode" runat="server" /> approver</h4>
    Person (login ID): <igs:PersonPickerTextBox ID="pptxtApprvlPerson" runat="server" />
    <asp:Label ID="lblPersErr" runat="server" Visible="false" EnableViewState="false">*</asp:Label>
    <asp:CheckBox ID="chkMndtry" runat="server" Text="Mandatory" />
    <asp:Button ID="btnAddApprvl" runat="server" Text="Add" /> <asp:Button ID="btnCancelApprvl" runat="server" Text="Cancel" />
  </div>
</div>

<div id="divSubscription" runat="server">
  <div id="divAddSubscription" runat="server" visible="false">
    <h4>Add <asp:Literal ID="litAddSubscription" runat="server" /> subscription</h4>
    <ic:iDropDownList ID="iddlContactGroups" runat="server" />
    <ctc:iContactPickerTextBox ID="ictcpContactRole" runat="server" />
    <asp:Label ID="Label1" runat="server" Text="Type" />
    <asp:RadioButtonList ID="rdolstSubscriptionType" runat="server" RepeatDirection="Horizontal">
      <asp:ListItem Value="1" Selected="True">Subscribe</asp:ListItem>
      <asp:ListItem Value="2">Exclude</asp:ListItem>
    </asp:RadioButtonList>
    <asp:Button ID="btnAddSubscription" runat="server" Text="Add" /> <asp:Button ID="btnCancelAddSubscription" runat="server" Text="Cancel" />
  </div>
  <div id="divSubscriptionList" runat="server">
    <h4>Groups <asp:LinkButton ID="lbtnAddGroupSubscription" runat="server">Add</asp:LinkButton></h4>
    <asp:DataGrid ID="dgGroupSubscriptions" runat="server" AutoGenerateColumns="false" ShowFooter="true">
      <Columns>
        <asp:BoundColumn DataField="ScopeID" HeaderText="Group" />
        <asp:BoundColumn DataField="FlagDesc" HeaderText="Status" />
        <asp:TemplateColumn>
          <ItemTemplate>
            <asp:LinkButton ID="lbtnToggleGroupSubscription" runat="server" CommandName="Toggle" />
            <asp:LinkButton ID="lbtnRemoveGroupSubscription" runat="server" CommandName="Remove">Remove</asp:LinkButton>
          </ItemTemplate>
          <FooterTemplate>No group subscriptions</FooterTemplate>
        </asp:TemplateColumn>
      </Columns>
    </asp:DataGrid>
    <h4>Individuals <asp:LinkButton ID="lbtnAddIndivSubscription" runat="server">Add</asp:LinkButton></h4>
    <asp:DataGrid ID="dgIndivSubscriptions" runat="server" AutoGenerateColumns="false" ShowFooter="true">
      <Columns>
        <asp:BoundColumn DataField="DisplayName" HeaderText="Person" />
        <asp:BoundColumn DataField="FlagDesc" HeaderText="Status" />
        <asp:TemplateColumn>
          <ItemTemplate>
            <asp:LinkButton ID="lbtnToggleIndivSubscription" runat="server" CommandName="Toggle" />
            <asp:LinkButton ID="lbtnRemoveIndivSubscription" runat="server" CommandName="Remove">Remove</asp:LinkButton>
          </ItemTemplate>
          <FooterTemplate>No individual subscriptions</FooterTemplate>
        </asp:TemplateColumn>
      </Columns>
    </asp:DataGrid>
  </div>
</div>

<div id="divSec" runat="server">
  <table>
    <tr><td>View</td><td><igs:TargetPickerTextBox ID="tptxtView" runat="server" Columns="60" /></td></tr>
    <tr><td>Edit</td><td><igs:TargetPickerTextBox ID="tptxtEdit" runat="server" Columns="60" /></td></tr>
    <tr style="display:none"><td>Files</td><td><igs:TargetPickerTextBox ID="tptxtFiles" runat="server" Columns="60" /></td></tr>
    <tr id="TRSecEditApproval" runat="server"><td>Edit approvals</td><td><igs:TargetPickerTextBox ID="tptxtEditApproval" runat="server" Columns="60" /></td></tr>
    <tr id="TRSecEditSubscriptions" runat="server"><td>Edit subscriptions</td><td><igs:TargetPickerTextBox ID="tptxtEditSubscriptions" runat="server" Columns="60" /></td></tr>
    <tr><td>Security</td><td><igs:TargetPickerTextBox ID="tptxtSec" runat="server" Columns="60" /></td></tr>
  </table>
</div>

<div id="divInfoBar" runat="server" visible="false">
  <asp:Literal ID="litInfoTitle" runat="server" /> <asp:Literal ID="litInfo" runat="server" /> <asp:Literal ID="litInfoBarText" runat="server" />
  <asp:DropDownList ID="ddlViewTemplates" runat="server" /> <ic:SingleClickConfirmationButton ID="btnLoad" runat="server" Text="Load" />
  <pdp:DateTextBox ID="DateTextBox1" runat="server" /> <pdp:DateTextBox ID="DateTextBox2" runat="server" /> <asp:Literal ID="Literal1" runat="server" />
</div>
</form>
</body>
</html>
