<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="NuggetView.aspx.vb" Inherits="iKnowledgeBase.NuggetView" %>
<%@ Register Assembly="IGWebAppSecure" Namespace="IGWebAppSecure" TagPrefix="ig" %>
<!DOCTYPE html>
<html>
<head><title>Folio</title></head>
<body>
<form id="Form1" runat="server">
<input type="hidden" id="hidIsPopup" runat="server" />
<input type="hidden" id="hidIID" runat="server" />
<input type="hidden" id="hidVN" runat="server" />
<asp:Literal ID="litScripts" runat="server" />
<div id="divVerCtrl" runat="server">
  <asp:DropDownList ID="ddlVersions" runat="server" AutoPostBack="true" />
  <asp:LinkButton ID="lbnNewVer" runat="server">New version</asp:LinkButton>
  <asp:LinkButton ID="lbtnPermalink" runat="server" Visible="false" />
</div>
<div id="divNewVerPrompt" runat="server">
  New version no. <asp:TextBox ID="txtNewVerNo" runat="server" />
  <asp:LinkButton ID="lbnEditNewVer" runat="server">OK</asp:LinkButton>
  <asp:LinkButton ID="lbnCancel" runat="server">Cancel</asp:LinkButton>
</div>
<div id="divCtrls" runat="server"></div>
<ul><asp:Literal ID="litInfo" runat="server" /></ul>
<asp:Label ID="lblErrMsgs" runat="server" />
<div id="divFiles" runat="server">
  <asp:RadioButtonList ID="rdoViewSel" runat="server" AutoPostBack="true" RepeatDirection="Horizontal">
    <asp:ListItem Selected="True">Names</asp:ListItem>
    <asp:ListItem>Details</asp:ListItem>
  </asp:RadioButtonList>
  <asp:DataGrid ID="dgFiles" runat="server" AutoGenerateColumns="false">
    <Columns>
      <asp:TemplateColumn HeaderText="File">
        <ItemTemplate>
          <asp:Label ID="lblFileLink" runat="server" />
          <asp:Literal ID="litFileDetails" runat="server" />
          <asp:LinkButton ID="lbtnDL" runat="server" CommandName="DL" CommandArgument='<%# Eval("FileID") %>' Text="False" style="display:none" />
        </ItemTemplate>
      </asp:TemplateColumn>
      <asp:BoundColumn DataField="FileName" Visible="false" />
      <asp:BoundColumn DataField="Details" Visible="false" />
    </Columns>
  </asp:DataGrid>
</div>
<div id="divMain" runat="server">
  <asp:Literal ID="litDefHTML" runat="server" />
  <asp:Literal ID="litIFrameSim" runat="server" />
</div>
<div id="divSubAddFlds" runat="server" visible="false">
  <div id="divSubAddFldsList" runat="server"></div>
  <asp:CustomValidator ID="cvFieldData" runat="server" />
  <ig:TargetPickerTextBox ID="TargetPickerTextBox1" runat="server" />
  <ig:TargetPickerTextBox ID="TargetPickerTextBox2" runat="server" />
  <ig:TargetPickerTextBox ID="TargetPickerTextBox3" runat="server" />
  <ig:TargetPickerTextBox ID="TargetPickerTextBox4" runat="server" />
</div>
</form>
</body>
</html>
