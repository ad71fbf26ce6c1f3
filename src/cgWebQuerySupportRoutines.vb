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
            ds.ReadXml(Page.Server.MapPath("") & "\" & ConfigurationSettings.AppSettings("cgQueryCustomViews"), XmlReadMode.ReadSchema)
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


        Dim sViewList() As String = strViewList.Split(CType(",", Char))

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
            ds.ReadXml(Page.Server.MapPath("") & "\" & ConfigurationSettings.AppSettings("cgQueryCustomViews"), XmlReadMode.ReadSchema)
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

    Public Function cgQueryLink(ByVal Page As Page, ByVal View As String) As String
        ' This function returns Link for selected data row.

        Dim PK As String = ""
        Dim dr As DataRow
        Dim ds As DataSet
        Dim dt As DataTable

        ' Check to see if Link column exists.
        If File.Exists(Page.Server.MapPath("") & "\" & ConfigurationSettings.AppSettings("cgQueryCustomViews")) Then
            ds = New DataSet
            dt = New DataTable
            ds.Tables.Add(dt)

            ds.Tables(0).TableName = "View"
            ds.ReadXml(Page.Server.MapPath("") & "\" & ConfigurationSettings.AppSettings("cgQueryCustomViews"), XmlReadMode.ReadSchema)
            For Each dr In ds.Tables(0).Rows
                If ds.Tables(0).Columns.Contains("Link") Then
                    If dr("Name").ToString = View Then
                        PK = dr("Link").ToString
                    End If
                End If
            Next

            Return PK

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
            ds.ReadXml(Page.Server.MapPath("") & "\" & ConfigurationSettings.AppSettings("cgQueryCustomViews"), XmlReadMode.ReadSchema)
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
End Module
