<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="SearchBasic.aspx.vb" Inherits="iKnowledgeBase.SearchBasic" %>
<%@ Register Assembly="iControls" Namespace="iControls" TagPrefix="ic" %>
<!DOCTYPE html>
<html>
<head><title>Search</title>
<script type="text/javascript">
function ChangeDisplay(btn) {
  var p = document.getElementById('pnSearch'), hide = (p.style.display != 'none');
  p.style.display = hide ? 'none' : '';
  btn.value = hide ? 'Show' : 'Hide';
}
</script>
</head>
<body>
<form id="Form1" runat="server">
<asp:Label ID="lblTitle" runat="server" Text="Advanced search" Font-Bold="true" />
<asp:Button ID="btnViewTog" runat="server" Text="Hide" />
<asp:CheckBox ID="cbxAHide" runat="server" Text="Hide after search" />
Shortlist: <asp:Label ID="lblSL" runat="server" />
<asp:LinkButton ID="lbnDefault" runat="server">Save as default</asp:LinkButton>
<asp:Panel ID="pnSearch" runat="server">
  <table>
    <tr><td><ic:iDropDownList ID="ddlSearch1" runat="server" SQLString="SELECT 'tlk|Title|Keywords|Summary' AS V, 'Title, keywords or summary' AS T UNION ALL SELECT 'tlk|Title', 'Title' UNION ALL SELECT 'tlk|Keywords', 'Keywords' UNION ALL SELECT 'igs|vwKBNuggetsV.CreatedBy', 'Created by' UNION ALL SELECT 'tfn|' + FieldName + '|' + CAST(FieldType AS NVARCHAR), FieldName FROM tblKBFieldNames" /></td>
        <td><asp:TextBox ID="txtSearch1" runat="server" /></td></tr>
    <tr><td><ic:iDropDownList ID="ddlSearch2" runat="server" SQLString="SELECT 'tlk|Title|Keywords|Summary' AS V, 'Title, keywords or summary' AS T UNION ALL SELECT 'tlk|Title', 'Title' UNION ALL SELECT 'tlk|Keywords', 'Keywords' UNION ALL SELECT 'igs|vwKBNuggetsV.CreatedBy', 'Created by' UNION ALL SELECT 'tfn|' + FieldName + '|' + CAST(FieldType AS NVARCHAR), FieldName FROM tblKBFieldNames" /></td>
        <td><asp:TextBox ID="txtSearch2" runat="server" /></td></tr>
    <tr><td><ic:iDropDownList ID="ddlSearch3" runat="server" SQLString="SELECT 'tlk|Title|Keywords|Summary' AS V, 'Title, keywords or summary' AS T UNION ALL SELECT 'tlk|Title', 'Title' UNION ALL SELECT 'tlk|Keywords', 'Keywords' UNION ALL SELECT 'igs|vwKBNuggetsV.CreatedBy', 'Created by' UNION ALL SELECT 'tfn|' + FieldName + '|' + CAST(FieldType AS NVARCHAR), FieldName FROM tblKBFieldNames" /></td>
        <td><asp:TextBox ID="txtSearch3" runat="server" /></td></tr>
    <tr><td><ic:iDropDownList ID="ddlSearch4" runat="server" SQLString="SELECT 'tlk|Title|Keywords|Summary' AS V, 'Title, keywords or summary' AS T UNION ALL SELECT 'tlk|Title', 'Title' UNION ALL SELECT 'tlk|Keywords', 'Keywords' UNION ALL SELECT 'igs|vwKBNuggetsV.CreatedBy', 'Created by' UNION ALL SELECT 'tfn|' + FieldName + '|' + CAST(FieldType AS NVARCHAR), FieldName FROM tblKBFieldNames" /></td>
        <td><asp:TextBox ID="txtSearch4" runat="server" /></td></tr>
    <tr><td>Status</td><td><ic:iDropDownList ID="ddlStatus" runat="server" SQLString="SELECT DISTINCT Status AS V, Status AS T FROM tblKBNuggetVersions WHERE Status IS NOT NULL ORDER BY Status" /></td></tr>
    <tr><td>Title starts with</td><td><asp:DropDownList ID="ddlTitleFilter" runat="server"><asp:ListItem Value="">Any</asp:ListItem><asp:ListItem>A</asp:ListItem><asp:ListItem>B</asp:ListItem><asp:ListItem>C</asp:ListItem><asp:ListItem>D</asp:ListItem><asp:ListItem>E</asp:ListItem><asp:ListItem>F</asp:ListItem><asp:ListItem>G</asp:ListItem><asp:ListItem>H</asp:ListItem><asp:ListItem>I</asp:ListItem><asp:ListItem>J</asp:ListItem><asp:ListItem>K</asp:ListItem><asp:ListItem>L</asp:ListItem><asp:ListItem>M</asp:ListItem><asp:ListItem>N</asp:ListItem><asp:ListItem>O</asp:ListItem><asp:ListItem>P</asp:ListItem><asp:ListItem>Q</asp:ListItem><asp:ListItem>R</asp:ListItem><asp:ListItem>S</asp:ListItem><asp:ListItem>T</asp:ListItem><asp:ListItem>U</asp:ListItem><asp:ListItem>V</asp:ListItem><asp:ListItem>W</asp:ListItem><asp:ListItem>X</asp:ListItem><asp:ListItem>Y</asp:ListItem><asp:ListItem>Z</asp:ListItem></asp:DropDownList></td></tr>
  </table>
  <asp:RadioButtonList ID="rblSearchOptions" runat="server" RepeatDirection="Horizontal">
    <asp:ListItem Value="1" Selected="True">New search</asp:ListItem>
    <asp:ListItem Value="2">Search within results</asp:ListItem>
  </asp:RadioButtonList>
  <asp:Button ID="btnSearch" runat="server" Text="Search" />
  <asp:Button ID="btnViewSL" runat="server" Text="View shortlist" />
  <asp:Button ID="btnClearSL" runat="server" Text="Clear shortlist" />
  <asp:Button ID="btnSaveSL" runat="server" Text="Add results to shortlist" Visible="false" />
  <asp:CheckBox ID="cbxSaveSL" runat="server" Visible="false" />
  <asp:Button ID="btnRemoveSL" runat="server" Text="Remove results from shortlist" Visible="false" />
  <asp:CheckBox ID="cbxRemoveSL" runat="server" Visible="false" />
  <asp:Button ID="btnIntersectSL" runat="server" Text="Keep only results in shortlist" Visible="false" />
  <asp:CheckBox ID="cbxIntersectSL" runat="server" Visible="false" />
</asp:Panel>
<input type="hidden" id="hCSID" runat="server" />
</form>
</body>
</html>
