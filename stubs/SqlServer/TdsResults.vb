' SQL Server stand-in, TDS front end: writes what the engine hands back (result sets, DONE, RETURNSTATUS,
' errors) as TDS tokens (MS-TDS 2.2.7), describing PostgreSQL columns as the SQL Server types the schema implies.
Imports Npgsql.Schema

Public Class TdsSink
    Implements IResultSink

    Public Const TokColMetadata = &H81, TokTabName = &HA4, TokColInfo = &HA5, TokRow = &HD1, TokReturnStatus = &H79
    Public Const TokDone = &HFD, TokDoneProc = &HFE, TokDoneInProc = &HFF, TokError = &HAA, TokInfo = &HAB, TokEnvChange = &HE3
    Public Const DoneMore = &H1, DoneError = &H2, DoneCount = &H10, DoneAttn = &H20
    Private Const CmdSelect = &HC1, CmdOther = &HC3
    ' Chinese_PRC_CI_AS: LCID 0x0804, ignore case/kana/width, sort id 0.
    Public Shared ReadOnly Collation As Byte() = {&H4, &H8, &HD0, &H0, &H0}

    Private ReadOnly _io As TdsPacketStream
    Private ReadOnly _session As Session
    Private ReadOnly _inRpc As Boolean
    ' The last DONE is held back until it is known whether more follows.
    Private _pendingToken As Integer = -1
    Private _pendingStatus, _pendingCmd As Integer
    Private _pendingCount As Long
    ' A result set the engine has not yet closed with SendDone.
    Private _openResultRows As Long = -1

    Public Sub New(io As TdsPacketStream, session As Session, inRpc As Boolean)
        _io = io : _session = session : _inRpc = inRpc
    End Sub

    Private ReadOnly Property W As TdsBuffer
        Get
            Return _io.Out
        End Get
    End Property

    Private Sub FlushPending()
        If _openResultRows >= 0 Then
            Hold(StatementToken(), DoneCount, CmdSelect, _openResultRows)
            _openResultRows = -1
        End If
        If _pendingToken < 0 Then Return
        WriteDone(W, _pendingToken, _pendingStatus Or DoneMore, _pendingCmd, _pendingCount)
        _pendingToken = -1
    End Sub

    Private Sub Hold(token As Integer, status As Integer, cmd As Integer, count As Long)
        If _pendingToken >= 0 Then WriteDone(W, _pendingToken, _pendingStatus Or DoneMore, _pendingCmd, _pendingCount)
        _pendingToken = token : _pendingStatus = status : _pendingCmd = cmd : _pendingCount = count
    End Sub

    Private Function StatementToken() As Integer
        Return If(_inRpc OrElse _session.InProcedure > 0, TokDoneInProc, TokDone)
    End Function

    Public Shared Sub WriteDone(w As TdsBuffer, token As Integer, status As Integer, cmd As Integer, count As Long)
        w.U8(token) : w.U16(status) : w.U16(cmd) : w.I64(count)
    End Sub

    Public Sub SendDone(rowCount As Long, hasCount As Boolean) Implements IResultSink.SendDone
        Dim wasSelect = _openResultRows >= 0
        _openResultRows = -1
        Hold(StatementToken(), If(hasCount, DoneCount, 0), If(wasSelect, CmdSelect, CmdOther), If(hasCount, rowCount, 0))
        _io.Flush(False)
    End Sub

    Public Sub SendReturnStatus(value As Integer) Implements IResultSink.SendReturnStatus
        FlushPending()
        W.U8(TokReturnStatus) : W.I32(value)
    End Sub

    ''' <summary>Ends the reply to a batch (DONE) or to one RPC (DONEPROC); more = another RPC follows.</summary>
    Public Sub Finish(more As Boolean)
        If _inRpc Then
            FlushPending()
            WriteDone(W, TokDoneProc, If(more, DoneMore, 0), 0, 0)
        Else
            If _openResultRows >= 0 Then FlushPending()
            If _pendingToken = TokDone Then
                WriteDone(W, TokDone, _pendingStatus, _pendingCmd, _pendingCount)
                _pendingToken = -1
            Else
                FlushPending()
                WriteDone(W, TokDone, 0, 0, 0)
            End If
        End If
    End Sub

    ''' <summary>Ends the reply with an error: ERROR, then DONE/DONEPROC with the error bit.</summary>
    Public Sub Fail(ex As Exception, more As Boolean, Optional cancelled As Boolean = False)
        FlushPending()
        If Not cancelled Then WriteError(W, ex) ' a statement stopped by an attention reports no error
        WriteDone(W, If(_inRpc, TokDoneProc, TokDone), DoneError Or If(more, DoneMore, 0), 0, 0)
    End Sub

    Public Shared Sub WriteError(w As TdsBuffer, ex As Exception)
        ' An error whose SQLSTATE is not mapped below goes out as number 50000 with severity 16.
        ' SQL Server keeps that number for RAISERROR messages without a message id, so the client
        ' never sees one of SQL Server's own error numbers for it.
        Dim number = 50000, severity = 16
        Dim msg = ex.Message
        Dim pg = TryCast(ex, PostgresException)
        If pg Is Nothing Then pg = TryCast(ex.InnerException, PostgresException)
        If pg IsNot Nothing Then
            msg = pg.MessageText
            Select Case pg.SqlState
                Case "23505" : number = 2627        ' unique key
                Case "23502" : number = 515         ' NULL into NOT NULL
                Case "23503" : number = 547         ' foreign key
                Case "42P01" : number = 208         ' invalid object name
                Case "42703" : number = 207         ' invalid column name
                Case "42601" : number = 102         ' syntax
                Case "22012" : number = 8134        ' divide by zero
                Case "40P01" : number = 1205 : severity = 13
            End Select
        End If
        WriteMessage(w, TokError, number, severity, msg)
    End Sub

    Public Shared Sub WriteMessage(w As TdsBuffer, token As Integer, number As Integer, severity As Integer, msg As String)
        w.LengthToken(token, Sub(b)
                                 ' The state byte and line number are always 1 and the procedure
                                 ' name is empty, unlike SQL Server, which sends the error's real
                                 ' state, the procedure that raised it and its line.
                                 b.I32(number) : b.U8(1) : b.U8(severity)
                                 b.UsVarChar(msg)
                                 b.BVarChar(Environment.MachineName)
                                 b.BVarChar("")
                                 b.I32(1)
                             End Sub)
    End Sub

    ' ---------------- result sets ----------------

    Private Enum Kind
        Int4
        Int8
        Bit
        Dec
        Float8
        Float4
        DateTime
        NVarChar
        Binary
    End Enum

    Private Class Column
        Public Name As String
        Public Kind As Kind
        Public Precision, Scale As Integer
        Public Chars As Integer           ' NVARCHAR length; -1 = MAX
        Public Nullable As Boolean = True
        Public Identity As Boolean
        Public Updatable As Integer = 2   ' 0 read only, 2 read/write unknown (SqlClient reads only bit 3)
        ' browse mode
        Public TableNum As Integer
        Public BaseName As String
        Public IsKey As Boolean
    End Class

    Public Sub SendResultSet(reader As NpgsqlDataReader) Implements IResultSink.SendResultSet
        FlushPending()
        Dim schema = reader.GetColumnSchema()
        Dim n = reader.FieldCount
        Dim rows As New List(Of Object())
        If Not _session.FmtOnly Then
            While reader.Read()
                Dim vals(n - 1) As Object
                For i = 0 To n - 1
                    vals(i) = ReadValue(reader, i)
                Next
                rows.Add(vals)
            End While
        End If
        Dim cols(n - 1) As Column
        For i = 0 To n - 1
            cols(i) = Describe(reader, schema(i), i, rows)
        Next
        Dim tables As List(Of String()) = Nothing
        If _session.BrowseMode Then tables = ResolveBaseColumns(cols, schema)
        WriteColMetadata(cols)
        If tables IsNot Nothing Then WriteBrowseInfo(cols, tables)
        For Each vals In rows
            W.U8(TokRow)
            For i = 0 To n - 1
                WriteValue(cols(i), vals(i))
            Next
            If W.Length > _io.PacketSize Then _io.Flush(False)
        Next
        _openResultRows = rows.Count
    End Sub

    Private Shared Function ReadValue(reader As NpgsqlDataReader, i As Integer) As Object
        If reader.IsDBNull(i) Then Return DBNull.Value
        Try
            Return If(reader.GetValue(i), DBNull.Value)   ' void gives Nothing
        Catch ex As InvalidCastException
            Return reader.GetFieldValue(Of String)(i)   ' e.g. numeric beyond System.Decimal
        Catch ex As OverflowException
            Return reader.GetFieldValue(Of String)(i)
        End Try
    End Function

    Private Shared Function BaseType(t As PostgresTypes.PostgresType) As String
        While TypeOf t Is PostgresTypes.PostgresDomainType
            t = DirectCast(t, PostgresTypes.PostgresDomainType).BaseType
        End While
        Return t.InternalName
    End Function

    Private Function Describe(reader As NpgsqlDataReader, info As NpgsqlDbColumn, i As Integer, rows As List(Of Object())) As Column
        Dim c As New Column With {.Name = Engine.DisplayName(reader.GetName(i))}
        If c.Name = "?column?" Then c.Name = ""
        Dim pgType = BaseType(reader.GetPostgresType(i))
        Select Case pgType
            ' Every int2 column is described as bit, so WriteValue sends any nonzero smallint as 1
            ' (5 arrives as 1). SQL Server keeps smallint as a two-byte integer.
            Case "int2", "bool" : c.Kind = Kind.Bit          ' T-SQL bit is stored as smallint
            Case "int4" : c.Kind = Kind.Int4
            Case "int8", "oid", "xid" : c.Kind = Kind.Int8
            Case "float8" : c.Kind = Kind.Float8
            Case "float4" : c.Kind = Kind.Float4
            Case "timestamp", "timestamptz", "date" : c.Kind = Kind.DateTime
            Case "bytea" : c.Kind = Kind.Binary
            Case "numeric", "money"
                c.Kind = Kind.Dec
                If info.NumericPrecision.HasValue AndAlso info.NumericPrecision.Value > 0 Then
                    c.Precision = Math.Min(38, info.NumericPrecision.Value)
                    c.Scale = Math.Min(c.Precision, If(info.NumericScale, 0))
                Else
                    ' No declared precision: scale from the data (at most System.Decimal's 28), precision 38.
                    c.Precision = 38
                    For Each r In rows
                        If TypeOf r(i) Is Decimal Then c.Scale = Math.Max(c.Scale, (Decimal.GetBits(CDec(r(i)))(3) >> 16) And &HFF)
                    Next
                    If pgType = "money" Then c.Scale = 4
                End If
                For Each r In rows
                    If Not (TypeOf r(i) Is DBNull OrElse TypeOf r(i) Is Decimal) Then c.Kind = Kind.NVarChar : Exit For
                Next
            Case Else
                c.Kind = Kind.NVarChar
        End Select
        If c.Kind = Kind.NVarChar Then
            Dim longest = 0
            For Each r In rows
                If Not TypeOf r(i) Is DBNull Then longest = Math.Max(longest, AsText(r(i)).Length)
            Next
            Dim declared = If((pgType = "varchar" OrElse pgType = "bpchar") AndAlso info.ColumnSize.HasValue AndAlso info.ColumnSize.Value > 0, info.ColumnSize.Value, 4000)
            c.Chars = Math.Max(declared, longest)
            If c.Chars > 4000 Then c.Chars = -1
        End If
        Return c
    End Function

    Private Shared Function AsText(v As Object) As String
        If TypeOf v Is String Then Return DirectCast(v, String)
        If TypeOf v Is Date Then Return DirectCast(v, Date).ToString("yyyy-MM-dd HH:mm:ss.fff")
        If TypeOf v Is IFormattable Then Return DirectCast(v, IFormattable).ToString(Nothing, Globalization.CultureInfo.InvariantCulture)
        If TypeOf v Is Array AndAlso Not TypeOf v Is Byte() Then Return "{" & String.Join(",", DirectCast(v, Array).Cast(Of Object)().Select(Function(x) AsText(x))) & "}"
        Return v.ToString()
    End Function

    Private Sub WriteColMetadata(cols As Column())
        W.U8(TokColMetadata)
        W.U16(cols.Length)
        For Each c In cols
            W.U32(0UI)
            W.U16(If(c.Nullable, 1, 0) Or (c.Updatable << 2) Or If(c.Identity, &H10, 0))
            Select Case c.Kind
                Case Kind.Int4 : W.U8(TIntN) : W.U8(4)
                Case Kind.Int8 : W.U8(TIntN) : W.U8(8)
                Case Kind.Bit : W.U8(TBitN) : W.U8(1)
                Case Kind.Float8 : W.U8(TFltN) : W.U8(8)
                Case Kind.Float4 : W.U8(TFltN) : W.U8(4)
                Case Kind.DateTime : W.U8(TDateTimN) : W.U8(8)
                Case Kind.Dec : W.U8(TDecimalN) : W.U8(DecimalSize(c.Precision) + 1) : W.U8(c.Precision) : W.U8(c.Scale)
                ' Binary columns are always declared as varbinary(max) and their values sent as
                ' PLP. SQL Server declares the column's own length and sends varbinary(n) values
                ' with a two-byte length.
                Case Kind.Binary : W.U8(TBigVarBin) : W.U16(&HFFFF)
                Case Kind.NVarChar
                    W.U8(TNVarChar) : W.U16(If(c.Chars < 0, &HFFFF, c.Chars * 2)) : W.Bytes(Collation)
            End Select
            W.BVarChar(c.Name)
        Next
    End Sub

    Private Shared Function DecimalSize(precision As Integer) As Integer
        Return If(precision <= 9, 4, If(precision <= 19, 8, If(precision <= 28, 12, 16)))
    End Function

    Private Sub WriteValue(c As Column, v As Object)
        Dim isNull = v Is Nothing OrElse TypeOf v Is DBNull
        Select Case c.Kind
            Case Kind.Int4
                If isNull Then W.U8(0) Else W.U8(4) : W.I32(System.Convert.ToInt32(v))
            Case Kind.Int8
                If isNull Then W.U8(0) Else W.U8(8) : W.I64(System.Convert.ToInt64(v))
            Case Kind.Bit
                If isNull Then W.U8(0) Else W.U8(1) : W.U8(If(System.Convert.ToBoolean(v), 1, 0))
            Case Kind.Float8
                If isNull Then W.U8(0) Else W.U8(8) : W.Bytes(BitConverter.GetBytes(System.Convert.ToDouble(v)))
            Case Kind.Float4
                If isNull Then W.U8(0) Else W.U8(4) : W.Bytes(BitConverter.GetBytes(System.Convert.ToSingle(v)))
            Case Kind.DateTime
                If isNull Then
                    W.U8(0)
                Else
                    Dim d As DateTime
                    If TypeOf v Is DateOnly Then
                        d = DirectCast(v, DateOnly).ToDateTime(TimeOnly.MinValue)
                    ElseIf TypeOf v Is DateTimeOffset Then
                        ' An offset-carrying value is shifted to this machine's local time and
                        ' sent as plain DATETIMN, so its offset is lost. SQL Server sends such a
                        ' value as DATETIMEOFFSETN with the offset kept.
                        d = DirectCast(v, DateTimeOffset).LocalDateTime
                    Else
                        d = CDate(v)
                        If d.Kind = DateTimeKind.Utc Then d = d.ToLocalTime()
                    End If
                    W.U8(8) : WriteDateTime(W, d)
                End If
            Case Kind.Dec
                If isNull Then W.U8(0) Else WriteDecimal(W, CDec(v), c.Precision, c.Scale)
            Case Kind.Binary
                If isNull Then W.I64(-1) Else WritePlp(DirectCast(v, Byte()))
            Case Kind.NVarChar
                If c.Chars < 0 Then
                    If isNull Then W.I64(-1) Else WritePlp(Encoding.Unicode.GetBytes(AsText(v)))
                ElseIf isNull Then
                    W.U16(&HFFFF)
                Else
                    Dim b = Encoding.Unicode.GetBytes(AsText(v))
                    W.U16(b.Length) : W.Bytes(b)
                End If
        End Select
    End Sub

    Private Sub WritePlp(b As Byte())
        W.I64(b.Length)
        If b.Length > 0 Then W.U32(CUInt(b.Length)) : W.Bytes(b)
        W.U32(0UI)
    End Sub

    ' ---------------- browse mode (CommandBehavior.KeyInfo): TABNAME and COLINFO ----------------

    Private Class BaseColumn
        Public Schema, Table, Name As String
        Public NotNull, Identity, IsKey As Boolean
    End Class

    ''' <summary>Base table and column of each result column, looked up in the catalog on a second connection
    ''' (the session's own is busy with the open reader).</summary>
    Private Function LookUpBaseColumns(schema As IList(Of NpgsqlDbColumn)) As Dictionary(Of String, BaseColumn)
        Dim found As New Dictionary(Of String, BaseColumn)
        Dim oids = schema.Where(Function(x) x.TableOID <> 0UI).Select(Function(x) CLng(x.TableOID)).Distinct().ToArray()
        If oids.Length = 0 Then Return found
        Using cn = DirectCast(DirectCast(_session.Connection, ICloneable).Clone(), NpgsqlConnection)
            cn.Open()
            Using cmd As New NpgsqlCommand(
                "select a.attrelid::bigint, a.attnum::int, n.nspname::text, c.relname::text, a.attname::text, a.attnotnull, " &
                " (a.attidentity <> '' or coalesce(pg_get_expr(d.adbin, d.adrelid) like 'nextval(%', false)), " &
                " coalesce(a.attnum = any((select i.indkey::int2[] from pg_index i where i.indrelid = c.oid and i.indisunique and i.indisvalid " &
                "   order by i.indisprimary desc, i.indexrelid limit 1)::int2[]), false) " &
                "from pg_attribute a join pg_class c on c.oid = a.attrelid join pg_namespace n on n.oid = c.relnamespace " &
                "left join pg_attrdef d on d.adrelid = a.attrelid and d.adnum = a.attnum " &
                "where a.attrelid = any(@oids::bigint[]::oid[]) and a.attnum > 0 and not a.attisdropped", cn)
                cmd.Parameters.AddWithValue("oids", oids)
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        found(r.GetInt64(0) & ":" & r.GetInt32(1)) = New BaseColumn With {
                            .Schema = r.GetString(2), .Table = r.GetString(3), .Name = r.GetString(4),
                            .NotNull = r.GetBoolean(5), .Identity = r.GetBoolean(6), .IsKey = r.GetBoolean(7)}
                    End While
                End Using
            End Using
        End Using
        ' A table without a primary key or unique index: its identity column serves as the key.
        For Each tbl In found.Values.GroupBy(Function(x) x.Schema & "." & x.Table)
            If Not tbl.Any(Function(x) x.IsKey) Then
                For Each x In tbl.Where(Function(y) y.Identity)
                    x.IsKey = True
                Next
            End If
        Next
        Return found
    End Function

    ''' <summary>Fills the base table/column, key, identity and nullability of each column; returns the base tables.</summary>
    Private Function ResolveBaseColumns(cols As Column(), schema As IList(Of NpgsqlDbColumn)) As List(Of String())
        Dim bases = LookUpBaseColumns(schema)
        Dim tables As New List(Of String())
        Dim tableKeys As New List(Of String)
        Dim mySchema = _session.Database.ToLowerInvariant()
        For i = 0 To cols.Length - 1
            Dim b As BaseColumn = Nothing
            If schema(i).TableOID = 0UI OrElse Not bases.TryGetValue(CLng(schema(i).TableOID) & ":" & CInt(If(schema(i).ColumnAttributeNumber, 0S)), b) Then
                cols(i).Updatable = 0
                Continue For
            End If
            Dim key = b.Schema & "." & b.Table
            Dim t = tableKeys.IndexOf(key)
            If t < 0 Then
                tableKeys.Add(key)
                ' Tables of the session's own database go by their bare name; others as database.dbo.table.
                tables.Add(If(b.Schema = mySchema OrElse b.Schema = "public", {b.Table}, {b.Schema, "dbo", b.Table}))
                t = tableKeys.Count - 1
            End If
            With cols(i)
                .TableNum = t + 1
                .BaseName = b.Name
                .IsKey = b.IsKey
                .Nullable = Not b.NotNull
                .Identity = b.Identity
                .Updatable = If(b.Identity, 0, 2)
            End With
        Next
        Return tables
    End Function

    Private Sub WriteBrowseInfo(cols As Column(), tables As List(Of String()))
        W.LengthToken(TokTabName, Sub(b)
                                      For Each parts In tables
                                          b.U8(parts.Length)
                                          For Each part In parts
                                              b.UsVarChar(part)
                                          Next
                                      Next
                                  End Sub)
        W.LengthToken(TokColInfo, Sub(b)
                                      For i = 0 To cols.Length - 1
                                          Dim c = cols(i)
                                          Dim different = c.TableNum > 0 AndAlso c.BaseName <> c.Name
                                          b.U8(i + 1)
                                          b.U8(c.TableNum)
                                          b.U8(If(c.TableNum = 0, &H4, 0) Or If(c.IsKey, &H8, 0) Or If(different, &H20, 0))
                                          If different Then b.BVarChar(c.BaseName)
                                      Next
                                  End Sub)
    End Sub
End Class
