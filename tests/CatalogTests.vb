Imports System.IO

''' <summary>Jobs 16-20: the catalog page keeps the saved views. Each test puts the views file back.</summary>
Public Class CatalogTests
    Implements IDisposable

    Private ReadOnly ViewsFile As String = Path.Combine(AppContext.BaseDirectory, "..", "..", "..", "..", "src", "cgQueryCustomViews.xml")
    Private ReadOnly ShippedViews As String = File.ReadAllText(ViewsFile)

    Public Sub Dispose() Implements IDisposable.Dispose
        File.WriteAllText(ViewsFile, ShippedViews)
    End Sub

    Private Function OpenView(ByVal View As String) As Browser
        Dim Page As Browser = New Browser().Open("cgWebQueryCatalog.aspx")
        Page.Choose("ddlDatabaseList", "Northwind")
        Page.Choose("ddlViewList", View)
        Return Page
    End Function

    <Fact>
    Public Sub ChoosingAViewShowsItsSql()
        Dim Page As Browser = OpenView("ProductStock")
        Assert.Equal({"--Please Select--", "CustomerOrders", "ProductStock", "TableList", "New View"}, Page.Options("ddlViewList").Select(Function(o) o.Text))
        Assert.Equal("select ProductName, UnitPrice, UnitsInStock from Products", Page.Form("txtCustomView"))
    End Sub

    <Fact>
    Public Sub SaveKeepsTheEditedSql()
        Dim Page As Browser = OpenView("ProductStock")
        Page.Form("txtCustomView") = "select ProductName from Products"
        Page.Click("btnSave")
        Assert.Equal("/cgWebQueryCatalog.aspx?Database=Northwind&View=ProductStock", Page.Location)
        Assert.Equal("select ProductName from Products", New Browser().Open(Page.Location).Form("txtCustomView"))

        Page = OpenView("ProductStock")
        Page.ForgetSession()
        Page.Form("txtCustomView") = "select ProductName, UnitPrice from Products"
        Page.Click("btnSave")
        Assert.Equal("select ProductName, UnitPrice from Products", New Browser().Open(Page.Location).Form("txtCustomView"))
    End Sub

    <Fact>
    Public Sub NewViewIsSavedUnderANameThatIsNotTaken()
        Dim Page As Browser = OpenView("New View")
        Page.Form("txtViewName") = "CheapProducts"
        Page.Form("txtCustomView") = "select ProductName from Products where UnitPrice < 20"
        Page.Click("btnSave")
        Assert.Equal("CheapProducts", Page.Selected("ddlViewList"))
        Assert.Equal("select ProductName from Products where UnitPrice < 20", Page.Form("txtCustomView"))

        Page = OpenView("New View")
        Page.Form("txtViewName") = "ProductStock"
        Page.Click("btnSave")
        Assert.Equal("View Name already exists", Page.Alert())
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheView()
        Dim Page As Browser = OpenView("ProductStock")
        Page.Click("btnDeleteView")
        Assert.DoesNotContain("ProductStock", Page.Options("ddlViewList").Select(Function(o) o.Text))
        Assert.DoesNotContain("ProductStock", File.ReadAllText(ViewsFile))
    End Sub

    <Fact>
    Public Sub SaveAndTestOpensTheQueryPageOnTheView()
        Dim Page As Browser = OpenView("ProductStock")
        Page.Form("txtCustomView") = "select ProductName, UnitPrice from Products where UnitsInStock < 20"
        Page.Click("btnSaveAndTest")
        Assert.Equal("/cgWebQuery.aspx?Database=Northwind&View=ProductStock", Page.Location)
        Assert.Equal("3 records found", Page.Text("lblMatchingRecordsFound"))
    End Sub

End Class
