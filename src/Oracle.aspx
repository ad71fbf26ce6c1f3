<%@ Page AutoEventWireup="false" Inherits="cgWebQuery.Oracle" %>
<html>
<head><title>Oracle</title></head>
<body>
<form id="frmOracle" method="post" runat="server">
<asp:RadioButtonList id="rbDataBase" runat="server" RepeatDirection="Horizontal">
  <asp:ListItem>Oracle</asp:ListItem>
  <asp:ListItem Selected="True">SQL Server</asp:ListItem>
</asp:RadioButtonList>
<asp:Button id="btnGO" runat="server" Text="GO" />
<asp:DataGrid id="grdCustomers" runat="server" />
</form>
</body>
</html>
