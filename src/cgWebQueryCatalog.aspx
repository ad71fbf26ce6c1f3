<%@ Page AutoEventWireup="false" Inherits="cgWebQuery.cgWebQueryCatalog" %>
<%@ Register TagPrefix="cg" TagName="Header" Src="_cgWebQueryHeader.ascx" %>
<html>
<head><title>cgWebQuery Catalog</title></head>
<body>
<form id="frmCgWebQueryCatalog" method="post" runat="server">
<cg:Header id="Header" runat="server" />
<table>
  <tr>
    <td colspan="2"><asp:Label id="lblTitle" runat="server" Font-Bold="True" Font-Size="Large">cgWebQuery Catalog</asp:Label></td>
    <td><asp:HyperLink id="hl_Home" runat="server" NavigateUrl="Default.aspx">Home</asp:HyperLink></td>
  </tr>
  <tr>
    <td><asp:Label id="lblDatabase" runat="server">Database</asp:Label></td>
    <td colspan="2"><asp:DropDownList id="ddlDatabaseList" runat="server" AutoPostBack="True" /></td>
  </tr>
  <tr>
    <td><asp:Label id="lblView" runat="server">View</asp:Label></td>
    <td colspan="2"><asp:DropDownList id="ddlViewList" runat="server" AutoPostBack="True" /></td>
  </tr>
  <tr>
    <td><asp:Label id="lblViewName" runat="server">View Name</asp:Label></td>
    <td colspan="2"><asp:TextBox id="txtViewName" runat="server" /></td>
  </tr>
  <tr>
    <td colspan="3"><asp:TextBox id="txtCustomView" runat="server" TextMode="MultiLine" Rows="10" Columns="80" /></td>
  </tr>
  <tr>
    <td colspan="3">
      <asp:Button id="btnSave" runat="server" Text="Save" />
      <asp:Button id="btnSaveAndTest" runat="server" Text="Save and Test" />
      <asp:Button id="btnDeleteView" runat="server" Text="Delete" />
    </td>
  </tr>
</table>
</form>
</body>
</html>
