' SQL Server stand-in, TDS front end: one client connection (MS-TDS 2.2.6): PRELOGIN, LOGIN7, SQL batches,
' RPCs, transaction-manager requests and attention, handed to the engine through the seam in Contract.vb.
Imports System.Net.Sockets
Imports System.Threading
Imports System.Threading.Tasks

Public Class TdsConnection
    Private Const PktBatch = 1, PktRpc = 3, PktAttention = 6, PktTransaction = 14, PktLogin7 = 16, PktPrelogin = 18
    Private Const ProcIdExecuteSql = 10
    Private Shared _nextSpid As Integer = 50

    Private ReadOnly _client As TcpClient
    Private ReadOnly _io As TdsPacketStream
    Private _session As Session
    Private _loginDatabase As String
    Private _reportedDatabase As String
    Private _transactionId As Long
    ' Messages read by ReadLoop; attention state shared with it.
    Private ReadOnly _inbox As New System.Collections.Concurrent.BlockingCollection(Of Object())
    Private ReadOnly _gate As New Object
    Private _executing, _attention As Boolean
    Private _cancel As Task
    Private Shared _transactionCounter As Long

    Public Sub New(client As TcpClient)
        _client = client
        _client.NoDelay = True
        _io = New TdsPacketStream(client.GetStream()) With {.Spid = Interlocked.Increment(_nextSpid)}
    End Sub

    ''' <summary>Reads the client's messages on its own thread, so that an attention (cancel) is seen while a request runs.</summary>
    Private Sub ReadLoop()
        Try
            Do
                Dim type, status As Integer
                Dim msg = _io.ReadMessage(type, status)
                If msg Is Nothing Then Exit Do
                If type = PktAttention Then
                    If Trace Then Console.Error.WriteLine("[{0}] attention at {1:HH:mm:ss.fff}, executing {2}", _io.Spid, Now, _executing)
                    SyncLock _gate
                        If _executing Then
                            ' Stop the running statement; the request then ends with the attention acknowledgement.
                            If Not _attention Then _attention = True : _cancel = Task.Run(AddressOf CancelStatement)
                            Continue Do
                        End If
                    End SyncLock
                End If
                _inbox.Add(New Object() {type, status, msg})
            Loop
        Catch ex As Exception
        Finally
            _inbox.CompleteAdding()
        End Try
    End Sub

    Private Sub CancelStatement()
        Try
            ' An attention is served by cancelling the PostgreSQL backend from a cloned
            ' connection, whereas SQL Server stops the running request inside its own process.
            Using cn = DirectCast(DirectCast(_session.Connection, ICloneable).Clone(), NpgsqlConnection)
                cn.Open()
                Using cmd As New NpgsqlCommand("select pg_cancel_backend(@pid)", cn)
                    cmd.Parameters.AddWithValue("pid", _session.Connection.ProcessID)
                    Dim done = cmd.ExecuteScalar()
                    If Trace Then Console.Error.WriteLine("[{0}] cancel backend {1}: {2}", _io.Spid, _session.Connection.ProcessID, done)
                End Using
            End Using
        Catch ex As Exception
            LogError(ex, "cancel")
        End Try
    End Sub

    Private ReadOnly Property AttentionSeen As Boolean
        Get
            SyncLock _gate
                Return _attention
            End SyncLock
        End Get
    End Property

    Public Sub Run()
        Dim reader As New Thread(AddressOf ReadLoop) With {.IsBackground = True}
        reader.Start()
        Try
            Do
                Dim item As Object() = Nothing
                If Not _inbox.TryTake(item, Timeout.Infinite) Then Exit Do
                Dim type = CInt(item(0)), status = CInt(item(1))
                Dim msg = DirectCast(item(2), Byte())
                If Trace Then Console.Error.WriteLine("[{0}] message type {1} status {2} length {3} at {4:HH:mm:ss.fff}", _io.Spid, type, status, msg.Length, Now)
                Select Case type
                    Case PktPrelogin : Prelogin()
                    Case PktLogin7 : If Not Login(msg) Then Exit Do
                    Case PktAttention
                        TdsSink.WriteDone(_io.Out, TdsSink.TokDone, TdsSink.DoneAttn, 0, 0)
                        _io.Flush(True)
                    Case PktBatch, PktRpc, PktTransaction
                        If _session Is Nothing Then Exit Do
                        If (status And TdsPacketStream.StatusReset) <> 0 Then ResetSession()
                        If (status And TdsPacketStream.StatusResetSkipTran) <> 0 Then _session.BrowseMode = False : _session.FmtOnly = False
                        Dim r As New TdsReader(msg)
                        SkipAllHeaders(r)
                        SyncLock _gate
                            _executing = True
                        End SyncLock
                        If type = PktBatch Then
                            Batch(r)
                        ElseIf type = PktRpc Then
                            Rpc(r)
                        Else
                            TransactionRequest(r)
                        End If
                        Dim attention As Boolean
                        SyncLock _gate
                            _executing = False : attention = _attention : _attention = False
                        End SyncLock
                        If attention Then
                            _cancel?.Wait(5000)
                            TdsSink.WriteDone(_io.Out, TdsSink.TokDone, TdsSink.DoneAttn, 0, 0)
                        End If
                        _io.Flush(True)
                    Case Else
                        Exit Do
                End Select
            Loop
        Catch ex As IOException
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        Catch ex As Exception
            Console.Error.WriteLine("connection {0}: {1}", _io.Spid, ex)
        Finally
            Try
                If _session IsNot Nothing Then Engine.CloseSession(_session)
            Catch ex As Exception
            End Try
            _client.Close()
        End Try
    End Sub

    ' ---------------- handshake ----------------

    Private Sub Prelogin()
        ' Options: VERSION (11.0.3000), ENCRYPTION = ENCRYPT_NOT_SUP, INSTOPT = 0 (instance ok), MARS = off.
        Dim opts = {New Byte() {&HB, &H0, &HB, &HB8, &H0, &H0}, New Byte() {2}, New Byte() {0}, New Byte() {0}}
        ' The reply offers no encryption and no MARS, whatever the client's PRELOGIN payload asked
        ' for, which is never read; SQL Server can negotiate both.
        Dim ids = {0, 1, 2, 4}
        Dim offset = ids.Length * 5 + 1
        For i = 0 To ids.Length - 1
            _io.Out.U8(ids(i)) : _io.Out.U16BE(offset) : _io.Out.U16BE(opts(i).Length)
            offset += opts(i).Length
        Next
        _io.Out.U8(&HFF)
        For Each o In opts
            _io.Out.Bytes(o)
        Next
        _io.Flush(True)
    End Sub

    Private Function Login(msg As Byte()) As Boolean
        Dim r As New TdsReader(msg)
        r.Pos = 4
        Dim tdsVersion = r.U32()
        Dim packetSize = r.I32()
        ' Only the TDS version, packet size and database name are read from LOGIN7; the user name
        ' and password are never checked, unlike SQL Server, which rejects a failed login.
        Dim database = r.At(BitConverter.ToUInt16(msg, 68), BitConverter.ToUInt16(msg, 70))
        ' An empty database name falls back to a fixed name, where SQL Server would use the
        ' login's default database.
        If database = "" Then database = "dbZhiBan"
        Dim w = _io.Out
        Try
            _session = OpenSession(database)
        Catch ex As Exception
            TdsSink.WriteMessage(w, TdsSink.TokError, 4060, 11, "Cannot open database """ & database & """ requested by the login. " & Message(ex))
            TdsSink.WriteDone(w, TdsSink.TokDone, TdsSink.DoneError, 0, 0)
            _io.Flush(True)
            Return False
        End Try
        _loginDatabase = database
        _reportedDatabase = _session.Database
        EnvChange(1, _session.Database, "master")
        TdsSink.WriteMessage(w, TdsSink.TokInfo, 5701, 0, "Changed database context to '" & _session.Database & "'.")
        w.LengthToken(TdsSink.TokEnvChange, Sub(b)
                                                 b.U8(7) : b.U8(5) : b.Bytes(TdsSink.Collation) : b.U8(0)
                                             End Sub)
        EnvChange(2, "us_english", "")
        TdsSink.WriteMessage(w, TdsSink.TokInfo, 5703, 0, "Changed language setting to us_english.")
        ' LOGINACK: interface SQL_TSQL, the TDS version the client asked for (big-endian), program name and version.
        Dim version = If(tdsVersion >= &H70000000UI AndAlso tdsVersion <= &H74000004UI, tdsVersion, &H74000004UI)
        w.LengthToken(&HAD, Sub(b)
                                b.U8(1)
                                b.U8(CInt(version >> 24)) : b.U8(CInt(version >> 16)) : b.U8(CInt(version >> 8)) : b.U8(CInt(version))
                                b.BVarChar("Microsoft SQL Server")
                                b.U8(11) : b.U8(0) : b.U8(&HB) : b.U8(&HB8)
                            End Sub)
        If packetSize < 512 OrElse packetSize > 32767 Then packetSize = 4096
        EnvChange(4, CStr(packetSize), CStr(_io.PacketSize))
        TdsSink.WriteDone(w, TdsSink.TokDone, 0, 0, 0)
        _io.Flush(True)
        _io.PacketSize = packetSize
        Return True
    End Function

    ''' <summary>Engine.OpenSession, once more after emptying Npgsql's pools when PostgreSQL dropped their connections
    ''' (e.g. the database was recreated while the stand-in ran).</summary>
    Private Shared Function OpenSession(database As String) As Session
        Try
            Return Engine.OpenSession(database)
        Catch ex As Exception When TypeOf ex Is NpgsqlException OrElse TypeOf ex.InnerException Is NpgsqlException
            NpgsqlConnection.ClearAllPools()
            Return Engine.OpenSession(database)
        End Try
    End Function

    Private Sub EnvChange(type As Integer, newValue As String, oldValue As String)
        _io.Out.LengthToken(TdsSink.TokEnvChange, Sub(b)
                                                      b.U8(type) : b.BVarChar(newValue) : b.BVarChar(oldValue)
                                                  End Sub)
    End Sub

    ''' <summary>A pooled connection taken again (RESETCONNECTION): a fresh session, as sp_reset_connection gives.</summary>
    Private Sub ResetSession()
        _transactionId = 0
        Engine.CloseSession(_session)
        _session = OpenSession(_loginDatabase)
        _reportedDatabase = _session.Database
    End Sub

    Private Shared Sub SkipAllHeaders(r As TdsReader)
        ' ALL_HEADERS (MS-TDS 2.2.5.3): total length, then headers; the transaction descriptor is not needed here,
        ' since a session has at most one transaction.
        If r.Remaining < 4 Then Return
        Dim total = BitConverter.ToInt32(r.Buf, r.Pos)
        If total >= 4 AndAlso total <= r.Remaining Then r.Pos += total
    End Sub

    Private Shared Function Message(ex As Exception) As String
        Dim pg = TryCast(ex, PostgresException)
        Return If(pg IsNot Nothing, pg.MessageText, ex.Message)
    End Function

    ' ---------------- requests ----------------

    Private Sub ReportDatabaseChange()
        If _session.Database <> _reportedDatabase Then
            EnvChange(1, _session.Database, _reportedDatabase)
            _reportedDatabase = _session.Database
        End If
    End Sub

    Private Sub Batch(r As TdsReader)
        Dim sql = r.Unicode(r.Remaining \ 2)
        Dim sink As New TdsSink(_io, _session, False)
        Try
            Engine.ExecuteBatch(_session, sql, New List(Of TdsParameter)(), sink)
            ReportDatabaseChange()
            sink.Finish(False)
        Catch ex As Exception
            LogError(ex, sql)
            ' SqlClient ends a KeyInfo/SchemaOnly batch with SET FMTONLY OFF / SET NO_BROWSETABLE OFF; SQL Server
            ' still runs those after a failed statement, so the session must not stay in those modes.
            If sql.IndexOf("SET FMTONLY OFF", StringComparison.OrdinalIgnoreCase) >= 0 Then _session.FmtOnly = False
            If sql.IndexOf("SET NO_BROWSETABLE OFF", StringComparison.OrdinalIgnoreCase) >= 0 Then _session.BrowseMode = False
            sink.Fail(ex, False, AttentionSeen)
        End Try
    End Sub

    Private Sub Rpc(r As TdsReader)
        Do While r.Remaining > 0
            Dim sink As New TdsSink(_io, _session, True)
            Dim name As String = Nothing
            Dim more = False
            Try
                Dim nameLength = r.U16()
                If nameLength = &HFFFF Then
                    Dim procId = r.U16()
                    ' Only procedure id 10 is accepted; SQL Server also serves the other
                    ' well-known ids, such as sp_prepare and the cursor procedures.
                    If procId <> ProcIdExecuteSql Then Throw New NotSupportedException("RPC procedure id " & procId & " is not supported")
                    name = "sp_executesql"
                Else
                    name = r.Unicode(nameLength)
                End If
                r.U16() ' option flags
                Dim params As New List(Of TdsParameter)
                Do While r.Remaining > 0
                    Dim nextByte = r.Peek()
                    If nextByte = &HFF OrElse nextByte = &HFE OrElse nextByte = &H80 Then r.Pos += 1 : more = r.Remaining > 0 : Exit Do
                    Dim p As New TdsParameter With {.Name = r.BVarChar()}
                    Dim status = r.U8()
                    p.IsOutput = (status And 1) <> 0
                    Dim ti = ReadTypeInfo(r)
                    p.SqlTypeName = TypeName(ti)
                    p.Value = ReadValue(r, ti)
                    params.Add(p)
                Loop
                Dim bare = name.Replace("[", "").Replace("]", "").ToLowerInvariant()
                If bare = "sp_executesql" OrElse bare.EndsWith(".sp_executesql") Then
                    ExecuteSql(params, sink)
                Else
                    Engine.ExecuteProcedure(_session, name, params, sink)
                End If
                ReportDatabaseChange()
                sink.Finish(more)
            Catch ex As Exception
                LogError(ex, name)
                sink.Fail(ex, False, AttentionSeen)
                Exit Do
            End Try
            If Not more Then Exit Do
        Loop
    End Sub

    ''' <summary>sp_executesql: the statement, the declarations (@a int, @b nvarchar(50) output, ...), then the values.</summary>
    Private Sub ExecuteSql(params As List(Of TdsParameter), sink As TdsSink)
        If params.Count = 0 Then Throw New ArgumentException("sp_executesql needs a statement")
        Dim sql = CStr(If(TypeOf params(0).Value Is DBNull, "", params(0).Value))
        Dim values = params.Skip(2).ToList()
        If params.Count > 1 AndAlso TypeOf params(1).Value Is String Then
            Dim declared = ParseDeclarations(CStr(params(1).Value))
            For Each p In values
                Dim t As String = Nothing
                If p.Name IsNot Nothing AndAlso declared.TryGetValue(p.Name, t) Then p.SqlTypeName = t
            Next
        End If
        Engine.ExecuteBatch(_session, sql, values, sink)
    End Sub

    Private Shared Function ParseDeclarations(text As String) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim depth = 0, start = 0
        For i = 0 To text.Length
            If i = text.Length OrElse (text(i) = ","c AndAlso depth = 0) Then
                Dim item = text.Substring(start, i - start).Trim()
                start = i + 1
                Dim sp = item.IndexOfAny({" "c, ChrW(9), ChrW(13), ChrW(10)})
                If item.StartsWith("@") AndAlso sp > 0 Then
                    Dim typeText = item.Substring(sp).Trim()
                    typeText = System.Text.RegularExpressions.Regex.Replace(typeText, "\s+(output|out)\s*$", "", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                    result(item.Substring(0, sp)) = typeText
                End If
            ElseIf text(i) = "("c Then
                depth += 1
            ElseIf text(i) = ")"c Then
                depth -= 1
            End If
        Next
        Return result
    End Function

    ''' <summary>Transaction-manager request (MS-TDS 2.2.6.9): begin, commit, rollback, answered with ENVCHANGE 8/9/10.</summary>
    Private Sub TransactionRequest(r As TdsReader)
        Dim w = _io.Out
        Try
            Dim request = r.U16()
            ' Only begin, commit and rollback are handled here, while SQL Server also answers
            ' save-point and distributed-transaction requests. The isolation level and name sent
            ' with a begin request are ignored.
            Select Case request
                Case 5 ' TM_BEGIN_XACT
                    Begin()
                Case 7, 8 ' TM_COMMIT_XACT, TM_ROLLBACK_XACT
                    If r.Remaining > 0 Then r.BVarChar()
                    Dim flags = If(r.Remaining > 0, r.U8(), 0)
                    If request = 7 Then Engine.CommitTransaction(_session) Else Engine.RollbackTransaction(_session)
                    Dim old = _transactionId
                    _transactionId = 0
                    w.LengthToken(TdsSink.TokEnvChange, Sub(b)
                                                            b.U8(If(request = 7, 9, 10)) : b.U8(0) : b.U8(8) : b.I64(old)
                                                        End Sub)
                    If (flags And 1) <> 0 Then Begin()
                Case Else
                    Throw New NotSupportedException("transaction manager request " & request & " is not supported")
            End Select
            TdsSink.WriteDone(w, TdsSink.TokDone, 0, 0, 0)
        Catch ex As Exception
            LogError(ex, "transaction request")
            TdsSink.WriteError(w, ex)
            TdsSink.WriteDone(w, TdsSink.TokDone, TdsSink.DoneError, 0, 0)
        End Try
    End Sub

    Private Sub Begin()
        Engine.BeginTransaction(_session)
        _transactionId = Interlocked.Increment(_transactionCounter)
        _io.Out.LengthToken(TdsSink.TokEnvChange, Sub(b)
                                                      b.U8(8) : b.U8(8) : b.I64(_transactionId) : b.U8(0)
                                                  End Sub)
    End Sub

    Private Shared ReadOnly Trace As Boolean = Environment.GetEnvironmentVariable("SQLSTANDIN_TRACE") IsNot Nothing

    Private Sub LogError(ex As Exception, what As String)
        If Trace Then
            Console.Error.WriteLine("[{0}] {1}{2}  -> {3}", _io.Spid, what, Environment.NewLine, ex)
        End If
    End Sub
End Class
