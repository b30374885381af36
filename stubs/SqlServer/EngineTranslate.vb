' SQL Server stand-in: translation of one T-SQL statement (as tokens) into PostgreSQL text.
' Works on tokens, never inside string literals; the compat functions/operators of compat.sql do the rest.
Imports System.Text
Imports System.Globalization

''' <summary>What a translation needs besides the tokens.</summary>
Public Class TransContext
    Public Schema As String = "dbzhiban"
    ''' <summary>Variable name (with @, any case) -> SQL text for it.</summary>
    Public Resolve As Func(Of String, String)
    ''' <summary>Aliases of the outermost select list keep their case (not in function bodies).</summary>
    Public KeepAliasCase As Boolean = True
End Class

Public Module EngineTranslate
    ''' <summary>T-SQL database name (any case, without brackets) -> PostgreSQL schema, or Nothing.</summary>
    Public Function SchemaOfDb(db As String) As String
        Select Case AsciiLower(db)
            Case "dbzhiban", "制版管理系统" : Return "dbzhiban"
            Case "dbstore" : Return "dbstore"
            Case "人事管理" : Return "人事管理"
        End Select
        Return Nothing
    End Function

    Private ReadOnly PgReservedOnly As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "limit", "offset", "analyse", "analyze", "array", "asymmetric", "both", "do", "ilike", "initially", "lateral",
        "leading", "localtime", "localtimestamp", "only", "placing", "returning", "similar", "symmetric", "trailing",
        "variadic", "verbose", "window", "notnull", "concurrently", "deferrable", "overlaps", "tablesample", "freeze"}

    Private ReadOnly ClauseWords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "from", "into", "where", "group", "order", "union", "having", "except", "intersect", "for", "option"}

    Private ReadOnly NotAliasPrev As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "select", "distinct", "all", "top", "as", "case", "when", "then", "else", "and", "or", "not", "like", "in", "is",
        "between", "on", "by", "from", "where", "set", "values", "join", "exists", "into", "update", "table", "with",
        "percent", "ties", "escape"}

    Public Function Raw(s As String) As Tok
        Return New Tok(TokKind.Op, s)
    End Function

    ''' <summary>T-SQL type (tokens like nvarchar (50)) -> PostgreSQL type. inCast: bare (n)varchar is varchar(30).</summary>
    Public Function MapType(toks As List(Of Tok), inCast As Boolean) As String
        If toks.Count = 0 Then Return "text"
        Dim nameTok = toks(0)
        If nameTok.Kind = TokKind.Name Then nameTok = nameTok.Parts.Last()
        Dim name = AsciiLower(nameTok.IdentName)
        Dim args As String = Nothing
        Dim grp = toks.FirstOrDefault(Function(t) t.Kind = TokKind.Group)
        If grp IsNot Nothing Then args = String.Join("", grp.Items.Select(Function(t) t.Text))
        If args IsNot Nothing Then args = args.Replace(" ", "")
        Select Case name
            ' char and nchar become varchar here, so values are not blank-padded to the declared
            ' length as SQL Server pads them. A bare (n)varchar or (n)char outside a cast becomes
            ' unlimited text, while SQL Server gives it a length of 1 in a column or variable
            ' declaration.
            Case "varchar", "nvarchar", "char", "nchar", "character", "sysname"
                If name = "sysname" Then Return "varchar(128)"
                If args Is Nothing Then Return If(inCast, "varchar(30)", "text")
                If AsciiLower(args) = "max" Then Return "text"
                Return "varchar(" & args & ")"
            Case "text", "ntext", "xml" : Return "text"
            ' tinyint becomes a plain integer, so negative values and values above 255 are stored
            ' here, while SQL Server rejects anything outside 0 to 255.
            Case "int", "integer", "smallint", "tinyint" : Return "integer"
            Case "bigint" : Return "bigint"
            ' bit becomes smallint and keeps any number written to it, while SQL Server turns
            ' every nonzero value into 1.
            Case "bit" : Return "smallint"
            Case "decimal", "numeric", "dec"
                Return If(args Is Nothing, "numeric(18,0)", "numeric(" & args & ")")
            Case "money" : Return "numeric(19,4)"
            Case "smallmoney" : Return "numeric(10,4)"
            ' The (n) of float is ignored and the type is always double precision, while SQL
            ' Server makes float(1) to float(24) a four-byte real.
            Case "float", "double" : Return "double precision"
            Case "real" : Return "real"
            ' Every date-time type becomes timestamp(3). Unlike SQL Server, datetime2 keeps only
            ' milliseconds instead of up to seven fraction digits, datetimeoffset loses its
            ' offset, and smalldatetime is not rounded to the minute.
            Case "datetime", "smalldatetime", "datetime2", "datetimeoffset" : Return "timestamp(3)"
            Case "date" : Return "date"
            Case "time" : Return "time"
            ' timestamp and rowversion become plain bytea columns with no value of their own. SQL
            ' Server fills them automatically and changes them on every update of the row.
            Case "image", "varbinary", "binary", "timestamp", "rowversion" : Return "bytea"
            Case "uniqueidentifier" : Return "varchar(36)"
        End Select
        Return name & If(args Is Nothing, "", "(" & args & ")")
    End Function

    ''' <summary>'s' text, 'n' number, 'd' date/time, 'b' binary — the category of a T-SQL or PostgreSQL type name.</summary>
    Public Function TypeCategory(typeName As String) As Char
        Dim t = AsciiLower(If(typeName, "")).Trim()
        Dim p = t.IndexOf("("c)
        If p >= 0 Then t = t.Substring(0, p).Trim()
        Select Case t
            Case "int", "integer", "smallint", "tinyint", "bigint", "bit", "decimal", "numeric", "money", "smallmoney",
                 "float", "real", "double precision", "double", "int2", "int4", "int8", "float4", "float8"
                Return "n"c
            Case "datetime", "smalldatetime", "datetime2", "date", "time", "timestamp", "timestamp without time zone",
                 "datetimeoffset", "time without time zone"
                Return "d"c
            Case "image", "varbinary", "binary", "bytea"
                Return "b"c
        End Select
        Return "s"c
    End Function

    ' ---------------------------------------------------------------- structure

    ''' <summary>Drops { fn … } and COLLATE x, joins dotted names into Name tokens, nests parentheses into Groups.</summary>
    Public Function Structure_(flat As List(Of Tok)) As List(Of Tok)
        Dim cleaned As New List(Of Tok)
        Dim i = 0
        While i < flat.Count
            Dim t = flat(i)
            If t.IsOp("{") Then
                If i + 1 < flat.Count AndAlso flat(i + 1).IsWord("fn") Then i += 1
                i += 1 : Continue While
            End If
            If t.IsOp("}") Then i += 1 : Continue While
            If t.IsWord("collate") AndAlso i + 1 < flat.Count Then i += 2 : Continue While
            cleaned.Add(t) : i += 1
        End While
        ' dotted names
        Dim named As New List(Of Tok)
        i = 0
        While i < cleaned.Count
            Dim t = cleaned(i)
            Dim isId = t.Kind = TokKind.Word OrElse t.Kind = TokKind.QIdent OrElse t.Kind = TokKind.Temp
            If isId AndAlso (t.Kind <> TokKind.Word OrElse (i + 1 < cleaned.Count AndAlso cleaned(i + 1).IsOp("."))) Then
                Dim parts As New List(Of Tok) From {t}
                Dim j = i + 1
                While j + 1 < cleaned.Count AndAlso cleaned(j).IsOp(".")
                    Dim nx = cleaned(j + 1)
                    If nx.Kind = TokKind.Word OrElse nx.Kind = TokKind.QIdent OrElse nx.Kind = TokKind.Temp Then
                        parts.Add(nx) : j += 2
                    ElseIf nx.IsOp(".") Then
                        parts.Add(Nothing) : j += 1
                    Else
                        Exit While
                    End If
                End While
                Dim nm As New Tok(TokKind.Name, Nothing) With {.Parts = MapNameParts(parts)}
                named.Add(nm)
                i = j
                Continue While
            End If
            named.Add(t) : i += 1
        End While
        ' groups
        Dim pos = 0
        Return Nest(named, pos, False)
    End Function

    Private Function Nest(toks As List(Of Tok), ByRef pos As Integer, inner As Boolean) As List(Of Tok)
        Dim r As New List(Of Tok)
        While pos < toks.Count
            Dim t = toks(pos)
            pos += 1
            If t.IsOp("(") Then
                r.Add(New Tok(TokKind.Group, Nothing) With {.Items = Nest(toks, pos, True)})
            ElseIf t.IsOp(")") Then
                If inner Then Return r
            Else
                r.Add(t)
            End If
        End While
        Return r
    End Function

    ''' <summary>server.db.dbo.T / db.dbo.T / db..T / dbo.T(.col) -> schema.T(.col) or T(.col).</summary>
    Private Function MapNameParts(parts As List(Of Tok)) As List(Of Tok)
        Dim p As New List(Of Tok)
        For k = 0 To parts.Count - 1
            Dim t = parts(k)
            If t Is Nothing Then Continue For
            If k < parts.Count - 1 AndAlso AsciiLower(t.IdentName) = "dbo" Then Continue For
            p.Add(t)
        Next
        If p.Count >= 3 AndAlso SchemaOfDb(p(1).IdentName) IsNot Nothing AndAlso SchemaOfDb(p(0).IdentName) Is Nothing Then p.RemoveAt(0)
        If p.Count >= 2 AndAlso p(0).Kind <> TokKind.Temp Then
            Dim sch = SchemaOfDb(p(0).IdentName)
            If sch IsNot Nothing Then p(0) = New Tok(TokKind.QIdent, Nothing, sch)
        End If
        Return p
    End Function

    ' ---------------------------------------------------------------- emission

    Public Function EmitIdent(t As Tok) As String
        Select Case t.Kind
            Case TokKind.QIdent
                Dim v = If(t.KeepCase, t.Value, AsciiLower(t.Value))
                Return """" & v.Replace("""", """""") & """"
            Case TokKind.Temp
                Return """" & AsciiLower(t.Text).Replace("""", """""") & """"
            Case Else
                If PgReservedOnly.Contains(t.Text) Then Return """" & AsciiLower(t.Text) & """"
                Return t.Text
        End Select
    End Function

    Public Function Emit(toks As IEnumerable(Of Tok), ctx As TransContext) As String
        Dim sb As New StringBuilder
        For Each t In toks
            If sb.Length > 0 Then sb.Append(" "c)
            Select Case t.Kind
                Case TokKind.Group : sb.Append("(").Append(Emit(t.Items, ctx)).Append(")")
                Case TokKind.Name : sb.Append(String.Join(".", t.Parts.Select(Function(p) EmitIdent(p))))
                Case TokKind.QIdent, TokKind.Temp : sb.Append(EmitIdent(t))
                Case TokKind.Str : sb.Append("'").Append(t.Value.Replace("'", "''")).Append("'")
                Case TokKind.Hex : sb.Append("'\x").Append(t.Text.Substring(2)).Append("'::bytea")
                Case TokKind.Var
                    If ctx Is Nothing OrElse ctx.Resolve Is Nothing Then Throw New Exception("Must declare the scalar variable """ & t.Text & """.")
                    sb.Append(ctx.Resolve(t.Text))
                Case TokKind.Word
                    If PgReservedOnly.Contains(t.Text) Then sb.Append(EmitIdent(t)) Else sb.Append(t.Text)
                Case TokKind.Op
                    Select Case t.Text
                        Case "!<" : sb.Append(">=")
                        Case "!>" : sb.Append("<=")
                        Case Else : sb.Append(t.Text)
                    End Select
                Case Else : sb.Append(t.Text)
            End Select
        Next
        Return sb.ToString()
    End Function

    ' ---------------------------------------------------------------- statements

    ''' <summary>Translates one T-SQL statement (flat tokens) into PostgreSQL text.</summary>
    Public Function TranslateStatement(flat As List(Of Tok), ctx As TransContext) As String
        Dim seq = Structure_(flat)
        If seq.Count = 0 Then Return ""
        If seq(0).IsWord("create") Then
            If seq.Count > 1 AndAlso seq(1).IsWord("table") Then Return TranslateCreateTable(seq, ctx)
            If seq.Skip(1).Take(4).Any(Function(t) t.IsWord("index")) Then Return TranslateCreateIndex(seq, ctx)
        End If
        If seq(0).IsWord("alter") AndAlso seq.Count > 3 AndAlso seq(1).IsWord("table") Then
            Dim s = TranslateAlterTable(seq, ctx)
            If s IsNot Nothing Then Return s
        End If
        If seq(0).IsWord("delete") AndAlso seq.Count > 1 AndAlso Not seq(1).IsWord("from") Then seq.Insert(1, New Tok(TokKind.Word, "from"))
        If seq(0).IsWord("insert") AndAlso seq.Count > 1 AndAlso Not seq(1).IsWord("into") Then seq.Insert(1, New Tok(TokKind.Word, "into"))
        If seq(0).IsWord("with") Then seq.Insert(1, New Tok(TokKind.Word, "recursive"))
        If seq(0).IsWord("drop") AndAlso seq.Count > 2 AndAlso seq(1).IsWord("procedure", "proc") Then Return ""
        ' catalog probes: names and types in the catalog views are lower case without trailing blanks
        If flat.Any(Function(t) (t.Kind = TokKind.Word OrElse t.Kind = TokKind.QIdent) AndAlso
                        (AsciiLower(t.IdentName) = "sysobjects" OrElse AsciiLower(t.IdentName) = "syscolumns")) Then
            LowerLiterals(seq)
        End If
        FixLiteralsForColumns(seq, ctx)
        seq = Transform(seq, ctx, ctx.KeepAliasCase)
        Return Emit(seq, ctx)
    End Function

    Private Sub LowerLiterals(seq As List(Of Tok))
        For i = 0 To seq.Count - 1
            Dim t = seq(i)
            If t.Kind = TokKind.Str Then t.Value = AsciiLower(t.Value).TrimEnd(" "c)
            If t.Kind = TokKind.Group Then LowerLiterals(t.Items)
            ' a parameter (name=@p) is lowered on the server side, as literals are here
            If t.Kind = TokKind.Var Then seq(i) = New Tok(TokKind.Group, "") With {.Items = New List(Of Tok) From {New Tok(TokKind.Word, "lower"), New Tok(TokKind.Group, "") With {.Items = New List(Of Tok) From {t}}}}
        Next
    End Sub

    ''' <summary>Splits a Group's items (or any sequence) at top-level commas.</summary>
    Public Function SplitArgs(items As List(Of Tok)) As List(Of List(Of Tok))
        Dim r As New List(Of List(Of Tok))
        Dim cur As New List(Of Tok)
        For Each t In items
            If t.IsOp(",") Then r.Add(cur) : cur = New List(Of Tok) Else cur.Add(t)
        Next
        If cur.Count > 0 OrElse r.Count > 0 Then r.Add(cur)
        Return r
    End Function

    Private Function JoinArgs(args As List(Of List(Of Tok))) As List(Of Tok)
        Dim r As New List(Of Tok)
        For k = 0 To args.Count - 1
            If k > 0 Then r.Add(New Tok(TokKind.Op, ","))
            r.AddRange(args(k))
        Next
        Return r
    End Function

    Private Function DatePartWord(t As Tok) As Tok
        If t.Kind <> TokKind.Word AndAlso t.Kind <> TokKind.Str Then Return t
        Dim w = AsciiLower(If(t.Kind = TokKind.Str, t.Value, t.Text))
        Select Case w
            Case "yy", "yyyy" : w = "year"
            Case "qq", "q" : w = "quarter"
            Case "mm", "m" : w = "month"
            Case "dy", "y" : w = "dayofyear"
            Case "dd", "d" : w = "day"
            Case "wk", "ww" : w = "week"
            Case "dw", "w" : w = "weekday"
            Case "hh" : w = "hour"
            Case "mi", "n" : w = "minute"
            Case "ss", "s" : w = "second"
            Case "ms" : w = "millisecond"
        End Select
        Return New Tok(TokKind.Str, Nothing, w)
    End Function

    Private Function DateStyleFormat(style As String) As String
        Select Case style
            Case "20", "120" : Return "YYYY-MM-DD HH24:MI:SS"
            Case "21", "121", "25" : Return "YYYY-MM-DD HH24:MI:SS.MS"
            Case "23" : Return "YYYY-MM-DD"
            Case "112" : Return "YYYYMMDD"
            Case "8", "108" : Return "HH24:MI:SS"
            Case "102" : Return "YYYY.MM.DD"
            Case "111" : Return "YYYY/MM/DD"
            Case "101" : Return "MM/DD/YYYY"
            Case "103" : Return "DD/MM/YYYY"
            Case "104" : Return "DD.MM.YYYY"
            Case "126" : Return "YYYY-MM-DD""T""HH24:MI:SS.MS"
        End Select
        ' Any other style, such as 100 or 110, yields Nothing, so CONVERT falls back to a plain
        ' CAST with no formatting, while SQL Server formats each documented style.
        Return Nothing
    End Function

    ''' <summary>The statement-level and nested rewrites (functions, TOP, LIKE, aliases).</summary>
    Public Function Transform(seq As List(Of Tok), ctx As TransContext, top As Boolean) As List(Of Tok)
        Dim r As New List(Of Tok)
        Dim i = 0
        Dim inOrder = False
        Dim collateAt = -1
        While i < seq.Count
            Dim t = seq(i)
            ' a LIKE pattern takes collation "default" (PostgreSQL matches no patterns under public.ci)
            If collateAt >= 0 AndAlso r.Count > collateAt AndAlso Not (t.Kind = TokKind.Group AndAlso (r.Last().Kind = TokKind.Word OrElse r.Last().Kind = TokKind.Name)) Then
                r.Add(Raw("collate ""default""")) : collateAt = -1
            End If
            Dim nxt = If(i + 1 < seq.Count, seq(i + 1), Nothing)
            ' an ORDER BY item without a direction is ascending: NULL first, as SQL Server sorts it
            If t.IsWord("order") AndAlso nxt IsNot Nothing AndAlso nxt.IsWord("by") Then inOrder = True
            If inOrder AndAlso (t.IsOp(",") OrElse t.IsWord("union")) Then
                NullsFirstUnlessDirected(r) : inOrder = t.IsOp(",")
            End If
            ' function calls
            If (t.Kind = TokKind.Word OrElse (t.Kind = TokKind.Name AndAlso t.Parts.Count >= 1)) AndAlso nxt IsNot Nothing AndAlso nxt.Kind = TokKind.Group Then
                Dim fname = If(t.Kind = TokKind.Word, t.Text, t.Parts.Last().IdentName)
                Dim lname = AsciiLower(fname)
                Dim args = SplitArgs(nxt.Items)
                Dim handled = True
                Select Case lname
                    Case "convert"
                        If args.Count >= 2 Then
                            Dim typ = MapType(args(0), True)
                            Dim x = Transform(args(1), ctx, False)
                            Dim fmt As String = Nothing
                            If args.Count >= 3 AndAlso args(2).Count = 1 Then fmt = DateStyleFormat(args(2)(0).Text)
                            If fmt IsNot Nothing AndAlso TypeCategory(typ) = "s"c Then
                                Dim len = 30
                                Dim m = System.Text.RegularExpressions.Regex.Match(typ, "\((\d+)\)")
                                If m.Success Then len = Integer.Parse(m.Groups(1).Value)
                                r.Add(Raw("left(to_char(CAST(")) : r.AddRange(x) : r.Add(Raw(" AS timestamp), '" & fmt & "'), " & len & ")"))
                            Else
                                r.Add(Raw("CAST(")) : r.AddRange(x) : r.Add(Raw(" AS " & typ & ")"))
                            End If
                        Else
                            handled = False
                        End If
                    Case "cast"
                        Dim items = nxt.Items
                        Dim asPos = items.FindLastIndex(Function(z) z.IsWord("as"))
                        If asPos > 0 Then
                            Dim typ = MapType(items.Skip(asPos + 1).ToList(), True)
                            r.Add(Raw("CAST(")) : r.AddRange(Transform(items.Take(asPos).ToList(), ctx, False)) : r.Add(Raw(" AS " & typ & ")"))
                        Else
                            handled = False
                        End If
                    Case "datediff", "dateadd", "datepart", "datename"
                        If args.Count >= 2 AndAlso args(0).Count = 1 Then
                            args(0) = New List(Of Tok) From {DatePartWord(args(0)(0))}
                            For k = 1 To args.Count - 1 : args(k) = Transform(args(k), ctx, False) : Next
                            r.Add(New Tok(TokKind.Word, lname))
                            r.Add(New Tok(TokKind.Group, Nothing) With {.Items = JoinArgs(args)})
                        Else
                            handled = False
                        End If
                    Case "char", "nchar"
                        r.Add(New Tok(TokKind.Word, "chr")) : r.Add(New Tok(TokKind.Group, Nothing) With {.Items = Transform(nxt.Items, ctx, False)})
                    Case "newid"
                        ' gen_random_uuid gives lower-case hex text, while SQL Server turns a
                        ' NEWID value into upper-case text when it converts it to a string.
                        r.Add(Raw("gen_random_uuid()::varchar(36)"))
                    Case "replace"
                        r.Add(Raw("public.ts_replace")) : r.Add(New Tok(TokKind.Group, Nothing) With {.Items = Transform(nxt.Items, ctx, False)})
                    Case "replicate"
                        ' With a negative count, repeat returns an empty string, while SQL
                        ' Server's REPLICATE returns NULL.
                        r.Add(New Tok(TokKind.Word, "repeat")) : r.Add(New Tok(TokKind.Group, Nothing) With {.Items = Transform(nxt.Items, ctx, False)})
                    Case Else
                        Dim fn = EngineRoutines.FindFunction(fname)
                        If fn IsNot Nothing AndAlso (t.Kind = TokKind.Name OrElse Not IsBuiltin(lname)) Then
                            r.Add(Raw(EmitIdent(New Tok(TokKind.QIdent, Nothing, fn.Schema)) & "." & EmitIdent(New Tok(TokKind.QIdent, Nothing, fn.Name))))
                            Dim outArgs As New List(Of List(Of Tok))
                            For k = 0 To args.Count - 1
                                Dim a = Transform(args(k), ctx, False)
                                If k < fn.Params.Count Then
                                    a.Insert(0, Raw("CAST(")) : a.Add(Raw(" AS " & fn.Params(k).PgType & ")"))
                                End If
                                outArgs.Add(a)
                            Next
                            r.Add(New Tok(TokKind.Group, Nothing) With {.Items = JoinArgs(outArgs)})
                        Else
                            handled = False
                        End If
                End Select
                If handled Then i += 2 : Continue While
            End If
            If t.Kind = TokKind.Group Then
                r.Add(New Tok(TokKind.Group, Nothing) With {.Items = Transform(t.Items, ctx, False)})
                i += 1 : Continue While
            End If
            ' LIKE: case-insensitive; [..] classes through a regular expression
            If t.IsWord("like") Then
                If nxt IsNot Nothing AndAlso nxt.Kind = TokKind.Str AndAlso nxt.Value.Contains("["c) Then
                    Dim negate = r.Count > 0 AndAlso r.Last().IsWord("not")
                    If negate Then r.RemoveAt(r.Count - 1)
                    r.Add(Raw(If(negate, "!~*", "~*")))
                    r.Add(New Tok(TokKind.Str, Nothing, LikeToRegex(nxt.Value))) : r.Add(Raw("collate ""default"""))
                    i += 2 : Continue While
                End If
                r.Add(Raw("ilike"))
                If nxt IsNot Nothing AndAlso nxt.Kind = TokKind.Str AndAlso nxt.Value.Contains("\"c) Then
                    r.Add(nxt) : r.Add(Raw("collate ""default"" escape ''")) : i += 2 : Continue While
                End If
                collateAt = r.Count
                i += 1 : Continue While
            End If
            ' agg(x, sep) WITHIN GROUP (ORDER BY y) -> agg(x, sep ORDER BY y)
            If t.IsWord("within") AndAlso nxt IsNot Nothing AndAlso nxt.IsWord("group") AndAlso i + 2 < seq.Count AndAlso
                    seq(i + 2).Kind = TokKind.Group AndAlso r.Count > 0 AndAlso r.Last().Kind = TokKind.Group Then
                r.Last().Items.AddRange(Transform(seq(i + 2).Items, ctx, False))
                i += 3 : Continue While
            End If
            ' SQL Server sorts NULL lowest: last when descending, first when ascending
            If t.IsWord("desc") OrElse t.IsWord("asc") Then
                r.Add(t) : r.Add(Raw(If(t.IsWord("desc"), "nulls last", "nulls first"))) : i += 1 : Continue While
            End If
            ' as 'alias'
            If t.IsWord("as") AndAlso nxt IsNot Nothing AndAlso nxt.Kind = TokKind.Str Then
                r.Add(t) : r.Add(New Tok(TokKind.QIdent, Nothing, nxt.Value))
                i += 2 : Continue While
            End If
            r.Add(t) : i += 1
        End While
        If collateAt >= 0 AndAlso r.Count > collateAt Then r.Add(Raw("collate ""default"""))
        If inOrder Then NullsFirstUnlessDirected(r)
        r = ApplyTopAndUnion(r, top)
        Return r
    End Function

    Private Sub NullsFirstUnlessDirected(r As List(Of Tok))
        Dim last = If(r.Count > 0, r.Last(), Nothing)
        If last IsNot Nothing AndAlso Not (last.Kind = TokKind.Op AndAlso last.Text.StartsWith("nulls ")) Then r.Add(Raw("nulls first"))
    End Sub

    Private ReadOnly Builtins As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "isnull", "len", "left", "right", "sum", "count", "max", "min", "avg", "substring", "replace", "upper", "lower",
        "ltrim", "rtrim", "abs", "round", "floor", "ceiling", "getdate", "exists"}

    Private Function IsBuiltin(lname As String) As Boolean
        Return Builtins.Contains(lname)
    End Function

    Private Function LikeToRegex(p As String) As String
        Dim sb As New StringBuilder("^")
        Dim i = 0
        While i < p.Length
            Dim c = p(i)
            If c = "%"c Then
                sb.Append(".*")
            ElseIf c = "_"c Then
                sb.Append(".")
            ElseIf c = "["c Then
                Dim j = p.IndexOf("]"c, i + 1)
                If j < 0 Then sb.Append("\[") Else sb.Append("[").Append(p.Substring(i + 1, j - i - 1).Replace("\", "\\")).Append("]") : i = j
            ElseIf "\.^$*+?(){}|]".IndexOf(c) >= 0 Then
                sb.Append("\"c).Append(c)
            Else
                sb.Append(c)
            End If
            i += 1
        End While
        Return sb.Append("$").ToString()
    End Function

    ''' <summary>TOP n -> LIMIT n per SELECT; UNION branches with a limit are parenthesised; a trailing ORDER BY of a
    ''' union loses its qualifiers; select-list aliases of the outermost select keep their case.</summary>
    Private Function ApplyTopAndUnion(seq As List(Of Tok), top As Boolean) As List(Of Tok)
        Dim firstSel = seq.FindIndex(Function(t) t.IsWord("select"))
        If firstSel < 0 Then Return seq
        Dim prefix = seq.Take(firstSel).ToList()
        Dim branches As New List(Of List(Of Tok))
        Dim seps As New List(Of List(Of Tok))
        Dim cur As New List(Of Tok)
        Dim i = firstSel
        While i < seq.Count
            Dim t = seq(i)
            If t.IsWord("union", "except", "intersect") Then
                branches.Add(cur) : cur = New List(Of Tok)
                Dim sep As New List(Of Tok) From {t}
                If i + 1 < seq.Count AndAlso seq(i + 1).IsWord("all", "distinct") Then sep.Add(seq(i + 1)) : i += 1
                seps.Add(sep)
                i += 1 : Continue While
            End If
            cur.Add(t) : i += 1
        End While
        branches.Add(cur)
        ' trailing ORDER BY of a union
        Dim tail As New List(Of Tok)
        If branches.Count > 1 Then
            Dim last = branches.Last()
            Dim ob = -1
            For k = 0 To last.Count - 2
                If last(k).IsWord("order") AndAlso last(k + 1).IsWord("by") Then ob = k
            Next
            If ob >= 0 Then
                tail = last.Skip(ob).ToList() : last.RemoveRange(ob, last.Count - ob)
                For k = 0 To tail.Count - 1
                    If tail(k).Kind = TokKind.Name AndAlso tail(k).Parts.Count > 1 Then tail(k) = New Tok(TokKind.Name, Nothing) With {.Parts = New List(Of Tok) From {tail(k).Parts.Last()}}
                Next
            End If
            ' '' in a select list next to other branches: NULL takes any branch's type
            For Each b In branches
                For k = 1 To b.Count - 1
                    If b(k).Kind = TokKind.Str AndAlso b(k).Value = "" AndAlso (b(k - 1).IsWord("select") OrElse b(k - 1).IsOp(",")) AndAlso
                       (k + 1 >= b.Count OrElse b(k + 1).IsOp(",") OrElse b(k + 1).IsWord("as") OrElse b(k + 1).Kind = TokKind.QIdent OrElse b(k + 1).Kind = TokKind.Name OrElse b(k + 1).Kind = TokKind.Word) Then
                        ' A bare '' in a union branch's select list comes back as NULL here, while
                        ' SQL Server returns the empty string.
                        b(k) = New Tok(TokKind.Word, "NULL")
                    End If
                Next
            Next
        End If
        Dim keptAliases As New Dictionary(Of String, String)
        Dim out As New List(Of Tok)(prefix)
        For bi = 0 To branches.Count - 1
            Dim b = branches(bi)
            Dim limit As List(Of Tok) = Nothing
            If b.Count > 0 AndAlso b(0).IsWord("select") Then
                Dim k = 1
                If k < b.Count AndAlso b(k).IsWord("distinct", "all") Then k += 1
                If k + 1 < b.Count AndAlso b(k).IsWord("top") Then
                    limit = New List(Of Tok) From {Raw("limit"), b(k + 1)}
                    Dim cnt = 2
                    ' PERCENT is dropped along with TOP, so TOP 10 PERCENT limits the result to 10
                    ' rows here, not to a tenth of the rows as in SQL Server.
                    If k + 2 < b.Count AndAlso b(k + 2).IsWord("percent") Then cnt = 3
                    b.RemoveRange(k, cnt)
                End If
                If top Then MarkAliases(b, keptAliases)
            End If
            If limit IsNot Nothing Then b.AddRange(limit)
            If bi > 0 Then out.AddRange(seps(bi - 1))
            If branches.Count > 1 AndAlso (limit IsNot Nothing OrElse b.Any(Function(z) z.IsWord("order"))) Then
                out.Add(New Tok(TokKind.Group, Nothing) With {.Items = b})
            Else
                out.AddRange(b)
            End If
        Next
        ' ORDER BY names that refer to kept aliases
        Dim refs = If(tail.Count > 0, tail, out)
        If keptAliases.Count > 0 Then
            Dim inOrder = False
            For k = 0 To refs.Count - 1
                If refs(k).IsWord("order") Then inOrder = True
                If inOrder AndAlso ((refs(k).Kind = TokKind.Name AndAlso refs(k).Parts.Count = 1) OrElse refs(k).Kind = TokKind.Word) Then
                    Dim nm = AsciiLower(If(refs(k).Kind = TokKind.Word, refs(k).Text, refs(k).Parts(0).IdentName))
                    If keptAliases.ContainsKey(nm) Then refs(k) = New Tok(TokKind.QIdent, Nothing, keptAliases(nm)) With {.KeepCase = True}
                End If
            Next
        End If
        out.AddRange(tail)
        Return out
    End Function

    Private Sub MarkAliases(b As List(Of Tok), kept As Dictionary(Of String, String))
        For k = 1 To b.Count - 1
            Dim t = b(k)
            If t.Kind = TokKind.Word AndAlso ClauseWords.Contains(t.Text) Then Exit For
            Dim isQ = t.Kind = TokKind.QIdent OrElse (t.Kind = TokKind.Name AndAlso t.Parts.Count = 1 AndAlso t.Parts(0).Kind = TokKind.QIdent)
            If Not isQ Then Continue For
            Dim prev = b(k - 1)
            Dim isAlias = prev.IsWord("as") OrElse
                (prev.Kind = TokKind.Group OrElse prev.Kind = TokKind.Name OrElse prev.Kind = TokKind.Num OrElse prev.Kind = TokKind.Str OrElse prev.Kind = TokKind.Var OrElse
                 (prev.Kind = TokKind.Word AndAlso Not NotAliasPrev.Contains(prev.Text)) OrElse (prev.Kind = TokKind.Op AndAlso prev.Text.EndsWith(")")))
            If prev.IsOp(",") Then isAlias = False
            If Not isAlias Then Continue For
            Dim q = If(t.Kind = TokKind.QIdent, t, t.Parts(0))
            Dim nq As New Tok(TokKind.QIdent, Nothing, q.Value) With {.KeepCase = True}
            b(k) = nq
            kept(AsciiLower(q.Value)) = q.Value
        Next
    End Sub

    ' ---------------------------------------------------------------- implicit conversions of literals

    ''' <summary>'' (and 'True'/'False') written into or compared with numeric/date columns, as SQL Server converts them.</summary>
    Private Sub FixLiteralsForColumns(seq As List(Of Tok), ctx As TransContext)
        If seq.Count < 3 Then Return
        Dim target As Tok = Nothing
        If seq(0).IsWord("insert") Then
            target = seq.FirstOrDefault(Function(t) t.Kind = TokKind.Name OrElse (t.Kind = TokKind.Word AndAlso Not t.IsWord("insert", "into")))
            Dim ti = seq.IndexOf(target)
            If target IsNot Nothing AndAlso ti >= 0 Then
                Dim cols As List(Of String)
                Dim vi = seq.FindIndex(Function(t) t.IsWord("values"))
                If ti + 1 < seq.Count AndAlso seq(ti + 1).Kind = TokKind.Group AndAlso ti + 1 < vi Then
                    cols = SplitArgs(seq(ti + 1).Items).Select(Function(a) If(a.Count = 1, ColName(a(0)), "")).ToList()
                Else
                    cols = EngineCatalog.Columns(ctx.Schema, TableNameOf(target)).Select(Function(c) c.Key).ToList()
                End If
                If vi >= 0 Then
                    For gi = vi + 1 To seq.Count - 1
                        If seq(gi).Kind <> TokKind.Group Then Continue For
                        Dim vals = SplitArgs(seq(gi).Items)
                        For k = 0 To Math.Min(vals.Count, cols.Count) - 1
                            If vals(k).Count = 1 Then vals(k)(0) = FixLiteral(vals(k)(0), EngineCatalog.ColumnType(ctx.Schema, TableNameOf(target), cols(k)))
                        Next
                        seq(gi).Items = JoinArgs(vals)
                    Next
                End If
            End If
            Return
        End If
        Dim tables As New List(Of String)
        CollectTables(seq, tables)
        FixComparisons(seq, ctx, tables)
    End Sub

    Private Sub CollectTables(seq As List(Of Tok), tables As List(Of String))
        For k = 0 To seq.Count - 1
            If seq(k).Kind = TokKind.Group Then CollectTables(seq(k).Items, tables) : Continue For
            If k + 1 < seq.Count AndAlso seq(k).IsWord("from", "join", "update", "into") AndAlso (seq(k + 1).Kind = TokKind.Name OrElse seq(k + 1).Kind = TokKind.Word) Then
                tables.Add(TableNameOf(seq(k + 1)))
            End If
        Next
    End Sub

    Private Sub FixComparisons(seq As List(Of Tok), ctx As TransContext, tables As List(Of String))
        For k = 0 To seq.Count - 1
            Dim t = seq(k)
            If t.Kind = TokKind.Group Then FixComparisons(t.Items, ctx, tables) : Continue For
            If t.IsWord("between") AndAlso k > 0 AndAlso k + 3 < seq.Count AndAlso IsColumnRef(seq(k - 1)) AndAlso seq(k + 2).IsWord("and") Then
                Dim ty = ColType(ctx, tables, seq(k - 1))
                seq(k + 1) = FixLiteral(seq(k + 1), ty)
                seq(k + 3) = FixLiteral(seq(k + 3), ty)
                Continue For
            End If
            If t.Kind <> TokKind.Op OrElse Not (t.Text = "=" OrElse t.Text = "<>" OrElse t.Text = "!=" OrElse t.Text = ">" OrElse t.Text = "<" OrElse t.Text = ">=" OrElse t.Text = "<=") Then Continue For
            If k = 0 OrElse k + 1 >= seq.Count Then Continue For
            Dim a = seq(k - 1), b = seq(k + 1)
            ' = and <> ignore trailing blanks (版号 = 'A1 ' finds A1)
            If (t.Text = "=" OrElse t.Text = "<>") AndAlso b.Kind = TokKind.Str AndAlso b.Value IsNot Nothing AndAlso IsColumnRef(a) Then b = New Tok(TokKind.Str, b.Text, b.Value.TrimEnd(" "c)) : seq(k + 1) = b
            If b.Kind = TokKind.Str AndAlso IsColumnRef(a) AndAlso (k + 2 >= seq.Count OrElse Not IsArith(seq(k + 2))) Then
                seq(k + 1) = FixLiteral(b, ColType(ctx, tables, a))
            ElseIf a.Kind = TokKind.Str AndAlso IsColumnRef(b) AndAlso (k < 2 OrElse Not IsArith(seq(k - 2))) Then
                seq(k - 1) = FixLiteral(a, ColType(ctx, tables, b))
            End If
        Next
    End Sub

    Private Function IsArith(t As Tok) As Boolean
        Return t.Kind = TokKind.Op AndAlso (t.Text = "+" OrElse t.Text = "-" OrElse t.Text = "*" OrElse t.Text = "/")
    End Function

    Private Function IsColumnRef(t As Tok) As Boolean
        Return t.Kind = TokKind.Name OrElse (t.Kind = TokKind.Word AndAlso Not NotAliasPrev.Contains(t.Text))
    End Function

    Private Function ColName(t As Tok) As String
        If t.Kind = TokKind.Name Then Return AsciiLower(t.Parts.Last().IdentName)
        Return AsciiLower(t.IdentName)
    End Function

    Private Function TableNameOf(t As Tok) As String
        If t Is Nothing Then Return ""
        Return ColName(t)
    End Function

    Private Function ColType(ctx As TransContext, tables As List(Of String), col As Tok) As String
        Dim c = ColName(col)
        For Each tn In tables
            Dim ty = EngineCatalog.ColumnType(ctx.Schema, tn, c)
            If ty IsNot Nothing Then Return ty
        Next
        Return EngineCatalog.ColumnTypeAnyTable(ctx.Schema, c)
    End Function

    Private Function FixLiteral(v As Tok, pgType As String) As Tok
        If v.Kind <> TokKind.Str OrElse pgType Is Nothing Then Return v
        Dim cat = TypeCategory(pgType)
        Dim s = v.Value.Trim()
        If cat = "n"c Then
            ' '' becomes 0 for every numeric column, and 'True' or 'False' becomes 1 or 0. SQL
            ' Server gives 0 from '' for int and float but raises a conversion error for decimal
            ' and numeric. It accepts 'True' and 'False' only for bit and fails for int.
            If s = "" Then Return New Tok(TokKind.Num, "0")
            If String.Equals(s, "true", StringComparison.OrdinalIgnoreCase) Then Return New Tok(TokKind.Num, "1")
            If String.Equals(s, "false", StringComparison.OrdinalIgnoreCase) Then Return New Tok(TokKind.Num, "0")
        ElseIf cat = "d"c Then
            If s = "" Then Return New Tok(TokKind.Str, Nothing, "1900-01-01")
        End If
        Return v
    End Function

    ' ---------------------------------------------------------------- DDL

    Private Function TranslateCreateTable(seq As List(Of Tok), ctx As TransContext) As String
        Dim nameTok = seq(2)
        Dim isTemp = nameTok.Kind = TokKind.Temp OrElse (nameTok.Kind = TokKind.Name AndAlso nameTok.Parts.Last().Kind = TokKind.Temp)
        Dim grp = If(seq.Count > 3 AndAlso seq(3).Kind = TokKind.Group, seq(3), Nothing)
        If grp Is Nothing Then Throw New Exception("Incorrect syntax near 'create table'.")
        Dim items As New List(Of String)
        For Each def In SplitArgs(grp.Items)
            If def.Count = 0 Then Continue For
            Dim k = 0
            If def(0).IsWord("constraint") Then k = 2
            If k >= def.Count Then Continue For
            Dim head = def(k)
            If head.IsWord("primary", "unique") Then
                Dim g = def.Skip(k).FirstOrDefault(Function(z) z.Kind = TokKind.Group)
                If g IsNot Nothing Then items.Add(If(head.IsWord("primary"), "primary key", "unique") & " (" & String.Join(", ", SplitArgs(g.Items).Select(Function(a) EmitIdent(FirstIdent(a)))) & ")")
                Continue For
            End If
            ' Foreign key and check constraints and inline index definitions are skipped, so
            ' nothing enforces or creates them, unlike SQL Server.
            If head.IsWord("foreign", "check", "index") Then Continue For
            items.Add(TranslateColumnDef(def, ctx))
        Next
        Return "create " & If(isTemp, "temp ", "") & "table " & Emit({nameTok}, ctx) & " (" & String.Join(", ", items) & ")"
    End Function

    Private Function FirstIdent(a As List(Of Tok)) As Tok
        Dim t = a(0)
        If t.Kind = TokKind.Name Then Return t.Parts.Last()
        Return t
    End Function

    Private Function TranslateColumnDef(def As List(Of Tok), ctx As TransContext) As String
        Engine.RecordName(FirstIdent(def).IdentName)
        Dim sb As New StringBuilder(EmitIdent(FirstIdent(def)))
        Dim k = 1
        Dim typeToks As New List(Of Tok)
        If k < def.Count Then typeToks.Add(def(k)) : k += 1
        If k < def.Count AndAlso def(k).Kind = TokKind.Group Then typeToks.Add(def(k)) : k += 1
        Dim pgType = MapType(typeToks, False)
        sb.Append(" ").Append(pgType)
        ' text compares as the library's CI collation does (compat.sql's public.ci)
        If pgType = "text" OrElse pgType.StartsWith("varchar") Then sb.Append(" collate public.ci")
        While k < def.Count
            Dim t = def(k)
            If t.IsWord("identity") Then
                ' The column is made "by default" identity, which accepts explicit values on
                ' insert. SQL Server refuses them unless IDENTITY_INSERT is on.
                sb.Append(" generated by default as identity")
                If k + 1 < def.Count AndAlso def(k + 1).Kind = TokKind.Group Then
                    Dim a = SplitArgs(def(k + 1).Items)
                    If a.Count = 2 Then sb.Append(" (start with " & Emit(a(0), ctx) & " increment by " & Emit(a(1), ctx) & ")")
                    k += 1
                End If
            ElseIf t.IsWord("constraint") Then
                k += 1
            ElseIf t.IsWord("default") AndAlso k + 1 < def.Count Then
                Dim e As New List(Of Tok) From {def(k + 1)}
                k += 1
                If def(k).Kind = TokKind.Word AndAlso k + 1 < def.Count AndAlso def(k + 1).Kind = TokKind.Group Then e.Add(def(k + 1)) : k += 1
                sb.Append(" default ").Append(Emit(Transform(e, ctx, False), ctx))
            ElseIf t.IsWord("not", "null", "primary", "key", "unique") Then
                sb.Append(" ").Append(t.Lower)
            ElseIf t.IsWord("references", "check", "foreign") Then
                Exit While
            End If
            k += 1
        End While
        Return sb.ToString()
    End Function

    Private Function TranslateCreateIndex(seq As List(Of Tok), ctx As TransContext) As String
        Dim unique = seq.Take(4).Any(Function(t) t.IsWord("unique"))
        Dim onPos = seq.FindIndex(Function(t) t.IsWord("on"))
        If onPos < 0 OrElse onPos + 2 >= seq.Count Then Return ""
        Dim g = seq(onPos + 2)
        If g.Kind <> TokKind.Group Then Return ""
        ' The index name is dropped, and only the first identifier of each key item is kept. Sort
        ' directions, INCLUDE columns and filters are lost, and SQL Server keeps all of them.
        Return "create " & If(unique, "unique ", "") & "index on " & Emit({seq(onPos + 1)}, ctx) & " (" &
            String.Join(", ", SplitArgs(g.Items).Select(Function(a) EmitIdent(FirstIdent(a)))) & ")"
    End Function

    Private Function TranslateAlterTable(seq As List(Of Tok), ctx As TransContext) As String
        ' alter table T add [constraint X] default (v) for col
        Dim d = seq.FindIndex(Function(t) t.IsWord("default"))
        Dim f = seq.FindIndex(Function(t) t.IsWord("for"))
        If d > 0 AndAlso f > d AndAlso f + 1 < seq.Count Then
            Return "alter table " & Emit({seq(2)}, ctx) & " alter column " & EmitIdent(FirstIdent(New List(Of Tok) From {seq(f + 1)})) &
                " set default " & Emit(Transform(seq.Skip(d + 1).Take(f - d - 1).ToList(), ctx, False), ctx)
        End If
        ' Adding a foreign key or check constraint, or a NOCHECK clause, translates to an empty
        ' statement, so SQL Server's constraint checking does not happen here.
        If seq.Any(Function(t) t.IsWord("foreign", "check", "nocheck")) Then Return ""
        Return Nothing
    End Function
End Module
