' Stand-in for cgLib, the maker's web library, which can't be had here. It holds only the members
' that cgWebQuery calls, each written from its callers and doing the real work.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Module WebTools

    Public Sub WebMsgBox(ByVal Page As Page, ByVal Message As String)
        ' Shows the message in the browser's alert box when the returned page loads.
        Page.ClientScript.RegisterStartupScript(GetType(WebTools), "WebMsgBox", _
            "alert(" & HttpUtility.JavaScriptStringEncode(Message, True) & ");", True)
    End Sub

    Public Sub PopulateDropDownList(ByVal SQL As String, ByVal ddl As DropDownList, ByVal TextField As String, _
                                    ByVal ValueField As String, ByVal Connection As SqlConnection, ByVal AddSelectRow As Boolean)
        ' Fills the list from the query; the pages take SelectedIndex 0 as "nothing chosen".
        Dim dt As New DataTable
        Dim da As New SqlDataAdapter(SQL, Connection)
        da.Fill(dt)
        If AddSelectRow Then
            Dim dr As DataRow = dt.NewRow
            dr(TextField) = "--Please Select--"
            dt.Rows.InsertAt(dr, 0)
        End If
        PopulateDropDownList(dt, ddl, TextField, ValueField, Connection)
    End Sub

    Public Sub PopulateDropDownList(ByVal dt As DataTable, ByVal ddl As DropDownList, ByVal TextField As String, _
                                    ByVal ValueField As String, ByVal Connection As SqlConnection)
        ' Binds the list to the table.
        ddl.DataSource = dt
        ddl.DataTextField = TextField
        ddl.DataValueField = ValueField
        ddl.DataBind()
    End Sub

    Public Sub DataSetToExcel(ByVal ds As DataSet, ByVal Response As HttpResponse)
        ' Sends the data set's table as an HTML table that Excel opens, then ends the response.
        Dim dt As DataTable = ds.Tables(0)
        Dim dc As DataColumn
        Dim dr As DataRow
        Dim html As New System.Text.StringBuilder("<table border=""1""><tr>")
        For Each dc In dt.Columns
            html.Append("<th>" & HttpUtility.HtmlEncode(dc.ColumnName) & "</th>")
        Next
        html.Append("</tr>")
        For Each dr In dt.Rows
            html.Append("<tr>")
            For Each dc In dt.Columns
                html.Append("<td>" & HttpUtility.HtmlEncode(dr(dc).ToString) & "</td>")
            Next
            html.Append("</tr>")
        Next
        html.Append("</table>")
        Response.Clear()
        Response.ContentType = "application/vnd.ms-excel"
        Response.AddHeader("Content-Disposition", "attachment; filename=" & dt.TableName & ".xls")
        Response.Write(html.ToString)
        Response.End()
    End Sub

End Module
