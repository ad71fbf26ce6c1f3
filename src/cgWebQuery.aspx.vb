Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports cgLib
Imports cgLib.WebTools

''' <summary>
''' Lets a user browse a SQL Server instance: pick a database, then a table, a listed view or a
''' typed "Custom View" query, choose columns and From/To filters in grdColumnNames, and see
''' matching rows a page at a time in grdSearchResults or send them to an Excel page. Each source or
''' button handler loads the column grid through LoadColumnNames, and every search path builds SQL
''' from ColumnsToShowInSearchResultsDataGrid and WhereClause before running it on ConnectionSql. A
''' new page instance is built for every request, so each handler rebuilds the connection string
''' from app settings and the selected database before querying. Which buttons are visible is itself
''' state: btnTableSearch.Visible decides whether the table or the view branch builds the FROM
''' clause. Session carries the paging offset, the current page's table and the export DataSet
''' between requests.
''' </summary>
Public Class cgWebQuery
    Inherits System.Web.UI.Page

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

    ''' <summary>
    ''' Starts with no connection string on every request; each handler that queries sets it from
    ''' the Server and Authorization app settings plus the selected database name before use.
    ''' </summary>
    Private ConnectionSql As New SqlConnection
    ''' <summary>
    ''' Gets its connection string only on the first request, and is used only to list databases
    ''' from master.
    ''' </summary>
    Private ConnectionMasterSql As New SqlConnection
    Private strDataBase As String
    ''' <summary>
    ''' Rows shown per grid page; Page_Load sets it to 20 on every request, because field values do
    ''' not survive a postback.
    ''' </summary>
    Private pageSize As Int32
    ''' <summary>
    ''' Row limit used as TOP n in every search query and as the upper bound for paging; 500 unless
    ''' the text box holds a number.
    ''' </summary>
    Private maxRecordsToRetrieve As Int32

    Protected WithEvents hl_Home As System.Web.UI.WebControls.HyperLink
    Protected WithEvents ddlTableList As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblTable As System.Web.UI.WebControls.Label
    Protected WithEvents lblTitle As System.Web.UI.WebControls.Label
    Protected WithEvents ddlDatabaseList As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblDatabase As System.Web.UI.WebControls.Label
    Protected WithEvents grdColumnNames As System.Web.UI.WebControls.DataGrid
    Protected WithEvents grdSearchResults As System.Web.UI.WebControls.DataGrid
    Protected WithEvents btnSelectAllColumns As System.Web.UI.WebControls.Button
    Protected WithEvents lblMatchingRecordsFound As System.Web.UI.WebControls.Label
    Protected WithEvents ddlViewList As System.Web.UI.WebControls.DropDownList
    Protected WithEvents btnTableSearch As System.Web.UI.WebControls.Button
    Protected WithEvents btnViewSearch As System.Web.UI.WebControls.Button
    Protected WithEvents lblView As System.Web.UI.WebControls.Label
    Protected WithEvents btnExcel As System.Web.UI.WebControls.Button
    Protected WithEvents btnEditCustomView As System.Web.UI.WebControls.Button
    Protected WithEvents lnkFirst As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkPrevious As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkLast As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lnkNext As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnSubmitCustomView As System.Web.UI.WebControls.Button
    Protected WithEvents hl_Help As System.Web.UI.WebControls.HyperLink
    Protected WithEvents lblMaxRecordsToReturn As System.Web.UI.WebControls.Label
    Protected WithEvents txtMaxRecordsToReturn As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtCustomView As System.Web.UI.WebControls.TextBox


    ''' <summary>
    ''' On first load, fills the database list, hides everything, then replays the user's steps from
    ''' the query string or session: choose a database, then optionally choose a view, check all
    ''' columns and run the search. On a postback it only refreshes the row limit from the text box,
    ''' which happens before any click handler runs, so searches see the current limit.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load        ' Put user code to initialize the page here
        pageSize = 20

        If Not IsPostBack Then

            ' master is used because its sysdatabases table lists every database on the server.
            ConnectionMasterSql.ConnectionString = _
            String.Format("Server={0};Database={1};{2}", _
            System.Configuration.ConfigurationSettings.AppSettings("Server"), _
            "master", _
            System.Configuration.ConfigurationSettings.AppSettings("Authorization"))


            PopulateDropDownDatabaseList()

            InitializeCgQueryScreen()

            maxRecordsToRetrieve = 500
            txtMaxRecordsToReturn.Text = maxRecordsToRetrieve

            ' The query string takes priority over the session value; with neither set,
            ' strDataBase is empty and no database is preselected.
            strDataBase = IIf(Request.QueryString("Database") <> "", Request.QueryString("Database"), Session("Database"))
            If (strDataBase <> "") Then
                ddlDatabaseList.SelectedIndex = _
                ddlDatabaseList.Items.IndexOf _
                (ddlDatabaseList.Items.FindByText(strDataBase))

                ' Setting SelectedIndex in code raises no SelectedIndexChanged event, so the
                ' handler is called directly to fill the table and view lists.
                ddlDatabaseList_SelectedIndexChanged(sender, e)
            End If

            If (Request.QueryString("View") <> "") Then

                ddlViewList.SelectedIndex = _
                ddlViewList.Items.IndexOf _
                (ddlViewList.Items.FindByText(Request.QueryString("View")))
                ' Order matters: the view change binds the column grid and leaves the select-all
                ' button reading "Select", so the click checks every box, and only then does the
                ' search have columns to return.
                ddlViewList_SelectedIndexChanged(sender, e)
                btnSelectAllColumns_Click(sender, e)
                btnViewSearch_Click(sender, e)
            End If


        Else

            ' A numeric entry becomes the new limit; anything else, such as "abc" or an empty box,
            ' puts back 500 and rewrites the text box to show it.
            If IsNumeric(txtMaxRecordsToReturn.Text) Then
                'has changed from default of 500
                maxRecordsToRetrieve = txtMaxRecordsToReturn.Text
            Else
                maxRecordsToRetrieve = 500
                txtMaxRecordsToReturn.Text = maxRecordsToRetrieve

            End If

        End If

    End Sub

    ''' <summary>
    ''' Points ConnectionSql at the chosen database and refills the table and view lists from it. A
    ''' SqlException, such as a login that cannot open that database, resets the list to its first
    ''' entry and hides the table and view selectors.
    ''' </summary>
    Private Sub ddlDatabaseList_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlDatabaseList.SelectedIndexChanged
        'This sub is changed so that tables and views are filled into the drop downs of the database selected.
        Try
            With ConnectionSql
                .ConnectionString = _
                    String.Format("Server={0};Database={1};{2}", _
                    System.Configuration.ConfigurationSettings.AppSettings("Server"), _
                    ddlDatabaseList.SelectedItem.Text, _
                    System.Configuration.ConfigurationSettings.AppSettings("Authorization"))
            End With
            ' Both fill methods return early when the first entry is selected, since index 0
            ' stands for no selection throughout this page.
            PopulateDropDownTableList()
            PopulateDropDownViewList()

        Catch ex As SqlException
            WebMsgBox(Me.Page, " Not authorized to access " & ddlDatabaseList.SelectedItem.Text & " database.")
            ddlDatabaseList.SelectedIndex = 0
            LabelVisibility(False)
            DropDownListVisibility(False)

        Catch ex As Exception
            WebMsgBox(Me.Page, ex.Message)
            ddlDatabaseList.SelectedIndex = 0
            LabelVisibility(False)
            DropDownListVisibility(False)

        Finally
            'set all controls invisible, controls get set to visible based on selected source (table or view)
            ButtonVisibility(False)
            ' Runs on success and failure alike, so after any database change the buttons, grids
            ' and custom query box stay hidden until a table or view is chosen.
            DataGridVisibility(False)
            txtCustomView.Visible = False
        End Try

    End Sub

    ''' <summary>
    ''' Loads the chosen table's columns and shows the table-search controls; choosing the first
    ''' entry hides everything instead.
    ''' </summary>
    Private Sub ddlTableList_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlTableList.SelectedIndexChanged

        Try
            If ddlTableList.SelectedIndex > 0 Then
                With ConnectionSql
                    .ConnectionString = _
                        String.Format("Server={0};Database={1};{2}", _
                        System.Configuration.ConfigurationSettings.AppSettings("Server"), _
                        ddlDatabaseList.SelectedItem.Text, _
                        System.Configuration.ConfigurationSettings.AppSettings("Authorization"))
                End With

                ' LoadColumnNames reads ConnectionSql, so the connection string has to be set
                ' first.
                LoadColumnNames("Table")

                btnSelectAllColumns.Visible = True
                ' Showing btnTableSearch and hiding btnViewSearch is what later makes
                ' LoadSearchResults, SearchResultsRowCount and btnExcel_Click build their FROM
                ' clause from the table list.
                btnTableSearch.Visible = True
                btnViewSearch.Visible = False
                txtCustomView.Visible = False
                btnSubmitCustomView.Visible = False
                btnEditCustomView.Visible = False
                grdColumnNames.Visible = True
                grdSearchResults.Visible = False

            Else
                'remove buttons and data grid
                ButtonVisibility(False)
                DataGridVisibility(False)
                txtCustomView.Visible = False
            End If

        Catch ex As SqlException
            WebMsgBox(Me.Page, "Not authorized to access " & ddlTableList.SelectedItem.Text & " table.")
            ddlTableList.SelectedIndex = 0
            ButtonVisibility(False)
            DataGridVisibility(False)
        Catch ex As Exception
            Throw ex
        Finally
            ' The view list is reset so a table and a view are never both selected, and the toggle
            ' text is reset so the next select-all click checks every box.
            ddlViewList.SelectedIndex = 0
            btnSelectAllColumns.Text = "Select"
        End Try
    End Sub

    ''' <summary>
    ''' Loads the chosen view's columns and shows the view-search controls; the "Custom View" entry
    ''' instead only shows the edit button, because its columns are not known until a query is
    ''' submitted.
    ''' </summary>
    Private Sub ddlViewList_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlViewList.SelectedIndexChanged

        Try
            ' Tested before the index, because "Custom View" is itself a non-zero entry in the
            ' list.
            If ddlViewList.SelectedItem.Text = "Custom View" Then

                'Prep screen for edit
                ButtonVisibility(False)
                DataGridVisibility(False)
                btnEditCustomView.Visible = True

            ElseIf ddlViewList.SelectedIndex > 0 Then



                With ConnectionSql
                    .ConnectionString = _
                        String.Format("Server={0};Database={1};{2}", _
                        System.Configuration.ConfigurationSettings.AppSettings("Server"), _
                        ddlDatabaseList.SelectedItem.Text, _
                        System.Configuration.ConfigurationSettings.AppSettings("Authorization"))
                End With

                LoadColumnNames("View")

                btnSelectAllColumns.Visible = True
                btnViewSearch.Visible = True
                btnTableSearch.Visible = False
                txtCustomView.Visible = False
                btnSubmitCustomView.Visible = False
                btnEditCustomView.Visible = False
                grdColumnNames.Visible = True
                grdSearchResults.Visible = False

            Else
                'remove buttons and data grid
                ButtonVisibility(False)
                DataGridVisibility(False)
                txtCustomView.Visible = False
            End If
            

        Catch ex As SqlException
            WebMsgBox(Me.Page, "Error accessing View.")
            ddlViewList.SelectedIndex = 0
            ButtonVisibility(False)
            DataGridVisibility(False)
        Catch ex As Exception
            Throw ex
        Finally
            ' Mirrors the table handler: clearing the table selection keeps view mode the only
            ' active source.
            ddlTableList.SelectedIndex = 0
            btnSelectAllColumns.Text = "Select"
        End Try


    End Sub


    Private Sub PopulateDropDownDatabaseList()
        Dim strSql As String

        ' Read through the master connection, so the list holds every database on the server,
        ' sorted by name.
        strSql = "select name from sysdatabases order by name"

        PopulateDropDownList(strSql, _
        ddlDatabaseList, _
        "name", _
        "name", _
        ConnectionMasterSql, _
        True)
    End Sub

    ''' <summary>
    ''' Fills the table list only once a real database is chosen; xtype 'U' restricts sysobjects to
    ''' user tables, shown by name with the object id as value.
    ''' </summary>
    Private Sub PopulateDropDownTableList()


        If ddlDatabaseList.SelectedIndex > 0 Then
            lblTable.Visible = True
            ddlTableList.Visible = True
            PopulateDropDownList( _
                "select id, name from sysobjects where xtype='U' order by name", _
                ddlTableList, _
                "name", _
                "id", _
                ConnectionSql, _
                True)
        Else
            lblTable.Visible = False
            ddlTableList.Visible = False
        End If
    End Sub

    Private Sub PopulateDropDownViewList()
        If ddlDatabaseList.SelectedIndex > 0 Then
            lblView.Visible = True
            ddlViewList.Visible = True

            ' The list entries come from cgQueryViewList for the selected database, with "Custom
            ' View" passed in; entries are bound by their Text and Value fields.
            PopulateDropDownList( _
                cgQueryViewList(Me.Page, ddlDatabaseList.SelectedItem.Text, "Custom View"), _
                ddlViewList, _
                "Text", _
                "Value", _
                ConnectionSql)
        Else
            lblView.Visible = False
            ddlViewList.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Resets the table and view selections and hides every selector, button and grid, leaving only
    ''' the database list usable.
    ''' </summary>
    Sub InitializeCgQueryScreen()
        ddlTableList.SelectedIndex = 0
        ddlViewList.SelectedIndex = 0
        txtCustomView.Visible = False
        LabelVisibility(False)
        DropDownListVisibility(False)  'Opp of visibility i.e. false = invisible
        ButtonVisibility(False) 'Opp of visibility i.e. false = invisible
        DataGridVisibility(False) 'Opp of visibility i.e. false = invisible
    End Sub
    Sub LabelVisibility(ByVal Visible As Boolean)
        lblTable.Visible = Visible
        lblView.Visible = Visible
    End Sub
    Sub DropDownListVisibility(ByVal Visible As Boolean)
        ddlTableList.Visible = Visible
        ddlViewList.Visible = Visible
    End Sub
    ''' <summary>
    ''' Covers all six action buttons, including Excel and the two custom-view buttons; handlers
    ''' hide them all first, then show the ones their mode needs.
    ''' </summary>
    Sub ButtonVisibility(ByVal Visible As Boolean)
        btnSelectAllColumns.Visible = Visible
        btnTableSearch.Visible = Visible
        btnViewSearch.Visible = Visible
        btnExcel.Visible = Visible
        btnEditCustomView.Visible = Visible
        btnSubmitCustomView.Visible = Visible

    End Sub
    Sub DataGridVisibility(ByVal Visible As Boolean)
        grdColumnNames.Visible = Visible
        grdSearchResults.Visible = Visible
    End Sub

    ''' <summary>
    ''' Builds a four-column table with one row per column of the selected source and binds it to
    ''' grdColumnNames. Columns are found with FillSchema, which reads the result's metadata without
    ''' loading rows. Data_Column_Name starts equal to Column_Name, and Data_Type holds the column's
    ''' .NET type, whose text form, such as System.Int32, is what the later type checks compare
    ''' against.
    ''' </summary>
    Private Sub LoadColumnNames(ByVal Source As String)
        Dim strSql As String
        Dim da As SqlDataAdapter
        Dim dc As DataColumn
        Dim dr As DataRow
        Dim dtSchema As DataTable
        Dim dt As DataTable

        dt = New DataTable

        dc = New DataColumn
        dc.ColumnName = "Column_Name"
        dt.Columns.Add(dc)

        dc = New DataColumn
        dc.ColumnName = "Table_Name"
        dt.Columns.Add(dc)

        'Data_Column_Name and Column name created to rename a column name if a programmer sees fit
        dc = New DataColumn
        dc.ColumnName = "Data_Column_Name"
        dt.Columns.Add(dc)

        dc = New DataColumn
        dc.ColumnName = "Data_Type"
        dt.Columns.Add(dc)


        'Build Query string, via the fancy Select/Case
        Select Case Source
            Case "Table"
                If ddlTableList.SelectedIndex > 0 Then
                    ' Brackets let names with spaces work, e.g. Order Details becomes "select TOP
                    ' 1 * from [Order Details]".
                    strSql = "select TOP 1 * from [" & _
                    ddlTableList.SelectedItem.Text & "]"
                Else
                    Exit Sub
                End If

            Case "View"
                If ddlViewList.SelectedIndex > 0 Then
                    If ddlViewList.SelectedItem.Text <> "Custom View" Then
                        strSql = "select TOP 1 * from " _
                        & cgQueryFromClause(Me.Page, ddlViewList.SelectedItem.Text, True)
                    Else
                        ' The typed query becomes a derived table, e.g. "select a, b from t" turns
                        ' into "select TOP 1 * from (select a, b from t) As CustomView".
                        strSql = "select TOP 1 * from (" _
                        & txtCustomView.Text.Trim & ") As CustomView"
                    End If
                Else
                    Exit Sub
                End If

            Case Else
                ' An unknown Source, or no selection, returns without rebinding, so the grid keeps
                ' whatever it showed before.
                Exit Sub

        End Select

        ' Every statement built on this page goes through cgQueryCheckSingleSelect just before it
        ' runs.
        cgQueryCheckSingleSelect(strSql)
        da = New SqlDataAdapter(strSql, ConnectionSql)

        dtSchema = New DataTable

        da.FillSchema(dtSchema, SchemaType.Source)

        ' dc is reused here as the loop variable over the schema's columns, one new grid row per
        ' source column.
        For Each dc In dtSchema.Columns
            ' Create a new row, add data, and add the new row to the table.
            dr = dt.NewRow
            dr(0) = dc.ColumnName
            Select Case Source
                Case "Table"
                    'So Table name will be calculated along with column name in ColumnsToShowInSearchResultsDataGrid
                    dr(1) = ddlTableList.SelectedItem.Text
                Case "View"
                    'So table name will be calculated along with column name in ColumnsToShowInSearchResultsDataGrid
                    dr(1) = ddlViewList.SelectedItem.Text
            End Select
            dr(2) = dc.ColumnName
            dr(3) = dc.DataType
            dt.Rows.Add(dr)
        Next

        grdColumnNames.DataSource = dt

        grdColumnNames.DataBind()

    End Sub

    ''' <summary>
    ''' Toggles every row's include checkbox, using the button text as the toggle state: "Select"
    ''' checks all and flips to "Clear", "Clear" unchecks all and flips back. Results and the Excel
    ''' button are hidden because the column choice has changed.
    ''' </summary>
    Private Sub btnSelectAllColumns_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSelectAllColumns.Click
        Dim item As DataGridItem
        grdSearchResults.Visible = False
        btnExcel.Visible = False

        Try

            For Each item In grdColumnNames.Items

                ' Only item rows carry the checkbox; header and footer rows are skipped.
                If item.ItemType = ListItemType.Item Or _
                item.ItemType = ListItemType.AlternatingItem Then

                    If btnSelectAllColumns.Text = "Select" Then
                        CType(item.FindControl("chkIncludeInReport"), CheckBox).Checked = True
                    Else
                        CType(item.FindControl("chkIncludeInReport"), CheckBox).Checked = False
                    End If
                End If

            Next

        Catch ex As SqlException
            Throw ex
        Catch ex As Exception
            Throw ex
        Finally

        End Try

        If btnSelectAllColumns.Text = "Select" Then
            btnSelectAllColumns.Text = "Clear"
        Else
            btnSelectAllColumns.Text = "Select"
        End If
    End Sub

    Private Sub btnTableSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTableSearch.Click
        LoadSearchResults("FIRST")
    End Sub

    Private Sub btnViewSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnViewSearch.Click
        LoadSearchResults("FIRST")
    End Sub

    ''' <summary>
    ''' Checks the From/To text of each included column against its data type and returns the first
    ''' problem found as a message. Only Decimal, Int32, Int16 and DateTime columns are checked, and
    ''' empty boxes are allowed. With no problem the result is never assigned and stays Nothing,
    ''' which VB string comparison treats as equal to "", so the caller's test passes.
    ''' </summary>
    Private Function ErrorCheckFromToColumns() As String

        Dim item As DataGridItem
        Dim strColumnName, strFrom, strTo As String

        Try

            For Each item In grdColumnNames.Items
                If item.ItemType = ListItemType.Item Or _
                item.ItemType = ListItemType.AlternatingItem Then
                    If CType(item.FindControl("chkIncludeInReport"), CheckBox).Checked Then

                        strFrom = CType(item.FindControl("From"), TextBox).Text
                        strTo = CType(item.FindControl("To"), TextBox).Text
                        strColumnName = CType(item.FindControl("ColumnName"), Label).Text

                        Select Case CType(item.FindControl("DataType"), Label).Text

                            Case "System.Decimal"

                                If strFrom <> "" Then
                                    If Not IsNumeric(strFrom) Then
                                        ErrorCheckFromToColumns = strColumnName & " has a non Numeric value in the FROM Column"
                                        Exit Function
                                    End If
                                End If
                                If strTo <> "" Then
                                    If Not IsNumeric(strTo) Then
                                        ErrorCheckFromToColumns = strColumnName & " has a non Numeric value in the TO Column"
                                        Exit Function
                                    End If
                                End If

                            Case "System.Int32", "System.Int16" 'could need int16
                                If strFrom <> "" Then
                                    If Not IsNumeric(strFrom) Then
                                        ErrorCheckFromToColumns = strColumnName & " has a non Numeric value in the FROM Column"
                                        Exit Function
                                    End If
                                    ' After the numeric test, any value containing a period is
                                    ' rejected as not whole, e.g. "10.5" or even "10.0".
                                    If strFrom.IndexOfAny(".") >= 0 Then
                                        ErrorCheckFromToColumns = strColumnName & " must have an integer value in the FROM Column"
                                        Exit Function
                                    End If
                                End If
                                If strTo <> "" Then
                                    If Not IsNumeric(strTo) Then
                                        ErrorCheckFromToColumns = strColumnName & " has a non Numeric value in the TO Column"
                                        Exit Function
                                    End If
                                    If strTo.IndexOfAny(".") >= 0 Then
                                        ErrorCheckFromToColumns = strColumnName & " must have an integer value in the TO Column"
                                        Exit Function
                                    End If
                                End If

                            Case "System.DateTime" 'could need smalldatetime

                                If strFrom <> "" Then
                                    If Not IsDate(strFrom) Then
                                        ErrorCheckFromToColumns = strColumnName & " has an invalid Date in the FROM Column"
                                        Exit Function
                                    End If

                                End If

                                If strTo <> "" Then
                                    If Not IsDate(strTo) Then
                                        ErrorCheckFromToColumns = strColumnName & " has an invalid Date in the TO Column"
                                        Exit Function
                                    End If

                                End If

                        End Select

                    Else

                        'Column not selected to be included on the report
                    End If
                End If

            Next

        Catch ex As SqlException
            Throw ex
        Catch ex As Exception
            Throw ex
        Finally

        End Try

    End Function

    ''' <summary>
    ''' Returns the DataColumnName of every checked row joined by commas, e.g. "OrderID,Total".
    ''' Along the way it changes the grid: key columns of the selected view are forced on, a From
    ''' with an empty To gets To = From, and unchecked rows have both filters cleared. Search paths
    ''' call it before WhereClause, so the copied To values are in place when the WHERE is built,
    ''' and repeat calls give the same result.
    ''' </summary>
    Private Function ColumnsToShowInSearchResultsDataGrid() As String

        Dim item As DataGridItem
        Dim ColumnNamesConcatenated As String = ""

        ColumnsToShowInSearchResultsDataGrid = ""

        Try

            For Each item In grdColumnNames.Items
                If item.ItemType = ListItemType.Item Or _
                item.ItemType = ListItemType.AlternatingItem Then
                    'This forces the primary key into the query
                    Dim Key(), key1 As String
                    ' cgQueryPrimaryKey returns a comma-separated list for the selected view,
                    ' which is split and matched against each row's column name; in table mode the
                    ' view list sits on its first entry.
                    Key = Split(cgQueryPrimaryKey(Me.Page, ddlViewList.SelectedItem.Text), ",")  'These primary Keys are used to access an associated view.
                    For Each key1 In Key
                        If key1 = CType(item.FindControl("DataColumnName"), Label).Text Then
                            CType(item.FindControl("chkIncludeInReport"), CheckBox).Checked = True 'forces the Primary keys to be retrieved
                        End If
                    Next
                    If CType(item.FindControl("chkIncludeInReport"), CheckBox).Checked = True Then
                        ColumnNamesConcatenated = ColumnNamesConcatenated & CType(item.FindControl("DataColumnName"), Label).Text & ","

                        ' Example: From "100" with an empty To becomes Between '100' AND '100', an
                        ' exact match.
                        If CType(item.FindControl("From"), TextBox).Text <> "" And _
                            CType(item.FindControl("To"), TextBox).Text.Trim = "" Then
                            'if only from value then fill area with same value causing a between query with same values equating to an exact match
                            CType(item.FindControl("To"), TextBox).Text = CType(item.FindControl("From"), TextBox).Text

                        End If
                    Else
                        'Column not selected to be included on the report
                        'clearout controls to cause exact match with everything (default)
                        CType(item.FindControl("From"), TextBox).Text = ""
                        CType(item.FindControl("To"), TextBox).Text = ""
                    End If
                End If

            Next

            If ColumnNamesConcatenated.Trim <> "" Then
                ' Left drops the trailing comma; with nothing checked the result stays "" and
                ' callers show no results.
                ColumnsToShowInSearchResultsDataGrid = Left(ColumnNamesConcatenated, ColumnNamesConcatenated.Length - 1)
            End If

            Return ColumnsToShowInSearchResultsDataGrid

        Catch ex As SqlException
            Throw ex
        Catch ex As Exception
            Throw ex
        Finally

        End Try
    End Function


    ''' <summary>
    ''' Joins one condition per checked row that has a From value, with AND, using each row's
    ''' DataColumnName. Number text is cleaned first, then the operator is chosen: strings with a %
    ''' use Like on From alone, everything else uses Between From and To. Single quotes are doubled
    ''' inside every literal, e.g. O'Brien becomes 'O''Brien'.
    ''' </summary>
    Private Function WhereClause() As String

        Dim item As DataGridItem
        Dim strFrom, strTo As String
        WhereClause = ""

        Try

            For Each item In grdColumnNames.Items
                If item.ItemType = ListItemType.Item Or _
                item.ItemType = ListItemType.AlternatingItem Then
                    If CType(item.FindControl("chkIncludeInReport"), CheckBox).Checked Then

                        strFrom = CType(item.FindControl("From"), TextBox).Text
                        strTo = CType(item.FindControl("To"), TextBox).Text

                        If strFrom <> "" Then
                            If WhereClause <> "" Then
                                WhereClause = WhereClause & " AND "
                            End If

                            Select Case CType(item.FindControl("DataType"), Label).Text
                                Case "System.Decimal"

                                    ' Currency signs and thousands separators are removed so
                                    ' "$1,250" compares as '1250'.
                                    strFrom = strFrom.Replace("$", "")
                                    strFrom = strFrom.Replace(",", "")
                                    strTo = strTo.Replace("$", "")
                                    strTo = strTo.Replace(",", "")

                                Case "System.Int32", "System.Int16"

                                    ' Only commas are removed for integers;
                                    ' ErrorCheckFromToColumns has already rejected any value with
                                    ' a period.
                                    strFrom = strFrom.Replace(",", "")
                                    strTo = strTo.Replace(",", "")

                                Case "System.DateTime"

                            End Select

                            Select Case CType(item.FindControl("DataType"), Label).Text

                                Case "System.String"
                                    ' Example: From "Sm%" gives "Name Like 'Sm%'", while From "A"
                                    ' and To "C" gives "Name Between 'A' AND 'C'".
                                    If InStr(strFrom, "%") = 0 Then
                                        ' if no wild card incase user wants a range
                                        WhereClause = WhereClause & CType(item.FindControl("DataColumnName"), Label).Text & " Between '" & strFrom.Replace("'", "''") & "' AND '" & strTo.Replace("'", "''") & "'"
                                    Else
                                        'Use a like for a wildcard search
                                        WhereClause = WhereClause & CType(item.FindControl("DataColumnName"), Label).Text & " Like '" & strFrom.Replace("'", "''") & "'"
                                    End If

                                Case "System.DateTime" 'could need smalldatetime

                                    WhereClause = WhereClause & CType(item.FindControl("DataColumnName"), Label).Text & " Between '" & strFrom.Replace("'", "''") & "' AND '" & strTo.Replace("'", "''") & "'"
                                Case Else
                                    WhereClause = WhereClause & CType(item.FindControl("DataColumnName"), Label).Text & " Between '" & strFrom.Replace("'", "''") & "' AND '" & strTo.Replace("'", "''") & "'"

                            End Select

                        End If
                    Else
                        'Column not selected to be included on the report
                    End If
                End If

            Next

            Return WhereClause

        Catch ex As SqlException
            Throw ex
        Catch ex As Exception
            Throw ex
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Counts every row matching the current source and filters, with no TOP limit, so it can be
    ''' larger than maxRecordsToRetrieve. Returns 0 when no columns are checked or the query does
    ''' not return exactly one row. LoadSearchResults calls it up to three more times per request,
    ''' and each call runs a new count query.
    ''' </summary>
    Private Function SearchResultsRowCount() As Integer
        Dim da As SqlDataAdapter
        Dim dt As DataTable
        Dim strSql As String

        Try
            With ConnectionSql
                .ConnectionString = _
                    String.Format("Server={0};Database={1};{2}", _
                    System.Configuration.ConfigurationSettings.AppSettings("Server"), _
                    ddlDatabaseList.SelectedItem.Text, _
                    System.Configuration.ConfigurationSettings.AppSettings("Authorization"))
            End With


            ' Called here for its result and its side effects on the grid, which WhereClause
            ' depends on.
            If ColumnsToShowInSearchResultsDataGrid().Trim <> "" Then

                If btnTableSearch.Visible Then
                    strSql = "select Count(*) " & _
                    " From [" & ddlTableList.SelectedItem.Text & "]"
                Else
                    If ddlViewList.SelectedItem.Text <> "Custom View" Then
                        strSql = "select Count(*) " & _
                        " From " & _
                        cgQueryFromClause(Me.Page, ddlViewList.SelectedItem.Text, True)
                    Else
                        strSql = "select Count(*) " & _
                        " From (" & txtCustomView.Text.Trim & ") As CustomView"
                    End If
                End If

                If WhereClause <> "" Then
                    strSql = strSql & " WHERE " & WhereClause
                End If

                cgQueryCheckSingleSelect(strSql)
                da = New SqlDataAdapter(strSql, ConnectionSql)
                ' Counts over large sources are given 30 seconds before SqlClient gives up.
                da.SelectCommand.CommandTimeout = 30

                dt = New DataTable

                da.Fill(dt)
                If dt.Rows.Count = 1 Then
                    SearchResultsRowCount = dt.Rows(0)(0)
                Else
                    SearchResultsRowCount = 0
                End If

            Else
                'No Columns selected to retrieve
                SearchResultsRowCount = 0
            End If

        Catch ex As SqlException
            'need this error check as the timeout is returning a -2 error and it cannot be caught in the catch until the finally clause has completed.
            'This finally clause is very slow on a really large query.  So this deals with it.
            If ex.Number = -2 Then
                ' After the message the function is left unassigned and returns 0, so the page
                ' reports 0 records found.
                WebMsgBox(Me.Page, "Please limit the number of rows retrieved by using the From/To filter Columns to the left.")
            Else
                Throw ex
            End If
        Catch ex As Exception
            Throw ex
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Handles the Select link in a result row: reads that row from the table stored in session,
    ''' joins the view's key values, and redirects to the view's linked page with them as
    ''' PrimaryKey. Only view mode with a configured link gets a Select column at all.
    ''' </summary>
    Private Sub grdSearchResults_ItemCommand(ByVal source As System.Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles grdSearchResults.ItemCommand
        Dim dr As DataRow

        Dim strPrimaryKey As String

        Try
            ' CommandSource is late bound; its text is the LinkButton caption "Select" set in
            ' LoadWebFormDataGrid, compared in upper case.
            Select Case e.CommandSource.text.toupper
                Case "SELECT"
                    If ddlViewList.SelectedIndex > 0 Then
                        ' The stored table holds only the rows of the page on screen, so the row's
                        ' index within the grid page matches its index in that table.
                        dr = CType(Session("grdDataTable"), DataTable).Rows(e.Item.DataSetIndex)

                        If cgQueryLink(Me.Page, ddlViewList.SelectedItem.Text.Trim) <> "" Then
                            'Performs ADO Navigation
                            If cgQueryPrimaryKey(Me.Page, ddlViewList.SelectedItem.Text.Trim) <> "" Then
                                'Builds a string containing the primary key
                                Dim Key(), key1 As String
                                Key = Split(cgQueryPrimaryKey(Me.Page, ddlViewList.SelectedItem.Text), ",")  'These primary Keys are used to access an associated view and view the details of the children records
                                For Each key1 In Key
                                    ' strPrimaryKey starts as Nothing, which concatenation treats
                                    ' as "", e.g. keys OrderID,LineNo with values 10248 and 1 give
                                    ' "10248,1," before the trailing comma is removed.
                                    strPrimaryKey = strPrimaryKey & dr.Item(key1).ToString & ","
                                Next
                                'this handles leading and trailing blanks
                                strPrimaryKey = strPrimaryKey.TrimStart() 'Leading
                                strPrimaryKey = strPrimaryKey.TrimEnd()       'Trailing
                                strPrimaryKey = Left(strPrimaryKey, Len(strPrimaryKey) - 1)  'Formats the primary key to be passed for the query
                            End If
                            ' Redirects even when the view has no key list; strPrimaryKey is then
                            ' Nothing and the URL carries an empty PrimaryKey value.
                            Response.Redirect(cgQueryLink(Me.Page, ddlViewList.SelectedItem.Text) & ".aspx?PrimaryKey=" & Server.UrlEncode(strPrimaryKey)) 'Redirects to the next page with the Primary Key
                        End If

                    Else


                    End If
                Case Else

            End Select


        Catch ex As SqlException
            WebMsgBox(Me.Page, ex.Message)
        Catch ex As Exception
            WebMsgBox(Me.Page, ex.Message)
        Finally
            ' Whatever the command did, the results are rebound at the first page.
            LoadSearchResults("FIRST")
        End Try
    End Sub


    Private Sub lnkFirst_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkFirst.Click
        LoadSearchResults("FIRST")
    End Sub

    Private Sub lnkNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkNext.Click
        LoadSearchResults("NEXT")
    End Sub

    Private Sub lnkPrevious_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkPrevious.Click
        LoadSearchResults("PREVIOUS")
    End Sub

    Private Sub lnkLast_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkLast.Click
        LoadSearchResults("LAST")
    End Sub

    ''' <summary>
    ''' Validates the filters, builds "select TOP n columns From source WHERE ...", moves the paging
    ''' offset held in Session("StartRecord") and binds that page of rows. Each page reruns the full
    ''' TOP n query and keeps only pageSize rows starting at the offset. The Last and Next bounds
    ''' use the smaller of the row limit and the full count, so paging never passes the TOP n rows.
    ''' </summary>
    Private Sub LoadSearchResults(ByVal SearchPage As String)
        Dim strSql As String

        With ConnectionSql
            .ConnectionString = _
                String.Format("Server={0};Database={1};{2}", _
                System.Configuration.ConfigurationSettings.AppSettings("Server"), _
                ddlDatabaseList.SelectedItem.Text, _
                System.Configuration.ConfigurationSettings.AppSettings("Authorization"))
        End With


        ' ErrorCheckFromToColumns runs twice on an error, once to test and once for the message.
        If ErrorCheckFromToColumns() <> "" Then
            WebMsgBox(Me.Page, ErrorCheckFromToColumns)
            Exit Sub
        End If

        If ColumnsToShowInSearchResultsDataGrid().Trim <> "" Then

            ' The same three-way FROM choice as SearchResultsRowCount and btnExcel_Click; the
            ' select list and WHERE clause are rebuilt here on each call.
            If btnTableSearch.Visible Then
                strSql = "select TOP " & maxRecordsToRetrieve & " " & ColumnsToShowInSearchResultsDataGrid & _
                " From [" & ddlTableList.SelectedItem.Text & "]"
            Else
                If ddlViewList.SelectedItem.Text <> "Custom View" Then
                    strSql = "select TOP " & maxRecordsToRetrieve & " " & ColumnsToShowInSearchResultsDataGrid & _
                    " From " & _
                    cgQueryFromClause(Me.Page, ddlViewList.SelectedItem.Text, True)
                Else
                    strSql = "select TOP " & maxRecordsToRetrieve & " " & ColumnsToShowInSearchResultsDataGrid & _
                    " From (" & txtCustomView.Text.Trim & ") As CustomView"
                End If
            End If

            If WhereClause <> "" Then
                strSql = strSql & " WHERE " & WhereClause
            End If

            grdSearchResults.Visible = True
            btnExcel.Visible = True

            Select Case SearchPage.ToUpper
                Case "FIRST"
                    Session("StartRecord") = 0
                Case "NEXT"
                    Session("StartRecord") = Session("StartRecord") + pageSize
                    ' Example with 500 as limit, 1234 matches and 20 per page: the offset is
                    ' clamped at 480, the start of the last full page.
                    If Session("StartRecord") > Math.Min(maxRecordsToRetrieve, SearchResultsRowCount) - pageSize Then
                        Session("StartRecord") = Math.Min(maxRecordsToRetrieve, SearchResultsRowCount) - pageSize
                        If Session("StartRecord") < 0 Then Session("StartRecord") = 0
                    End If
                Case "PREVIOUS"
                    Session("StartRecord") = Session("StartRecord") - pageSize
                    If Session("StartRecord") < 0 Then Session("StartRecord") = 0
                Case "LAST"
                    ' With only 7 matches, 7 - 20 gives -13, which is raised to 0 so the single
                    ' page starts at the first row.
                    Session("StartRecord") = Math.Min(maxRecordsToRetrieve, SearchResultsRowCount) - pageSize
                    If Session("StartRecord") < 0 Then Session("StartRecord") = 0
            End Select

            cgQueryCheckSingleSelect(strSql)
            LoadWebFormDataGrid( _
            strSql, _
            grdSearchResults, _
            Session, _
            btnViewSearch.Visible And cgQueryLink(Me.Page, ddlViewList.SelectedItem.Text.Trim) <> "", _
            True, _
            Session("StartRecord"), _
            pageSize, _
            ConnectionSql)

            ' The bound page table is also kept in session under "dt", besides the "grdDataTable"
            ' copy stored by LoadWebFormDataGrid.
            Session("dt") = grdSearchResults.DataSource

        Else
            'No Columns selected to retrieve
            WebMsgBox(Me.Page, "No Columns selected to display results.")
            Exit Sub
        End If

        
        ' Shows the full match count, which can exceed the rows that can be paged, e.g. 1234 found
        ' with only 500 pageable.
        lblMatchingRecordsFound.Text = SearchResultsRowCount & " records found"
    End Sub


    ''' <summary>
    ''' Runs the query, keeps only MaxRecords rows starting at StartRecord, and rebuilds the grid's
    ''' columns from the result each time, so a change of source or column choice never leaves old
    ''' columns behind.
    ''' </summary>
    Private Sub LoadWebFormDataGrid(ByVal strSQL As String, ByRef DataGrid As WebControls.DataGrid, _
                                    ByVal Session As System.Web.SessionState.HttpSessionState, _
                                    ByVal SelectColumn As Boolean, ByVal PersistDataTable As Boolean, _
                                    ByVal StartRecord As Integer, ByVal MaxRecords As Integer, _
                                    ByVal ConnectionSql As SqlConnection)
        'We use connection string to allow us to make use of a master connection
        Try
            Dim objDataSet As New DataSet
            Dim objDataTable As DataTable
            Dim objDataColumn As DataColumn
            Dim objDataAdapter As SqlDataAdapter
            Dim ButtonColumn As WebControls.ButtonColumn
            Dim BoundColumn As WebControls.BoundColumn

            objDataAdapter = New SqlDataAdapter(strSQL, ConnectionSql)

            ' Fill with a start record and count skips the rows before StartRecord and stops after
            ' MaxRecords, so the table holds only the current page.
            objDataAdapter.Fill(objDataSet, StartRecord, MaxRecords, "SourceTable")

            objDataTable = objDataSet.Tables(0)
            ' This copy is what grdSearchResults_ItemCommand reads to find the clicked row's key
            ' values.
            If PersistDataTable Then Session("grdDataTable") = objDataTable

            DataGrid.Columns.Clear()

            If SelectColumn Then

                ButtonColumn = New WebControls.ButtonColumn
                ButtonColumn.ButtonType = WebControls.ButtonColumnType.LinkButton
                ButtonColumn.CommandName = "Select"
                ButtonColumn.Text = "Select"

                ' Placed at position 0 so the Select link is the first column, ahead of every data
                ' column.
                DataGrid.Columns.AddAt(0, ButtonColumn)
            End If


            For Each objDataColumn In objDataTable.Columns
                BoundColumn = New System.Web.UI.WebControls.BoundColumn
                BoundColumn.DataField = objDataColumn.ColumnName
                BoundColumn.HeaderText = objDataColumn.ColumnName
                BoundColumn.ItemStyle.Wrap = False
                BoundColumn.HeaderStyle.Wrap = False

                Select Case objDataColumn.DataType.ToString

                    Case "System.String"
                        'Left Aligned by default

                    Case "System.Decimal"
                        ' Decimal columns show as currency and right-aligned; DateTime columns use
                        ' the short date format.
                        BoundColumn.DataFormatString = "{0:c}"
                        BoundColumn.ItemStyle.HorizontalAlign = WebControls.HorizontalAlign.Right

                    Case "System.Int32"
                        'Right Aligned by default
                    Case "System.DateTime"
                        'Left Aligned by default
                        BoundColumn.DataFormatString = "{0:d}"

                End Select

                DataGrid.Columns.Add(BoundColumn)

            Next

            DataGrid.DataSource = objDataTable
            DataGrid.DataBind()

        Catch ex As SqlException
            Throw
        Catch ex As Exception
            Throw
        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Runs the same TOP n query as the search without paging, puts every returned row into a
    ''' DataSet table named "cgQuery" in Session("dscgExcel"), and redirects to
    ''' cgWebQueryExcel.aspx. With no columns checked it does nothing.
    ''' </summary>
    Private Sub btnExcel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnExcel.Click
        Dim strSql As String
        Dim Dscg As DataSet
        Dim da As SqlDataAdapter

        With ConnectionSql
            .ConnectionString = _
                String.Format("Server={0};Database={1};{2}", _
                System.Configuration.ConfigurationSettings.AppSettings("Server"), _
                ddlDatabaseList.SelectedItem.Text, _
                System.Configuration.ConfigurationSettings.AppSettings("Authorization"))
        End With

        If ColumnsToShowInSearchResultsDataGrid().Trim <> "" Then

            If btnTableSearch.Visible Then
                strSql = "select TOP " & maxRecordsToRetrieve & " " & ColumnsToShowInSearchResultsDataGrid & _
                " From [" & ddlTableList.SelectedItem.Text & "]"
            Else
                If ddlViewList.SelectedItem.Text <> "Custom View" Then
                    strSql = "select TOP " & maxRecordsToRetrieve & " " & ColumnsToShowInSearchResultsDataGrid & _
                     " From " & _
                     cgQueryFromClause(Me.Page, ddlViewList.SelectedItem.Text, True)
                Else
                    strSql = "select TOP " & maxRecordsToRetrieve & " " & ColumnsToShowInSearchResultsDataGrid & _
                    " From (" & txtCustomView.Text.Trim & ") As CustomView"
                End If
            End If

            If WhereClause <> "" Then
                strSql = strSql & " WHERE " & WhereClause
            End If

            cgQueryCheckSingleSelect(strSql)
            da = New SqlDataAdapter(strSql, ConnectionSql)
            Dscg = New DataSet

            da.Fill(Dscg, "cgQuery")

            grdSearchResults.Visible = True

            Session("dscgExcel") = Dscg

            Response.Redirect("cgWebQueryExcel.aspx")

        End If

    End Sub

    ''' <summary>
    ''' Shows the custom query box with its submit button; the edit button stays visible so it can
    ''' be clicked again.
    ''' </summary>
    Private Sub btnEditCustomView_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnEditCustomView.Click
        'Prep Screen for edit
        ButtonVisibility(False)
        DataGridVisibility(False)
        txtCustomView.Visible = True
        btnSubmitCustomView.Visible = True
        btnEditCustomView.Visible = True

    End Sub

    ''' <summary>
    ''' Loads columns for the typed query, checks every column and shows its first page of results.
    ''' LoadColumnNames takes the custom branch because the view list still reads "Custom View". A
    ''' SqlException, such as invalid SQL in the box, is shown as a message and the buttons and
    ''' grids are hidden.
    ''' </summary>
    Private Sub btnSubmitCustomView_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSubmitCustomView.Click
        'Get the columns from the SQL statement

        Try


            'This uses the query window, and would be allowed to modify the query in the window

            With ConnectionSql
                .ConnectionString = _
                    String.Format("Server={0};Database={1};{2}", _
                    System.Configuration.ConfigurationSettings.AppSettings("Server"), _
                    ddlDatabaseList.SelectedItem.Text, _
                    System.Configuration.ConfigurationSettings.AppSettings("Authorization"))
            End With


            ' Sets the grid to the typed query's columns; later searches in this mode read
            ' txtCustomView.Text again rather than a stored copy.
            LoadColumnNames("View")

            btnSelectAllColumns.Visible = True
            btnViewSearch.Visible = True
            btnTableSearch.Visible = False

            btnSubmitCustomView.Visible = False
            grdColumnNames.Visible = True
            grdSearchResults.Visible = False

            'select all of the columns
            Dim item As DataGridItem
            For Each item In grdColumnNames.Items

                If item.ItemType = ListItemType.Item Or _
                item.ItemType = ListItemType.AlternatingItem Then
                    CType(item.FindControl("chkIncludeInReport"), CheckBox).Checked = True
                End If

            Next

            ' Every column was just checked, so the search always has a select list unless the
            ' query returned no columns.
            LoadSearchResults("FIRST")


        Catch ex As SqlException
            WebMsgBox(Me.Page, ex.Message)
            ButtonVisibility(False)
            DataGridVisibility(False)
        Catch ex As Exception
            Throw ex
        Finally
            btnEditCustomView.Visible = True
            ' The query box is hidden after every submit, successful or not, and the edit button
            ' is shown again to reopen it.
            txtCustomView.Visible = False
            ddlTableList.SelectedIndex = 0
            btnSelectAllColumns.Text = "Select"
        End Try

    End Sub

End Class
