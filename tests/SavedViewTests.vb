''' <summary>Jobs 10-12 and 14: saved views, the Custom View, row links and ?Database=&amp;View=.</summary>
Public Class SavedViewTests

    <Fact>
    Public Sub SavedViewListsItsColumnsAndSearchShowsItsRows()
        Dim Page As Browser = New Browser().Open("")
        Page.Choose("ddlViewList", "ProductStock")
        ' Cells returns rows of cell text; Skip(1) drops the header row and r(1) takes each row's
        ' second cell, which holds the column name.
        Assert.Equal({"ProductName", "UnitPrice", "UnitsInStock"}, Page.Cells("grdColumnNames").Skip(1).Select(Function(r) r(1)))
        ' All three columns are selected before searching so that the first result row has three
        ' cells.
        Page.Click("btnSelectAllColumns")
        Page.Click("btnViewSearch")
        Assert.Equal("8 records found", Page.Text("lblMatchingRecordsFound"))
        ' Row 0 of grdSearchResults is the header, so index 1 is the first data row.
        Assert.Equal({"Chai", "$18.00", "39"}, Page.Cells("grdSearchResults")(1))
    End Sub

    <Fact>
    Public Sub CustomViewShowsItsColumnsAndRowsOrTheServersError()
        Dim Page As Browser = New Browser().Open("")
        Page.Choose("ddlViewList", "Custom View")
        Page.Click("btnEditCustomView")
        Page.Form("txtCustomView") = "select ProductName, UnitPrice from Products where UnitPrice > 24"
        Page.Click("btnSubmitCustomView")
        ' Each result column gets a form key ending in chkIncludeInReport, so the two-column query
        ' yields 2.
        Assert.Equal(2, Page.Form.Keys.Where(Function(k) k.EndsWith("chkIncludeInReport")).Count())
        Assert.Equal("3 records found", Page.Text("lblMatchingRecordsFound"))
        Assert.Equal({"ProductName", "UnitPrice"}, Page.Cells("grdSearchResults")(0))

        Page.Click("btnEditCustomView")
        Page.Form("txtCustomView") = "select Name from Nowhere"
        Page.Click("btnSubmitCustomView")
        ' When the submitted query fails, the server's error text is expected in an alert.
        Assert.Contains("no such table: Nowhere", Page.Alert())
    End Sub

    <Fact>
    Public Sub SelectOnALinkedViewsRowRedirectsToItsLinkWithTheKey()
        Dim Page As Browser = New Browser().Open("")
        Page.Choose("ddlViewList", "CustomerOrders")
        Page.Check("grdColumnNames", "CompanyName", True)
        Page.Click("btnViewSearch")
        ' The leading empty header cell sits over the Select link column.
        Assert.Equal({"", "OrderID", "CompanyName"}, Page.Cells("grdSearchResults")(0))
        Page.ClickLink("Select", 2)
        ' The redirect carries the chosen row's key as PrimaryKey.
        Assert.Equal("/cgWebQuery.aspx?PrimaryKey=10250", Page.Location)
    End Sub

    <Fact>
    Public Sub QueryStringOpensTheDatabaseAndViewWithItsRows()
        ' The query string alone picks the database and view, and rows appear without any click.
        Dim Page As Browser = New Browser().Open("cgWebQuery.aspx?Database=Northwind&View=CustomerOrders")
        Assert.Equal("CustomerOrders", Page.Selected("ddlViewList"))
        Assert.Equal("60 records found", Page.Text("lblMatchingRecordsFound"))
        ' Skip(1) drops the link cell.
        Assert.Equal({"10248", "Alfreds Futterkiste", "7/4/1996", "$5.00"}, Page.Cells("grdSearchResults")(1).Skip(1))
    End Sub

End Class
