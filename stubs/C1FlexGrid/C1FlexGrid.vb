' Stand-in for the grid control C1.Win.C1FlexGrid.C1FlexGrid (a commercial WinForms grid), written from
' what toolsfrm.vb calls on it: an unbound grid whose row 0 and column 0 are fixed, holding its
' columns, rows and cell values, with a selection, row styles, painting and column auto-sizing.
Namespace C1.Win.C1FlexGrid
    Public Class C1FlexGrid
        Inherits Control

        Private ReadOnly _cols As ColumnCollection
        Private ReadOnly _rows As RowCollection
        Private ReadOnly _styles As New CellStyleCollection()
        Private _dataSource As Object
        Private _redraw As Boolean = True
        Private _row, _rowSel, _col, _colSel As Integer

        Public Sub New()
            _cols = New ColumnCollection(Me)
            _rows = New RowCollection(Me)
            _cols.Add()   ' the fixed column
            _rows.Add()   ' the fixed (header) row
            _row = 1 : _rowSel = 1 : _col = 1 : _colSel = 1
            SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint, True)
        End Sub

        Public ReadOnly Property Cols As ColumnCollection
            Get
                Return _cols
            End Get
        End Property

        Public ReadOnly Property Rows As RowCollection
            Get
                Return _rows
            End Get
        End Property

        Public ReadOnly Property Styles As CellStyleCollection
            Get
                Return _styles
            End Get
        End Property

        ' The cell at (row, col), both counted with the fixed row and column.
        Default Public Property Item(ByVal row As Integer, ByVal col As Integer) As Object
            Get
                Return _rows(row).Item(col)
            End Get
            Set(ByVal value As Object)
                _rows(row).Item(col) = value
            End Set
        End Property

        ' Cursor cell (Row, Col) and the other corner of the selection (RowSel, ColSel); either
        ' corner may come first. Values past the grid's end read as its last row or column.
        Public Property Row As Integer
            Get
                Return Math.Min(_row, _rows.Count - 1)
            End Get
            Set(ByVal value As Integer)
                _row = InRange(value, _rows.Count) : _rowSel = _row : Invalidate()
            End Set
        End Property

        Public Property RowSel As Integer
            Get
                Return Math.Min(_rowSel, _rows.Count - 1)
            End Get
            Set(ByVal value As Integer)
                _rowSel = InRange(value, _rows.Count) : Invalidate()
            End Set
        End Property

        Public Property Col As Integer
            Get
                Return Math.Min(_col, _cols.Count - 1)
            End Get
            Set(ByVal value As Integer)
                _col = InRange(value, _cols.Count) : _colSel = _col : Invalidate()
            End Set
        End Property

        Public Property ColSel As Integer
            Get
                Return Math.Min(_colSel, _cols.Count - 1)
            End Get
            Set(ByVal value As Integer)
                _colSel = InRange(value, _cols.Count) : Invalidate()
            End Set
        End Property

        Private Shared Function InRange(ByVal value As Integer, ByVal count As Integer) As Integer
            If value < -1 OrElse value >= count Then Throw New ArgumentOutOfRangeException("value")
            Return value
        End Function

        ' A DataTable (or DataView) fills the grid with its columns and rows; Nothing unbinds and
        ' leaves the grid's own columns and rows as they are.
        Public Property DataSource As Object
            Get
                Return _dataSource
            End Get
            Set(ByVal value As Object)
                _dataSource = value
                Dim view As DataView = TryCast(value, DataView)
                If view Is Nothing AndAlso TypeOf value Is DataTable Then view = DirectCast(value, DataTable).DefaultView
                If view Is Nothing Then Return
                While _cols.Count > 1 : _cols.Remove(1) : End While
                While _rows.Count > 1 : _rows.Remove(1) : End While
                For Each dc As DataColumn In view.Table.Columns
                    Dim c As Column = _cols.Add()
                    c.Name = dc.ColumnName : c.Caption = dc.Caption : c.DataType = dc.DataType
                Next
                For Each rv As DataRowView In view
                    Dim r As Row = _rows.Add()
                    For j As Integer = 0 To view.Table.Columns.Count - 1
                        r.Item(j + 1) = rv.Row(j)
                    Next
                Next
                Invalidate()
            End Set
        End Property

        ' While False the grid does not paint (used around bulk updates).
        Public Property Redraw As Boolean
            Get
                Return _redraw
            End Get
            Set(ByVal value As Boolean)
                _redraw = value
                If value Then Invalidate()
            End Set
        End Property

        ' Empties every cell and puts every row back to the normal style; columns and rows stay.
        Public Sub Clear()
            For i As Integer = 0 To _rows.Count - 1
                _rows(i).ClearCells()
                _rows(i).Style = Nothing
            Next
            Invalidate()
        End Sub

        ' Widens or narrows each column to fit its widest cell text.
        Public Sub AutoSizeCols()
            For j As Integer = 0 To _cols.Count - 1
                Dim w As Integer = 0
                For i As Integer = 0 To _rows.Count - 1
                    w = Math.Max(w, TextRenderer.MeasureText(CellText(i, j), Font).Width)
                Next
                _cols(j).Width = w + 8
            Next
            Invalidate()
        End Sub

        Friend Function CellText(ByVal row As Integer, ByVal col As Integer) As String
            Dim v As Object = Me(row, col)
            If v Is Nothing OrElse v Is DBNull.Value Then Return ""
            Dim f As String = _cols(col).Format
            If Not String.IsNullOrEmpty(f) AndAlso TypeOf v Is IFormattable Then Return DirectCast(v, IFormattable).ToString(f, Nothing)
            Return v.ToString()
        End Function

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            If Not _redraw Then Return
            Dim h As Integer = Font.Height + 4
            Dim y As Integer = 0
            For i As Integer = 0 To _rows.Count - 1
                If y > Height Then Exit For
                Dim x As Integer = 0
                For j As Integer = 0 To _cols.Count - 1
                    If x > Width Then Exit For
                    Dim cell As New Rectangle(x, y, _cols(j).Width, h)
                    Dim back As Color
                    If i = 0 OrElse j = 0 Then
                        back = SystemColors.Control
                    ElseIf _rows(i).Style IsNot Nothing Then
                        back = _rows(i).Style.BackColor
                    Else
                        back = _styles(CellStyleEnum.Normal).BackColor
                    End If
                    If i >= Math.Min(Row, RowSel) AndAlso i <= Math.Max(Row, RowSel) AndAlso j >= Math.Min(Col, ColSel) AndAlso j <= Math.Max(Col, ColSel) AndAlso i > 0 AndAlso j > 0 Then back = SystemColors.Highlight
                    Using b As New SolidBrush(back)
                        e.Graphics.FillRectangle(b, cell)
                    End Using
                    e.Graphics.DrawRectangle(SystemPens.ControlDark, cell)
                    TextRenderer.DrawText(e.Graphics, CellText(i, j), Font, cell, ForeColor, TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
                    x += _cols(j).Width
                Next
                y += h
            Next
        End Sub
    End Class
End Namespace
