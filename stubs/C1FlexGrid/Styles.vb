' Stand-in for the grid's styles (C1.Win.C1FlexGrid.CellStyle, CellStyleCollection, CellStyleEnum), as
' toolsfrm.vb uses them: named styles read by ParseString from tab-separated "name{BackColor:r, g, b;}"
' entries, looked up by name, and the built-in Normal style.
Namespace C1.Win.C1FlexGrid
    Public Enum CellStyleEnum
        Normal
    End Enum

    Public Class CellStyle
        Friend Sub New(ByVal name As String)
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String
        Public Property BackColor As Color = SystemColors.Window
    End Class

    Public Class CellStyleCollection
        Private ReadOnly _styles As New Dictionary(Of String, CellStyle)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New()
            Add(CellStyleEnum.Normal.ToString())
        End Sub

        ' The style of that name, or Nothing when there is none.
        Default Public ReadOnly Property Item(ByVal name As String) As CellStyle
            Get
                Dim s As CellStyle = Nothing
                If name IsNot Nothing Then _styles.TryGetValue(name, s)
                Return s
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal style As CellStyleEnum) As CellStyle
            Get
                Return Item(style.ToString())
            End Get
        End Property

        ' Reads style definitions separated by tabs, each "name{Key:value;Key:value;}"; a definition
        ' adds the named style or changes the one already there. Empty entries are skipped; an entry
        ' it cannot read makes it return False (the entries before it are kept).
        Public Function ParseString(ByVal definitions As String) As Boolean
            If definitions Is Nothing Then Return True
            For Each entry As String In definitions.Split(ControlChars.Tab)
                entry = entry.Trim()
                If entry = "" Then Continue For
                Dim open As Integer = entry.IndexOf("{"c)
                If open <= 0 OrElse Not entry.EndsWith("}") Then Return False
                Dim style As CellStyle = If(Item(entry.Substring(0, open).Trim()), Add(entry.Substring(0, open).Trim()))
                For Each pair As String In entry.Substring(open + 1, entry.Length - open - 2).Split(";"c)
                    If pair.Trim() = "" Then Continue For
                    Dim colon As Integer = pair.IndexOf(":"c)
                    If colon < 0 Then Return False
                    If pair.Substring(0, colon).Trim().Equals("BackColor", StringComparison.OrdinalIgnoreCase) Then
                        Dim c As Color
                        If Not TryColor(pair.Substring(colon + 1), c) Then Return False
                        style.BackColor = c
                    End If
                Next
            Next
            Return True
        End Function

        Private Function Add(ByVal name As String) As CellStyle
            Dim s As New CellStyle(name)
            _styles(name) = s
            Return s
        End Function

        ' "r, g, b", "a, r, g, b" or a colour name.
        Private Shared Function TryColor(ByVal text As String, ByRef c As Color) As Boolean
            Dim parts As String() = text.Split(","c)
            Dim n(parts.Length - 1) As Integer
            If parts.Length = 3 OrElse parts.Length = 4 Then
                For k As Integer = 0 To parts.Length - 1
                    If Not Integer.TryParse(parts(k).Trim(), n(k)) OrElse n(k) < 0 OrElse n(k) > 255 Then Return False
                Next
                c = If(parts.Length = 3, Color.FromArgb(n(0), n(1), n(2)), Color.FromArgb(n(0), n(1), n(2), n(3)))
                Return True
            End If
            c = Color.FromName(text.Trim())
            Return c.IsKnownColor
        End Function
    End Class
End Namespace
