Imports System.Web.UI.WebControls
Imports System.Text.RegularExpressions

Public Class codesearch
    Inherits System.Web.UI.Page

    Protected WithEvents MasterGrid As System.Web.UI.WebControls.DataGrid
    Protected WithEvents Labelaa As System.Web.UI.WebControls.Label
    Protected WithEvents frmInfo As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents Button5 As System.Web.UI.WebControls.Button
    Protected WithEvents Button4 As System.Web.UI.WebControls.Button
    Protected WithEvents Button3 As System.Web.UI.WebControls.Button
    Protected WithEvents Button6 As System.Web.UI.WebControls.Button
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents Panel2 As System.Web.UI.WebControls.Panel
    Protected WithEvents Panel9 As System.Web.UI.WebControls.Panel
    Protected WithEvents Button2 As System.Web.UI.WebControls.Button
    Protected WithEvents HyperLink2 As System.Web.UI.WebControls.HyperLink
    Protected WithEvents Panel4 As System.Web.UI.WebControls.Panel
    Protected WithEvents Panel3 As System.Web.UI.WebControls.Panel
    Protected WithEvents textBox1 As System.Web.UI.WebControls.TextBox
    Protected WithEvents Button1 As System.Web.UI.WebControls.Button
    Protected WithEvents Panel5 As System.Web.UI.WebControls.Panel
    Protected WithEvents Panel6 As System.Web.UI.WebControls.Panel
    Protected WithEvents Panel1 As System.Web.UI.WebControls.Panel
    Protected WithEvents LinkButton44 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents Labelbb As System.Web.UI.WebControls.Label
    Protected WithEvents LabelA As System.Web.UI.WebControls.Label
    Protected WithEvents LabelB As System.Web.UI.WebControls.Label
    Protected WithEvents Datagrid1 As System.Web.UI.WebControls.DataGrid
    Protected WithEvents Hyperlink3 As System.Web.UI.WebControls.HyperLink
    Protected WithEvents Panel8 As System.Web.UI.WebControls.Panel
    Protected WithEvents Hyperlink4 As System.Web.UI.WebControls.HyperLink
    Protected WithEvents lblCurrentIndex As System.Web.UI.WebControls.Label
    Protected WithEvents lblPageCount As System.Web.UI.WebControls.Label
    Protected WithEvents ddlpagesize As System.Web.UI.WebControls.DropDownList
    Protected WithEvents Panel7 As System.Web.UI.WebControls.Panel
    Protected WithEvents HyperLink1 As System.Web.UI.WebControls.HyperLink

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

#End Region

#Region " NOTES "

    ' This page uses ADO.Net to query the food code table for the terms entered.
    ' Words are separated by spaces and each word must be found in the description.
    ' A search that starts with a number searches on the food code number.

#End Region

#Region " Local Variables "

    Private searchword() As String
    Dim xword As ArrayList
    Public only_number As String
    Public nohelp As String

#End Region

#Region " Page Init "

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init

        InitializeComponent()
        nohelp = CType(Session("nohelp"), String)
        If nohelp Is Nothing Then
            nohelp = "TRUE"
            Session("nohelp") = nohelp
        End If
        ' Panel1 and Panel7 show only while Session nohelp is "TRUE", its default on a first
        ' visit. Otherwise Panel6 shows.
        If nohelp = "TRUE" Then
            Panel1.Visible = True
            Panel6.Visible = False
            Panel7.Visible = True
        Else
            Panel1.Visible = False
            Panel6.Visible = True
            Panel7.Visible = False
        End If

    End Sub

#End Region

#Region " Page Load "

    Sub Page_Load(ByVal Sender As System.Object, ByVal E As System.EventArgs) Handles MyBase.Load

        If Me.Page.IsPostBack = False Then
            MasterGrid.SelectedIndex = -1
        End If

        ' Context.Items lasts only one request, so searchterms is present only after a
        ' Server.Transfer that set it, such as the one in a.
        If Context.Items("searchterms") Is Nothing Then
            'incoming from another page
        Else
            'incoming from the help page or from the measures page
            textBox1.Text = Context.Items("searchterms")
            MasterGrid.CurrentPageIndex = 0
            BindMasterGrid()
            Exit Sub
        End If

    End Sub

#End Region

#Region " Text Changed "

    Sub textBox1_textChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

        MasterGrid.CurrentPageIndex = 0
        BindMasterGrid()

    End Sub

#End Region

#Region " Build the string "

    Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    Sub BindMasterGrid()

        Dim strConnection As String

        strConnection = System.Configuration.ConfigurationSettings.AppSettings("ConnectionString")

        Dim varoriginal As String
        Dim DS As DataSet
        Dim reccount As Integer
        Dim x_sql As String
        Dim params As New ArrayList

        'Remove badchars and apostrophes from textbox1.text

        Dim restext As String = RemoveBadChars()

        ' The cleaned text sits in textbox1 only while the query is built. The typed text is
        ' restored at the end so the user sees it unchanged.
        varoriginal = textbox1.Text

        textbox1.Text = restext

        Dim Q As String

        ' An entry that is empty after cleaning runs no query and leaves the grid and label as
        ' they were.
        If Len(textbox1.Text) = 0 Then
            Exit Sub
        End If

        Dim pct As Integer

        pct = InStr(textbox1.Text, "%")

        Dim conn As OleDb.OleDbConnection
        Dim da As OleDb.OleDbDataAdapter
        Dim firstchar As Integer = Asc(LCase(Mid(textbox1.Text, 1, 1)))

        ' Codes 48 to 57 are the digits 0 to 9. An entry is a code search only when it starts with
        ' a digit and holds no %, so "11" searches codes but "1% milk" searches words.
        If Not (firstchar > 47 And firstchar < 58) Or pct > 0 Then

            'text is not a number

            xword = New ArrayList

            Dim num_char, Bpos, w_pos, w_num As Integer
            Dim escapedword As String
            Dim w_pct As Integer

            num_char = 0
            Bpos = 1

            Dim quote As Boolean
            quote = False

            'Break out the search words and send to to arraylist

            For w_pos = 1 To Len(textbox1.Text)

                num_char = num_char + 1

                ' A double quote toggles quote mode, and spaces inside quotes do not split, so
                ' "whole milk" cheese gives two words. The quotes are stripped later. Two adjacent
                ' spaces add an empty word, which becomes the pattern "%%".
                If Mid(textbox1.Text, w_pos, 1) = Chr(34) Then
                    If quote = False Then
                        quote = True
                    Else
                        quote = False
                    End If
                End If

                If Not quote = True Then
                    If Mid(textbox1.Text, w_pos, 1) = " " Then
                        xword.Add(Mid(textbox1.Text, Bpos, num_char - 1))
                        Bpos = w_pos + 1
                        num_char = 0
                    End If
                End If

            Next

            ' The last word has no trailing space, so it is added here. A trailing space leaves
            ' num_char at 0 and adds nothing.
            If num_char > 0 Then xword.Add(Mid(textbox1.Text, Bpos, num_char))

            'Build the x_sql string

            'check to see if the % search char was entered in the first postion
            If Len(textbox1.Text) = 1 And Left(textbox1.Text, 1) = "%" Then
                'if so just search on %
                x_sql = "CSTABLE.Descplusincludes Like '%[%]%'"
            Else
                'build the search string and search on the words entered
                For w_num = 0 To xword.Count - 1
                    xword(w_num) = xword(w_num).Replace(Chr(34), "")

                    If (w_num = 0) Then 'build x_sql
                        w_pct = InStr(xword(w_num), "%")
                        If w_pct > 0 Then
                            ' Each % is replaced by [%], and the brackets make the percent sign
                            ' a literal character. "2%" becomes "2[%]" and the pattern "%2[%]%".
                            escapedword = xword(w_num).Replace("%", "[%]")
                            x_sql = "( ((CSTABLE.descplusincludes) Like  ? ))"
                            ' Parameters are not parsed as SQL, so the doubled apostrophe from
                            ' RemoveBadChars is turned back into one. "chef's" is "chef''s" here
                            ' and is searched as "%chef's%".
                            params.Add("%" & escapedword.Replace("''", "'") & "%")
                        Else
                            x_sql = "( ((CSTABLE.descplusincludes) Like  ? ))"
                            params.Add("%" & CStr(xword(w_num)).Replace("''", "'") & "%")
                        End If
                    Else 'add each subsequent word to the search
                        w_pct = InStr(xword(w_num), "%")
                        If w_pct > 0 Then
                            escapedword = xword(w_num).Replace("%", "[%]")
                            x_sql = x_sql & " and ( ((CSTABLE.Descplusincludes) Like  " & "? )) "
                            params.Add("%" & escapedword.Replace("''", "'") & "%")
                        Else
                            x_sql = x_sql + " and ( ((CSTABLE.Descplusincludes) Like  " & "? )) "
                            params.Add("%" & CStr(xword(w_num)).Replace("''", "'") & "%")
                        End If
                    End If
                Next

            End If

            only_number = "false"


            Q = "select codenumber as [Food Code], " & _
            "codedesc as [Description], " & _
            "incldesc as [Includes] " & _
            "from cstable where " & x_sql & "order by codenumber"


        Else
            Dim codetext As String
            codetext = textbox1.Text
            codetext = codetext.Replace("@", "")
            codetext = codetext.Replace("#", "")
            codetext = codetext.Replace("$", "")
            codetext = codetext.Replace("&", "")
            codetext = codetext.Replace("*", "")
            codetext = codetext.Replace("!", "")
            codetext = codetext.Replace("(", "")
            codetext = codetext.Replace("?", "")
            codetext = codetext.Replace("~", "")
            codetext = codetext.Replace(":", "")
            codetext = codetext.Replace(";", "")
            codetext = codetext.Replace("<", "")
            codetext = codetext.Replace(">", "")
            codetext = codetext.Replace("[", "")
            codetext = codetext.Replace("]", "")
            codetext = codetext.Replace("{", "")
            codetext = codetext.Replace("}", "")
            codetext = codetext.Replace("|", "")
            codetext = codetext.Replace("\", "")
            codetext = codetext.Replace("=", "")
            codetext = codetext.Replace("+", "")
            codetext = codetext.Replace("-", "")
            codetext = codetext.Replace("_", "")
            codetext = codetext.Replace(",", "")

            'search just on food code number
            x_sql = "cstable.codenumber like ? "
            ' The value is sent as a parameter, so the doubling done by RemoveBadChars is undone
            ' here. "11-100" reaches this line as "11100" and becomes the prefix pattern "11100%".
            params.Add(codetext.Replace("''", "'") & "%")

            Q = "select codenumber as [Food Code], " & _
            "codedesc as [Description], " & _
            "incldesc as [Includes] " & _
            "from cstable where " & x_sql & "order by codenumber"

            only_number = "True"

        End If

        conn = New OleDb.OleDbConnection(strConnection)

        da = New OleDb.OleDbDataAdapter(Q, conn)
        Dim param As String
        For Each param In params
            ' OleDb parameters are positional, so params must be added in the same order as the ?
            ' placeholders in x_sql. The "?" name is not used for matching.
            da.SelectCommand.Parameters.Add(New OleDb.OleDbParameter("?", param))
        Next
        DS = New DataSet
        ' Fill opens and closes the connection itself when it is closed, and returns the number of
        ' rows added.
        reccount = da.Fill(DS)


        If reccount > 0 Then
            Label1.Text = Str(reccount) + " Food Codes Found"
            Label1.ForeColor = System.Drawing.Color.Red
        Else
            Label1.Text = " No Food Codes Found."
            Label1.ForeColor = System.Drawing.Color.Red
        End If

        MasterGrid.DataSource = DS
        MasterGrid.DataBind()
        Session("recCount") = reccount
        textbox1.Text = varoriginal
        Button2.Visible = True
        Button1.Visible = True
        Panel2.Visible = True
        Panel9.Visible = True
        Panel8.Visible = True

    End Sub

#End Region

#Region " Remove Bad Chars "

    Function RemoveBadChars()

        'This function eats all the bad characters out of the string passed to it.

        'we need to escape the single quote because it interferes with the database when passed to it.

        Dim res As String
        res = textBox1.Text

        ' More than one apostrophe, or an entry that is only an apostrophe, drops them all. A
        ' single apostrophe is doubled, so "chef's" becomes "chef''s". And binds tighter than Or
        ' here.
        If CountOccurrences("'", res) > 1 Or Len(res) = 1 And Trim(res) = "'" Then
            res = res.Replace("'", "")
        Else
            res = res.Replace("'", "''")
        End If

        ' % and double quotes are kept because they drive the literal-percent and phrase searches.
        ' Removing "." turns "1.5" into "15".
        res = res.Replace("[", "")
        res = res.Replace("`", "")
        res = res.Replace(".", "")
        res = res.Replace("]", "")
        res = res.Replace("+", "")
        res = res.Replace("(", "")
        res = res.Replace(")", "")
        res = res.Replace("@", "")
        res = res.Replace("#", "")
        res = res.Replace("$", "")
        res = res.Replace("&", "")
        res = res.Replace("*", "")
        res = res.Replace("!", "")
        res = res.Replace("?", "")
        res = res.Replace("~", "")
        res = res.Replace(":", "")
        res = res.Replace(";", "")
        res = res.Replace("<", "")
        res = res.Replace(">", "")
        res = res.Replace("{", "")
        res = res.Replace("}", "")
        res = res.Replace("|", "")
        res = res.Replace("\", "")
        res = res.Replace("/", "")
        res = res.Replace("=", "")
        res = res.Replace("_", "")
        res = res.Replace(",", "")
        res = res.Replace("^", "")

        Return res

    End Function

    Friend Function CountOccurrences(ByVal rsExp As String, _
        ByVal rsStr As Object, _
        Optional ByVal cs As Boolean = False) As Integer
        ' Any exception leaves the function without a Return, so it gives 0.
        Try
            ' cs True compares case-insensitively (Text), otherwise binary.
            Dim compMeth As CompareMethod = IIf(cs, CompareMethod.Text, CompareMethod.Binary)
            Dim iOccurs As Integer = 0
            Dim iPos As Integer = 0
            Dim iStartPos As Integer = 1
            Do
                ' Searching resumes one past each hit, so overlapping matches count: "aa" occurs
                ' twice in "aaa".
                iPos = InStr(iStartPos, CType(rsStr, String), rsExp, compMeth)
                If iPos > 0 Then
                    iStartPos = iPos + 1
                    iOccurs += 1
                Else : Exit Do
                End If
            Loop
            Return iOccurs
        Catch ex As Exception
        End Try
    End Function

#End Region

#Region " ItemCreated "

    Sub mastergrid_itemcreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs)

    End Sub

#End Region

#Region " ItemDataBound "

    Sub Code_ItemDatabound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs)

        ' Only item and alternating rows get the hover colour. On mouseout, items go back to white
        ' and all other rows except the header go to light grey.
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
            e.Item.Attributes.Add("onmouseover", "this.style.backgroundColor='#FFFF5E'")
        End If
        If e.Item.ItemType = ListItemType.Item Then
            e.Item.Attributes.Add("onmouseout", "this.style.backgroundColor='#FFFFFF'")
        Else
            If e.Item.ItemType <> ListItemType.Header Then
                e.Item.Attributes.Add("onmouseout", "this.style.backgroundColor='#F5F5F5'")
            End If
        End If


    End Sub

#End Region

#Region " DataGridItem Clicked "

    Sub a(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs)

        If e.CommandName = "" Then

            Session("strcode") = e.Item.Cells(1).Text
            Session("strcodenum") = e.Item.Cells(0).Text
            Session("strinclude") = e.Item.Cells(2).Text
            ' wipe out the helprecord panel ID stored in the session

            Session("nohelp") = "FALSE"
            Context.Items("searchterms") = textBox1.Text

            ' Context.Items is set just before the transfer so the search text reaches the next
            ' page. Session nohelp is "FALSE" so the help panels stay hidden when this page is
            ' shown again.
            Server.Transfer("measures.aspx?id=" + e.Item.Cells(0).Text, True)

        End If

    End Sub

#End Region

#Region " Datagrid selected item changed "

    Sub MasterGrid_Select(ByVal Sender As Object, ByVal E As EventArgs)


    End Sub

#End Region

#Region " Datagrid possible page change "

    Sub MasterGrid_Page(ByVal Sender As Object, ByVal E As DataGridPageChangedEventArgs)

        If MasterGrid.SelectedIndex <> -1 Then
            MasterGrid.SelectedIndex = -1
        End If
        MasterGrid.CurrentPageIndex = E.NewPageIndex
        BindMasterGrid()
        Button2.Visible = True
        Button1.Visible = True
        Panel2.Visible = True
        Panel9.Visible = True
        Panel6.Visible = True
        Panel8.Visible = True
        nohelp = CType(Session("nohelp"), String)
        If nohelp Is Nothing Then 'coming from helppage
            nohelp = "TRUE"
            Session("nohelp") = nohelp
            Panel1.Visible = True
            Panel6.Visible = True
        Else
            Panel1.Visible = False
            Panel6.Visible = False
            nohelp = "FALSE"
        End If

    End Sub

#End Region

#Region " On Dispose "

    Sub disposedcodesearch(ByVal sender As Object, ByVal e As System.EventArgs)


    End Sub

#End Region

#Region " On Edit Command "

    Sub editcodesearch(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs)

    End Sub

#End Region

#Region " Highlight Results "

    Public Function Highlight(ByVal InputTxt As Object, _
                    ByVal StartTag As String, _
                    ByVal EndTag As String, ByVal only_number As Boolean) As String

        ' For DBNull the function ends without a Return and gives Nothing.
        If Not IsDBNull(InputTxt) Then

            Dim OutTxt, tmp1, lowerword As String
            Dim pre As String = "^"
            Dim post As String = "~"


            tmp1 = Trim(Convert.ToString(InputTxt))

            ' only_number here is the Boolean parameter, which hides the field of the same name.
            If Not only_number Then
                'highlight text other than food code number
                Dim i As Integer
                ' xword is filled by BindMasterGrid in the same request, so Highlight only works
                ' during the DataBind that follows it.
                For i = 0 To xword.Count - 1
                    'Setup a new highlight string with feedback from the user.
                    'This matches the text typed in by the user and prevents the system
                    'from using it's own text. The compare is case-insensitive.
                    ' An empty word, from a leading or doubled space, marks nothing.
                    If Len(xword(i)) = 0 Then Continue For
                    lowerword = LCase(xword(i))
                    ' Each match is wrapped in ^ and ~ markers rather than tags, so a later word
                    ' cannot match text inside an inserted tag. The match is replaced by the
                    ' lowercased typed word, not the stored text.
                    tmp1 = Regex.Replace(tmp1, CStr(xword(i)), pre & lowerword & post, RegexOptions.IgnoreCase)

                Next

                'the next lines of code are necessary to make it so that when the search string
                'is "%" the entire text is not highlighted.
                OutTxt = Regex.Replace(tmp1, "\" + pre, StartTag)
                ' The ^ marker was escaped in the previous step because ^ is a regex anchor. ~ has
                ' no special meaning and needs no escape.
                OutTxt = Regex.Replace(OutTxt, post, EndTag)

                'The next line will force the first letter to be upper-case
                If Mid(OutTxt, 1, 5) = "<span" Then
                    ' This assumes StartTag is 22 characters long, so character 23 is the first
                    ' highlighted letter and is made upper-case.
                    OutTxt = Mid(OutTxt, 1, 22) + UCase(Mid(OutTxt, 23, 1)) + Mid(OutTxt, 24, Len(OutTxt) - 23)
                End If

                Return OutTxt
            Else
                Return tmp1
            End If

        End If

    End Function

#End Region

#Region " Selected Index Changed "

    Private Sub MasterGrid_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MasterGrid.SelectedIndexChanged

    End Sub

#End Region

#Region " Event listens for the size button clicked and build panels accordingly "

    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        ' The page index goes back to 0 so it cannot point past the last page of the new size.
        MasterGrid.CurrentPageIndex = 0
        Button4.BackColor = System.Drawing.Color.AliceBlue
        Button5.BackColor = System.Drawing.Color.LightGray
        Button3.BackColor = System.Drawing.Color.LightGray
        Button6.BackColor = System.Drawing.Color.LightGray
        MasterGrid.PageSize = 25
        BindMasterGrid()
    End Sub
    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
        MasterGrid.CurrentPageIndex = 0
        Button5.BackColor = System.Drawing.Color.AliceBlue
        Button4.BackColor = System.Drawing.Color.LightGray
        Button3.BackColor = System.Drawing.Color.LightGray
        Button6.BackColor = System.Drawing.Color.LightGray
        MasterGrid.PageSize = 50
        BindMasterGrid()

    End Sub
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        Dim dispsize As String
        Dim i As Integer
        dispsize = Trim(Label1.Text)
        ' Label1 starts with the count and a space. Str pads a leading space, Trim removes it,
        ' and " 42 Food Codes Found" yields "42 ", which converts to 42, so all rows fit on one
        ' page. " No Food Codes Found." yields 0 and leaves the page size as it is.
        i = Val(Left(dispsize, InStr(dispsize, " ")))
        MasterGrid.CurrentPageIndex = 0
        Button3.BackColor = System.Drawing.Color.AliceBlue
        Button5.BackColor = System.Drawing.Color.LightGray
        Button4.BackColor = System.Drawing.Color.LightGray
        Button6.BackColor = System.Drawing.Color.LightGray
        If i > 0 Then MasterGrid.PageSize = i
        BindMasterGrid()

    End Sub
    Private Sub Button6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button6.Click
        MasterGrid.CurrentPageIndex = 0
        MasterGrid.PageSize = 75
        Button6.BackColor = System.Drawing.Color.AliceBlue
        Button5.BackColor = System.Drawing.Color.LightGray
        Button4.BackColor = System.Drawing.Color.LightGray
        Button3.BackColor = System.Drawing.Color.LightGray
        BindMasterGrid()

    End Sub

#End Region

#Region " Button clicked to restart the absolute first run through "

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        ' Any value other than "TRUE" hides the help panels in Page_Init. The redirect starts a
        ' fresh request with no view state.
        ' wipe out the helprecord panel ID stored in the session

        Session("nohelp") = "false"

        Response.Redirect("codesearch.aspx")

    End Sub

#End Region

End Class
