Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Xunit

' Starts the site the README's way (./start) once for all tests and stops it after them.
Public Class Site
    Implements IDisposable

    Public Shared ReadOnly BaseAddress As New Uri("http://127.0.0.1:" & If(Environment.GetEnvironmentVariable("PORT"), "8080") & "/")
    Private ReadOnly server As Process

    Public Sub New()
        Dim root As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", ".."))
        server = Process.Start(New ProcessStartInfo("setsid", "./start") With {.WorkingDirectory = root})
        Dim deadline As DateTime = DateTime.Now.AddMinutes(5)
        Using client As New HttpClient()
            Do
                Try
                    If client.GetAsync(New Uri(BaseAddress, "codesearch.aspx")).Result.IsSuccessStatusCode Then Exit Do
                Catch ex As AggregateException
                End Try
                If server.HasExited OrElse DateTime.Now > deadline Then Throw New Exception("the site did not start")
                Thread.Sleep(1000)
            Loop
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Process.Start("kill", "-TERM -- -" & server.Id).WaitForExit()
        server.WaitForExit()
    End Sub
End Class

<CollectionDefinition("site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of Site)
End Class

' A browser's side of a Web Forms round trip: keeps the session cookie and posts back every
' input the page rendered, check boxes unchecked, with the fields given (name, value, ...).
Public Class Browser
    Private ReadOnly client As New HttpClient(New HttpClientHandler With {.CookieContainer = New CookieContainer()})
    Public Page As String
    Private address As Uri

    Public Function Open(ByVal path As String) As String
        Return Answer(client.GetAsync(New Uri(Site.BaseAddress, path)).Result)
    End Function

    Public Function Post(ByVal ParamArray fields() As String) As String
        Dim form As New Dictionary(Of String, String)
        For Each input As Match In Regex.Matches(Page, "<input [^>]*>")
            Dim name As Match = Regex.Match(input.Value, "name=""([^""]*)""")
            If name.Success AndAlso Not Regex.IsMatch(input.Value, "type=""(submit|checkbox)""") Then
                form(name.Groups(1).Value) = WebUtility.HtmlDecode(Regex.Match(input.Value, "value=""([^""]*)""").Groups(1).Value)
            End If
        Next
        For i As Integer = 0 To fields.Length - 1 Step 2
            form(fields(i)) = fields(i + 1)
        Next
        Dim action As String = WebUtility.HtmlDecode(Regex.Match(Page, "<form [^>]*action=""([^""]*)""").Groups(1).Value)
        Return Answer(client.PostAsync(New Uri(address, action), New FormUrlEncodedContent(form)).Result)
    End Function

    Private Function Answer(ByVal response As HttpResponseMessage) As String
        Page = response.EnsureSuccessStatusCode().Content.ReadAsStringAsync().Result
        address = response.RequestMessage.RequestUri
        Return Page
    End Function

    ' The text of the element with this id, tags left out.
    Public Function Text(ByVal id As String) As String
        Return Regex.Replace(Regex.Match(Page, "id=""" & id & """[^>]*>(.*?)</", RegexOptions.Singleline).Groups(1).Value, "<[^>]*>", "")
    End Function

    ' The cells of each row of the table with this id, tags left out.
    Public Function Rows(ByVal id As String) As List(Of String())
        Dim table As String = Regex.Match(Page, "<table [^>]*id=""" & id & """.*?</table>", RegexOptions.Singleline).Value
        Return (From row As Match In Regex.Matches(table, "<tr[^>]*>(.*?)</tr>", RegexOptions.Singleline)
                Select (From cell As Match In Regex.Matches(row.Value, "<td[^>]*>(.*?)</td>", RegexOptions.Singleline)
                        Select Regex.Replace(cell.Groups(1).Value, "<[^>]*>", "").Trim()).ToArray()).ToList()
    End Function

    Public Function Alert() As String
        Return Regex.Match(Page, "alert\('(.*)'\)").Groups(1).Value
    End Function

    ' The food codes listed on the search page.
    Public Function Codes() As String()
        Return (From code As Match In Regex.Matches(Page, "<td>(\d{8})</td>") Select code.Groups(1).Value).ToArray()
    End Function

    Public Function Search(ByVal terms As String) As String
        Open("codesearch.aspx")
        Return Post("textBox1", terms, "Button1", "Search")
    End Function

    ' Searches for the terms and chooses the food with this code: the portions page.
    Public Function Choose(ByVal terms As String, ByVal code As String) As String
        Search(terms)
        Return Post("__EVENTTARGET", Regex.Match(Page, "<td>" & code & "</td><td><a href=""javascript:__doPostBack\(&#39;([^&]*)&#39;").Groups(1).Value)
    End Function

    ' Checks the portion rows given servings (Nothing leaves a row unchecked) and presses Calculate.
    Public Function Calculate(ByVal ParamArray servings() As String) As String
        Dim fields As New List(Of String)
        For i As Integer = 0 To servings.Length - 1
            If servings(i) IsNot Nothing Then
                Dim row As String = "DataGrid1$ctl" & (i + 1).ToString("00") & "$"
                fields.AddRange({row & "ctl00", "on", row & "textbox1", servings(i)})
            End If
        Next
        fields.AddRange({"Button1", "Calculate"})
        Return Post(fields.ToArray())
    End Function
End Class
