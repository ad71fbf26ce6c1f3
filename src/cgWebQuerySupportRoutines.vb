Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Configuration
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports cgLib.WebTools
Public Module cgWebQuerySupportRoutines


    Public Sub PopulateDropDownDatabaseList(ByVal ddl As DropDownList, ByVal ConnectionMasterSql As SqlConnection)
        ' This subroutine Populates Page Drop Down Lists.
        Dim SQL As String = "select name from sysdatabases order by name"
        PopulateDropDownList(SQL, ddl, "name", "name", ConnectionMasterSql, True)

    End Sub

    Public Function cgQueryViewList(ByVal Page As Page, ByVal Database As String, ByVal LastViewListEntry As String) As DataTable
        ' This function Returns all Custom Views.

        Dim strViewList As String = "--Please Select--,"

        Dim ds As New DataSet
        Dim dr As DataRow

        Dim s As Integer
        Dim ValueCol As DataColumn

        Dim dt As New DataTable
        ds.Tables.Add(dt)

        dt = New DataTable
        ' Read the Custom Views from the XML file if it exists.
        If File.Exists(Page.Server.MapPath("") & "\" & ConfigurationSettings.AppSettings("cgQueryCustomViews")) Then
            ds.Tables(0).TableName = "View"
            ds.ReadXml(Page.Server.MapPath("") & "\" & ConfigurationSettings.AppSettings("cgQueryCustomViews"), XmlReadMode.InferSchema)
            For Each dr In ds.Tables(0).Rows
                If ds.Tables(0).Columns.Contains("Database") Then
                    If dr("Database").ToString = Database Or dr("Database").ToString.Trim = "" Then
                        strViewList = strViewList & dr("Name").ToString & ","
                    End If
                Else
                    strViewList = strViewList & dr("Name").ToString & ","
                End If
            Next
        End If
        strViewList = strViewList & LastViewListEntry


        Dim sViewList() As String = strViewList.Split(","c)

        ValueCol = New DataColumn
        ValueCol.ColumnName = "Value"
        dt.Columns.Add(ValueCol)


        ValueCol = New DataColumn
        ValueCol.ColumnName = "Text"
        dt.Columns.Add(ValueCol)

        For s = 0 To UBound(sViewList)
            dr = dt.NewRow
            dr(0) = s
            dr(1) = sViewList(s)
            dt.Rows.Add(dr)
        Next

        Return dt
    End Function

    Public Function cgQueryFromClause(ByVal Page As Page, ByVal View As String, ByVal AddBrackets As Boolean) As String
        ' This function Returns SQL From Clause for the selected View.

        Dim ds As New DataSet
        Dim dr As DataRow
        Dim dt As New DataTable
        ds.Tables.Add(dt)

        ds.Tables(0).TableName = "View"

        ' Read the Custom Views from the XML file if it exists.
        If File.Exists(Page.Server.MapPath("") & "\" & ConfigurationSettings.AppSettings("cgQueryCustomViews")) Then
            ds.ReadXml(Page.Server.MapPath("") & "\" & ConfigurationSettings.AppSettings("cgQueryCustomViews"), XmlReadMode.InferSchema)
            Page.Session("dsXML") = ds
            For Each dr In ds.Tables(0).Rows
                If dr("Name").ToString = View Then
                    If AddBrackets Then
                        Return "(" & dr("FromClause").ToString & ") As CustomView"
                    Else
                        Return dr("FromClause").ToString
                    End If
                End If
            Next
        End If
    End Function

    Public Sub cgQueryCheckSingleSelect(ByVal SQL As String)
        ' Refuses SQL that is not a single SELECT statement, so that the text of a view runs only as the
        ' query that it is put in.
        Dim Errors As IList(Of ParseError)
        Dim Script As TSqlScript = New TSql170Parser(True).Parse(New StringReader(SQL), Errors)
        If Errors.Count > 0 OrElse Not (Script.Batches.Count = 1 AndAlso Script.Batches(0).Statements.Count = 1 _
            AndAlso TypeOf Script.Batches(0).Statements(0) Is SelectStatement) Then
            Throw New InvalidOperationException("A view must be a single SELECT query.")
        End If
    End Sub

    Public Function cgQueryLink(ByVal Page As Page, ByVal View As String) As String
        ' This function returns Link for selected data row.

        Dim Link As String = ""
        Dim dr As DataRow
        Dim ds As DataSet
        Dim dt As DataTable

        ' Check to see if Link column exists.
        If File.Exists(Page.Server.MapPath("") & "\" & ConfigurationSettings.AppSettings("cgQueryCustomViews")) Then
            ds = New DataSet
            dt = New DataTable
            ds.Tables.Add(dt)

            ds.Tables(0).TableName = "View"
            ds.ReadXml(Page.Server.MapPath("") & "\" & ConfigurationSettings.AppSettings("cgQueryCustomViews"), XmlReadMode.InferSchema)
            For Each dr In ds.Tables(0).Rows
                If ds.Tables(0).Columns.Contains("Link") Then
                    If dr("Name").ToString = View Then
                        Link = dr("Link").ToString
                    End If
                End If
            Next

            Return Link

        Else
        End If

    End Function

    Public Function cgQueryPrimaryKey(ByVal Page As Page, ByVal View As String) As String
        ' This function returns Primary Key for selected View.

        Dim PK As String = ""
        Dim dr As DataRow
        Dim ds As DataSet
        Dim dt As DataTable

        ' Check to see if PrimaryKey column exists.
        If File.Exists(Page.Server.MapPath("") & "\" & ConfigurationSettings.AppSettings("cgQueryCustomViews")) Then
            ds = New DataSet
            dt = New DataTable
            ds.Tables.Add(dt)

            ds.Tables(0).TableName = "View"
            ds.ReadXml(Page.Server.MapPath("") & "\" & ConfigurationSettings.AppSettings("cgQueryCustomViews"), XmlReadMode.InferSchema)
            For Each dr In ds.Tables(0).Rows
                If ds.Tables(0).Columns.Contains("PrimaryKey") Then
                    If dr("Name").ToString = View Then
                        PK = dr("PrimaryKey").ToString
                    End If
                End If
            Next

            Return PK

        Else
        End If

    End Function

    Public Sub cgWebQuerySessionVariables(ByVal Page As Page, ByVal Server As String, ByVal Database As String, _
                                          ByVal Table As String, ByVal ShowTables As Boolean, ByVal ShowViews As Boolean, _
                                          ByVal View As String, ByVal Title As String, ByVal HomeLink As String, ByVal HelpLink As String)
        ' This subroutine keeps the start settings in the Session for the query page.
        Page.Session("Server") = Server
        Page.Session("Database") = Database
        Page.Session("Table") = Table
        Page.Session("ShowTables") = ShowTables
        Page.Session("ShowViews") = ShowViews
        Page.Session("View") = View
        Page.Session("Title") = Title
        Page.Session("HomeLink") = HomeLink
        Page.Session("HelpLink") = HelpLink
    End Sub

    Public Function cgWebQueryGetSystemHelpFile(ByVal Page As Page) As DataTable
        ' This function Returns the System Help list: a prompt, then each help page named in Web.config.
        Dim dt As New DataTable
        Dim HelpFile As String

        dt.Columns.Add("Text")
        dt.Columns.Add("Value")
        dt.Rows.Add("--System Help--", "")
        For Each HelpFile In ConfigurationSettings.AppSettings("cgQuerySystemHelp").Split(","c)
            dt.Rows.Add(Path.GetFileNameWithoutExtension(HelpFile), HelpFile)
        Next

        Return dt
    End Function

    Public Sub cgWebQueryOpenHelpInNewWindow(ByVal Page As Page, ByVal WindowName As String, ByVal Url As String)
        ' This subroutine opens the Url in the browser window named WindowName when the page loads.
        Page.ClientScript.RegisterStartupScript(GetType(cgWebQuerySupportRoutines), WindowName, _
            "window.open(" & System.Web.HttpUtility.JavaScriptStringEncode(Url, True) & "," & _
            System.Web.HttpUtility.JavaScriptStringEncode(WindowName, True) & ");", True)
    End Sub

    Public Sub cgWebQueryBindDataGridToDataTable(ByVal DataGrid As DataGrid, ByVal dt As DataTable)
        ' This subroutine binds the DataGrid to the DataTable; Nothing leaves it empty.
        DataGrid.DataSource = dt
        DataGrid.DataBind()
    End Sub

    Public Function cgWebQueryGetDataTableFromSqlText(ByVal SQL As String, ByVal Connection As Object, _
                                                      ByVal Session As System.Web.SessionState.HttpSessionState, ByVal PersistDataTable As Boolean) As DataTable
        ' This function Returns the rows of the SQL run on an OleDbConnection or a SqlConnection.
        Dim dt As New DataTable
        Dim Command As IDbCommand = CType(Connection, IDbConnection).CreateCommand()

        Command.CommandText = SQL
        Try
            Connection.Open()
            dt.Load(Command.ExecuteReader())
        Finally
            Connection.Close()
        End Try

        Return dt
    End Function

    Public Sub cgWebQueryWebMsgBox(ByVal Page As Page, ByVal Message As String)
        ' This subroutine shows the Message in the browser's alert box.
        WebMsgBox(Page, Message)
    End Sub
End Module
