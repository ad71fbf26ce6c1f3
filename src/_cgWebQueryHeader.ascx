<%@ Control AutoEventWireup="false" Inherits="cgWebQuery.cgWebQueryHeader" %>
<table width="100%" bgcolor="#003366">
  <tr>
    <td><asp:Image id="MSLogo" runat="server" AlternateText="" ImageUrl="data:image/gif;base64,R0lGODlhAQABAIAAAAAAAP///yH5BAEAAAAALAAAAAABAAEAAAIBRAA7" /></td>
    <td><asp:Image id="imgGaldeTorLogo" runat="server" AlternateText="" ImageUrl="data:image/gif;base64,R0lGODlhAQABAIAAAAAAAP///yH5BAEAAAAALAAAAAABAAEAAAIBRAA7" /></td>
    <td align="right">
      <asp:Label id="lblSystemHelp" runat="server" ForeColor="White">System Help</asp:Label>
      <asp:DropDownList id="ddlHelp" runat="server" AutoPostBack="True" />
      <asp:Label id="lblDate" runat="server" />
    </td>
  </tr>
</table>
