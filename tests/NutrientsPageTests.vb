Imports Xunit

' newnutrients.aspx: what the nutrients page shows and its ways back, then the arithmetic the
' page rests on.
<Collection("site")>
Public Class NutrientsPageTests

    ''' <summary>
    ''' Milk 2% is searched for and chosen, then its first two portion rows are checked: 1 1/2 of
    ''' the 244g cup and 2 of the 30.5g fluid ounce.
    ''' </summary>
    <Fact>
    Public Sub ShowsTheNutrientsOfEachPortionScaledToItsServings()
        Dim browser As New Browser()
        browser.Choose("milk 2%", "11112110")
        browser.Calculate("1 1/2", "2")
        Assert.Equal("11112110", browser.Text("Label1"))
        Assert.Equal("(Includes: reduced fat milk)", browser.Text("Label5"))
        ' Row 2 of Datagrid2 holds the weights, 1.5 × 244 = 366g and 2 × 30.5 = 61g.
        Assert.Equal({"Servings Weight", "366g", "61g"}, browser.Rows("Datagrid2")(2))
        Dim nutrients As List(Of String()) = browser.Rows("DataGrid1")
        ' Each nutrient scales with the weight: a cup carries 122 kcal, so 366g gives 183, and
        ' 61g, a quarter cup, gives 30.5, shown as 31.
        Assert.Equal({"Energy (kcal)", "183", "31"}, nutrients(0))
        Assert.Equal({"Protein (g)", "12.08", "2.01"}, nutrients(1))
        Assert.Equal({"Calcium (mg)", "439", "73"}, nutrients(6))
        Assert.Equal({"Iron (mg)", "0.09", "0.01"}, nutrients(7))
        Assert.Equal({"Vitamin C (mg)", "0.7", "0.1"}, nutrients(9))
        Assert.Equal({"Water (g)", "326.51", "54.42"}, nutrients(11))
        Assert.Equal(12, nutrients.Count)

        browser.Choose("Soda", "92410310")
        browser.Calculate("1")
        Assert.Equal("(Includes: Soda)", browser.Text("Label5"))
        browser.Choose("Bacon", "22600200")
        browser.Calculate("1")
        Assert.Equal("", browser.Text("Label5"))

        ' Opened without portions in the session: no portion columns, no crash.
        Dim fresh As New Browser()
        fresh.Open("newnutrients.aspx?id=11112110")
        Assert.Equal("Measure Description", fresh.Rows("Datagrid2")(0)(0))
    End Sub

    <Fact>
    Public Sub ButtonsLeadBackToThePortionsTheResultsAndANewSearch()
        Dim browser As New Browser()
        browser.Choose("milk 2%", "11112110")
        browser.Calculate("1")
        ' The nutrients page is kept so that each button below can be pressed from it, because
        ' Post reads the inputs and the form action from Page and each answer replaces Page.
        Dim nutrients As String = browser.Page
        browser.Post("Button2", "Back to portions")
        Assert.Equal("11112110", browser.Text("Label1"))
        ' The five rows are the header and the four portions of milk 2%, and the search box still
        ' holds the terms.
        Assert.Equal(5, browser.Rows("DataGrid1").Count)
        Assert.Contains("value=""milk 2%""", browser.Page)
        browser.Page = nutrients
        browser.Post("Button3", "Back to results")
        ' Back to results returns to the earlier search list, the four foods found for milk 2%.
        Assert.Equal(" 4 Food Codes Found", browser.Text("Label1"))
        Assert.Contains("11112110", browser.Codes())
        browser.Page = nutrients
        browser.Post("Button1", "New search")
        Assert.Empty(browser.Codes())
        Assert.Contains("id=""Panel6""", browser.Page)
    End Sub

    ''' <summary>
    ''' Fractions and mixed numbers count as their values: 1/2 gives the same 122g as 0.5, and 1 1/2
    ''' gives 366g; protein is 8.05g a cup, so 1.5 cups give 12.075, shown as 12.08.
    ''' </summary>
    <Theory>
    <InlineData("2", "488g", "244", "16.1")>
    <InlineData("0.5", "122g", "61", "4.03")>
    <InlineData("1/2", "122g", "61", "4.03")>
    <InlineData("1 1/2", "366g", "183", "12.08")>
    Public Sub OnePortionScaledByItsServings(ByVal servings As String, ByVal weight As String, ByVal energy As String, ByVal protein As String)
        Dim browser As New Browser()
        browser.Choose("milk 2%", "11112110")
        browser.Calculate(servings)
        ' One portion: the second and third portion columns are hidden.
        Assert.Equal({"Servings Weight", weight}, browser.Rows("Datagrid2")(2))
        Assert.Equal({"Energy (kcal)", energy}, browser.Rows("DataGrid1")(0))
        Assert.Equal({"Protein (g)", protein}, browser.Rows("DataGrid1")(1))
    End Sub

    <Fact>
    Public Sub ThreePortionsShowThreeColumns()
        Dim browser As New Browser()
        browser.Choose("milk 2%", "11112110")
        ' The third portion row is the quart, 976g or four cups, so its energy is 4 × 122 = 488,
        ' while the fluid ounce gives 15.
        browser.Calculate("1", "1", "1")
        Assert.Equal({"Servings Weight", "244g", "30.5g", "976g"}, browser.Rows("Datagrid2")(2))
        Assert.Equal({"Energy (kcal)", "122", "15", "488"}, browser.Rows("DataGrid1")(0))
    End Sub

End Class
