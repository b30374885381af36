' SQL Server stand-in: the T-SQL engine's entry points for the TDS front end. It makes sure PostgreSQL 15 runs,
' creates the database from db/*.sql (one schema per T-SQL database) and runs batches and procedures on it.
Imports System.IO
Imports Npgsql

Public Module Engine
    Public Const Role As String = "standin"
    Public Const DbName As String = "tellevan"
    Public ReadOnly Property ConnString As String = "Host=127.0.0.1;Port=5432;Username=" & Role & ";Password=" & Role & ";Database=" & DbName & ";Timeout=30;Command Timeout=300"

    Private Class NullSink
        Implements IResultSink
        Public Sub SendResultSet(reader As NpgsqlDataReader) Implements IResultSink.SendResultSet
            While reader.Read() : End While
        End Sub
        Public Sub SendDone(rowCount As Long, hasCount As Boolean) Implements IResultSink.SendDone
        End Sub
        Public Sub SendReturnStatus(value As Integer) Implements IResultSink.SendReturnStatus
        End Sub
    End Class

    ' Bumped when the engine's own tables in public change, so that an older database is made anew.
    Private Const LoadVersion As String = "engine-2"
    Private ReadOnly Names As New Concurrent.ConcurrentDictionary(Of String, String)

    ''' <summary>Remembers a column name as db/ spells it (PostgreSQL keeps it lower case).</summary>
    Public Sub RecordName(original As String)
        Dim lower = AsciiLower(original)
        If lower <> original Then Names.TryAdd(lower, original)
    End Sub

    ''' <summary>A result column name as SQL Server would give it: the spelling of db/ for a folded table column.</summary>
    Public Function DisplayName(pgName As String) As String
        Dim spelled As String = Nothing
        ' A name never given to RecordName and missing from public.ts_names comes back as
        ' PostgreSQL folded it, in lower case, whereas SQL Server returns the column's declared
        ' spelling.
        If pgName IsNot Nothing AndAlso Names.TryGetValue(pgName, spelled) Then Return spelled
        Return pgName
    End Function

    ''' <summary>T-SQL database name -> PostgreSQL schema.</summary>
    Public Function SchemaFor(database As String) As String
        Dim d = If(database, "dbZhiBan").Trim().Trim("["c, "]"c)
        Return If(SchemaOfDb(d), AsciiLower(d))
    End Function

    Private Function Run(file As String, ParamArray args() As String) As Integer
        Try
            Dim psi As New ProcessStartInfo(file) With {.RedirectStandardOutput = True, .RedirectStandardError = True, .UseShellExecute = False}
            For Each a In args : psi.ArgumentList.Add(a) : Next
            Using p = Process.Start(psi)
                p.StandardOutput.ReadToEndAsync()
                Dim e = p.StandardError.ReadToEnd()
                p.WaitForExit()
                If p.ExitCode <> 0 AndAlso e.Trim() <> "" Then Console.Error.WriteLine(file & ": " & e.Trim())
                Return p.ExitCode
            End Using
        Catch ex As Exception
            Console.Error.WriteLine(file & ": " & ex.Message)
            Return -1
        End Try
    End Function

    Private Function FindRoot() As String
        For Each start In {Environment.CurrentDirectory, AppContext.BaseDirectory}
            Dim d = New DirectoryInfo(start)
            While d IsNot Nothing
                If Directory.Exists(Path.Combine(d.FullName, "db")) AndAlso File.Exists(Path.Combine(d.FullName, "stubs", "SqlServer", "compat.sql")) Then Return d.FullName
                d = d.Parent
            End While
        Next
        Throw New Exception("db/ and stubs/SqlServer/compat.sql not found above " & Environment.CurrentDirectory)
    End Function

    Private Function Scalar(conn As NpgsqlConnection, sql As String) As Object
        Using cmd As New NpgsqlCommand(sql, conn)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Private Sub Exec(conn As NpgsqlConnection, sql As String)
        Using cmd As New NpgsqlCommand(sql, conn)
            cmd.CommandTimeout = 600
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Private Function OpenAdmin() As NpgsqlConnection
        Dim c As New NpgsqlConnection(New NpgsqlConnectionStringBuilder(ConnString) With {.Database = "postgres", .Pooling = False}.ConnectionString)
        c.Open()
        Return c
    End Function

    ''' <summary>Starts PostgreSQL (cluster 15/main), makes the login role and (re)creates the database from db/ when missing.</summary>
    Public Sub Setup(recreate As Boolean)
        Dim root = FindRoot()
        Run("pg_ctlcluster", "15", "main", "start")
        Dim admin As NpgsqlConnection = Nothing
        For attempt = 1 To 60
            Try
                admin = OpenAdmin()
                Exit For
            Catch ex As PostgresException When ex.SqlState = "28P01" OrElse ex.SqlState = "28000"
                Run("runuser", "-u", "postgres", "--", "psql", "-q", "-c",
                    "DO $$BEGIN IF NOT EXISTS (SELECT FROM pg_roles WHERE rolname='" & Role & "') THEN CREATE ROLE " & Role &
                    " LOGIN SUPERUSER PASSWORD '" & Role & "'; ELSE ALTER ROLE " & Role & " LOGIN SUPERUSER PASSWORD '" & Role & "'; END IF; END$$")
                If attempt > 3 Then Throw
            Catch ex As Exception When attempt < 60
                Threading.Thread.Sleep(500)
            End Try
        Next
        Using admin
            Dim exists = Scalar(admin, "select count(*) from pg_database where datname = '" & DbName & "'")
            Dim complete = False
            If CLng(exists) > 0 AndAlso Not recreate Then
                Using c As New NpgsqlConnection(ConnString)
                    c.Open()
                    If CLng(Scalar(c, "select count(*) from pg_tables where schemaname = 'public' and tablename = 'ts_loaded'")) > 0 Then
                        Try
                            complete = String.Equals(TryCast(Scalar(c, "select max(hash) from public.ts_loaded"), String), SourceHash(root))
                        Catch ex As PostgresException
                            complete = False
                        End Try
                    End If
                End Using
            End If
            If Not complete Then
                NpgsqlConnection.ClearAllPools()
                Exec(admin, "drop database if exists " & DbName & " with (force)")
                Exec(admin, "create database " & DbName & " encoding 'UTF8' template template0")
                Exec(admin, "alter database " & DbName & " set datestyle to 'ISO, MDY'")
                Load(root)
            End If
        End Using
        Using c As New NpgsqlConnection(ConnString)
            c.Open()
            EngineRoutines.LoadAll(c)
            Try
                Using cmd As New NpgsqlCommand("select lower, original from public.ts_names", c)
                    Using rd = cmd.ExecuteReader()
                        While rd.Read() : Names.TryAdd(rd.GetString(0), rd.GetString(1)) : End While
                    End Using
                End Using
            Catch ex As PostgresException
            End Try
        End Using
    End Sub

    ''' <summary>A fingerprint of db/*.sql and compat.sql: the database is made anew when they change.</summary>
    Private Function SourceHash(root As String) As String
        Using sha = Security.Cryptography.SHA256.Create()
            Dim all As New List(Of Byte)(Text.Encoding.UTF8.GetBytes(LoadVersion))
            For Each f In Directory.GetFiles(Path.Combine(root, "db"), "*.sql").OrderBy(Function(x) x, StringComparer.Ordinal).
                    Append(Path.Combine(root, "stubs", "SqlServer", "compat.sql"))
                all.AddRange(Text.Encoding.UTF8.GetBytes(Path.GetFileName(f)))
                all.AddRange(File.ReadAllBytes(f))
            Next
            Return Convert.ToHexString(sha.ComputeHash(all.ToArray()))
        End Using
    End Function

    Private Sub Load(root As String)
        Using c As New NpgsqlConnection(ConnString)
            c.Open()
            Exec(c, File.ReadAllText(Path.Combine(root, "stubs", "SqlServer", "compat.sql")))
            For Each sch In {"dbzhiban", "dbstore", "人事管理"}
                Exec(c, "create schema if not exists """ & sch & """")
            Next
        End Using
        Dim dbDir = Path.Combine(root, "db")
        Dim files = Directory.GetFiles(dbDir, "*.sql").OrderBy(Function(f) f, StringComparer.Ordinal).ToList()
        Dim tableFiles = files.Where(Function(f) Not Path.GetFileName(f).StartsWith("routines_", StringComparison.OrdinalIgnoreCase)).ToList()
        Dim routineFiles = files.Except(tableFiles).ToList()
        Dim errors = 0
        For Each f In tableFiles
            errors += LoadFile(f, Path.GetFileNameWithoutExtension(f))
        Next
        For Each f In routineFiles
            errors += LoadFile(f, "dbZhiBan")
        Next
        Using c As New NpgsqlConnection(ConnString)
            c.Open()
            For Each sch In Scalar(c, "select string_agg(nspname, ',') from pg_namespace where nspname in ('dbzhiban','dbstore','人事管理') or nspname in (select distinct schema_name from public.ts_routines)").ToString().Split(","c)
                Exec(c, "select public.ts_catalog_views('" & sch.Replace("'", "''") & "')")
                Exec(c, "select public.ts_bit_triggers('" & sch.Replace("'", "''") & "')")
            Next
            Exec(c, "create table if not exists public.ts_names(lower text primary key, original text)")
            For Each kv In Names
                Using cmd As New NpgsqlCommand("insert into public.ts_names values ($1, $2) on conflict do nothing", c)
                    cmd.Parameters.Add(New NpgsqlParameter With {.Value = kv.Key})
                    cmd.Parameters.Add(New NpgsqlParameter With {.Value = kv.Value})
                    cmd.ExecuteNonQuery()
                End Using
            Next
            Exec(c, "create table public.ts_loaded(at timestamp default now(), hash text)")
            Exec(c, "insert into public.ts_loaded(hash) values ('" & SourceHash(root) & "')")
        End Using
        Console.Error.WriteLine("database " & DbName & " loaded from db/ (" & errors & " statement(s) failed)")
    End Sub

    Private Function LoadFile(file As String, database As String) As Integer
        Dim s = OpenSession(database)
        Dim errors = 0
        Try
            Using cmd As New NpgsqlCommand("create schema if not exists """ & SchemaFor(database) & """; set check_function_bodies = off", s.Connection)
                cmd.ExecuteNonQuery()
            End Using
            Dim chunk As New Text.StringBuilder
            Dim lines = IO.File.ReadAllLines(file).ToList()
            lines.Add("GO")
            For Each line In lines
                If line.Trim().Equals("GO", StringComparison.OrdinalIgnoreCase) Then
                    Dim sql = chunk.ToString()
                    chunk.Clear()
                    If Lex(sql).Count = 0 Then Continue For
                    Try
                        ExecuteBatch(s, sql, Nothing, New NullSink())
                    Catch ex As Exception
                        errors += 1
                        Console.Error.WriteLine(Path.GetFileName(file) & ": " & ex.Message & " in: " & sql.Trim().Split(ChrW(10))(0))
                    End Try
                Else
                    chunk.AppendLine(line)
                End If
            Next
        Finally
            CloseSession(s)
        End Try
        EngineCatalog.Invalidate(SchemaFor(database))
        Return errors
    End Function

    Public Function OpenSession(database As String) As Session
        Dim s As New Session With {.Database = If(database, "dbZhiBan")}
        s.Connection = New NpgsqlConnection(ConnString)
        s.Connection.Open()
        ' 人事管理 last: clsSms.vb:15 names its table unqualified, with [人事管理].[dbo] only on the column.
        Using cmd As New NpgsqlCommand("set search_path to """ & SchemaFor(s.Database).Replace("""", """""") & """, public, ""人事管理""", s.Connection)
            cmd.ExecuteNonQuery()
        End Using
        Return s
    End Function

    Public Sub CloseSession(s As Session)
        Try
            If s.Transaction IsNot Nothing Then s.Transaction.Rollback()
        Catch
        End Try
        s.Transaction = Nothing
        s.Connection?.Dispose()
    End Sub

    Private Function NewCtx(s As Session, sink As IResultSink) As ExecCtx
        Return New ExecCtx With {.S = s, .Sink = sink, .Schema = SchemaFor(s.Database)}
    End Function

    Private Function ParamVar(p As TdsParameter) As SqlVar
        Dim tn = p.SqlTypeName
        If String.IsNullOrWhiteSpace(tn) Then tn = Nothing
        Return New SqlVar With {.TypeName = tn, .Value = If(p.Value, DBNull.Value)}
    End Function

    Public Sub ExecuteBatch(s As Session, sql As String, parameters As IList(Of TdsParameter), sink As IResultSink)
        Dim ctx = NewCtx(s, sink)
        If parameters IsNot Nothing Then
            For Each p In parameters
                If Not String.IsNullOrEmpty(p.Name) Then ctx.Vars(If(p.Name.StartsWith("@"), p.Name, "@" & p.Name)) = ParamVar(p)
            Next
        End If
        Try
            UndoneOnError(s, Sub() RunBatchText(ctx, sql, True))
        Finally
            ' Every #temp table the batch created is dropped when the batch ends, whereas SQL
            ' Server keeps a #temp table made at batch level until the session closes.
            DropTemps(ctx)
        End Try
    End Sub

    ''' <summary>In an open transaction a failed request undoes only its own work, as in SQL Server; the transaction goes on.</summary>
    Private Sub UndoneOnError(s As Session, work As Action)
        Dim tx = s.Transaction
        If tx Is Nothing Then work() : Return
        ' On failure everything the request did after this savepoint is undone, whereas SQL Server
        ' with XACT_ABORT off rolls back only the failing statement and keeps what earlier
        ' statements of the batch did.
        tx.Save("ts_request")
        Try
            work()
        Catch When s.Transaction Is tx
            Try
                tx.Rollback("ts_request")
            Catch
            End Try
            Throw
        End Try
        If s.Transaction Is tx Then tx.Release("ts_request")
    End Sub

    Public Sub ExecuteProcedure(s As Session, name As String, parameters As IList(Of TdsParameter), sink As IResultSink)
        Dim toks = Lex(name).Where(Function(t) t.Kind = TokKind.Word OrElse t.Kind = TokKind.QIdent).ToList()
        ' Only the last part of a dotted name is kept, so database and schema qualifiers play no
        ' part in finding the procedure, unlike SQL Server, which resolves the qualified name.
        Dim procName = If(toks.Count > 0, toks.Last().IdentName, name)
        Dim args As New List(Of EngineBatch.CallArg)
        If parameters IsNot Nothing Then
            For Each p In parameters
                args.Add(New EngineBatch.CallArg With {.Name = If(String.IsNullOrEmpty(p.Name), Nothing, If(p.Name.StartsWith("@"), p.Name, "@" & p.Name)), .Value = If(p.Value, DBNull.Value)})
            Next
        End If
        Dim proc = EngineRoutines.FindProcedure(procName)
        If proc Is Nothing Then Throw New Exception("Could not find stored procedure '" & procName & "'.")
        Dim ret As Integer
        UndoneOnError(s, Sub() ret = RunProcedure(s, sink, proc, args))
        ' Only the return status goes back to the caller; no OUTPUT parameter values are sent,
        ' which SQL Server returns to an RPC caller.
        sink.SendReturnStatus(ret)
    End Sub

    Public Sub BeginTransaction(s As Session)
        ' A nested BEGIN TRANSACTION does nothing here and CommitTransaction commits at once,
        ' whereas SQL Server counts nesting in @@TRANCOUNT and commits only when the outermost
        ' COMMIT brings it to zero.
        If s.Transaction Is Nothing Then s.Transaction = s.Connection.BeginTransaction()
    End Sub

    Public Sub CommitTransaction(s As Session)
        If s.Transaction IsNot Nothing Then s.Transaction.Commit()
        s.Transaction = Nothing
    End Sub

    Public Sub RollbackTransaction(s As Session)
        If s.Transaction IsNot Nothing Then s.Transaction.Rollback()
        s.Transaction = Nothing
    End Sub
End Module
