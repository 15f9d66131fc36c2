<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="KBSetupFilePaths.aspx.vb" Inherits="iKnowledgeBase.KBSetupFilePaths" %>
<%@ Register Assembly="iControls" Namespace="iControls" TagPrefix="ic" %>
<!DOCTYPE html>
<html>
<head><title>Setup: file paths</title></head>
<body>
<form id="Form1" runat="server">
  <h2>File paths</h2>
  <p>File store: <span id="spnStore"><asp:Literal ID="litCurFileStorePath" runat="server" /></span></p>
  <p>Replace <asp:TextBox ID="txtPathPattern" runat="server" /> with <asp:TextBox ID="txtReplacePathPattern" runat="server" />
  <ic:SingleClickConfirmationButton ID="btnSwapPattern" runat="server" Text="Swap" ShowMessage="True" ConfirmationMessage="Replace this pattern in every stored file path?" /></p>
  <asp:DataGrid ID="dgUploadList" runat="server" />
</form>
</body>
</html>
