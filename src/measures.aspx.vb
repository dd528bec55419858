' Lists the portion measures of one food and sends the user's chosen servings on to the nutrient
' page. On the first request the food code from the query string "id" selects rows from cbgmwt,
' which are bound to DataGrid1. Button1_Click runs validateservings over the rows ticked in the
' RowSelectorColumn. It then stores four parallel lists in Session and uses Server.Transfer to
' move to newnutrients.aspx. parse, givePrecedence, solveFor, GetNumFrom, Eval and fact together
' evaluate arithmetic strings. Say reports every message by writing a JavaScript alert into
' ltlAlert.
Imports System.Data.OleDb
Imports System.Math
Imports System.Web.UI.WebControls
Imports System.Configuration
Imports MetaBuilders.WebControls
Imports System.Web


Public Class measures
    Inherits System.Web.UI.Page

    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents hyperlink1 As System.Web.UI.WebControls.HyperLink
    Protected WithEvents Button1 As System.Web.UI.WebControls.Button
    Protected WithEvents Button2 As System.Web.UI.WebControls.Button
    Protected WithEvents DataGrid1 As System.Web.UI.WebControls.DataGrid
    Protected WithEvents Label2 As System.Web.UI.WebControls.Label
    Protected WithEvents Button3 As System.Web.UI.WebControls.Button
    Protected WithEvents Hyperlink2 As System.Web.UI.WebControls.HyperLink
    Protected WithEvents Panel8 As System.Web.UI.WebControls.Panel
    Protected WithEvents Panel9 As System.Web.UI.WebControls.Panel
    Protected WithEvents Hyperlink3 As System.Web.UI.WebControls.HyperLink
    ''' <summary>
    ''' Holds the search terms; Button1_Click puts them in Context.Items so they survive the
    ''' Server.Transfer.
    ''' </summary>
    Protected WithEvents textBox2m As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Receives the alert call built by Say; each Say replaces the text, so only the last message
    ''' of a request is shown.
    ''' </summary>
    Protected WithEvents ltlAlert As System.Web.UI.WebControls.Literal
    Protected WithEvents Hyperlink4 As System.Web.UI.WebControls.HyperLink
    Protected WithEvents Hyperlink5 As System.Web.UI.WebControls.HyperLink

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Dim Connect As String
        Dim strSQL As String
        Dim dsData As DataSet
        Dim daData As OleDbDataAdapter
        Dim Conn As OleDbConnection
        Dim strcode2 As String

        ' The database is only queried on the first request; postbacks such as Button1_Click work
        ' with the grid items the page already holds.
        If Not (Page.IsPostBack) Then
            ' Context.Items lasts one request, so this has a value only when the request came here
            ' through a transfer that set "searchterms".
            textBox2m.Text = Context.Items("searchterms")

            DataGrid1.SelectedIndex = -1
            ' Session values may be gone after expiry, so each label is filled only when its key
            ' is present.
            If Not Session("strcodenum") Is Nothing Then
                Label1.Text = Session("strcodenum").ToString()
            End If
            If Not Session("strcode") Is Nothing Then
                Label2.Text = Session("strcode").ToString
            End If
            strcode2 = Request.QueryString("id")
            strSQL = "select subcodedesc as [Food],measdesc as [Portion Description], gramwt as [Gram Weight] from cbgmwt where codenumber = ? order by subline"
            Connect = System.Configuration.ConfigurationSettings.AppSettings("ConnectionString")

            Conn = New OleDbConnection(Connect)
            daData = New OleDbDataAdapter(strSQL, Conn)
            ' OleDb binds "?" placeholders by position, so the parameter name does not matter. A
            ' missing id is sent as "", which matches only rows with an empty codenumber.
            daData.SelectCommand.Parameters.Add(New OleDbParameter("codenumber", CStr(IIf(strcode2 Is Nothing, "", strcode2))))

            dsData = New DataSet

            ' Fill opens the closed connection itself and closes it again afterwards.
            daData.Fill(dsData)

            DataGrid1.DataSource = dsData
            DataGrid1.DataBind()

            ' Only the second result row is checked. An empty Food value there, or no second row,
            ' hides grid column 5.
            If dsData.Tables(0).Rows.Count < 2 OrElse dsData.Tables(0).Rows(1)("food").ToString = "" Then
                DataGrid1.Columns(5).Visible = False
            Else
                ' Reached only when a second row exists and its Food text is not empty.
                hyperlink1.NavigateUrl = "columns3.html"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs the same query, binding and column-5 rule as Page_Load, but does not restore the search
    ''' terms or reset SelectedIndex.
    ''' </summary>
    Public Sub Newdetail(ByVal sender As Object, ByVal e As System.EventArgs)
        If Not (Page.IsPostBack) Then
            If Not Session("strcodenum") Is Nothing Then
                Label1.Text = Session("strcodenum").ToString()
            End If
            If Not Session("strcode") Is Nothing Then
                Label2.Text = Session("strcode").ToString
            End If

            Dim Connect As String
            Dim strSQL As String
            Dim dsData As DataSet
            Dim daData As OleDbDataAdapter
            Dim Conn As OleDbConnection
            Dim strcode2 As String
            strcode2 = Request.QueryString("id")

            strSQL = "select subcodedesc as [Food],measdesc as [Portion Description], gramwt as [Gram Weight] from cbgmwt where codenumber = ? order by subline"
            Connect = System.Configuration.ConfigurationSettings.AppSettings("ConnectionString")

            Conn = New OleDbConnection(Connect)
            daData = New OleDbDataAdapter(strSQL, Conn)
            daData.SelectCommand.Parameters.Add(New OleDbParameter("codenumber", CStr(IIf(strcode2 Is Nothing, "", strcode2))))

            dsData = New DataSet

            daData.Fill(dsData)

            DataGrid1.DataSource = dsData
            DataGrid1.DataBind()

            If dsData.Tables(0).Rows.Count < 2 OrElse dsData.Tables(0).Rows(1)("food").ToString = "" Then
                DataGrid1.Columns(5).Visible = False
            Else
                hyperlink1.NavigateUrl = "columns3.html"
            End If
        End If
    End Sub

    Public Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim Ex1, Ex2, expression As String
        Dim rowSelector As RowSelectorColumn = RowSelectorColumn.FindColumn(DataGrid1)
        Dim Selected As Integer
        Dim Spaceloc As Integer
        Dim i As Integer

        Dim servelist As ArrayList = New ArrayList()
        Dim foodlist As ArrayList = New ArrayList()
        Dim gramdescrip As ArrayList = New ArrayList()
        Dim gramwtlist As ArrayList = New ArrayList()
        ' Nothing is stored or transferred unless every check in validateservings passes; a failed
        ' check has already called Say.
        If (validateservings()) Then

            ' The four lists are parallel: index i in each list belongs to the same selected row,
            ' in SelectedIndexes order.
            For Each Selected In rowSelector.SelectedIndexes
                ' Each selected row's serving comes from its "textbox1" control. Cells 2, 3 and 4
                ' hold the Food, Portion Description and Gram Weight text.
                servelist.Add(CType((DataGrid1.Items(Selected).FindControl("textbox1")), TextBox).Text)
                foodlist.Add(DataGrid1.Items(Selected).Cells(2).Text)
                gramdescrip.Add(DataGrid1.Items(Selected).Cells(3).Text)
                gramwtlist.Add(DataGrid1.Items(Selected).Cells(4).Text)
            Next Selected
            ' Mixed numbers are rewritten as sums. For "1 1/2", Spaceloc is 2 and a "/" follows
            ' it, so Ex1 is "1", Ex2 is "1/2" and the entry becomes "1+1/2". Entries with no
            ' space, such as "3/4" or "1.5", are left unchanged.
            For i = 0 To (servelist.Count - 1)
                expression = Trim(servelist(i))

                Spaceloc = InStr(expression, " ")
                ' Rejects a slash straight after the first space, such as "2 /3". With no space
                ' Spaceloc is 0, so the first character is checked instead, which rejects "/2".
                If Mid(expression, Spaceloc + 1, 1) = "/" Then
                    Say("Invalid Character.")
                    Exit Sub
                End If
                If Spaceloc > 0 And InStr(Spaceloc + 1, expression, "/") > 0 Then
                    Ex1 = (Left(expression, Spaceloc - 1))
                    Ex2 = (Mid(expression, Spaceloc + 1, Len(expression) - Spaceloc + 1))
                    servelist(i) = Ex1 & "+" & Ex2
                End If

            Next i

            Session("servelist") = servelist
            Session("gramdescrip") = gramdescrip
            Session("gramwtlist") = gramwtlist
            Session("foodlist") = foodlist
            Dim foodcodenum As String
            ' After the session has expired, the food code of this page's query string is handed on.
            foodcodenum = CStr(IIf(Session("strcodenum") Is Nothing, Request.QueryString("id"), Session("strcodenum")))

            ' Context.Items is shared across Server.Transfer because the transfer stays within the
            ' same request.
            Context.Items("searchterms") = textBox2m.Text

            ' The True argument keeps the form and query string collections for the target page.
            Server.Transfer("newnutrients.aspx?id=" & foodcodenum, True)
        End If
    End Sub

    ''' <summary>
    ''' Checks the selected rows in a fixed order: at least one row is selected, no selected serving
    ''' is blank, no more than three rows are selected, then each serving's characters are valid.
    ''' The first failing check shows its message and returns False.
    ''' </summary>
    Function validateservings()
        Dim Selected As Integer
        Dim strStringtest As String
        Dim rowSelector As RowSelectorColumn = RowSelectorColumn.FindColumn(DataGrid1)
        Dim strHolder1 As String
        validateservings = True
        ' The result goes to False on any iteration, so it stays True only when nothing is
        ' selected.
        For Each Selected In rowSelector.SelectedIndexes
            validateservings = False
        Next Selected
        If validateservings = True Then
            Say("Please Select a Measure.")
            validateservings = False
            Exit Function
        End If
        validateservings = True
        ' Exits with True at the first blank serving. If none is blank, the last iteration leaves
        ' False.
        For Each Selected In rowSelector.SelectedIndexes
            strStringtest = (CType((DataGrid1.Items(Selected).FindControl("textbox1")), TextBox).Text)
            If Len(Trim(strStringtest)) = 0 Then
                validateservings = True
                Exit For
            Else
                validateservings = False
            End If
        Next Selected
        If validateservings = True Then
            Say("Please enter a serving.")
            validateservings = False
            Exit Function
        End If
        ' Because of the check order, four selections with one blank box report the blank box, not
        ' the count.
        If rowSelector.SelectedIndexes.Length > 3 Then
            Say("You can only select 3 measure descriptions.")
            validateservings = False
            Exit Function
        End If
        For Each Selected In rowSelector.SelectedIndexes
            If IsAlphaNumeric(CType((DataGrid1.Items(Selected).FindControl("textbox1")), TextBox).Text) = False Then
                Say("You can only enter numbers.")
                validateservings = False
                Exit Function
            End If
            strHolder1 = (CType((DataGrid1.Items(Selected).FindControl("textbox1")), TextBox).Text)
            If Trim(strHolder1) = "." Then
                Say("Invalid Character")
                validateservings = False
                Exit Function
            End If
            ' "1/2/3" or "1..5" fails here; "1 1/2" passes with a single slash.
            If CountOccurrences("/", strHolder1, False) > 1 Or CountOccurrences(".", strHolder1, False) > 1 Then
                Say("Please enter valid Characters.")
                validateservings = False
                Exit Function
            End If
        Next
        validateservings = True
    End Function

    ''' <summary>
    ''' Accepts only character codes 46 to 57 and 32, which are ".", "/", the digits and the space.
    ''' "1 1/2" passes; "-1" and "1e3" fail. An empty string returns True.
    ''' </summary>
    Function IsAlphaNumeric(ByVal sString) As Object
        Dim sTemp
        Dim i
        IsAlphaNumeric = True
        For i = 1 To Len(sString)
            sTemp = Asc(LCase(Mid(sString, i, 1)))
            If Not ((sTemp > 45 And sTemp < 58) Or (sTemp = 32)) Then
                IsAlphaNumeric = False
                Exit Function
            End If
        Next
    End Function


    ''' <summary>
    ''' Removes parentheses first. The last "(" before the first ")" marks the innermost group,
    ''' which givePrecedence evaluates; the group is replaced by its Str value and the scan
    ''' restarts. For "2*(3+4)" the group becomes " 7", giving "2* 7", and the final pass returns
    ''' 14.
    ''' </summary>
    Function parse(ByVal expr As String) As Double
        expr = Trim(expr)

        If InStr(expr, "(") = 0 Then
            GoTo skip
        End If
        Dim ch As String
        Dim i, pre, final As Double
        i = 1
        pre = 0
        While InStr(expr, "(") <> 0
            ' A "(" that is never closed returns the default 0.
            If i > Len(expr) Then Exit Function
            ch = Mid(expr, i, 1)
            If ch = "(" Then
                pre = i
            ElseIf ch = ")" Then
                ' A ")" with no open "(" before it returns the default 0.
                If pre = 0 Then
                    Exit Function
                Else
                    final = i
                    i = Val(givePrecedence(Mid(expr, pre + 1, final - pre - 1)))
                    expr = Left(expr, pre - 1) + Str(i) + Right(expr, Len(expr) - final)
                    pre = 0
                    final = 0
                    ' Set to 0 so that the increment below restarts the scan at character 1 of the
                    ' rewritten expression.
                    i = 0
                End If
            End If
            i = i + 1
        End While
skip:
        ' An empty expression returns i, which is 0 when the jump to skip bypassed the loop.
        If expr <> "" Then parse = Val(givePrecedence(expr)) Else parse = i
    End Function

    ''' <summary>
    ''' Both operands go through Val, and the result comes back through Str, which puts a leading
    ''' space before non-negative values: "3","+","4" gives " 7". An unknown sign returns Nothing.
    ''' </summary>
    Private Function Eval(ByVal temp As String, ByVal sign As String, _
           ByVal prevExpr As String) As String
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
    ''' Rewrites one operation per pass with solveFor until no operator is left. The priority order
    ''' is "!", then "^", "/", "*", "+" and last "-". A lone negative number such as " -3" still
    ''' contains "-", so solveFor returns "" and the empty check ends the loop.
    ''' </summary>
    Private Function givePrecedence(ByVal expr As String) As String
        Dim temp As String
        Dim found As Integer
        While (InStr(expr, "!") <> 0) Or (InStr(expr, "*") <> 0) Or (InStr(expr, "/") <> 0) _
              Or (InStr(expr, "^") <> 0) Or (InStr(expr, "+") <> 0) Or (InStr(expr, "-") <> 0)
            found = InStr(expr, "!")
            If found <> 0 Then
                temp = solveFor("!", expr)
            Else
                found = InStr(expr, "^")
                If found <> 0 Then
                    temp = solveFor("^", expr)
                Else
                    found = InStr(expr, "/")
                    If found <> 0 Then
                        temp = solveFor("/", expr)
                    Else
                        found = InStr(expr, "*")
                        If found <> 0 Then
                            temp = solveFor("*", expr)
                        Else
                            found = InStr(expr, "+")
                            If found <> 0 Then
                                temp = solveFor("+", expr)
                            Else
                                found = InStr(expr, "-")
                                If found <> 0 Then
                                    temp = solveFor("-", expr)
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            ' A non-integer "!" makes solveFor return Nothing, which also compares equal to ""
            ' here and stops the loop.
            If temp = "" Then
                Exit While
            End If
            expr = temp

        End While
        givePrecedence = expr
    End Function

    ''' <summary>
    ''' Collects a number starting at Pos from digits, spaces and "." characters, with a sign
    ''' allowed only before anything else. An "e" adds "E" plus a recursive read of the exponent.
    ''' Setting i to Len(expr) ends the loop. For "3+4", Pos 1 gives "3" and Pos 2 gives "+4". A Pos
    ''' past the end returns Nothing.
    ''' </summary>
    Private Function GetNumFrom(ByVal Pos As Integer, ByVal expr As String) As String
        Dim i As Integer
        Dim temp, Num As String
        If Pos <= Len(expr) Then
            For i = Pos To Len(expr)
                temp = Mid(expr, i, 1)
                If ((Asc(temp) >= 48 And Asc(temp) <= 58) Or (temp = " ") Or temp = "." Or _
                    ((temp = "-" Or temp = "+") And Trim(Num) = "")) Then
                    Num = Num + temp
                ElseIf LCase(temp) = "e" Then
                    Num = Num + "E" + GetNumFrom(i + 1, expr)
                    i = Len(expr)
                Else
                    i = Len(expr)
                End If
            Next i
            GetNumFrom = Num
        End If
    End Function

    ''' <summary>
    ''' Returns the expression with one operation replaced by its value, or "" when there is nothing
    ''' to combine.
    ''' </summary>
    Private Function solveFor(ByVal signq As String, ByVal expr As String) As String
        Dim temp As String
        Dim num2, i, found As Integer
        Dim Num As Integer
        Num = 1
        Dim Result As String
        found = InStr(expr, signq)
        If signq <> "!" Then
            ' For "+" and "-", the first two signed numbers are combined, and the sign of the
            ' second number chooses the operation. For "3-4", temp is "3" and Result is "-4", so
            ' Eval("4","-","3") gives "-1", and num2 of 3 replaces the whole text. Num stays 1, so
            ' the replacement always starts at the first character.
            If signq = "+" Or signq = "-" Then
                temp = GetNumFrom(1, expr)
                ' The whole expression is one number, so there is nothing left to add or subtract.
                If Len(temp) = Len(expr) Then
                    solveFor = ""
                    Exit Function
                End If
                Result = GetNumFrom(Len(temp) + 1, expr)
                If Sign(Val(Result)) < 0 Then
                    signq = "-"
                Else
                    signq = "+"
                End If
                found = InStr(Len(temp), expr, signq)
                num2 = Len(temp) + Len(Result)
                Result = Eval(GetNumFrom(found + 1, expr), signq, temp)
                expr = Left(expr, Num - 1) + Result + Right(expr, Len(expr) - num2)
                solveFor = expr
                Exit Function
            End If
        End If
        ' Walks left from the operator to build the left operand. A sign belongs to the operand
        ' only after "e", as in "1e-3". Any other character sets Num just after itself and ends
        ' the walk by setting i to 1.
        For i = found - 1 To 1 Step -1
            temp = Mid(expr, i, 1)
            If (Asc(temp) >= 48 And Asc(temp) <= 58) Or (temp = " ") Or temp = "." Or LCase(temp) = "e" Then
                Result = temp + Result
            ElseIf (temp = "-" Or temp = "+") And (i - 1) > 0 Then
                If Mid(expr, i - 1, 1) = "e" Then
                    Result = temp + Result
                Else
                    Num = i + 1
                    i = 1
                End If
            Else
                Num = i + 1
                i = 1
            End If
        Next i
        If Trim(Result) <> "" Then
            If signq = "!" Then
                ' Only integer operands are expanded: "3!" becomes " 6". A non-integer leaves the
                ' result unset.
                If (Int(Val(Result)) = (Val(Result))) Then
                    expr = Left(expr, Num - 1) + Str(fact(Val(Result))) + Right(expr, Len(expr) - found)
                    solveFor = expr
                End If
            Else
                ' num2 is the last position of the right operand, so Right keeps only the text
                ' after it. For "2* 7" it is 4 and the result is " 14".
                num2 = found + Len(GetNumFrom(found + 1, expr))
                Result = Eval(GetNumFrom(found + 1, expr), signq, Result)
                expr = Left(expr, Num - 1) + Result + Right(expr, Len(expr) - num2)
                solveFor = expr
            End If
        Else
            solveFor = ""
        End If
    End Function

    ''' <summary>
    ''' Multiplies 1 through num, so fact(3) is 6. Zero or a negative num returns 1.
    ''' </summary>
    Private Function fact(ByVal num As Integer) As Double
        Dim i As Integer
        Dim total As Double
        total = 1
        For i = 1 To num
            total = total * i
        Next i
        fact = total
    End Function

    ''' <summary>
    ''' Counts every match, resuming one character after each hit, so overlapping matches count:
    ''' "aa" in "aaa" gives 2. cs True compares as text (ignoring case); the default is binary. Any
    ''' exception is swallowed and the function returns 0.
    ''' </summary>
    Friend Function CountOccurrences(ByVal rsExp As String, ByVal rsStr As Object, _
                        Optional ByVal cs As Boolean = False) As Integer
        Try
            'rsStr is the string to be searched
            'rsExp is the expression to be searched for
            Dim compMeth As CompareMethod = IIf(cs, CompareMethod.Text, CompareMethod.Binary)
            Dim iLoc As Integer = 0
            Dim i As Integer = 1
            Dim iHold As Integer = 0

            Do
                iLoc = InStr(i, rsStr, rsExp, compMeth)
                If iLoc <= 0 Then Exit Do
                i = iLoc + 1
                iHold += 1
            Loop

            CountOccurrences = iHold

        Catch ex As Exception
        End Try
    End Function


    Public Sub cmdSearch_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Response.Redirect("codesearch.aspx")
    End Sub

    ''' <summary>
    ''' The header link buttons raise these commands, and each one explains its column in an alert.
    ''' </summary>
    Sub datagrid1_itemcmd(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs)

        If (e.CommandName = "lnkButton_Food") Then
            Say(" Description for a specific food that has the same nutrient profile as" & vbCrLf & "the main description but has unique weight data.")
        End If
        If (e.CommandName = "lnkPortion") Then
            Say("Description for an amount of food.")
        End If
        If (e.CommandName = "lnkGram") Then
            Say("Weight of food, in grams, for portion described in the 'portion description' column")
        End If
    End Sub

    Public Sub Button3_Click(ByVal sender As Object, ByVal e As System.EventArgs)

        ' Hides the same column that Page_Load hides when there is no second Food value.
        DataGrid1.Columns(5).Visible = False

    End Sub


    Private Sub Button2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button2.Click
        Response.Redirect("codesearch.aspx")
    End Sub

    Private Sub DataGrid1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DataGrid1.SelectedIndexChanged

    End Sub
    ''' <summary>
    ''' Prepares the message for a single-quoted JavaScript string. Quotes become \', line feeds
    ''' become \n and carriage returns are dropped, so the message still shows its line break.
    ''' </summary>
    Public Sub Say(ByVal message As String)
        'displays javascript alert box to user
        message = message.Replace("'", "\'")
        message = message.Replace(vbLf, "\n")
        message = message.Replace(vbCr, "")
        ltlAlert.Text = "alert('" + message + "')"
    End Sub
End Class
