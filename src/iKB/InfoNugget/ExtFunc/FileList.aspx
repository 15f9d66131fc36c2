<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="FileList.aspx.vb" Inherits="iKnowledgeBase.FileList" %>
<!DOCTYPE html>
<html>
<head><title>Files</title></head>
<body>
<form id="Form1" runat="server">
<asp:Literal ID="litNuggetInfo" runat="server" />
<asp:DataGrid ID="dgFiles" runat="server" AutoGenerateColumns="false">
  <Columns>
    <asp:BoundColumn DataField="FileName" HeaderText="File" />
    <asp:BoundColumn HeaderText="Details" />
    <asp:BoundColumn HeaderText="Size" />
    <asp:ButtonColumn CommandName="DL" Text="Download" />
  </Columns>
</asp:DataGrid>
<asp:Label ID="lblNoFiles" runat="server" Text="There are no files attached." Visible="false" />
<asp:Label ID="lblErrMsgs" runat="server" />
</form>
</body>
</html>
