' Stand-in for the RowSelectorColumn of the MetaBuilders web controls, which no registry serves:
' a DataGrid column with a check box in each item row that, after a postback, gives the indexes
' of the checked rows. Only the members the portions page calls.
Imports System.Web.UI.WebControls

Namespace Global.MetaBuilders.WebControls

    Public Class RowSelectorColumn
        Inherits DataGridColumn

        Public Shared Function FindColumn(ByVal grid As DataGrid) As RowSelectorColumn
            For Each column As DataGridColumn In grid.Columns
                If TypeOf column Is RowSelectorColumn Then Return column
            Next
            Return Nothing
        End Function

        Public Overrides Sub InitializeCell(ByVal cell As TableCell, ByVal columnIndex As Integer, ByVal itemType As ListItemType)
            MyBase.InitializeCell(cell, columnIndex, itemType)
            If itemType <> ListItemType.Header AndAlso itemType <> ListItemType.Footer AndAlso itemType <> ListItemType.Pager AndAlso itemType <> ListItemType.Separator Then
                cell.Controls.Add(New CheckBox())
            End If
        End Sub

        Public ReadOnly Property SelectedIndexes() As Integer()
            Get
                Dim indexes As New List(Of Integer)
                Dim columnIndex As Integer = Owner.Columns.IndexOf(Me)
                For Each item As DataGridItem In Owner.Items
                    If CType(item.Cells(columnIndex).Controls(0), CheckBox).Checked Then indexes.Add(item.ItemIndex)
                Next
                Return indexes.ToArray()
            End Get
        End Property
    End Class

End Namespace
