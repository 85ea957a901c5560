' Stand-in for the host program's data grid, which the handler reaches late-bound: rows bound to
' a section's rows, their cells and columns, a column's value list, the cell event arguments,
' and the host object (edp) that checks a cell again after an edit.
Namespace EarthSoft.EDP
    Public Class GridRow
        Public ReadOnly ListObject As DataRowView
        Private ReadOnly _cells As New Dictionary(Of String, GridCell)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(listObject As DataRowView)
            Me.ListObject = listObject
        End Sub

        ' The row's cells, each given by Item(key).
        Public ReadOnly Property Cells As GridRow
            Get
                Return Me
            End Get
        End Property

        ' The row's cell of a column, the same object on every call.
        Public Function Item(key As String) As GridCell
            If Not _cells.ContainsKey(key) Then _cells(key) = New GridCell(Me, New GridColumn(key))
            Return _cells(key)
        End Function
    End Class

    Public Class GridCell
        Public ReadOnly Row As GridRow
        Public ReadOnly Column As GridColumn
        ' The error text the grid shows on the cell.
        Public ErrorText As String = String.Empty

        Public Sub New(row As GridRow, column As GridColumn)
            Me.Row = row
            Me.Column = column
        End Sub

        Public Property Value As Object
            Get
                Return Row.ListObject.Row(Column.Key)
            End Get
            Set(value As Object)
                Row.ListObject.Row(Column.Key) = value
            End Set
        End Property
    End Class

    Public Class GridColumn
        Public ReadOnly Key As String
        Public ReadOnly ValueList As New GridValueList()

        Public Sub New(key As String)
            Me.Key = key
        End Sub
    End Class

    Public Class GridValueList
        ' The list row chosen in the cell's drop-down, or Nothing.
        Public SelectedRow As GridRow
    End Class

    Public Class CellEventArgs
        Public ReadOnly Cell As GridCell

        Public Sub New(cell As GridCell)
            Me.Cell = cell
        End Sub
    End Class

    Public Class Edp
        ' Runs the cell's checks again and shows the row's error for that column on the cell.
        Public Sub AfterCellUpdate(sender As Object, cell As GridCell)
            cell.Value = cell.Value
            cell.ErrorText = cell.Row.ListObject.Row.GetColumnError(cell.Column.Key)
        End Sub
    End Class
End Namespace
