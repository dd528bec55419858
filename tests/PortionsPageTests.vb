Imports Xunit

' measures.aspx: what the portions page does, then the serving checks.
<Collection("site")>
Public Class PortionsPageTests

    ''' <summary>
    ''' Choosing milk 2% opens its portions page with the food code, the long description and the
    ''' search terms kept in the page's inputs.
    ''' </summary>
    <Fact>
    Public Sub ShowsTheFoodAndItsPortions()
        Dim browser As New Browser()
        browser.Choose("milk 2%", "11112110")
        Assert.Equal("11112110", browser.Text("Label1"))
        Assert.Equal("Milk, cow's, fluid, 2% fat", browser.Text("Label2"))
        Assert.Contains("value=""milk 2%""", browser.Page)
        ' No Food text in the second row: the Food column is hidden.
        Assert.Equal({"", "Servings", "Portion Description", "Gram Weight"}, browser.Rows("DataGrid1")(0).Select(Function(cell) cell.Replace("&nbsp;", "")))
        ' Skip(2) drops the check box and Servings cells, which leaves the description and gram
        ' weight of the first portion.
        Assert.Equal({"1 cup", "244"}, browser.Rows("DataGrid1")(1).Skip(2))
        Assert.Equal(5, browser.Rows("DataGrid1").Count)

        ' Oat rings shows the Food column, so its rows carry the food text, and its header links
        ' to a page that explains the columns.
        browser.Choose("oat rings", "57123000")
        Assert.Equal({"Honey oat rings", "1 cup", "37"}, browser.Rows("DataGrid1")(2).Skip(2))
        Assert.Contains("href=""columns3.html""", browser.Page)
        Assert.Contains("Gram Weight", browser.Open("columns3.html"))

        browser.Choose("water", "94000100")
        Assert.Equal({"1 cup", "237"}, browser.Rows("DataGrid1")(1).Skip(2))
        ' Water has a single portion, so the grid holds just the header row and one item row.
        Assert.Equal(2, browser.Rows("DataGrid1").Count)
    End Sub

    <Fact>
    Public Sub CalculateHandsTheChosenPortionsToTheNutrientsPage()
        Dim browser As New Browser()
        browser.Choose("milk 2%", "11112110")
        ' Nothing leaves the first row, the cup, unchecked, so only the fluid ounce and the quart
        ' reach the nutrients page, in row order.
        browser.Calculate(Nothing, "2", "1 1/2")
        Assert.Contains("action=""/newnutrients.aspx?id=11112110""", browser.Page)
        Assert.Equal({"Measure Description", "1 fl oz", "1 quart"}, browser.Rows("Datagrid2")(0))
        Assert.Equal({"Servings", "2", "1 1/2"}, browser.Rows("Datagrid2")(1))

        ' A session that has expired: the page's own food code is handed on.
        browser.Choose("milk 2%", "11112110")
        ' The second browser gets its own empty session from the search page and then posts the
        ' first browser's portions page, so the only food code it has is the one in that page; 244
        ' kcal is two cups of 122.
        Dim expired As New Browser()
        expired.Open("codesearch.aspx")
        expired.Page = browser.Page
        expired.Calculate("2")
        Assert.Equal({"Energy (kcal)", "244"}, expired.Rows("DataGrid1")(0))
    End Sub

    <Theory>
    <InlineData("Please Select a Measure.")>
    <InlineData("Please enter a serving.", "")>
    <InlineData("You can only select 3 measure descriptions.", "1", "1", "1", "1")>
    <InlineData("You can only enter numbers.", "a")>
    <InlineData("Invalid Character", ".")>
    <InlineData("Please enter valid Characters.", "1/2/3")>
    <InlineData("Please enter valid Characters.", "1..5")>
    <InlineData("Invalid Character.", "/2")>
    <InlineData("Invalid Character.", "1 /2")>
    Public Sub ServingChecks(ByVal message As String, ByVal ParamArray servings() As String)
        ' Each bad entry keeps the browser on the portions page, with its four portions and an
        ' alert: no row checked, a checked row left blank, four rows checked, or servings that are
        ' not a number, a plain fraction or a mixed number.
        Dim browser As New Browser()
        browser.Choose("milk 2%", "11112110")
        browser.Calculate(servings)
        Assert.Equal(message, browser.Alert())
        Assert.Contains("action=""measures.aspx?id=11112110""", browser.Page)
        Assert.Equal(5, browser.Rows("DataGrid1").Count)
    End Sub

    <Fact>
    Public Sub ColumnHeadersExplainTheColumns()
        Dim browser As New Browser()
        browser.Choose("oat rings", "57123000")
        Dim portions As String = browser.Page
        ' Each header cell posts back as a link, and Page is reset between posts so that each post
        ' starts from the portions page.
        browser.Post("__EVENTTARGET", "DataGrid1$ctl00$ctl00")
        Assert.StartsWith(" Description for a specific food", browser.Alert())
        browser.Page = portions
        browser.Post("__EVENTTARGET", "DataGrid1$ctl00$ctl01")
        Assert.Equal("Description for an amount of food.", browser.Alert())
        browser.Page = portions
        browser.Post("__EVENTTARGET", "DataGrid1$ctl00$ctl02")
        Assert.StartsWith("Weight of food, in grams", browser.Alert())
    End Sub

    <Fact>
    Public Sub NewSearchAndHidingTheFoodColumn()
        Dim browser As New Browser()
        browser.Choose("oat rings", "57123000")
        Dim portions As String = browser.Page
        browser.Post("Button3", "Hide Food column")
        Assert.Equal({"1 cup", "37"}, browser.Rows("DataGrid1")(2).Skip(2))
        browser.Page = portions
        browser.Post("Button2", "New search")
        Assert.Contains("<title>Food Code Search</title>", browser.Page)
        Assert.Empty(browser.Codes())
    End Sub

End Class
