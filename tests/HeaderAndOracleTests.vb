''' <summary>Job 15, the header, and job 21, the Oracle page on SQL Server.</summary>
Public Class HeaderAndOracleTests

    <Fact>
    Public Sub HeaderShowsTheDateAndOpensTheChosenHelpPage()
        Dim Page As Browser = New Browser().Open("cgWebQueryCatalog.aspx")
        Assert.Equal(DateTime.Now.ToString("dddd, MMMM d, yyyy", Globalization.CultureInfo.GetCultureInfo("en-US")), Page.Text("Header_lblDate"))
        Page.Choose("Header$ddlHelp", "cgWebQueryHelp")
        Assert.Contains("window.open(""cgWebQueryHelp.htm"",""SystemHelp"");", Page.Html)
        Page.Choose("Header$ddlHelp", "--System Help--")
        Assert.DoesNotContain("window.open", Page.Html)
    End Sub

    <Fact>
    Public Sub OraclePageShowsTenVendorsFromSqlServerOnEveryLoad()
        Dim Page As Browser = New Browser().Open("Oracle.aspx")
        Assert.Equal({"VendorID", "VendorName", "City", "Balance"}, Page.Cells("grdCustomers")(0))
        Assert.Equal(11, Page.Cells("grdCustomers").Count)
        Page.Click("btnGO")
        Assert.Equal(11, Page.Cells("grdCustomers").Count)
    End Sub

End Class
