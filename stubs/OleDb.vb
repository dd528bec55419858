' Stand-in for System.Data.OleDb, which Mono does not implement (its classes throw
' NotImplementedException), so the Jet/Access provider the site talks to has no path here.
' Only the members the site calls: the given SQL and its positional ? parameters go unchanged
' to SQLite through Mono.Data.Sqlite, and Jet's LIKE takes the place of SQLite's.
Imports System.Data.Common
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Friend ReadOnly Connection As SqliteConnection

        Shared Sub New()
            SqliteFunction.RegisterFunction(GetType(JetLike))
        End Sub

        ' Only the Data Source of the connection string is handed on; SQLite has no Provider.
        Public Sub New(ByVal connectionString As String)
            Dim builder As New DbConnectionStringBuilder()
            builder.ConnectionString = connectionString
            Connection = New SqliteConnection("Data Source=" & CStr(builder("Data Source")))
        End Sub
    End Class

    Public Class OleDbParameter
        Friend ReadOnly Value As Object

        ' OleDb binds ? placeholders by position, so the name is not handed on.
        Public Sub New(ByVal name As String, ByVal value As Object)
            Me.Value = value
        End Sub
    End Class

    Public Class OleDbCommand
        Public ReadOnly Parameters As New List(Of OleDbParameter)
    End Class

    Public Class OleDbDataAdapter
        Public ReadOnly SelectCommand As New OleDbCommand
        Private ReadOnly command As SqliteCommand

        Public Sub New(ByVal selectCommandText As String, ByVal selectConnection As OleDbConnection)
            command = New SqliteCommand(selectCommandText, selectConnection.Connection)
        End Sub

        ' Opens and closes the connection itself and returns the number of rows added.
        Public Function Fill(ByVal dataSet As DataSet, Optional ByVal srcTable As String = "Table") As Integer
            For Each parameter As OleDbParameter In SelectCommand.Parameters
                command.Parameters.Add(New SqliteParameter() With {.Value = parameter.Value})
            Next
            Return New SqliteDataAdapter(command).Fill(dataSet, srcTable)
        End Function
    End Class

    ' Jet's LIKE: % any run of characters, _ one character, [..] one of a set, so [%] is a
    ' literal %; case-insensitive. SQLite calls like(pattern, text).
    <SqliteFunction(Name:="like", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Friend Class JetLike
        Inherits SqliteFunction

        Public Overrides Function Invoke(ByVal args() As Object) As Object
            If IsDBNull(args(0)) OrElse IsDBNull(args(1)) Then Return DBNull.Value
            Dim expression As String = "^"
            For Each token As Match In Regex.Matches(CStr(args(0)), "\[([^\]]*)]|.", RegexOptions.Singleline)
                If token.Groups(1).Success Then
                    expression &= "[" & Regex.Escape(token.Groups(1).Value) & "]"
                ElseIf token.Value = "%" Then
                    expression &= ".*"
                ElseIf token.Value = "_" Then
                    expression &= "."
                Else
                    expression &= Regex.Escape(token.Value)
                End If
            Next
            Return If(Regex.IsMatch(CStr(args(1)), expression & "$", RegexOptions.IgnoreCase Or RegexOptions.Singleline), 1, 0)
        End Function
    End Class

End Namespace
