Imports System.Data
Imports System.Data.SqlClient

' The data layer every job of the library goes through (g_Data / g_DataStore).
Public Class DataBase
    Private ReadOnly _connectionString As String
    Private Shared ReadOnly _tools As New Tools

    Public Sub New(ByVal connectionString As String)
        _connectionString = connectionString
    End Sub

    Public ReadOnly Property ConnectionString() As String
        Get
            Return _connectionString
        End Get
    End Property

    ''' <summary>Host of the connection string's Data Source (without protocol, instance or port).</summary>
    Public ReadOnly Property Server() As String
        Get
            Dim host As String = New SqlConnectionStringBuilder(_connectionString).DataSource.Trim()
            If host.StartsWith("tcp:", StringComparison.OrdinalIgnoreCase) Then host = host.Substring(4)
            Dim cut As Integer = host.IndexOfAny(New Char() {","c, "\"c})
            If cut >= 0 Then host = host.Substring(0, cut)
            Return host.Trim()
        End Get
    End Property

    ''' <summary>Command timeout in seconds; 0 keeps the SqlCommand default.</summary>
    Public Property Timeout() As Integer

    ''' <summary>The SQL helpers, also reachable through an instance (g_Data.Tools.GetNum).</summary>
    Public ReadOnly Property Tools() As Global.TELLEVAN.DataBase.Tools
        Get
            Return _tools
        End Get
    End Property

    Private Function NewCommand(ByVal sql As String) As SqlCommand
        Dim cmd As New SqlCommand(sql, New SqlConnection(_connectionString))
        If Timeout <> 0 Then cmd.CommandTimeout = Timeout
        Return cmd
    End Function

    Private Shared Function Prepare(ByVal cmd As SqlCommand, ByVal sql As String) As SqlCommand
        cmd.CommandText = sql
        cmd.CommandType = CommandType.Text
        Return cmd
    End Function

    Public Function GetDataSet(ByVal sql As String) As DataSet
        Using cmd As SqlCommand = NewCommand(sql), cn As SqlConnection = cmd.Connection
            Return GetDataSet(cmd, sql)
        End Using
    End Function

    Public Function GetDataSet(ByVal cmd As SqlCommand, ByVal sql As String) As DataSet
        Dim ds As New DataSet
        Using da As New SqlDataAdapter(Prepare(cmd, sql))
            da.Fill(ds)
        End Using
        Return ds
    End Function

    Public Function GetDataTable(ByVal sql As String) As DataTable
        Using cmd As SqlCommand = NewCommand(sql), cn As SqlConnection = cmd.Connection
            Return GetDataTable(cmd, sql)
        End Using
    End Function

    Public Function GetDataTable(ByVal cmd As SqlCommand, ByVal sql As String) As DataTable
        Dim dt As New DataTable("Table") ' named as Fill names a DataSet's first table: a DataView binds only a named table
        Using da As New SqlDataAdapter(Prepare(cmd, sql))
            da.Fill(dt)
        End Using
        Return dt
    End Function

    ''' <summary>First column of the first row as text; "" when there is no row or the value is NULL.</summary>
    Public Function GetOneResult(ByVal sql As String) As String
        Using cmd As SqlCommand = NewCommand(sql), cn As SqlConnection = cmd.Connection
            cn.Open()
            Return GetOneResult(cmd, sql)
        End Using
    End Function

    Public Function GetOneResult(ByVal cmd As SqlCommand, ByVal sql As String) As String
        Return Tools.GetTxt(Prepare(cmd, sql).ExecuteScalar())
    End Function

    ''' <summary>True when the statement affected rows.</summary>
    Public Function ExecuteNonQuery(ByVal sql As String) As Boolean
        Using cmd As SqlCommand = NewCommand(sql), cn As SqlConnection = cmd.Connection
            cn.Open()
            Return ExecuteNonQuery(cmd, sql)
        End Using
    End Function

    Public Function ExecuteNonQuery(ByVal cmd As SqlCommand, ByVal sql As String) As Boolean
        Return Prepare(cmd, sql).ExecuteNonQuery() > 0
    End Function

    Public Function ExecuteNonQueryByQty(ByVal sql As String) As Boolean
        Return ExecuteNonQuery(sql)
    End Function

    Public Function ExecuteNonQueryByQty(ByVal cmd As SqlCommand, ByVal sql As String) As Boolean
        Return ExecuteNonQuery(cmd, sql)
    End Function

    ''' <summary>Runs the statements in one transaction; False (and nothing kept) when one fails.</summary>
    Public Function ExecuteNonQueryMulti(ByVal sqlList As IEnumerable) As Boolean
        Using cmd As SqlCommand = NewCommand(""), cn As SqlConnection = cmd.Connection
            cn.Open()
            cmd.Transaction = cn.BeginTransaction()
            Try
                For Each sql As Object In sqlList
                    If Not String.IsNullOrEmpty(CStr(sql)) Then Prepare(cmd, CStr(sql)).ExecuteNonQuery()
                Next
                cmd.Transaction.Commit()
                Return True
            Catch ex As SqlException
                cmd.Transaction.Rollback()
                Trace.WriteLine(ex.Message)
                Return False
            End Try
        End Using
    End Function

    ''' <summary>A reader whose connection closes with it.</summary>
    Public Function GetDataReader(ByVal sql As String) As SqlDataReader
        Dim cmd As SqlCommand = NewCommand(sql)
        cmd.Connection.Open()
        Return cmd.ExecuteReader(CommandBehavior.CloseConnection)
    End Function

    ''' <summary>Writes the changes of dt back to the table that selectSql reads: rows matched by their key, only changed columns written.</summary>
    Public Sub updateDataset(ByVal dt As DataTable, ByVal selectSql As String)
        Using cmd As SqlCommand = NewCommand(selectSql), cn As SqlConnection = cmd.Connection
            updateDataset(cmd, dt, selectSql)
        End Using
    End Sub

    Public Sub updateDataset(ByVal cmd As SqlCommand, ByVal dt As DataTable, ByVal selectSql As String)
        Dim edited As DataRow() = dt.Select("", "", DataViewRowState.ModifiedCurrent)
        If edited.Length > 0 Then
            ' Edited rows: the table the form shows may hold looked-up values beside the stored ones,
            ' so a row is found by its key and only the stored columns it changed are written.
            Dim schema As DataTable
            If cmd.Connection.State = ConnectionState.Closed Then cmd.Connection.Open()
            Using rd As SqlDataReader = Prepare(cmd, selectSql).ExecuteReader(CommandBehavior.KeyInfo Or CommandBehavior.SchemaOnly)
                schema = rd.GetSchemaTable()
            End Using
            Dim keys As DataRow() = schema.Select("IsKey = true")
            If keys.Length = 0 Then Throw New InvalidOperationException("The select returns no key column: " & selectSql)
            For Each row As DataRow In edited
                Dim sets As New List(Of String), where As New List(Of String)
                cmd.Parameters.Clear()
                For Each col As DataRow In schema.Rows
                    Dim name As String = CStr(col("ColumnName"))
                    If Not dt.Columns.Contains(name) OrElse CBool(col("IsExpression")) OrElse CBool(col("IsKey")) Then Continue For
                    If Object.Equals(row(name, DataRowVersion.Original), row(name, DataRowVersion.Current)) Then Continue For
                    sets.Add("[" & CStr(col("BaseColumnName")) & "]=@v" & sets.Count)
                    cmd.Parameters.AddWithValue("@v" & (sets.Count - 1), row(name))
                Next
                For Each key As DataRow In keys
                    where.Add("[" & CStr(key("BaseColumnName")) & "]=@k" & where.Count)
                    cmd.Parameters.AddWithValue("@k" & (where.Count - 1), row(CStr(key("ColumnName")), DataRowVersion.Original))
                Next
                If sets.Count > 0 Then
                    Prepare(cmd, "update [" & CStr(keys(0)("BaseTableName")) & "] set " & String.Join(",", sets) & " where " & String.Join(" and ", where)).ExecuteNonQuery()
                End If
                row.AcceptChanges()
            Next
            cmd.Parameters.Clear()
        End If
        ' Added and deleted rows through the command builder.
        Using da As New SqlDataAdapter(Prepare(cmd, selectSql)), cb As New SqlCommandBuilder(da)
            da.Update(dt)
        End Using
    End Sub

    ''' <summary>
    ''' Runs a stored procedure on cmd, binding values by position to the parameter names read
    ''' from syscolumns (a value that is Nothing is not sent, so the procedure's default applies, as
    ''' ClsBan.GetOneResultByProcedure does), and returns its return value as text. cmd is left as a
    ''' text command with no parameters.
    ''' </summary>
    Public Function GetOneResultByProcedure(ByVal cmd As SqlCommand, ByVal procedureName As String, ByVal ParamArray values() As Object) As String
        cmd.Parameters.Clear()
        cmd.Parameters.AddWithValue("@p", procedureName)
        Dim names As DataTable = GetDataTable(cmd, "select [name],[type] from syscolumns where id=(select id from sysobjects where type='P' and name=@p)")
        cmd.Parameters.Clear()
        cmd.CommandText = procedureName
        cmd.CommandType = CommandType.StoredProcedure
        Try
            For i As Integer = 0 To Math.Min(values.Length, names.Rows.Count) - 1
                cmd.Parameters.AddWithValue(names.Rows(i)(0).ToString(), values(i))
            Next
            Dim ret As SqlParameter = cmd.Parameters.Add("RetVal", SqlDbType.Int)
            ret.Direction = ParameterDirection.ReturnValue
            cmd.ExecuteNonQuery()
            Return Tools.GetTxt(ret.Value)
        Finally
            cmd.Parameters.Clear()
            cmd.CommandType = CommandType.Text
        End Try
    End Function
End Class
