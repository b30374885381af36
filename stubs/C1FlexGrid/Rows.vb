' Stand-in for the grid's rows (C1.Win.C1FlexGrid.Row and the grid's Rows collection), as toolsfrm.vb uses
' them: cell values by column index or name, and the row's style. Row 0 is the fixed header row.
Namespace C1.Win.C1FlexGrid
    Public Class Row
        Private ReadOnly _grid As C1FlexGrid
        ' Cells are kept per column object, so they follow their column when it moves.
        Private ReadOnly _cells As New Dictionary(Of Column, Object)

        Friend Sub New(ByVal grid As C1FlexGrid)
            _grid = grid
        End Sub

        ' The style the row is drawn with; Nothing means the grid's normal style.
        Public Property Style As CellStyle

        Default Public Property Item(ByVal col As Integer) As Object
            Get
                Return Cell(_grid.Cols(col))
            End Get
            Set(ByVal value As Object)
                Cell(_grid.Cols(col)) = value
            End Set
        End Property

        ' The cell in the column with this name; a name no column has is an error.
        Default Public Property Item(ByVal colName As String) As Object
            Get
                Return Cell(Named(colName))
            End Get
            Set(ByVal value As Object)
                Cell(Named(colName)) = value
            End Set
        End Property

        Friend Property Cell(ByVal col As Column) As Object
            Get
                Dim v As Object = Nothing
                _cells.TryGetValue(col, v)
                Return v
            End Get
            Set(ByVal value As Object)
                _cells(col) = value
                If _grid.Redraw Then _grid.Invalidate()
            End Set
        End Property

        Private Function Named(ByVal colName As String) As Column
            Dim c As Column = _grid.Cols.Find(colName)
            If c Is Nothing Then Throw New ArgumentException("No column named '" & colName & "'.", "colName")
            Return c
        End Function

        Friend Sub Forget(ByVal col As Column)
            _cells.Remove(col)
        End Sub

        Friend Sub ClearCells()
            _cells.Clear()
        End Sub
    End Class

    Public Class RowCollection
        Private ReadOnly _grid As C1FlexGrid
        Private ReadOnly _list As New List(Of Row)

        Friend Sub New(ByVal grid As C1FlexGrid)
            _grid = grid
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _list.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As Row
            Get
                Return _list(index)
            End Get
        End Property

        ' Appends an empty row and returns it.
        Public Function Add() As Row
            Dim r As New Row(_grid)
            _list.Add(r)
            If _grid.Redraw Then _grid.Invalidate()
            Return r
        End Function

        Public Sub Remove(ByVal index As Integer)
            _list.RemoveAt(index)
            If _grid.Redraw Then _grid.Invalidate()
        End Sub
    End Class
End Namespace
