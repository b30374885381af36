' Stand-in for the grid's columns (C1.Win.C1FlexGrid.Column and the grid's Cols collection), as toolsfrm.vb
' uses them: name, caption, width, data type, format, and Move to reorder.
Namespace C1.Win.C1FlexGrid
    Public Class Column
        Private ReadOnly _grid As C1FlexGrid

        Friend Sub New(ByVal grid As C1FlexGrid)
            _grid = grid
        End Sub

        Public Property Name As String = ""
        Public Property Width As Integer = 64
        Public Property DataType As Type
        Public Property Format As String = ""

        ' The caption is what the fixed header row (row 0) shows for this column.
        Public Property Caption As String
            Get
                Dim v As Object = _grid.Rows(0).Cell(Me)
                Return If(v Is Nothing, "", v.ToString())
            End Get
            Set(ByVal value As String)
                _grid.Rows(0).Cell(Me) = value
            End Set
        End Property

        ' Moves this column, with its cells, to position index.
        Public Sub Move(ByVal index As Integer)
            _grid.Cols.MoveTo(Me, index)
        End Sub
    End Class

    Public Class ColumnCollection
        Private ReadOnly _grid As C1FlexGrid
        Private ReadOnly _list As New List(Of Column)

        Friend Sub New(ByVal grid As C1FlexGrid)
            _grid = grid
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _list.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As Column
            Get
                Return _list(index)
            End Get
        End Property

        ' Appends an empty column and returns it.
        Public Function Add() As Column
            Dim c As New Column(_grid)
            _list.Add(c)
            _grid.Invalidate()
            Return c
        End Function

        ' Removes the column at index together with its cells.
        Public Sub Remove(ByVal index As Integer)
            Dim c As Column = _list(index)
            _list.RemoveAt(index)
            For i As Integer = 0 To _grid.Rows.Count - 1
                _grid.Rows(i).Forget(c)
            Next
            _grid.Invalidate()
        End Sub

        Friend Function IndexOf(ByVal c As Column) As Integer
            Return _list.IndexOf(c)
        End Function

        Friend Function Find(ByVal name As String) As Column
            For Each c As Column In _list
                If String.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase) Then Return c
            Next
            Return Nothing
        End Function

        Friend Sub MoveTo(ByVal c As Column, ByVal index As Integer)
            If index < 0 OrElse index >= _list.Count Then Throw New ArgumentOutOfRangeException("index")
            _list.Remove(c)
            _list.Insert(index, c)
            _grid.Invalidate()
        End Sub
    End Class
End Namespace
