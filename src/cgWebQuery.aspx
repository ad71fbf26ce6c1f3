<%@ Page AutoEventWireup="false" Inherits="cgWebQuery.cgWebQuery" %>
<%@ Register TagPrefix="cg" TagName="Header" Src="_cgWebQueryHeader.ascx" %>
<html>
<head><title>cgWebQuery</title></head>
<body>
<form id="frmCgWebQuery" method="post" runat="server">
<cg:Header id="Header" runat="server" />
<table>
  <tr>
    <td colspan="2"><asp:Label id="lblTitle" runat="server" Font-Bold="True" Font-Size="Large">cgWebQuery</asp:Label></td>
    <td><asp:HyperLink id="hl_Home" runat="server" NavigateUrl="Default.aspx">Home</asp:HyperLink>
        <asp:HyperLink id="hl_Help" runat="server" NavigateUrl="cgWebQueryHelp.htm" Target="SystemHelp">Help</asp:HyperLink></td>
  </tr>
  <tr>
    <td><asp:Label id="lblDatabase" runat="server">Database</asp:Label></td>
    <td><asp:DropDownList id="ddlDatabaseList" runat="server" AutoPostBack="True" /></td>
    <td><asp:Label id="lblMaxRecordsToReturn" runat="server">Max records to return</asp:Label>
        <asp:TextBox id="txtMaxRecordsToReturn" runat="server" Columns="6" /></td>
  </tr>
  <tr>
    <td><asp:Label id="lblTable" runat="server">Table</asp:Label></td>
    <td><asp:DropDownList id="ddlTableList" runat="server" AutoPostBack="True" /></td>
    <td></td>
  </tr>
  <tr>
    <td><asp:Label id="lblView" runat="server">View</asp:Label></td>
    <td><asp:DropDownList id="ddlViewList" runat="server" AutoPostBack="True" /></td>
    <td><asp:Button id="btnEditCustomView" runat="server" Text="Edit" />
        <asp:Button id="btnSubmitCustomView" runat="server" Text="Submit" /></td>
  </tr>
  <tr>
    <td colspan="3"><asp:TextBox id="txtCustomView" runat="server" TextMode="MultiLine" Rows="8" Columns="80" /></td>
  </tr>
  <tr>
    <td colspan="3">
      <asp:Button id="btnSelectAllColumns" runat="server" Text="Select" />
      <asp:Button id="btnTableSearch" runat="server" Text="Search" />
      <asp:Button id="btnViewSearch" runat="server" Text="Search" />
      <asp:Button id="btnExcel" runat="server" Text="Excel" />
    </td>
  </tr>
</table>
<table>
  <tr>
    <td valign="top">
      <asp:DataGrid id="grdColumnNames" runat="server" AutoGenerateColumns="False">
        <Columns>
          <asp:TemplateColumn HeaderText="Include">
            <ItemTemplate><asp:CheckBox id="chkIncludeInReport" runat="server" /></ItemTemplate>
          </asp:TemplateColumn>
          <asp:TemplateColumn HeaderText="Column">
            <ItemTemplate>
              <asp:Label id="ColumnName" runat="server" Text='<%# DataBinder.Eval(Container.DataItem, "Column_Name") %>' />
              <asp:Label id="DataColumnName" runat="server" Visible="False" Text='<%# DataBinder.Eval(Container.DataItem, "Data_Column_Name") %>' />
            </ItemTemplate>
          </asp:TemplateColumn>
          <asp:TemplateColumn HeaderText="Data Type">
            <ItemTemplate><asp:Label id="DataType" runat="server" Text='<%# DataBinder.Eval(Container.DataItem, "Data_Type") %>' /></ItemTemplate>
          </asp:TemplateColumn>
          <asp:TemplateColumn HeaderText="From">
            <ItemTemplate><asp:TextBox id="From" runat="server" Columns="12" /></ItemTemplate>
          </asp:TemplateColumn>
          <asp:TemplateColumn HeaderText="To">
            <ItemTemplate><asp:TextBox id="To" runat="server" Columns="12" /></ItemTemplate>
          </asp:TemplateColumn>
        </Columns>
      </asp:DataGrid>
    </td>
    <td valign="top">
      <asp:Label id="lblMatchingRecordsFound" runat="server" /><br />
      <asp:LinkButton id="lnkFirst" runat="server">First</asp:LinkButton>
      <asp:LinkButton id="lnkPrevious" runat="server">Previous</asp:LinkButton>
      <asp:LinkButton id="lnkNext" runat="server">Next</asp:LinkButton>
      <asp:LinkButton id="lnkLast" runat="server">Last</asp:LinkButton>
      <%-- LoadWebFormDataGrid sets the columns on each search; the Select column declared here is
           the one a posted-back row has when its Select is clicked. --%>
      <asp:DataGrid id="grdSearchResults" runat="server" AutoGenerateColumns="False">
        <Columns><asp:ButtonColumn ButtonType="LinkButton" CommandName="Select" Text="Select" /></Columns>
      </asp:DataGrid>
    </td>
  </tr>
</table>
</form>
</body>
</html>
