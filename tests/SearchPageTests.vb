Imports Xunit

' codesearch.aspx: what the search page does, then the search rules.
<Collection("site")>
Public Class SearchPageTests

    <Fact>
    Public Sub FirstVisitShowsTheHelp()
        ' A new browser has no session, so its first visit shows the help panels and not Panel6.
        Dim page As String = New Browser().Open("codesearch.aspx")
        Assert.Contains("id=""Panel1""", page)
        Assert.Contains("id=""Panel7""", page)
        Assert.DoesNotContain("id=""Panel6""", page)
    End Sub

    <Fact>
    Public Sub WordSearchListsTheFoodsHoldingEveryWordWithTheWordsMarked()
        Dim browser As New Browser()
        ' Every word must appear, in any order, and each one is wrapped in a highlight span that
        ' keeps its case, as Milk shake shows.
        browser.Search("milk chocolate")
        Assert.Equal(" 5 Food Codes Found", browser.Text("Label1"))
        Assert.Equal({"11511000", "11511200", "11513000", "11540000", "91705010"}, browser.Codes())
        Assert.Contains("Cocoa, hot <span class=highlight>chocolate</span>, made with <span class=highlight>milk</span>", browser.Page)
        Assert.Contains("<span class=highlight>Milk</span> shake", browser.Page)
        Assert.Contains("onmouseover=""this.style.backgroundColor=&#39;#FFFF5E&#39;""", browser.Page)
    End Sub

    <Fact>
    Public Sub AnEntryStartingWithADigitSearchesCodePrefixes()
        Dim browser As New Browser()
        ' The hyphen does not stop the prefix match: 11-100 finds only 11100000, while 111 finds
        ' eight codes, each starting with 111.
        browser.Search("11-100")
        Assert.Equal({"11100000"}, browser.Codes())
        browser.Search("111")
        Assert.Equal(8, browser.Codes().Length)
        Assert.All(browser.Codes(), Sub(code) Assert.StartsWith("111", code))
    End Sub

    <Fact>
    Public Sub AnEntryEmptyAfterCleaningLeavesTheResultsAsTheyWere()
        Dim browser As New Browser()
        browser.Search("cheese")
        Dim codes() As String = browser.Codes()
        Dim found As String = browser.Text("Label1")
        ' An entry of punctuation only leaves nothing to search for, so both the list and its
        ' count stay as they were.
        browser.Post("textBox1", "?!*", "Button1", "Search")
        Assert.Equal(codes, browser.Codes())
        Assert.Equal(found, browser.Text("Label1"))
    End Sub

    <Fact>
    Public Sub PagerAndPageSizeButtonsChangeTheRowsShown()
        Dim browser As New Browser()
        browser.Search("e")
        Assert.Equal(" 82 Food Codes Found", browser.Text("Label1"))
        Dim first() As String = browser.Codes()
        Assert.Equal(25, first.Length)
        ' The pager link shows the second 25 codes, and none of them is on the first page.
        browser.Post("__EVENTTARGET", "MasterGrid$ctl28$ctl01")
        Assert.Equal(25, browser.Codes().Length)
        Assert.Empty(first.Intersect(browser.Codes()))
        ' The size buttons show 50, 75 or all 82 rows, and going back to 25 shows the first page
        ' again with the same codes.
        browser.Post("Button5", "50")
        Assert.Equal(50, browser.Codes().Length)
        browser.Post("Button6", "75")
        Assert.Equal(75, browser.Codes().Length)
        browser.Post("Button3", "All")
        Assert.Equal(82, browser.Codes().Length)
        browser.Post("Button4", "25")
        Assert.Equal(first, browser.Codes())
        ' Pressing All on an empty result keeps the no-results message.
        browser.Search("zzz")
        browser.Post("Button3", "All")
        Assert.Equal(" No Food Codes Found.", browser.Text("Label1"))
    End Sub

    <Fact>
    Public Sub ChoosingAFoodOpensItsPortions()
        Dim browser As New Browser()
        browser.Choose("milk 2%", "11112110")
        ' The chosen code travels in the portions page's URL, which shows in its form action.
        Assert.Contains("action=""/measures.aspx?id=11112110""", browser.Page)
        Assert.Equal("11112110", browser.Text("Label1"))
        Assert.Equal("Milk, cow's, fluid, 2% fat", browser.Text("Label2"))
        ' nohelp is "FALSE" now, so the search page no longer shows the help.
        Assert.DoesNotContain("id=""Panel1""", browser.Open("codesearch.aspx"))
    End Sub

    <Fact>
    Public Sub StartOverShowsAFreshPageWithoutTheHelp()
        Dim browser As New Browser()
        browser.Search("milk")
        ' Start over clears the list and, unlike a first visit, shows Panel6 without either help
        ' panel.
        browser.Post("Button2", "Start over")
        Assert.Contains("id=""Panel6""", browser.Page)
        Assert.DoesNotContain("id=""Panel1""", browser.Page)
        Assert.DoesNotContain("id=""Panel7""", browser.Page)
        Assert.Empty(browser.Codes())
    End Sub

    ''' <summary>
    ''' Extra spaces are ignored, and quotes make the words a phrase in order, so only one food
    ''' matches. A lone % finds every food holding a percent sign, the 2% list included, so % is
    ''' matched as a character here. Apostrophes are matched as typed.
    ''' </summary>
    <Theory>
    <InlineData("milk whole", "11111000 11121100 11211050 11511000")>
    <InlineData(" milk  whole", "11111000 11121100 11211050 11511000")>
    <InlineData("""whole milk""", "11511000")>
    <InlineData("2%", "11112110 11114300 11411200 11511200 14201200")>
    <InlineData("%", "11112110 11112210 11114300 11411200 11511200 14201200 51201010 61210000 64104010")>
    <InlineData("chef's", "28340310")>
    <InlineData("Soda", "92410310")>
    <InlineData("zzz", "")>
    Public Sub SearchRules(ByVal terms As String, ByVal codes As String)
        Dim browser As New Browser()
        browser.Search(terms)
        Assert.Equal(codes, String.Join(" ", browser.Codes()))
        ' When nothing matches, the code list is empty and the count label shows the no-results
        ' message.
        If codes = "" Then Assert.Equal(" No Food Codes Found.", browser.Text("Label1"))
    End Sub

End Class
