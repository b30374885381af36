' SQL Server stand-in: server routines of db/routines_*.sql. Procedures are kept (public.ts_routines) and interpreted;
' scalar and inline table functions become PostgreSQL SQL functions. Also the column-type catalog the translator uses.
Imports Npgsql

Public Class ParamInfo
    Public Name As String             ' with @, as declared
    Public TsqlType As String
    Public PgType As String
    Public DefaultToks As List(Of Tok)
End Class

Public Class RoutineInfo
    Public Schema As String
    Public Name As String             ' lower-case
    Public Kind As String             ' P, FN (scalar), IF (inline table)
    Public Params As New List(Of ParamInfo)
    Public Body As List(Of Stmt)
    Public ReturnToks As List(Of Tok)
    Public Expr As List(Of Tok)
End Class

Public Module EngineRoutines
    Private ReadOnly Routines As New Dictionary(Of String, RoutineInfo)(StringComparer.OrdinalIgnoreCase)

    Public Function FindFunction(name As String) As RoutineInfo
        SyncLock Routines
            Dim r As RoutineInfo = Nothing
            If Routines.TryGetValue(AsciiLower(name), r) AndAlso r.Kind <> "P" Then Return r
        End SyncLock
        Return Nothing
    End Function

    Public Function FindProcedure(name As String) As RoutineInfo
        SyncLock Routines
            Dim r As RoutineInfo = Nothing
            If Routines.TryGetValue(AsciiLower(name), r) AndAlso r.Kind = "P" Then Return r
        End SyncLock
        Return Nothing
    End Function

    ''' <summary>Parses CREATE PROCEDURE / CREATE FUNCTION (flat tokens).</summary>
    Public Function Parse(toks As List(Of Tok), schema As String) As RoutineInfo
        Dim r As New RoutineInfo With {.Schema = schema}
        Dim k = 1
        If toks(k).IsWord("or") Then k += 2
        Dim isProc = toks(k).IsWord("proc", "procedure")
        k += 1
        Dim lastName As String = Nothing
        While k < toks.Count AndAlso (toks(k).Kind = TokKind.Word OrElse toks(k).Kind = TokKind.QIdent OrElse toks(k).IsOp("."))
            If Not toks(k).IsOp(".") Then
                If lastName IsNot Nothing AndAlso Not toks(k - 1).IsOp(".") Then Exit While
                lastName = toks(k).IdentName
            End If
            k += 1
        End While
        r.Name = AsciiLower(lastName)
        ' parameters: in parentheses, or (procedures) up to AS
        Dim paramToks As New List(Of Tok)
        If k < toks.Count AndAlso toks(k).IsOp("(") Then
            Dim depth = 0
            k += 1
            While k < toks.Count
                If toks(k).IsOp("(") Then depth += 1
                If toks(k).IsOp(")") Then
                    If depth = 0 Then k += 1 : Exit While
                    depth -= 1
                End If
                paramToks.Add(toks(k)) : k += 1
            End While
        Else
            While k < toks.Count AndAlso Not toks(k).IsWord("as", "returns", "with")
                paramToks.Add(toks(k)) : k += 1
            End While
        End If
        For Each part In EngineBatch.SplitTop(paramToks, 0)
            If part.Count = 0 OrElse part(0).Kind <> TokKind.Var Then Continue For
            Dim p As New ParamInfo With {.Name = part(0).Text}
            Dim j = 1
            If j < part.Count AndAlso part(j).IsWord("as") Then j += 1
            Dim typeToks As New List(Of Tok)
            While j < part.Count AndAlso Not part(j).IsOp("=") AndAlso Not part(j).IsWord("output", "out", "readonly")
                typeToks.Add(part(j)) : j += 1
            End While
            p.TsqlType = String.Join("", typeToks.Select(Function(x) If(x.Kind = TokKind.QIdent, x.Value, x.ToString())))
            p.PgType = MapType(Structure_(typeToks), False)
            If j < part.Count AndAlso part(j).IsOp("=") Then
                p.DefaultToks = part.Skip(j + 1).TakeWhile(Function(x) Not x.IsWord("output", "out", "readonly")).ToList()
            End If
            r.Params.Add(p)
        Next
        If isProc Then
            r.Kind = "P"
            While k < toks.Count AndAlso Not toks(k).IsWord("as") : k += 1 : End While
            r.Body = New StmtParser(toks.Skip(k + 1).ToList()).ParseAll(False)
            Return r
        End If
        ' function: RETURNS type AS ...
        If k >= toks.Count OrElse Not toks(k).IsWord("returns") Then Throw New Exception("Incorrect syntax in CREATE FUNCTION " & r.Name & ".")
        k += 1
        Dim ret As New List(Of Tok)
        While k < toks.Count AndAlso Not toks(k).IsWord("as")
            ret.Add(toks(k)) : k += 1
        End While
        k += 1
        r.ReturnToks = ret
        ' Only a bare RETURNS TABLE counts as an inline table function here; RETURNS @t TABLE
        ' (...) is classed FN, unlike SQL Server, which makes it a multi-statement table-valued
        ' function.
        r.Kind = If(ret.Count = 1 AndAlso ret(0).IsWord("table"), "IF", "FN")
        Dim body = toks.Skip(k).ToList()
        If body.Count > 0 AndAlso body(0).IsWord("begin") Then
            Dim rp = body.FindIndex(Function(x) x.IsWord("return"))
            Dim ep = body.FindLastIndex(Function(x) x.IsWord("end"))
            ' Only the expression after the first RETURN is kept, and any statements before it in
            ' BEGIN...END are discarded without an error, whereas SQL Server runs the whole body
            ' of a multi-statement scalar function.
            If rp < 0 OrElse ep < rp Then Throw New Exception("Only RETURN (expression) is supported in function " & r.Name & ".")
            body = body.Skip(rp + 1).Take(ep - rp - 1).ToList()
        ElseIf body.Count > 0 AndAlso body(0).IsWord("return") Then
            body = body.Skip(1).ToList()
        End If
        While body.Count > 0 AndAlso body.Last().IsOp(";") : body.RemoveAt(body.Count - 1) : End While
        If r.Kind = "IF" AndAlso body.Count >= 2 AndAlso body(0).IsOp("(") AndAlso body.Last().IsOp(")") AndAlso MatchingClose(body, 0) = body.Count - 1 Then
            body = body.Skip(1).Take(body.Count - 2).ToList()
        End If
        r.Expr = body
        Return r
    End Function

    Private Function MatchingClose(toks As List(Of Tok), open As Integer) As Integer
        Dim depth = 0
        For i = open To toks.Count - 1
            If toks(i).IsOp("(") Then depth += 1
            If toks(i).IsOp(")") Then
                depth -= 1
                If depth = 0 Then Return i
            End If
        Next
        Return -1
    End Function

    Private Sub Register(r As RoutineInfo)
        SyncLock Routines
            Routines(r.Name) = r
        End SyncLock
    End Sub

    Private Function Exec(ctx As ExecCtx, sql As String) As Integer
        Using cmd As New NpgsqlCommand(sql, ctx.S.Connection, ctx.S.Transaction)
            Return cmd.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>CREATE PROCEDURE/FUNCTION in a batch: keeps the source and parameters, makes PostgreSQL functions.</summary>
    Public Sub CreateRoutine(ctx As ExecCtx, toks As List(Of Tok))
        Dim r = Parse(toks, ctx.Schema)
        If r.Kind <> "P" Then CreatePgFunction(ctx, r)
        Dim source = ctx.BatchText
        ' An existing routine with the same name is deleted and replaced without an error, unlike
        ' SQL Server, where plain CREATE on an existing object fails and only CREATE OR ALTER or
        ' ALTER replaces it.
        For Each del In {"delete from public.ts_params where routine_id in (select id from public.ts_routines where name = $1)", "delete from public.ts_routines where name = $1"}
            Using cmd As New NpgsqlCommand(del, ctx.S.Connection, ctx.S.Transaction)
                cmd.Parameters.Add(New NpgsqlParameter With {.Value = r.Name})
                cmd.ExecuteNonQuery()
            End Using
        Next
        Dim id As Integer
        Using cmd As New NpgsqlCommand("insert into public.ts_routines(schema_name, name, kind, source) values ($1, $2, $3, $4) returning id", ctx.S.Connection, ctx.S.Transaction)
            For Each v In New Object() {r.Schema, r.Name, r.Kind, source}
                cmd.Parameters.Add(New NpgsqlParameter With {.Value = v})
            Next
            id = CInt(cmd.ExecuteScalar())
        End Using
        For i = 0 To r.Params.Count - 1
            Using cmd As New NpgsqlCommand("insert into public.ts_params(routine_id, ordinal, name, type) values ($1, $2, $3, $4)", ctx.S.Connection, ctx.S.Transaction)
                For Each v In New Object() {id, i + 1, r.Params(i).Name, r.Params(i).TsqlType}
                    cmd.Parameters.Add(New NpgsqlParameter With {.Value = v})
                Next
                cmd.ExecuteNonQuery()
            End Using
        Next
        Register(r)
        ctx.Sink.SendDone(0, False)
    End Sub

    Private Function QuoteIdent(name As String) As String
        Return """" & name.Replace("""", """""") & """"
    End Function

    Private Sub CreatePgFunction(ctx As ExecCtx, r As RoutineInfo)
        Dim byPos As Func(Of String, String) =
            Function(n)
                Dim i = r.Params.FindIndex(Function(p) String.Equals(p.Name, n, StringComparison.OrdinalIgnoreCase))
                If i < 0 Then Throw New Exception("Must declare the scalar variable """ & n & """ in function " & r.Name & ".")
                Return "$" & (i + 1)
            End Function
        Dim asNull As Func(Of String, String) =
            Function(n)
                Dim i = r.Params.FindIndex(Function(p) String.Equals(p.Name, n, StringComparison.OrdinalIgnoreCase))
                If i < 0 Then Throw New Exception("Must declare the scalar variable """ & n & """ in function " & r.Name & ".")
                Return "CAST(NULL AS " & r.Params(i).PgType & ")"
            End Function
        Dim sig = QuoteIdent(r.Schema) & "." & QuoteIdent(r.Name) & "(" & String.Join(", ", r.Params.Select(Function(p) p.PgType)) & ")"
        Dim returns As String
        Dim bodySql As String
        If r.Kind = "FN" Then
            Dim sel As New List(Of Tok) From {New Tok(TokKind.Word, "select")}
            sel.AddRange(r.Expr)
            bodySql = TranslateStatement(sel, New TransContext With {.Schema = r.Schema, .Resolve = byPos, .KeepAliasCase = False})
            returns = MapType(Structure_(r.ReturnToks), False)
        Else
            bodySql = TranslateStatement(r.Expr, New TransContext With {.Schema = r.Schema, .Resolve = byPos, .KeepAliasCase = False})
            Dim probe = TranslateStatement(r.Expr, New TransContext With {.Schema = r.Schema, .Resolve = asNull, .KeepAliasCase = False})
            Exec(ctx, "drop view if exists pg_temp.ts_describe")
            Exec(ctx, "create temp view ts_describe as " & probe)
            Dim cols As New List(Of String)
            Using cmd As New NpgsqlCommand("select attname, format_type(atttypid, atttypmod) from pg_attribute where attrelid = 'pg_temp.ts_describe'::regclass and attnum > 0 order by attnum", ctx.S.Connection, ctx.S.Transaction)
                Using rd = cmd.ExecuteReader()
                    While rd.Read()
                        cols.Add(QuoteIdent(rd.GetString(0)) & " " & If(rd.GetString(1) = "unknown", "text", rd.GetString(1)))
                    End While
                End Using
            End Using
            Exec(ctx, "drop view pg_temp.ts_describe")
            returns = "table(" & String.Join(", ", cols) & ")"
        End If
        Exec(ctx, "drop function if exists " & sig & " cascade")
        Exec(ctx, "create function " & sig & " returns " & returns & " language sql stable set search_path = " & QuoteIdent(r.Schema) & ", public as $ts$ " & bodySql & " $ts$")
    End Sub

    ''' <summary>Loads the kept routines into memory (the stand-in may restart on an existing database).</summary>
    Public Sub LoadAll(conn As NpgsqlConnection)
        Dim rows As New List(Of (String, String))
        Using cmd As New NpgsqlCommand("select schema_name, source from public.ts_routines order by id", conn)
            Using rd = cmd.ExecuteReader()
                While rd.Read() : rows.Add((rd.GetString(0), rd.GetString(1))) : End While
            End Using
        End Using
        For Each row In rows
            Try
                Dim toks = Lex(row.Item2)
                Dim start = toks.FindIndex(Function(x) x.IsWord("create"))
                Register(Parse(toks.Skip(start).ToList(), row.Item1))
            Catch ex As Exception
                Console.Error.WriteLine("routine not loaded: " & ex.Message)
            End Try
        Next
    End Sub
End Module

''' <summary>Column types per schema and table (for '' into numbers/dates), read from pg_catalog and cached.</summary>
Public Module EngineCatalog
    Private ReadOnly Cache As New Dictionary(Of String, Dictionary(Of String, List(Of KeyValuePair(Of String, String))))

    Public Sub Invalidate(schema As String)
        SyncLock Cache
            Cache.Remove(schema)
        End SyncLock
    End Sub

    Private Function Tables(schema As String) As Dictionary(Of String, List(Of KeyValuePair(Of String, String)))
        SyncLock Cache
            Dim t As Dictionary(Of String, List(Of KeyValuePair(Of String, String))) = Nothing
            If Cache.TryGetValue(schema, t) Then Return t
        End SyncLock
        Dim d As New Dictionary(Of String, List(Of KeyValuePair(Of String, String)))
        Try
            Using conn As New NpgsqlConnection(Engine.ConnString)
                conn.Open()
                Using cmd As New NpgsqlCommand("select c.relname, a.attname, format_type(a.atttypid, a.atttypmod) from pg_attribute a " &
                        "join pg_class c on c.oid = a.attrelid join pg_namespace n on n.oid = c.relnamespace " &
                        "where n.nspname = $1 and c.relkind in ('r','v','p') and a.attnum > 0 and not a.attisdropped order by c.relname, a.attnum", conn)
                    cmd.Parameters.Add(New NpgsqlParameter With {.Value = schema})
                    Using rd = cmd.ExecuteReader()
                        While rd.Read()
                            Dim tn = rd.GetString(0)
                            If Not d.ContainsKey(tn) Then d(tn) = New List(Of KeyValuePair(Of String, String))
                            d(tn).Add(New KeyValuePair(Of String, String)(rd.GetString(1), rd.GetString(2)))
                        End While
                    End Using
                End Using
            End Using
        Catch
            Return d
        End Try
        SyncLock Cache
            Cache(schema) = d
        End SyncLock
        Return d
    End Function

    Public Function Columns(schema As String, table As String) As List(Of KeyValuePair(Of String, String))
        Dim t As List(Of KeyValuePair(Of String, String)) = Nothing
        If table IsNot Nothing AndAlso Tables(schema).TryGetValue(table, t) Then Return t
        Return New List(Of KeyValuePair(Of String, String))
    End Function

    Public Function ColumnType(schema As String, table As String, col As String) As String
        For Each c In Columns(schema, table)
            If c.Key = col Then Return c.Value
        Next
        Return Nothing
    End Function

    ''' <summary>The column's type when every table of the schema that has such a column agrees on its category.</summary>
    Public Function ColumnTypeAnyTable(schema As String, col As String) As String
        Dim found As String = Nothing
        For Each t In Tables(schema).Values
            For Each c In t
                If c.Key <> col Then Continue For
                If found Is Nothing Then
                    found = c.Value
                ElseIf TypeCategory(found) <> TypeCategory(c.Value) Then
                    Return Nothing
                End If
            Next
        Next
        Return found
    End Function
End Module
