' SQL Server stand-in: the T-SQL batch interpreter (statements without ';', DECLARE/SET/SELECT @v=, IF/ELSE,
' BEGIN/END, WHILE, EXEC, #temp tables, RETURN). Plain statements are translated and run on PostgreSQL.
Imports System.Data
Imports System.Globalization
Imports Npgsql
Imports NpgsqlTypes

Public Class Stmt
    Public Kind As String              ' sql, block, if, while, declare, set, exec, return, begintran, commit, rollback, break, continue, noop, routine
    Public Toks As List(Of Tok)
    Public Cond As List(Of Tok)
    Public Body As List(Of Stmt)
    Public ThenS As Stmt
    Public ElseS As Stmt
End Class

Public Class SqlVar
    Public TypeName As String          ' T-SQL type, e.g. nvarchar(50); "table" for a table variable
    Public Value As Object = DBNull.Value
End Class

Public Class ExecCtx
    Public S As Session
    Public Sink As IResultSink
    Public Schema As String
    Public Vars As New Dictionary(Of String, SqlVar)(StringComparer.OrdinalIgnoreCase)
    Public Temps As New List(Of String)
    Public Params As New List(Of NpgsqlParameter)
    Public ReturnValue As Integer
    Public Returned As Boolean
    Public BreakLoop As Boolean
    Public ContinueLoop As Boolean
    Public RowCount As Long
    Public BatchText As String
End Class

Public Class StmtParser
    Private ReadOnly t As List(Of Tok)
    Private p As Integer

    Private Shared ReadOnly Starts As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "select", "insert", "update", "delete", "declare", "set", "if", "else", "begin", "end", "while", "exec", "execute",
        "create", "drop", "return", "truncate", "commit", "rollback", "alter", "print", "raiserror", "break", "continue", "use"}

    Public Sub New(toks As List(Of Tok))
        t = toks
    End Sub

    Public Function ParseAll(implicitExec As Boolean) As List(Of Stmt)
        Dim r As New List(Of Stmt)
        SkipSemis()
        If implicitExec AndAlso p < t.Count AndAlso (t(p).Kind = TokKind.QIdent OrElse (t(p).Kind = TokKind.Word AndAlso Not Starts.Contains(t(p).Text) AndAlso Not t(p).IsWord("with"))) Then
            r.Add(New Stmt With {.Kind = "exec", .Toks = t.Skip(p).ToList()})
            Return r
        End If
        While p < t.Count
            r.Add(ParseStmt())
            SkipSemis()
        End While
        Return r
    End Function

    Private Sub SkipSemis()
        While p < t.Count AndAlso t(p).IsOp(";") : p += 1 : End While
    End Sub

    Private Function ParseStmt() As Stmt
        SkipSemis()
        If p >= t.Count Then Return New Stmt With {.Kind = "noop"}
        Dim k = t(p)
        If k.IsWord("begin") Then
            If p + 1 < t.Count AndAlso t(p + 1).IsWord("tran", "transaction") Then
                p += 2
                If p < t.Count AndAlso t(p).Kind = TokKind.Word AndAlso Not Starts.Contains(t(p).Text) Then p += 1
                Return New Stmt With {.Kind = "begintran"}
            End If
            p += 1
            Dim blk As New Stmt With {.Kind = "block", .Body = New List(Of Stmt)}
            While True
                SkipSemis()
                If p >= t.Count Then Throw New Exception("Incorrect syntax: BEGIN without END.")
                If t(p).IsWord("end") Then p += 1 : Exit While
                blk.Body.Add(ParseStmt())
            End While
            Return blk
        End If
        If k.IsWord("if") OrElse k.IsWord("while") Then
            p += 1
            Dim cond = Collect(False)
            Dim body = ParseStmt()
            Dim st As New Stmt With {.Kind = k.Lower, .Cond = cond, .ThenS = body}
            If k.IsWord("if") Then
                Dim save = p
                SkipSemis()
                If p < t.Count AndAlso t(p).IsWord("else") Then
                    p += 1
                    st.ElseS = ParseStmt()
                Else
                    p = save
                End If
            End If
            Return st
        End If
        If k.IsWord("create") AndAlso p + 1 < t.Count AndAlso (t(p + 1).IsWord("proc", "procedure", "function") OrElse
                (t(p + 1).IsWord("or") AndAlso p + 3 < t.Count AndAlso t(p + 3).IsWord("proc", "procedure", "function"))) Then
            Dim st As New Stmt With {.Kind = "routine", .Toks = t.Skip(p).ToList()}
            p = t.Count
            Return st
        End If
        If k.IsWord("else") OrElse k.IsWord("end") Then Throw New Exception("Incorrect syntax near the keyword '" & k.Text & "'.")
        Dim toks = Collect(True)
        Dim kind = "sql"
        Select Case toks(0).Lower
            Case "declare", "set", "return", "break", "continue", "print", "raiserror", "use" : kind = toks(0).Lower
            Case "exec", "execute" : kind = "exec" : toks.RemoveAt(0)
            Case "commit", "rollback" : kind = toks(0).Lower
        End Select
        Return New Stmt With {.Kind = kind, .Toks = toks}
    End Function

    ''' <summary>Tokens of one statement (first included when first=True) up to the next statement's first keyword.</summary>
    Private Function Collect(first As Boolean) As List(Of Tok)
        Dim r As New List(Of Tok)
        Dim depth = 0, caseDepth = 0
        Dim head = If(first AndAlso p < t.Count, t(p).Lower, "")
        Dim seenQuery = False, seenSet = False
        If first Then r.Add(t(p)) : p += 1
        While p < t.Count
            Dim x = t(p)
            If x.IsOp("(") Then depth += 1
            If x.IsOp(")") Then depth -= 1
            If depth = 0 AndAlso x.IsOp(";") Then Exit While
            If x.IsWord("case") Then caseDepth += 1
            If depth = 0 AndAlso x.Kind = TokKind.Word AndAlso Starts.Contains(x.Text) AndAlso (caseDepth = 0 OrElse Not x.IsWord("else", "end")) Then
                Dim prev = If(r.Count > 0, r.Last(), Nothing)
                Dim cont = False
                If x.IsWord("select") Then
                    If prev IsNot Nothing AndAlso prev.IsWord("union", "all", "except", "intersect") Then cont = True
                    If (head = "insert" OrElse head = "with") AndAlso Not seenQuery Then cont = True : seenQuery = True
                ElseIf x.IsWord("set") AndAlso head = "update" AndAlso Not seenSet Then
                    cont = True : seenSet = True
                ElseIf x.IsWord("delete", "update") AndAlso prev IsNot Nothing AndAlso prev.IsWord("on") Then
                    cont = True
                ElseIf (x.IsWord("exec", "execute")) AndAlso head = "insert" AndAlso Not seenQuery Then
                    cont = True : seenQuery = True
                End If
                If Not cont AndAlso (first OrElse r.Count > 0) Then Exit While
            End If
            If x.IsWord("end") AndAlso caseDepth > 0 Then caseDepth -= 1
            If x.IsWord("values") Then seenQuery = True
            r.Add(x) : p += 1
        End While
        Return r
    End Function
End Class

Public Module EngineBatch
    Private ReadOnly TraceSql As Boolean = Environment.GetEnvironmentVariable("STANDIN_TRACE_SQL") = "1"

    ''' <summary>A value as SQL text for the translated statement: strings as untyped literals (PostgreSQL infers the
    ''' column's type), numbers and dates cast to the declared type, binary data as a parameter.</summary>
    Public Function Literal(v As SqlVar, params As List(Of NpgsqlParameter)) As String
        Dim value = v.Value
        Dim tn = If(v.TypeName, InferType(value))
        Dim cat = TypeCategory(tn)
        Dim pg = MapType(Structure_(EngineLexer.Lex(tn)), False)
        If value Is Nothing OrElse TypeOf value Is DBNull Then Return If(cat = "s"c, "NULL", "CAST(NULL AS " & pg & ")")
        If TypeOf value Is Byte() Then
            params.Add(New NpgsqlParameter() With {.Value = value, .NpgsqlDbType = NpgsqlDbType.Bytea})
            Return "$" & params.Count
        End If
        Select Case cat
            Case "n"c
                Dim num = NumberText(value)
                If num Is Nothing Then Return "'" & ToText(value).Replace("'", "''") & "'"
                Return "CAST(" & num & " AS " & pg & ")"
            Case "d"c
                Dim s = If(TypeOf value Is DateTime, CDate(value).ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture), ToText(value).Trim())
                If s = "" Then s = "1900-01-01"
                Return "CAST('" & s.Replace("'", "''") & "' AS " & pg & ")"
            Case Else
                Return "'" & ToText(value).Replace("'", "''") & "'"
        End Select
    End Function

    Public Function InferType(value As Object) As String
        If TypeOf value Is Integer OrElse TypeOf value Is Short OrElse TypeOf value Is Byte Then Return "int"
        If TypeOf value Is Long Then Return "bigint"
        If TypeOf value Is Decimal Then Return "decimal(38,10)"
        If TypeOf value Is Double OrElse TypeOf value Is Single Then Return "float"
        If TypeOf value Is Boolean Then Return "bit"
        If TypeOf value Is DateTime Then Return "datetime"
        If TypeOf value Is Byte() Then Return "image"
        Return "nvarchar(max)"
    End Function

    Public Function ToText(value As Object) As String
        If TypeOf value Is DateTime Then Return CDate(value).ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
        If TypeOf value Is Boolean Then Return If(CBool(value), "1", "0")
        If TypeOf value Is IFormattable Then Return DirectCast(value, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture)
        Return value.ToString()
    End Function

    Private Function NumberText(value As Object) As String
        If TypeOf value Is Boolean Then Return If(CBool(value), "1", "0")
        If TypeOf value Is Double OrElse TypeOf value Is Single Then Return CDbl(value).ToString("R", CultureInfo.InvariantCulture)
        Dim s = ToText(value).Trim()
        If s = "" Then Return "0"
        Dim d As Decimal
        If Decimal.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return d.ToString(CultureInfo.InvariantCulture)
        Dim f As Double
        If Double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, f) Then Return f.ToString("R", CultureInfo.InvariantCulture)
        If String.Equals(s, "true", StringComparison.OrdinalIgnoreCase) Then Return "1"
        If String.Equals(s, "false", StringComparison.OrdinalIgnoreCase) Then Return "0"
        Return Nothing
    End Function

    Private Function MakeTrans(ctx As ExecCtx) As TransContext
        Return New TransContext With {.Schema = ctx.Schema, .Resolve = Function(n) ResolveVar(ctx, n)}
    End Function

    Private Function ResolveVar(ctx As ExecCtx, name As String) As String
        If name.StartsWith("@@") Then
            Select Case AsciiLower(name)
                Case "@@rowcount" : Return ctx.RowCount.ToString()
                ' @@ERROR is always 0 here, because a failing statement throws out of the batch;
                ' SQL Server sets it to the last statement's error number.
                Case "@@error" : Return "0"
                ' PostgreSQL's lastval() raises an error when no sequence value has been taken in
                ' the session, where SQL Server's @@IDENTITY gives NULL, and it reflects the last
                ' nextval of any sequence, not only an identity column.
                Case "@@identity" : Return "lastval()"
                ' Nesting is not counted, so this is only ever 0 or 1, whereas SQL Server's
                ' @@TRANCOUNT grows with each nested BEGIN TRANSACTION.
                Case "@@trancount" : Return If(ctx.S.Transaction Is Nothing, "0", "1")
                ' @@SPID and @@VERSION give PostgreSQL's backend process id and version text, not
                ' SQL Server values.
                Case "@@spid" : Return "pg_backend_pid()"
                Case "@@version" : Return "version()"
            End Select
            Throw New Exception("Unknown global variable " & name & ".")
        End If
        Dim v As SqlVar = Nothing
        If Not ctx.Vars.TryGetValue(name, v) Then Throw New Exception("Must declare the scalar variable """ & name & """.")
        If v.TypeName = "table" Then Return """" & AsciiLower(name) & """"
        Return Literal(v, ctx.Params)
    End Function

    Private Function Translate(ctx As ExecCtx, toks As List(Of Tok)) As String
        ctx.Params.Clear()
        Return TranslateStatement(toks, MakeTrans(ctx))
    End Function

    Private Function NewCommand(ctx As ExecCtx, sql As String) As NpgsqlCommand
        If TraceSql Then Console.Error.WriteLine("pg> " & sql)
        Dim cmd As New NpgsqlCommand(sql, ctx.S.Connection, ctx.S.Transaction)
        cmd.CommandTimeout = 300
        For Each prm In ctx.Params : cmd.Parameters.Add(prm) : Next
        ctx.Params = New List(Of NpgsqlParameter)
        Return cmd
    End Function

    ''' <summary>Runs a T-SQL select list / expression and returns the last row (Nothing when there is none).</summary>
    Private Function QueryLastRow(ctx As ExecCtx, toks As List(Of Tok)) As Object()
        Dim sql = Translate(ctx, toks)
        Using cmd = NewCommand(ctx, sql)
            Using rd = cmd.ExecuteReader()
                Dim last As Object() = Nothing
                While rd.Read()
                    last = New Object(rd.FieldCount - 1) {}
                    rd.GetValues(last)
                End While
                Return last
            End Using
        End Using
    End Function

    Public Function EvalScalar(ctx As ExecCtx, expr As List(Of Tok)) As Object
        Dim toks As New List(Of Tok) From {New Tok(TokKind.Word, "select")}
        toks.AddRange(expr)
        Dim row = QueryLastRow(ctx, toks)
        If row Is Nothing OrElse row.Length = 0 Then Return DBNull.Value
        Return row(0)
    End Function

    Private Function EvalBool(ctx As ExecCtx, cond As List(Of Tok)) As Boolean
        Dim toks As New List(Of Tok) From {New Tok(TokKind.Word, "case"), New Tok(TokKind.Word, "when")}
        toks.AddRange(cond)
        toks.AddRange({New Tok(TokKind.Word, "then"), New Tok(TokKind.Num, "1"), New Tok(TokKind.Word, "else"), New Tok(TokKind.Num, "0"), New Tok(TokKind.Word, "end")})
        Dim v = EvalScalar(ctx, toks)
        Return Not (TypeOf v Is DBNull) AndAlso Convert.ToInt32(v) = 1
    End Function

    ' ---------------------------------------------------------------- running

    Public Sub RunBatchText(ctx As ExecCtx, sql As String, implicitExec As Boolean)
        Dim toks = Lex(sql)
        Dim stmts = New StmtParser(toks).ParseAll(implicitExec)
        ctx.BatchText = sql
        RunList(ctx, stmts)
    End Sub

    Public Sub RunList(ctx As ExecCtx, stmts As List(Of Stmt))
        For Each st In stmts
            RunStmt(ctx, st)
            If ctx.Returned OrElse ctx.BreakLoop OrElse ctx.ContinueLoop Then Exit For
        Next
    End Sub

    Public Sub DropTemps(ctx As ExecCtx)
        For Each tname In ctx.Temps
            Try
                Using cmd As New NpgsqlCommand("drop table if exists pg_temp.""" & tname.Replace("""", """""") & """", ctx.S.Connection, ctx.S.Transaction)
                    cmd.ExecuteNonQuery()
                End Using
            Catch
            End Try
        Next
        ctx.Temps.Clear()
    End Sub

    Private Sub RunStmt(ctx As ExecCtx, st As Stmt)
        Select Case st.Kind
            ' PRINT sends no message to the client and USE leaves the schema and search path
            ' unchanged, where SQL Server sends the text as an informational message and switches
            ' the database.
            Case "noop", "print", "use"
            Case "block" : RunList(ctx, st.Body)
            Case "if"
                If EvalBool(ctx, st.Cond) Then
                    RunStmt(ctx, st.ThenS)
                ElseIf st.ElseS IsNot Nothing Then
                    RunStmt(ctx, st.ElseS)
                End If
            Case "while"
                Dim guard = 0
                While Not ctx.Returned AndAlso EvalBool(ctx, st.Cond)
                    RunStmt(ctx, st.ThenS)
                    ctx.ContinueLoop = False
                    If ctx.BreakLoop Then ctx.BreakLoop = False : Exit While
                    guard += 1
                    ' SQL Server puts no cap on WHILE, but here a loop that passes a million
                    ' iterations is stopped with an error.
                    If guard > 1000000 Then Throw New Exception("WHILE loop ran too long.")
                End While
            Case "break" : ctx.BreakLoop = True
            Case "continue" : ctx.ContinueLoop = True
            Case "return"
                If st.Toks.Count > 1 Then
                    Dim v = EvalScalar(ctx, st.Toks.Skip(1).ToList())
                    ctx.ReturnValue = If(TypeOf v Is DBNull, 0, Convert.ToInt32(v))
                End If
                ctx.Returned = True
            Case "declare" : RunDeclare(ctx, st.Toks)
            Case "set" : RunSet(ctx, st.Toks)
            Case "exec" : RunExec(ctx, st.Toks)
            Case "begintran"
                If ctx.S.Transaction Is Nothing Then ctx.S.Transaction = ctx.S.Connection.BeginTransaction()
            Case "commit"
                ' The first COMMIT ends the whole transaction even after nested BEGIN TRAN
                ' statements, whereas SQL Server commits only when @@TRANCOUNT falls to zero.
                If ctx.S.Transaction IsNot Nothing Then ctx.S.Transaction.Commit() : ctx.S.Transaction = Nothing
            Case "rollback"
                If ctx.S.Transaction IsNot Nothing Then ctx.S.Transaction.Rollback() : ctx.S.Transaction = Nothing
            Case "raiserror"
                Dim msg = st.Toks.FirstOrDefault(Function(x) x.Kind = TokKind.Str)
                ' RAISERROR always throws, using only the first string literal and ignoring
                ' severity, state and format arguments; in SQL Server a severity of 10 or below
                ' only sends an informational message and the batch goes on, and placeholders such
                ' as %d and %s are filled in.
                Throw New Exception(If(msg Is Nothing, "raiserror", msg.Value))
            Case "routine"
                EngineRoutines.CreateRoutine(ctx, st.Toks)
            Case Else : RunSql(ctx, st.Toks)
        End Select
    End Sub

    Friend Function SplitTop(toks As List(Of Tok), from As Integer) As List(Of List(Of Tok))
        Dim r As New List(Of List(Of Tok))
        Dim cur As New List(Of Tok)
        Dim depth = 0
        For k = from To toks.Count - 1
            Dim x = toks(k)
            If x.IsOp("(") Then depth += 1
            If x.IsOp(")") Then depth -= 1
            If depth = 0 AndAlso x.IsOp(",") Then r.Add(cur) : cur = New List(Of Tok) : Continue For
            cur.Add(x)
        Next
        r.Add(cur)
        Return r
    End Function

    Private Sub RunDeclare(ctx As ExecCtx, toks As List(Of Tok))
        For Each part In SplitTop(toks, 1)
            If part.Count = 0 OrElse part(0).Kind <> TokKind.Var Then Throw New Exception("Incorrect syntax near 'declare'.")
            Dim name = part(0).Text
            Dim k = 1
            If k < part.Count AndAlso part(k).IsWord("as") Then k += 1
            Dim eq = part.FindIndex(Function(x) x.IsOp("="))
            Dim typeToks = part.Skip(k).Take(If(eq < 0, part.Count, eq) - k).ToList()
            If typeToks.Count > 0 AndAlso typeToks(0).IsWord("table") Then
                ' The table variable becomes a temporary table, so a ROLLBACK undoes rows written
                ' to it, whereas SQL Server's table variables keep their rows through a rollback.
                ctx.Vars(name) = New SqlVar With {.TypeName = "table"}
                Dim create As New List(Of Tok) From {New Tok(TokKind.Word, "create"), New Tok(TokKind.Word, "table"), New Tok(TokKind.Temp, "#" & name)}
                create.AddRange(typeToks.Skip(1))
                Dim sql = Translate(ctx, create).Replace("""#" & AsciiLower(name) & """", """" & AsciiLower(name) & """")
                Using cmd = NewCommand(ctx, sql) : cmd.ExecuteNonQuery() : End Using
                ctx.Temps.Add(AsciiLower(name))
                Continue For
            End If
            Dim v As New SqlVar With {.TypeName = String.Join(" ", typeToks.Select(Function(x) x.ToString())).Replace(" (", "(").Replace("( ", "(").Replace(" )", ")").Replace(" , ", ",")}
            ctx.Vars(name) = v
            If eq > 0 Then v.Value = EvalScalar(ctx, part.Skip(eq + 1).ToList())
        Next
    End Sub

    Private Sub RunSet(ctx As ExecCtx, toks As List(Of Tok))
        If toks.Count >= 3 AndAlso toks(1).Kind = TokKind.Var Then
            Dim name = toks(1).Text
            If Not ctx.Vars.ContainsKey(name) Then Throw New Exception("Must declare the scalar variable """ & name & """.")
            Dim op = toks(2).Text
            Dim expr = toks.Skip(3).ToList()
            If op.Length = 2 AndAlso op.EndsWith("=") Then
                expr.Insert(0, New Tok(TokKind.Op, op.Substring(0, 1)))
                expr.Insert(0, toks(1))
            ElseIf op <> "=" Then
                Throw New Exception("Incorrect syntax near '" & op & "'.")
            End If
            ctx.Vars(name).Value = EvalScalar(ctx, expr)
            Return
        End If
        If toks.Count >= 2 Then
            Dim opt = AsciiLower(toks(1).Text & "")
            Dim onOff = toks.Last().IsWord("on")
            ' Of the SET options only FMTONLY and NO_BROWSETABLE take effect; others such as
            ' NOCOUNT are accepted and ignored, so DONE row counts are still sent where SQL Server
            ' would leave them out.
            If opt = "fmtonly" Then ctx.S.FmtOnly = onOff
            If opt = "no_browsetable" Then ctx.S.BrowseMode = onOff
        End If
    End Sub

    Private Function IsQuery(first As Tok) As Boolean
        Return first.IsWord("select", "with")
    End Function

    Private Sub RunSql(ctx As ExecCtx, toks As List(Of Tok))
        If toks.Count = 0 Then Return
        Dim first = toks(0)
        ' select @v = expr, ... [from ...]
        If first.IsWord("select") Then
            Dim k = 1
            If k < toks.Count AndAlso toks(k).IsWord("top") Then k += 2
            If k + 1 < toks.Count AndAlso toks(k).Kind = TokKind.Var AndAlso toks(k + 1).IsOp("=") Then
                RunSelectAssign(ctx, toks, k)
                Return
            End If
        End If
        Dim sql = Translate(ctx, toks)
        If sql = "" Then Return
        Dim s = ctx.S
        If first.IsWord("create") AndAlso toks.Count > 2 AndAlso toks(1).IsWord("table") AndAlso toks(2).Kind = TokKind.Temp Then
            ctx.Temps.Add(AsciiLower(toks(2).Text))
        End If
        If IsQuery(first) Then
            Dim behavior = If(s.FmtOnly, CommandBehavior.SchemaOnly, If(s.BrowseMode, CommandBehavior.KeyInfo, CommandBehavior.Default))
            Using cmd = NewCommand(ctx, sql)
                Using rd = cmd.ExecuteReader(behavior)
                    Dim rows As Long = 0
                    If rd.FieldCount > 0 Then
                        ctx.Sink.SendResultSet(rd)
                        If rd.Statements.Count > 0 Then rows = CLng(rd.Statements(0).Rows)
                    End If
                    ctx.RowCount = rows
                    ctx.Sink.SendDone(rows, True)
                End Using
            End Using
            Return
        End If
        If s.FmtOnly AndAlso Not (first.IsWord("create", "drop") AndAlso toks.Count > 2 AndAlso toks(2).Kind = TokKind.Temp) Then Return
        Using cmd = NewCommand(ctx, sql)
            Dim n = cmd.ExecuteNonQuery()
            If first.IsWord("insert", "update", "delete", "merge") Then
                ctx.RowCount = n
                ctx.Sink.SendDone(n, True)
            Else
                If first.IsWord("create", "alter", "drop") Then EngineCatalog.Invalidate(ctx.Schema)
                ctx.Sink.SendDone(0, False)
            End If
        End Using
    End Sub

    Private Sub RunSelectAssign(ctx As ExecCtx, toks As List(Of Tok), listStart As Integer)
        ' the select list ends at FROM (or other clause) at depth 0
        Dim depth = 0, listEnd = toks.Count
        For k = listStart To toks.Count - 1
            Dim x = toks(k)
            If x.IsOp("(") Then depth += 1
            If x.IsOp(")") Then depth -= 1
            If depth = 0 AndAlso x.IsWord("from", "where", "group", "order", "having", "union") Then listEnd = k : Exit For
        Next
        Dim names As New List(Of String)
        Dim q As New List(Of Tok)(toks.Take(listStart))
        Dim items = SplitTop(toks.Take(listEnd).ToList(), listStart)
        For i = 0 To items.Count - 1
            Dim it = items(i)
            If it.Count < 3 OrElse it(0).Kind <> TokKind.Var OrElse Not it(1).IsOp("=") Then Throw New Exception("A SELECT statement that assigns a value to a variable must not be combined with data-retrieval operations.")
            If Not ctx.Vars.ContainsKey(it(0).Text) Then Throw New Exception("Must declare the scalar variable """ & it(0).Text & """.")
            names.Add(it(0).Text)
            If i > 0 Then q.Add(New Tok(TokKind.Op, ","))
            q.AddRange(it.Skip(2))
        Next
        q.AddRange(toks.Skip(listEnd))
        Dim row = QueryLastRow(ctx, q)
        If row Is Nothing Then ctx.RowCount = 0 : Return
        For i = 0 To names.Count - 1 : ctx.Vars(names(i)).Value = row(i) : Next
        ctx.RowCount = 1
    End Sub

    ' ---------------------------------------------------------------- EXEC

    Public Class CallArg
        Public Name As String      ' with @, or Nothing (positional)
        Public Value As Object
        Public IsDefault As Boolean
    End Class

    Private Sub RunExec(ctx As ExecCtx, toks As List(Of Tok))
        If toks.Count = 0 Then Return
        If toks(0).IsOp("(") Then
            Dim inner = toks.Skip(1).Take(toks.Count - 2).ToList()
            Dim text = ToText(EvalScalar(ctx, inner))
            ' The child shares the caller's Temps list, so a #temp table made inside EXEC('...')
            ' lives until the caller's cleanup, while SQL Server drops it when the dynamic batch
            ' ends.
            Dim child As New ExecCtx With {.S = ctx.S, .Sink = ctx.Sink, .Schema = ctx.Schema, .Temps = ctx.Temps}
            RunBatchText(child, text, False)
            ctx.RowCount = child.RowCount
            Return
        End If
        Dim retVar As String = Nothing
        Dim k = 0
        If toks.Count > 2 AndAlso toks(0).Kind = TokKind.Var AndAlso toks(1).IsOp("=") Then retVar = toks(0).Text : k = 2
        ' procedure name: a dotted chain
        Dim nameParts As New List(Of String)
        While k < toks.Count
            Dim x = toks(k)
            If x.Kind = TokKind.Word OrElse x.Kind = TokKind.QIdent Then
                nameParts.Add(x.IdentName) : k += 1
                If k < toks.Count AndAlso toks(k).IsOp(".") Then k += 1 : Continue While
            ElseIf x.IsOp(".") Then
                k += 1 : Continue While
            End If
            Exit While
        End While
        If nameParts.Count = 0 Then Throw New Exception("Incorrect syntax near 'exec'.")
        Dim procName = nameParts.Last()
        Dim args As New List(Of CallArg)
        If k < toks.Count Then
            For Each part In SplitTop(toks, k)
                If part.Count = 0 Then Continue For
                Dim a As New CallArg
                Dim v = part
                If v.Count >= 2 AndAlso v(0).Kind = TokKind.Var AndAlso v(1).IsOp("=") Then a.Name = v(0).Text : v = v.Skip(2).ToList()
                ' OUTPUT is dropped and RunProcedure never writes parameter values back, so the
                ' caller's variable keeps its old value, where SQL Server assigns the procedure's
                ' final value to it.
                If v.Count > 0 AndAlso v.Last().IsWord("output", "out") Then v = v.Take(v.Count - 1).ToList()
                If v.Count = 1 AndAlso v(0).IsWord("default") Then
                    a.IsDefault = True
                ElseIf v.Count = 1 AndAlso v(0).IsWord("null") Then
                    a.Value = DBNull.Value
                ElseIf v.Count = 1 AndAlso (v(0).Kind = TokKind.Word OrElse v(0).Kind = TokKind.QIdent) Then
                    a.Value = v(0).IdentName
                ElseIf v.Count = 1 AndAlso v(0).Kind = TokKind.Str Then
                    a.Value = v(0).Value
                ElseIf v.Count = 1 AndAlso v(0).Kind = TokKind.Var AndAlso Not v(0).Text.StartsWith("@@") Then
                    Dim sv As SqlVar = Nothing
                    If Not ctx.Vars.TryGetValue(v(0).Text, sv) Then Throw New Exception("Must declare the scalar variable """ & v(0).Text & """.")
                    a.Value = sv.Value
                Else
                    a.Value = EvalScalar(ctx, v)
                End If
                args.Add(a)
            Next
        End If
        If AsciiLower(procName) = "sp_executesql" Then
            RunExecuteSql(ctx, args)
            Return
        End If
        Dim proc = EngineRoutines.FindProcedure(procName)
        If proc Is Nothing Then Throw New Exception("Could not find stored procedure '" & procName & "'.")
        Dim ret = RunProcedure(ctx.S, ctx.Sink, proc, args)
        ' An undeclared return variable is silently skipped, where SQL Server rejects the batch
        ' with "Must declare the scalar variable".
        If retVar IsNot Nothing AndAlso ctx.Vars.ContainsKey(retVar) Then ctx.Vars(retVar).Value = ret
    End Sub

    Private Sub RunExecuteSql(ctx As ExecCtx, args As List(Of CallArg))
        If args.Count = 0 Then Return
        ' As with EXEC('...'), temp tables made by the dynamic batch outlive it here, unlike SQL
        ' Server, and OUTPUT parameters of sp_executesql are not copied back to the caller's
        ' variables.
        Dim child As New ExecCtx With {.S = ctx.S, .Sink = ctx.Sink, .Schema = ctx.Schema, .Temps = ctx.Temps}
        If args.Count > 1 Then
            Dim decl = Lex(ToText(args(1).Value))
            Dim i = 0
            For Each part In SplitTop(decl, 0)
                If part.Count = 0 Then Continue For
                Dim v As New SqlVar With {.TypeName = String.Join("", part.Skip(1).Where(Function(x) Not x.IsWord("output", "out")).Select(Function(x) x.ToString()))}
                Dim given = args.Skip(2).FirstOrDefault(Function(a) a.Name IsNot Nothing AndAlso String.Equals(a.Name, part(0).Text, StringComparison.OrdinalIgnoreCase))
                If given Is Nothing AndAlso i + 2 < args.Count AndAlso args(i + 2).Name Is Nothing Then given = args(i + 2)
                If given IsNot Nothing Then v.Value = given.Value
                child.Vars(part(0).Text) = v
                i += 1
            Next
        End If
        RunBatchText(child, ToText(args(0).Value), False)
    End Sub

    ''' <summary>Binds the arguments (named, positional, defaults), runs the body, returns its RETURN value.</summary>
    Public Function RunProcedure(s As Session, sink As IResultSink, proc As RoutineInfo, args As List(Of CallArg)) As Integer
        Dim ctx As New ExecCtx With {.S = s, .Sink = sink, .Schema = proc.Schema}
        Dim positional = args.Where(Function(a) a.Name Is Nothing).ToList()
        For i = 0 To proc.Params.Count - 1
            Dim prm = proc.Params(i)
            Dim v As New SqlVar With {.TypeName = prm.TsqlType}
            Dim a = args.FirstOrDefault(Function(x) x.Name IsNot Nothing AndAlso String.Equals(x.Name, prm.Name, StringComparison.OrdinalIgnoreCase))
            If a Is Nothing AndAlso i < positional.Count Then a = positional(i)
            ctx.Vars(prm.Name) = v
            If a IsNot Nothing AndAlso Not a.IsDefault Then
                v.Value = If(a.Value, DBNull.Value)
            ElseIf prm.DefaultToks IsNot Nothing AndAlso prm.DefaultToks.Count > 0 Then
                v.Value = EvalScalar(ctx, prm.DefaultToks)
            End If
        Next
        s.InProcedure += 1
        Try
            RunList(ctx, proc.Body)
        Finally
            s.InProcedure -= 1
            DropTemps(ctx)
        End Try
        Return ctx.ReturnValue
    End Function
End Module
