Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Configuration
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports cgLib.WebTools
Public Class cgWebQueryCatalog
    Inherits System.Web.UI.Page

    Protected WithEvents hl_Home As System.Web.UI.WebControls.HyperLink
    Protected WithEvents ddlDatabaseList As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblDatabase As System.Web.UI.WebControls.Label
    Protected WithEvents ddlViewList As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblTitle As System.Web.UI.WebControls.Label
    Protected WithEvents lblView As System.Web.UI.WebControls.Label
    Protected WithEvents txtCustomView As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtViewName As System.Web.UI.WebControls.TextBox
    Protected WithEvents btnDeleteView As System.Web.UI.WebControls.Button
    Protected WithEvents btnSaveAndTest As System.Web.UI.WebControls.Button
    Protected WithEvents lblViewName As System.Web.UI.WebControls.Label
    Protected WithEvents btnSave As System.Web.UI.WebControls.Button
#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Dim ConnectionSql As New SqlConnection
    Dim ConnectionMasterSql As New SqlConnection
    Dim strDataBase As String
    Dim pageSize As Integer
    Dim maxRecordsToRetrieve As Integer

    ''' <summary>
    ''' Runs before any control event handler, so the postback handlers below can rely on the
    ''' database list being filled from view state.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' This page processes each time the Page loads.
        ' Initialize the database connection and populate the Database List.

        If Not IsPostBack Then
            ConnectionMasterSql.ConnectionString = String.Format("Server={0};Database={1};{2}", ConfigurationSettings.AppSettings("Server"), "master", ConfigurationSettings.AppSettings("Authorization"))
            cgWebQuerySupportRoutines.PopulateDropDownDatabaseList(ddlDatabaseList, ConnectionMasterSql)

            ' When the page is reached by a redirect carrying the database name, that entry is
            ' selected and the handler is called directly, because selecting by code does not
            ' raise the change event and the view list must be filled first.
            If Request.QueryString("Database") <> "" Then
                ddlDatabaseList.SelectedIndex = ddlDatabaseList.Items.IndexOf(ddlDatabaseList.Items.FindByText(Request.QueryString("Database")))
                ddlDatabaseList_SelectedIndexChanged(sender, e)
            End If

            ' This runs after the database block so that the view list already holds the entries
            ' for the chosen database when the view name is looked up.
            If Request.QueryString("View") <> "" Then
                ddlViewList.SelectedIndex = ddlViewList.Items.IndexOf(ddlViewList.Items.FindByText(Request.QueryString("View")))
                ddlViewList_SelectedIndexChanged(sender, e)
            End If
        End If

        ' The view-name box is hidden on every load; on a postback the view-list handler runs
        ' after this and shows it again when "New View" is chosen.
        lblViewName.Visible = False
        txtViewName.Visible = False
        ' The browser's confirm box returns false on Cancel, which stops the delete postback from
        ' being sent.
        btnDeleteView.Attributes.Add("onclick", "return confirm('Are you Sure you want to delete this View?');")
    End Sub

    Private Sub ddlDatabaseList_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlDatabaseList.SelectedIndexChanged
        ' Re-initialize the SqlConnection object each time a new database is selected in the Drop Down 
        ' database list.

        Try
            ' ConnectionSql exists only for this request, so its connection string is set only
            ' when this handler runs in the same request.
            ConnectionSql.ConnectionString = String.Format("Server={0};Database={1};{2}", ConfigurationSettings.AppSettings("Server"), ddlDatabaseList.SelectedItem.Text, ConfigurationSettings.AppSettings("Authorization"))
            PopulateDropDownViewList()

        Catch SqlE As SqlException
            WebMsgBox(Page, " Not authorized to access " & ddlDatabaseList.SelectedItem.Text & " database.")
            ' Index 0 is the entry that PopulateDropDownViewList treats as no database chosen.
            ddlDatabaseList.SelectedIndex = 0

        Catch ex As System.Exception
            WebMsgBox(Page, ex.Message)

            ddlDatabaseList.SelectedIndex = 0

        Finally
        End Try
    End Sub

    Private Sub ddlViewList_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlViewList.SelectedIndexChanged
        ' Display the Custom View SQL for the selected View.

        Try

            txtCustomView.Text = ""
            txtCustomView.Visible = True
            ' Per the comments in the button handlers, this call also reloads the view XML file
            ' into Session("dsXML"), which those handlers then edit.
            txtCustomView.Text = cgWebQuerySupportRoutines.cgQueryFromClause(Page, ddlViewList.SelectedItem.Text, False)
            ' "New View" is the entry for creating a view, so the name box is shown only for it.
            If ddlViewList.SelectedItem.Text = "New View" Then
                lblViewName.Visible = True
                txtViewName.Visible = True
            Else
                lblViewName.Visible = False
                txtViewName.Visible = False
            End If

        Catch SqlE As SqlException
            WebMsgBox(Page, "Error accessing View.")

            ddlViewList.SelectedIndex = 0

        Catch ex As System.Exception
            Throw ex
        Finally
        End Try
    End Sub

    Private Sub PopulateDropDownViewList()
        ' This subroutine Populates the View DropDown list when a database has been selected.

        If ddlDatabaseList.SelectedIndex > 0 Then
            lblView.Visible = True
            ddlViewList.Visible = True
            ' "New View" is passed in here, and the handlers below test for that same text to
            ' decide between editing a view and adding one.
            cgLib.WebTools.PopulateDropDownList(cgWebQuerySupportRoutines.cgQueryViewList(Page, ddlDatabaseList.SelectedItem.Text, "New View"), ddlViewList, "Text", "Value", ConnectionSql)
        Else
            lblView.Visible = False
            ddlViewList.Visible = False
        End If
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        ' Save Custom View SQL to View XML file.

        cgWebQuerySupportRoutines.cgQueryFromClause(Page, ddlViewList.SelectedItem.Text, False) ' Reads the View XML file afresh into Session("dsXML").
        Dim ds As DataSet = CType(Session("dsXML"), DataSet)
        Dim dr As DataRow

        ' The edited SQL is stored untrimmed in every row whose name matches the selected view.
        For Each dr In ds.Tables(0).Rows
            If dr("Name").ToString = ddlViewList.SelectedItem.Text Then
                dr("FromClause") = txtCustomView.Text
            End If
        Next

        If ddlViewList.SelectedItem.Text = "New View" Then

            ' A duplicate name ends the handler before WriteXml, so the in-memory edits are
            ' dropped and the file stays unchanged.
            For Each dr In ds.Tables(0).Rows
                If dr("Name").ToString = txtViewName.Text.Trim Then
                    WebMsgBox(Page, "View Name already exists")
                    Exit Sub
                End If
            Next


            ' Add the new View to the View DataSet.
            Dim drNew As DataRow = ds.Tables(0).NewRow

            ' The name is trimmed, so a typed "  Orders " is saved and looked up as "Orders".
            drNew("Name") = txtViewName.Text.Trim
            drNew("Database") = ddlDatabaseList.SelectedItem.Text
            drNew("FromClause") = txtCustomView.Text.Trim
            drNew("Link") = ""
            drNew("PrimaryKey") = ""
            ds.Tables(0).Rows.Add(drNew)
        End If

        ' Overwrite the XML file.
        ds.WriteXml(Server.MapPath("") & "\" & ConfigurationSettings.AppSettings("cgQueryCustomViews"))

        ' Redirecting back with the view name lets Page_Load select the saved view again, using
        ' the trimmed name when a new view was added.
        If ddlViewList.SelectedItem.Text <> "New View" Then
            Response.Redirect("cgWebQueryCatalog.aspx?Database=" & ddlDatabaseList.SelectedItem.Text & "&View=" & Server.UrlEncode(ddlViewList.SelectedItem.Text))
        Else
            Response.Redirect("cgWebQueryCatalog.aspx?Database=" & ddlDatabaseList.SelectedItem.Text & "&View=" & Server.UrlEncode(txtViewName.Text.Trim))
        End If

    End Sub

    ''' <summary>
    ''' Does the same save as btnSave_Click, including the duplicate-name check, but then opens the
    ''' query page instead of returning here.
    ''' </summary>
    Private Sub btnSaveAndTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveAndTest.Click
        ' Save and Test Custom View SQL.
        cgWebQuerySupportRoutines.cgQueryFromClause(Page, ddlViewList.SelectedItem.Text, False) ' Reads the View XML file afresh into Session("dsXML").
        Dim ds As DataSet = CType(Session("dsXML"), DataSet)
        Dim dr As DataRow

        For Each dr In ds.Tables(0).Rows
            If dr("Name").ToString = ddlViewList.SelectedItem.Text Then
                dr("FromClause") = txtCustomView.Text
            End If
        Next

        If ddlViewList.SelectedItem.Text = "New View" Then

            For Each dr In ds.Tables(0).Rows
                If dr("Name").ToString = txtViewName.Text.Trim Then
                    WebMsgBox(Page, "View Name already exists")
                    Exit Sub
                End If
            Next


            ' Add the new View to the View DataSet.
            Dim drNew As DataRow = ds.Tables(0).NewRow

            drNew("Name") = txtViewName.Text.Trim
            drNew("Database") = ddlDatabaseList.SelectedItem.Text
            drNew("FromClause") = txtCustomView.Text.Trim
            drNew("Link") = ""
            drNew("PrimaryKey") = ""
            ds.Tables(0).Rows.Add(drNew)
        End If

        ' Overwrite the XML file.
        ds.WriteXml(Server.MapPath("") & "\" & ConfigurationSettings.AppSettings("cgQueryCustomViews"))

        If ddlViewList.SelectedItem.Text <> "New View" Then
            ' cgWebQuery.aspx receives the same Database and View query values that this page
            ' reads in Page_Load.
            Response.Redirect("cgWebQuery.aspx?Database=" & ddlDatabaseList.SelectedItem.Text & "&View=" & Server.UrlEncode(ddlViewList.SelectedItem.Text))
        Else
            Response.Redirect("cgWebQuery.aspx?Database=" & ddlDatabaseList.SelectedItem.Text & "&View=" & Server.UrlEncode(txtViewName.Text.Trim))
        End If

    End Sub

    Private Sub btnDeleteView_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDeleteView.Click
        ' Remove View from the View XML file.
        cgWebQuerySupportRoutines.cgQueryFromClause(Page, ddlViewList.SelectedItem.Text, False) ' Reads the View XML file afresh into Session("dsXML").
        Dim ds As DataSet = CType(Session("dsXML"), DataSet)
        Dim dr As DataRow

        ' The loop stops at the first match because removing a row changes the Rows collection,
        ' and the enumerator cannot go on after that; only the first row with the selected name is
        ' removed.
        For Each dr In ds.Tables(0).Rows
            If dr("Name").ToString = ddlViewList.SelectedItem.Text Then
                ds.Tables(0).Rows.Remove(dr)
                Exit For
            End If
        Next

        ' Overwrite the XML file.
        ds.WriteXml(Server.MapPath("") & "\" & ConfigurationSettings.AppSettings("cgQueryCustomViews"))
        ' The View value is left out because the deleted view no longer exists, so only the
        ' database is selected again and its view list is rebuilt.
        Response.Redirect("cgWebQueryCatalog.aspx?Database=" & ddlDatabaseList.SelectedItem.Text)

    End Sub
End Class
