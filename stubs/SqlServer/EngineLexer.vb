' SQL Server stand-in: the T-SQL lexer of the engine (tokens for the translator and the batch interpreter).
Imports System.Text

Public Enum TokKind
    Word      ' bare identifier or keyword
    QIdent    ' [x] or "x": Value is the inner name
    Str       ' 'x' or N'x': Value is the content
    Num
    Hex       ' 0x...
    Var       ' @x or @@x
    Temp      ' #x
    Op
    Group     ' (...) built by the translator: Items
    Name      ' dotted chain built by the translator: Parts
End Enum

Public Class Tok
    Public Kind As TokKind
    Public Text As String          ' as written (Word/Num/Op/Var/Temp), lower-cased in Lower
    Public Value As String
    Public Items As List(Of Tok)   ' Group
    Public Parts As List(Of Tok)   ' Name: each part a Word/QIdent/Temp (Nothing for an empty part)
    Public KeepCase As Boolean     ' a result column alias whose case is kept

    Public Sub New(kind As TokKind, text As String, Optional value As String = Nothing)
        Me.Kind = kind : Me.Text = text : Me.Value = value
    End Sub

    Public ReadOnly Property Lower As String
        Get
            Return If(Text, "").ToLowerInvariant()
        End Get
    End Property

    ''' <summary>A Word that equals one of the given lower-case keywords.</summary>
    Public Function IsWord(ParamArray words() As String) As Boolean
        If Kind <> TokKind.Word Then Return False
        Dim l = Lower
        For Each w In words
            If l = w Then Return True
        Next
        Return False
    End Function

    Public Function IsOp(op As String) As Boolean
        Return Kind = TokKind.Op AndAlso Text = op
    End Function

    ''' <summary>The identifier name of a Word/QIdent/Temp (inner text for QIdent).</summary>
    Public ReadOnly Property IdentName As String
        Get
            If Kind = TokKind.QIdent Then Return Value
            Return Text
        End Get
    End Property

    Public Overrides Function ToString() As String
        Select Case Kind
            Case TokKind.Str : Return "'" & Value.Replace("'", "''") & "'"
            Case TokKind.QIdent : Return "[" & Value & "]"
            Case TokKind.Group : Return "(" & String.Join(" ", Items) & ")"
            Case TokKind.Name : Return String.Join(".", Parts.Select(Function(p) If(p Is Nothing, "", p.ToString())))
            Case Else : Return Text
        End Select
    End Function
End Class

Public Module EngineLexer
    Private Function IsIdentStart(c As Char) As Boolean
        Return Char.IsLetter(c) OrElse c = "_"c OrElse (AscW(c) > 127 AndAlso Not Char.IsWhiteSpace(c))
    End Function

    Private Function IsIdentPart(c As Char) As Boolean
        Return IsIdentStart(c) OrElse Char.IsDigit(c) OrElse c = "$"c OrElse c = "#"c OrElse c = "@"c
    End Function

    ''' <summary>The text between the opening character at i and its close (a doubled close is one); i ends past the close.</summary>
    Private Function ReadQuoted(sql As String, ByRef i As Integer, close As Char) As String
        Dim sb As New StringBuilder
        i += 1
        ' An unclosed quote or bracket here yields everything up to the end of the text with no
        ' error, unlike SQL Server, which rejects an unclosed quotation mark.
        While i < sql.Length
            If sql(i) = close Then
                If i + 1 < sql.Length AndAlso sql(i + 1) = close Then sb.Append(close) : i += 2 : Continue While
                Exit While
            End If
            sb.Append(sql(i)) : i += 1
        End While
        i += 1
        Return sb.ToString()
    End Function

    ''' <summary>Splits T-SQL text into tokens (comments dropped).</summary>
    Public Function Lex(sql As String) As List(Of Tok)
        Dim r As New List(Of Tok)
        Dim i = 0, n = sql.Length
        While i < n
            Dim c = sql(i)
            If Char.IsWhiteSpace(c) Then i += 1 : Continue While
            If c = "-"c AndAlso i + 1 < n AndAlso sql(i + 1) = "-"c Then
                While i < n AndAlso sql(i) <> vbLf : i += 1 : End While
                Continue While
            End If
            If c = "/"c AndAlso i + 1 < n AndAlso sql(i + 1) = "*"c Then
                Dim depth = 0
                Do
                    If i + 1 < n AndAlso sql(i) = "/"c AndAlso sql(i + 1) = "*"c Then depth += 1 : i += 2 : Continue Do
                    If i + 1 < n AndAlso sql(i) = "*"c AndAlso sql(i + 1) = "/"c Then depth -= 1 : i += 2 : Continue Do
                    i += 1
                Loop While depth > 0 AndAlso i < n
                Continue While
            End If
            ' The N prefix is dropped, so N'x' and 'x' give the same Str token, unlike SQL Server,
            ' which types N'x' as nvarchar and 'x' as varchar.
            If (c = "N"c OrElse c = "n"c) AndAlso i + 1 < n AndAlso sql(i + 1) = "'"c Then i += 1 : c = "'"c
            If c = "'"c Then
                r.Add(New Tok(TokKind.Str, Nothing, ReadQuoted(sql, i, "'"c)))
                Continue While
            End If
            ' Text in double quotes always becomes a quoted identifier here, whereas SQL Server
            ' reads it as a string literal when QUOTED_IDENTIFIER is OFF.
            If c = "["c OrElse c = """"c Then
                r.Add(New Tok(TokKind.QIdent, Nothing, ReadQuoted(sql, i, If(c = "["c, "]"c, """"c))))
                Continue While
            End If
            If c = "0"c AndAlso i + 1 < n AndAlso (sql(i + 1) = "x"c OrElse sql(i + 1) = "X"c) Then
                Dim s = i : i += 2
                While i < n AndAlso Uri.IsHexDigit(sql(i)) : i += 1 : End While
                r.Add(New Tok(TokKind.Hex, sql.Substring(s, i - s)))
                Continue While
            End If
            If Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < n AndAlso Char.IsDigit(sql(i + 1))) Then
                Dim s = i
                While i < n AndAlso Char.IsDigit(sql(i)) : i += 1 : End While
                If i < n AndAlso sql(i) = "."c Then
                    i += 1
                    While i < n AndAlso Char.IsDigit(sql(i)) : i += 1 : End While
                End If
                If i + 1 < n AndAlso (sql(i) = "e"c OrElse sql(i) = "E"c) AndAlso (Char.IsDigit(sql(i + 1)) OrElse ((sql(i + 1) = "+"c OrElse sql(i + 1) = "-"c) AndAlso i + 2 < n AndAlso Char.IsDigit(sql(i + 2)))) Then
                    i += 2
                    While i < n AndAlso Char.IsDigit(sql(i)) : i += 1 : End While
                End If
                r.Add(New Tok(TokKind.Num, sql.Substring(s, i - s)))
                Continue While
            End If
            If c = "@"c OrElse c = "#"c Then
                Dim s = i : i += 1
                While i < n AndAlso (IsIdentPart(sql(i))) : i += 1 : End While
                r.Add(New Tok(If(c = "@"c, TokKind.Var, TokKind.Temp), sql.Substring(s, i - s)))
                Continue While
            End If
            If IsIdentStart(c) Then
                Dim s = i : i += 1
                While i < n AndAlso IsIdentPart(sql(i)) : i += 1 : End While
                r.Add(New Tok(TokKind.Word, sql.Substring(s, i - s)))
                Continue While
            End If
            If i + 1 < n Then
                Dim two = sql.Substring(i, 2)
                If two = "<>" OrElse two = "!=" OrElse two = "<=" OrElse two = ">=" OrElse two = "!<" OrElse two = "!>" OrElse
                   two = "+=" OrElse two = "-=" OrElse two = "*=" OrElse two = "/=" OrElse two = "::" Then
                    r.Add(New Tok(TokKind.Op, two)) : i += 2 : Continue While
                End If
            End If
            r.Add(New Tok(TokKind.Op, c.ToString())) : i += 1
        End While
        Return r
    End Function

    ''' <summary>Lower-cases ASCII letters only, as PostgreSQL folds unquoted names.</summary>
    Public Function AsciiLower(s As String) As String
        Dim a = s.ToCharArray()
        For k = 0 To a.Length - 1
            If a(k) >= "A"c AndAlso a(k) <= "Z"c Then a(k) = ChrW(AscW(a(k)) + 32)
        Next
        Return New String(a)
    End Function
End Module
