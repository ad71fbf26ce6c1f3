''' <summary>Jobs 1-9 and 13: the start page and the query page on a table.</summary>
Public Class QueryPageTests

    Private Function OpenTable(ByVal Table As String) As Browser
        Dim Page As Browser = New Browser().Open("")
        Page.Choose("ddlTableList", Table)
        Return Page
    End Function

    Private Function Search(ByVal Page As Browser, ByVal Column As String, ByVal FromValue As String, ByVal ToValue As String) As String
        ' Searches all columns with only Column filtered, and returns "N records found".
        For Each Field In Page.Form.Keys.Where(Function(k) k.EndsWith("$From") OrElse k.EndsWith("$To")).ToList()
            Page.Form(Field) = ""
        Next
        Page.Form(Page.RowField("grdColumnNames", Column, "From")) = FromValue
        Page.Form(Page.RowField("grdColumnNames", Column, "To")) = ToValue
        Page.Click("btnTableSearch")
        Return Page.Text("lblMatchingRecordsFound")
    End Function

    <Fact>
    Public Sub StartPageRedirectsToTheQueryPageWithNorthwindChosen()
        Dim Page As Browser = New Browser().Open("")
        Assert.Equal("/cgWebQuery.aspx", Page.Location)
        Assert.Equal("Northwind", Page.Selected("ddlDatabaseList"))
        Assert.Equal({"--Please Select--", "Customers", "Orders", "Products"}, Page.Options("ddlTableList").Select(Function(o) o.Text))
    End Sub

    <Fact>
    Public Sub DatabaseListShowsEveryDatabase()
        Dim Page As Browser = New Browser().Open("cgWebQuery.aspx")
        Assert.Equal({"--Please Select--", "master", "Northwind", "SSI"}, Page.Options("ddlDatabaseList").Select(Function(o) o.Text))
    End Sub

    <Fact>
    Public Sub ChoosingADatabaseListsItsTablesAndViews()
        Dim Page As Browser = New Browser().Open("cgWebQuery.aspx")
        Page.Choose("ddlDatabaseList", "SSI")
        Assert.Equal({"--Please Select--", "SUN_SAP_VENDORS"}, Page.Options("ddlTableList").Select(Function(o) o.Text))
        Assert.Equal({"--Please Select--", "TableList", "Custom View"}, Page.Options("ddlViewList").Select(Function(o) o.Text))
    End Sub

    <Fact>
    Public Sub ChoosingATableListsItsColumnsWithTheirTypes()
        Dim Page As Browser = OpenTable("Orders")
        Dim Columns = Page.Cells("grdColumnNames").Skip(1).Select(Function(r) r(1) & " " & r(2))
        Assert.Equal({"OrderID System.Int32", "CustomerID System.String", "OrderDate System.DateTime", "Freight System.Decimal", "ShipCity System.String"}, Columns)
        Page.Choose("ddlTableList", "Products")
        Assert.Contains("UnitsInStock System.Int16", Page.Cells("grdColumnNames").Select(Function(r) r(1) & " " & r(2)))
    End Sub

    <Fact>
    Public Sub SelectChecksEveryColumnAndClearUnchecksThem()
        Dim Page As Browser = OpenTable("Customers")
        Page.Click("btnSelectAllColumns")
        Assert.Equal(5, Page.Form.Keys.Where(Function(k) k.EndsWith("chkIncludeInReport")).Count())
        Assert.Contains("value=""Clear""", Page.Html)
        Page.Click("btnSelectAllColumns")
        Assert.Equal(0, Page.Form.Keys.Where(Function(k) k.EndsWith("chkIncludeInReport")).Count())
        Assert.Contains("value=""Select""", Page.Html)
    End Sub

    <Fact>
    Public Sub SearchShowsTheCheckedColumnsOfTheFirstPage()
        Dim Page As Browser = OpenTable("Orders")
        Page.Check("grdColumnNames", "OrderID", True)
        Page.Check("grdColumnNames", "Freight", True)
        Page.Click("btnTableSearch")
        Assert.Equal("60 records found", Page.Text("lblMatchingRecordsFound"))
        Dim Rows = Page.Cells("grdSearchResults")
        Assert.Equal({"OrderID", "Freight"}, Rows(0))
        Assert.Equal(21, Rows.Count)
        Assert.Equal({"10248", "$5.00"}, Rows(1))
    End Sub

    <Fact>
    Public Sub FiltersMakeRangesExactMatchesAndLikes()
        Dim Page As Browser = OpenTable("Orders")
        Page.Click("btnSelectAllColumns")
        Assert.Equal("20 records found", Search(Page, "CustomerID", "ALFKI", "ANATR"))
        Assert.Equal("10 records found", Search(Page, "CustomerID", "BONAP", ""))
        Assert.Equal("30 records found", Search(Page, "CustomerID", "B%", ""))
        Assert.Equal("9 records found", Search(Page, "Freight", "$10.00", "$20"))
        Assert.Equal("6 records found", Search(Page, "OrderID", "10,250", "10255"))
        Assert.Equal("10 records found", Search(Page, "OrderDate", "7/1/1996", "7/31/1996"))
        Assert.Equal({"10257", "BLAUS", "7/31/1996", "$16.25", "Mannheim"}, Page.Cells("grdSearchResults").Last())
    End Sub

    <Fact>
    Public Sub FilterErrorsSayWhichColumnIsWrong()
        Dim Page As Browser = OpenTable("Orders")
        Page.Click("btnSelectAllColumns")
        Search(Page, "OrderID", "ten", "")
        Assert.Equal("OrderID has a non Numeric value in the FROM Column", Page.Alert())
        Search(Page, "OrderID", "10248", "10250.5")
        Assert.Equal("OrderID must have an integer value in the TO Column", Page.Alert())
        Search(Page, "Freight", "1", "lots")
        Assert.Equal("Freight has a non Numeric value in the TO Column", Page.Alert())
        Search(Page, "OrderDate", "7/32/1996", "")
        Assert.Equal("OrderDate has an invalid Date in the FROM Column", Page.Alert())
        Page.Click("btnSelectAllColumns")
        Page.Click("btnTableSearch")
        Assert.Equal("No Columns selected to display results.", Page.Alert())
    End Sub

    <Fact>
    Public Sub PagingMovesByTwentyRowsWithinTheResults()
        Dim Page As Browser = OpenTable("Orders")
        Page.Form("txtMaxRecordsToReturn") = "50"
        Page.Check("grdColumnNames", "OrderID", True)
        Page.Click("btnTableSearch")
        Page.ClickLink("Next")
        Assert.Equal("10268", Page.Cells("grdSearchResults")(1)(0))
        Page.ClickLink("Next")
        Assert.Equal("10278", Page.Cells("grdSearchResults")(1)(0))
        Page.ClickLink("Previous")
        Assert.Equal("10258", Page.Cells("grdSearchResults")(1)(0))
        Page.ClickLink("Last")
        Assert.Equal({"10278", "10297"}, {Page.Cells("grdSearchResults")(1)(0), Page.Cells("grdSearchResults").Last()(0)})
        Page.ClickLink("First")
        Assert.Equal("10248", Page.Cells("grdSearchResults")(1)(0))
    End Sub

    <Fact>
    Public Sub ExcelSendsTheSearchedRowsAsASpreadsheet()
        Dim Page As Browser = OpenTable("Orders")
        Page.Click("btnSelectAllColumns")
        Search(Page, "CustomerID", "CHOPS", "")
        Page.Click("btnExcel")
        Assert.Equal("/cgWebQueryExcel.aspx", Page.Location)
        Assert.Equal("application/vnd.ms-excel", Page.ContentType)
        Assert.Equal(11, System.Text.RegularExpressions.Regex.Matches(Page.Html, "<tr>").Count)
        Assert.Contains("<td>10253</td><td>CHOPS</td>", Page.Html)
    End Sub

End Class
