' Shows nutrient values for one food, scaled to up to three chosen serving portions, along with a
' small table describing those portions. On the first request, Page_Load copies the search terms
' and code labels from the context and session, then CreateGrid builds both grids. CreateGrid
' reads parallel session lists (measure descriptions, gram weights, serving strings and food
' names), fills the portion table, and adds one scaled nutrient column per portion. It then calls
' GetDataSet to query nutrient rows for the food code in the "id" query string. Serving strings
' are evaluated as arithmetic text by parse, which works through givePrecedence, solveFor,
' GetNumFrom, Eval and fact, and the buttons move the user to other search pages.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Web.UI.WebControls

Public Class newnutrients
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents textBox2n As System.Web.UI.WebControls.TextBox
   Protected WithEvents DataGrid1 As System.Web.UI.WebControls.DataGrid
   Protected WithEvents Datagrid2 As System.Web.UI.WebControls.DataGrid
   Protected WithEvents Panel1 As System.Web.UI.WebControls.Panel
   Protected WithEvents Panel8 As System.Web.UI.WebControls.Panel

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region
   Protected WithEvents Hyperlink6 As System.Web.UI.WebControls.HyperLink
   Protected WithEvents Hyperlink5 As System.Web.UI.WebControls.HyperLink
   ''' <summary>
   ''' Holds the food code number from session; Button2 appends its text to the measures page
   ''' address.
   ''' </summary>
   Protected WithEvents Label1 As System.Web.UI.WebControls.Label
   Protected WithEvents Button3 As System.Web.UI.WebControls.Button
   Protected WithEvents Label3 As System.Web.UI.WebControls.Label
   Protected WithEvents Button1 As System.Web.UI.WebControls.Button
   Protected WithEvents Label2 As System.Web.UI.WebControls.Label
   Protected WithEvents Label5 As System.Web.UI.WebControls.Label
   Protected WithEvents Button2 As System.Web.UI.WebControls.Button
   ''' <summary>
   ''' Only the first request fills the labels and builds the grids; postbacks skip all of it.
   ''' </summary>
   Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
      'Put user code to initialize the page here
      If Not Page.IsPostBack Then
         Dim searchterms As String
         ' Context.Items survives a Server.Transfer from the calling page but not a separate
         ' request, so the text box is blank when the page is reached directly.
         searchterms = Context.Items("searchterms")
         textBox2n.Text = searchterms

         If (Not (Session("strcodenum") Is Nothing)) Then
            Label1.Text = Session("strcodenum").ToString()

         End If
         If (Not (Session("strcode") Is Nothing)) Then
            Label2.Text = Session("strcode").ToString()
         End If
         CreateGrid()
      End If
   End Sub

   Sub CreateGrid()
      Dim gramdescriplist As ArrayList
      Dim gramwtlist As ArrayList
      Dim foodlist As ArrayList
      Dim i As Integer
      Dim k As Integer
      Dim servelist As New ArrayList
      Dim strinclude As String
      Dim strnewstr As String

      Dim strservewt As Double
      Dim strdata As String

      ' A list missing from session stays Nothing, while servelist keeps its new empty list, so
      ' the portion loops below then run zero times.
      If (Not (Session("gramdescrip") Is Nothing)) Then
         gramdescriplist = CType(Session("gramdescrip"), ArrayList)
      End If
      If (Not (Session("gramwtlist") Is Nothing)) Then
         gramwtlist = CType(Session("gramwtlist"), ArrayList)
      End If

      If (Not (Session("servelist") Is Nothing)) Then
         servelist = CType(Session("servelist"), ArrayList)
      End If
      If (Not (Session("foodlist") Is Nothing)) Then
         foodlist = CType(Session("foodlist"), ArrayList)
      End If
      If (Not (Session("strinclude") Is Nothing)) Then
         strinclude = Session("strinclude").ToString()
         ' The includes note is shown only when the stored text does not start with "&".
         If (Left(strinclude, 1) <> "&") Then
            Label5.Text = "(Includes: " & Session("strinclude") & ")"
         End If
      End If

      Dim ds As DataSet
      Dim table As DataTable

      ds = New DataSet()
      table = New DataTable("grid2")

      ds.Tables.Add(table)
      table.Columns.Add("headertext", GetType(String))
      table.Columns.Add("portiontext1", GetType(String))
      table.Columns.Add("portiontext2", GetType(String))
      table.Columns.Add("portiontext3", GetType(String))

      ' Column 3 is made visible first because the hiding below only ever turns columns off.
      Datagrid2.Columns(3).Visible = True

      ' The table has four columns, so servelist may hold at most three portions. The array bound
      ' is servelist.Count, which gives one label cell plus one cell per portion. servelist,
      ' gramdescriplist, gramwtlist and foodlist line up by index; with none in session,
      ' servelist stays empty and no portion is shown.
      Dim rowdata(servelist.Count) As String

      rowdata(0) = "Measure Description"
      For i = 0 To servelist.Count - 1
         rowdata(i + 1) = gramdescriplist(i)
      Next
      ' Rows.Add copies the array's values into a new row, so the same rowdata array can be
      ' overwritten for the next row.
      table.Rows.Add(rowdata)
      rowdata(0) = "Servings"
      For i = 0 To servelist.Count - 1
         strdata = servelist(i)
         ' Serving text may carry "+" where a space belongs, e.g. "1+1/2" is shown as "1 1/2";
         ' parse still reads the original "1+1/2" as 1.5.
         strnewstr = strdata.Replace("+", " ")
         rowdata(i + 1) = strnewstr
      Next
      table.Rows.Add(rowdata)
      rowdata(0) = "Servings Weight"

      For i = 0 To servelist.Count - 1

         ' For example, a gram weight of 28.35 with serving "2" gives 56.7, shown as " 56.7g"
         ' because Str puts a leading space before non-negative numbers.
         strservewt = Math.Round((gramwtlist(i) * parse(servelist(i))), 1)
         rowdata(i + 1) = Str(strservewt) + "g"
      Next

      table.Rows.Add(rowdata)

      ' Portion columns beyond servelist.Count are hidden; the label column and first portion
      ' column stay visible.
      If (servelist.Count = 2) Then
         Datagrid2.Columns(3).Visible = False
      End If
      If (servelist.Count = 1) Then
         Datagrid2.Columns(2).Visible = False
         Datagrid2.Columns(3).Visible = False
      End If
      DataGrid1.CellPadding = 2
      Datagrid2.CellPadding = 2
      DataGrid1.GridLines = GridLines.Both
      Datagrid2.GridLines = GridLines.Both

      DataGrid1.ShowHeader = False
      Datagrid2.ShowHeader = False

      DataGrid1.AutoGenerateColumns = False
      Datagrid2.AutoGenerateColumns = False
      Datagrid2.HeaderStyle.Width = Unit.Percentage(100)
      DataGrid1.HeaderStyle.Width = Unit.Percentage(100)

      ' The first nutrient column binds to the "Description" alias that GetDataSet selects.
      Dim bfield As BoundColumn
      bfield = New BoundColumn
      bfield.HeaderText = "Nutrient"
      bfield.DataField = "Description"

      bfield.ItemStyle.Width = Unit.Pixel(265)
      bfield.ItemStyle.Wrap = True

      DataGrid1.Columns.Add(bfield)


      Datagrid2.DataSource = table
      Datagrid2.DataBind()

      For k = 0 To servelist.Count - 1

         bfield = New BoundColumn()
         strservewt = Math.Round((gramwtlist(k) * parse(servelist(k))), 1)

         bfield.HeaderText = (foodlist(k) & " " & servelist(k) & "* " & gramdescriplist(k) & " " & Str(strservewt) & "g")
         ' "Field" plus k must match the column aliases GetDataSet builds, in the same index
         ' order.
         bfield.DataField = "Field" & k
         bfield.ItemStyle.Width = Unit.Pixel(120)
         bfield.ItemStyle.HorizontalAlign = HorizontalAlign.Right
         bfield.ItemStyle.Wrap = True
         DataGrid1.Columns.Add(bfield)
      Next

      ' The filled DataSet holds a single table, which the grid binds to since no DataMember is
      ' set.
      DataGrid1.DataSource = GetDataSet() ' Populate the DataGrid with the DataSet
      DataGrid1.DataBind()

      ' Datagrid2 is appended before DataGrid1, so within the page's second top-level control the
      ' portion table comes first.
      Page.Controls(1).Controls.Add(Datagrid2)
      Page.Controls(1).Controls.Add(DataGrid1)

   End Sub

   Public Sub DataGrid1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DataGrid1.SelectedIndexChanged

   End Sub

   ''' <summary>
   ''' Builds one SELECT with a scaled column per portion and fills it using the food code as the
   ''' single positional "?" parameter.
   ''' </summary>
   Function GetDataSet() As DataSet

      Dim conn As OleDbConnection
      Dim selectCommand As String

      Dim dataAdapter As OleDbDataAdapter
      Dim oleds As DataSet


      Dim connectString As String
      Dim readfromtable As String
      Dim selectfields As String
      Dim scalestring As String

      Dim k As Integer
      Dim strscalevalue As Double

      Dim gramwtlist As ArrayList
      Dim foodcodenum As String
      Dim servelist As ArrayList

      ' foodcodenum is code id get from select return button
      foodcodenum = Request.QueryString("id")

      '----measure description scale choice-----
      scalestring = ""
      selectfields = ""
      gramwtlist = CType(Session("gramwtlist"), ArrayList)
      servelist = CType(Session("servelist"), ArrayList)
      ' With no gram weights, or none in session, only the nutrient names are selected.
      If (gramwtlist Is Nothing OrElse gramwtlist.Count = 0) Then
         selectfields = "select nutrdesc as  Description"
         scalestring = ""
      Else

         ' Each factor is serving grams over 100; e.g. 56.7 g gives 0.567 and the text ",
         ' Round(((nutval) *(0.567)),decimal) as  Field0". Both branches give the alias "Field" &
         ' k, since k equals Count - 1 on the last pass.
         For k = 0 To servelist.Count - 1
            If (k < (servelist.Count - 1)) Then
               strscalevalue = Math.Round((gramwtlist(k) * parse(servelist(k))), 1) / 100
               scalestring = scalestring & ", Round(((nutval) *(" & strscalevalue & ")),decimal) as  Field" & Trim(Str(k))
            Else
               strscalevalue = Math.Round((gramwtlist(k) * parse(servelist(k))), 1) / 100
               scalestring = scalestring & ", Round(((nutval) *(" & strscalevalue & ")),decimal) as  Field" & Trim(Str(servelist.Count - 1))
            End If
         Next
         selectfields = "select  trim((nutrdesc)) as  Description"
      End If

      ' Rows are ordered by nutorder, the same order the grid shows them.
      readfromtable = " from svynut1 where codenumber = ? " + "order by nutorder"

      selectCommand = selectfields + scalestring + readfromtable
      connectString = System.Configuration.ConfigurationSettings.AppSettings("ConnectionString")

      conn = New OleDbConnection(connectString)

      dataAdapter = New OleDbDataAdapter(selectCommand, conn)
      ' A missing id is bound as an empty string rather than Nothing.
      If foodcodenum Is Nothing Then
         foodcodenum = ""
      End If
      dataAdapter.SelectCommand.Parameters.Add(New OleDbParameter("codenumber", foodcodenum))

      oleds = New DataSet()
      dataAdapter.Fill(oleds, "svynut1")

      Return oleds
   End Function


   ''' <summary>
   ''' Resolves parentheses innermost first: stPos tracks the last "(" seen, and at the next ")" the
   ''' text between them is evaluated by givePrecedence and spliced back via Str. pos is then reset
   ''' so scanning restarts at the first character. Example: "(1+1)/2" becomes " 2/2", then
   ''' evaluates to 1.
   ''' </summary>
   Function parse(ByVal expr As String) As Double

      Dim pos As Double
      Dim stPos As Double
      Dim temp As String
      Dim ptemp As Double
      expr = Trim(expr)

      ' parse for "(" 
      If InStr(expr, "(") <> 0 Then
         pos = 1
         stPos = 0


         While ((InStr(expr, "(") <> 0))

            ' A "(" that is never closed jumps out, leaving the result at 0.
            If pos > Len(expr) Then GoTo NoParanMatch
            temp = Mid(expr, pos, 1)

            If temp = "(" Then

               stPos = pos
            ElseIf temp = ")" Then

               ' A ")" with no "(" before it also ends with a result of 0.
               If stPos = 0 Then GoTo NoParanMatch
               ptemp = pos
               pos = Val(givePrecedence(Mid(expr, stPos + 1, ptemp - stPos - 1))) ' eval inside the paranthesis

               expr = Left(expr, stPos - 1) + Str(pos) + Right(expr, Len(expr) - ptemp)

               stPos = 0
               ptemp = 0
               pos = 0
            End If
            pos = pos + 1
         End While
      End If

      ' Empty text returns pos, which is 0 when no parentheses were scanned.
      If expr <> "" Then
         parse = Val(givePrecedence(expr))
      Else
         parse = pos
      End If
NoParanMatch:
   End Function

   ''' <summary>
   ''' Applies one operator with prevExpr on the left and returns text via Str, whose leading space
   ''' for non-negative results the number scanners accept. A sign not listed leaves the result
   ''' Nothing.
   ''' </summary>
   Private Function Eval(ByVal temp As String, ByVal sign As String, ByVal prevExpr As String) As String

      Select Case sign
         Case "+"
            Eval = Str(Val(prevExpr) + Val(temp))
         Case "-"
            Eval = Str(Val(prevExpr) - Val(temp))
         Case "*"
            Eval = Str(Val(prevExpr) * Val(temp))
         Case "/"
            Eval = Str(Val(prevExpr) / Val(temp))
         Case "^"
            Eval = Str(Val(prevExpr) ^ Val(temp))
      End Select

   End Function

   ''' <summary>
   ''' Rewrites the expression one operation per pass, choosing "!", "^", "/", "*", then "+" and
   ''' "-". It stops once no operator remains or solveFor returns an empty result, as for a lone
   ''' signed number such as " -3".
   ''' </summary>
   Private Function givePrecedence(ByVal expr As String) As String


      Dim newexpr As String
      Dim pos As Integer

      While (InStr(expr, "!") <> 0) Or (InStr(expr, "*") <> 0) Or _
      (InStr(expr, "/") <> 0) Or (InStr(expr, "^") <> 0) Or _
      (InStr(expr, "+") <> 0) Or (InStr(expr, "-") <> 0)

         pos = InStr(expr, "!")
         If pos <> 0 Then ' if it exists

            newexpr = solveFor("!", expr)
         Else

            pos = InStr(expr, "^")
            If pos <> 0 Then
               newexpr = solveFor("^", expr)

            Else
               pos = InStr(expr, "/")
               If pos <> 0 Then
                  newexpr = solveFor("/", expr)
               Else

                  pos = InStr(expr, "*")
                  If pos <> 0 Then
                     newexpr = solveFor("*", expr)

                  Else
                     pos = InStr(expr, "+")
                     If pos <> 0 Then
                        newexpr = solveFor("+", expr)
                     Else
                        pos = InStr(expr, "-")
                        If pos <> 0 Then
                           newexpr = solveFor("-", expr)
                        End If
                     End If
                  End If
               End If
            End If
         End If
         If newexpr = "" Then
            Exit While
         End If
         expr = newexpr
      End While

      givePrecedence = expr
   End Function

   ''' <summary>
   ''' Reads a number from Pos: digits, spaces and dots, plus a sign only while nothing but spaces
   ''' has been read. An "e" appends "E" and the exponent read recursively, then stops. It returns
   ''' Nothing when Pos is past the end.
   ''' </summary>
   Private Function GetNumFrom(ByVal Pos As Integer, ByVal expr As String) As String

      Dim i As Integer
      Dim c As String
      Dim n As String

      If Pos <= Len(expr) Then

         For i = Pos To Len(expr)
            c = Mid(expr, i, 1)

            'logic to find a number in which there is no variable and no brackets
            'can be sure that 1. there are no parentheses,
            '2. No characters (variables)
            If ((Asc(c) >= 48 And Asc(c) <= 58) Or (c = " ") _
            Or (c = ".") Or ((c = "-") Or (c = "+")) And _
            Trim(n) = "") Then
               'next char meets all the condition go on the process
               'If u find a space continue.

               n = n & c

            ElseIf (LCase(c) = "e") Then
               ' if scientific notation is present
               n = n & "E" & GetNumFrom(i + 1, expr)

               ' Setting i to Len(expr) ends the loop after this pass.
               i = Len(expr)
            Else
               i = Len(expr)
            End If
         Next
         GetNumFrom = n
      End If

   End Function

   ' note that it solves for only one operation, 
   Private Function solveFor(ByVal signq As String, ByVal expr As String) As String

      Dim i As Integer
      Dim c As String
      Dim firstnum As String
      Dim oldexpr As Integer
      Dim secondnum As String
      Dim tillPoint As Integer

      'oldexpr is actually the previous char position in th for i to 1 step -1 loop.
      Dim ptrold As Integer = 1

      'If you encounter a neg or a positive remember the current char
      'positon and go ahead. So that when you converge exactly on the 
      'positon you are good.


      tillPoint = InStr(expr, signq)

      If signq <> "!" Then

         ' "+" and "-" always combine the first two numbers from the left. For example, "1+ 0.5"
         ' gives firstnum "1" and secondnum "+ 0.5", which yields " 1.5".
         If (signq = "+") Or (signq = "-") Then
            firstnum = GetNumFrom(1, expr)
            ' The whole text is one signed number, e.g. " -3", so nothing remains to combine and
            ' the empty result tells givePrecedence to stop.
            If Len(firstnum) = Len(expr) Then
               solveFor = ""
               Exit Function
            End If
            secondnum = GetNumFrom(Len(firstnum) + 1, expr)
            ' The operator is taken from the sign that GetNumFrom kept on the second number.
            If Math.Sign(Val(secondnum)) < 0 Then
               signq = "-"
            Else
               signq = "+"
            End If
            ' The search starts at Len(firstnum) to skip a sign leading the first number; for
            ' "-5-3" it finds position 3.
            tillPoint = InStr(Len(firstnum), expr, signq)
            oldexpr = Len(firstnum) + Len(secondnum)
            secondnum = Eval(GetNumFrom(tillPoint + 1, expr), signq, firstnum)
            expr = Left(expr, ptrold - 1) + secondnum + Right(expr, Len(expr) - oldexpr)
            solveFor = expr
            Exit Function
         End If
      End If

      ' Scans left from the operator, gathering the left operand. A sign is kept only right after
      ' "e"; otherwise ptrold marks where the operand starts and i = 1 ends the loop.
      For i = tillPoint - 1 To 1 Step -1
         c = Mid(expr, i, 1)
         ' if the char is a part of of the number then concatinate.
         If ((Asc(c) >= 48 And Asc(c) <= 58) Or (c = " ") Or (c = ".") Or LCase(c) = "e") Then
            firstnum = c & firstnum
         ElseIf ((c = "-") Or (c = "+")) And (i - 1) > 0 Then
            If Mid(expr, i - 1, 1) = "e" Then
               firstnum = c & firstnum
            Else
               ptrold = i + 1
               i = 1
            End If
         Else
            ptrold = i + 1
            i = 1
         End If

      Next

      If Trim(firstnum) <> "" Then

         If signq = "!" Then
            ' The factorial is taken only for whole numbers; otherwise the result stays Nothing,
            ' which givePrecedence treats as empty and stops.
            If Int(Val(firstnum)) = Val(firstnum) Then
               expr = Left(expr, ptrold - 1) + Str(fact(Val(firstnum))) + Right(expr, Len(expr) - tillPoint)
               solveFor = expr
            End If

         Else
            ' retrieve the second number.
            oldexpr = tillPoint + Len(GetNumFrom(tillPoint + 1, expr))

            ' this is the case for solving for: * / ^ 

            secondnum = Eval(GetNumFrom(tillPoint + 1, expr), signq, firstnum)
            ' For "1+1/2", ptrold is 3 and oldexpr is 5, so "1/2" is replaced and the text becomes
            ' "1+ 0.5".
            expr = Left(expr, ptrold - 1) + secondnum + Right(expr, Len(expr) - oldexpr)
            solveFor = expr
            Exit Function
         End If
      Else
         ' when there is variable there need to be a number left to the operator to evaluate an expression
         solveFor = ""
      End If

   End Function


   ''' <summary>
   ''' A redirect starts a new request, so no search terms are carried to the search page.
   ''' </summary>
   Public Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
      Response.Redirect("codesearch.aspx")
   End Sub


   ''' <summary>
   ''' Multiplies 1 through num; 0 or a negative num gives 1.
   ''' </summary>
   Private Function fact(ByVal num As Integer) As Double

      Dim i As Integer
      Dim result As Double
      result = 1
      For i = 1 To num
         result = result * i

      Next
      fact = result

   End Function


    ''' <summary>
    ''' Server.Transfer keeps Context.Items, so the measures page can read the search terms, and
    ''' True also keeps the posted form. The id is the code number that Label1 received on the first
    ''' request.
    ''' </summary>
    Public Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Context.Items("searchterms") = textBox2n.Text
        Server.Transfer("measures.aspx?id=" + Label1.Text, True)

    End Sub

   Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
      Context.Items("searchterms") = textBox2n.Text
      Server.Transfer("codesearch.aspx", True)
   End Sub

   ''' <summary>
   ''' Adds a hover highlight to Item and AlternatingItem rows. On mouse-out, Item rows return to
   ''' white and any other non-header row type returns to whitesmoke.
   ''' </summary>
   Public Sub Code_ItemDatabound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs)

      If ((e.Item.ItemType = ListItemType.Item) Or _
      (e.Item.ItemType = ListItemType.AlternatingItem)) Then

         'the first line says that when the mouse goes over the 
         'item it will change the color
         e.Item.Attributes.Add("onmouseover", _
         "this.style.backgroundColor='#FFFF5E'")

      End If

      If (e.Item.ItemType = ListItemType.Item) Then

         'when the mouse goes off the item, it goes back to original color 
         e.Item.Attributes.Add("onmouseout", _
         "this.style.backgroundColor='#FFFFFF'")

      ElseIf (e.Item.ItemType <> ListItemType.Header) Then

         e.Item.Attributes.Add("onmouseout", _
         "this.style.backgroundColor='whitesmoke'")
      End If


   End Sub

   Private Sub Datagrid2_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Datagrid2.SelectedIndexChanged

   End Sub
End Class
