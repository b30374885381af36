' SQL Server stand-in: the seam between the TDS front end (Tds*.vb, Program.vb) and the
' T-SQL engine (Engine*.vb) that hands each statement on to PostgreSQL through Npgsql.
Imports Npgsql

''' <summary>One parameter of an RPC call (sp_executesql's declared parameters or a procedure's named ones).</summary>
Public Class TdsParameter
    Public Name As String          ' with the leading @
    Public Value As Object         ' a .NET value, or DBNull.Value
    Public SqlTypeName As String   ' the declared T-SQL type, e.g. "nvarchar(50)", "int", "image", "datetime"
    Public IsOutput As Boolean
End Class

''' <summary>What the engine hands back to the client, in order.</summary>
Public Interface IResultSink
    ''' <summary>Writes COLMETADATA (and, in browse mode, TABNAME/COLINFO) and the rows, reading the reader to its end.</summary>
    Sub SendResultSet(reader As NpgsqlDataReader)
    ''' <summary>The end of one statement: DONE (DONEINPROC inside a procedure), with an exact row count when hasCount.</summary>
    Sub SendDone(rowCount As Long, hasCount As Boolean)
    ''' <summary>A procedure's RETURN value (RETURNSTATUS token).</summary>
    Sub SendReturnStatus(value As Integer)
End Interface

''' <summary>One client connection.</summary>
Public Class Session
    Public Connection As NpgsqlConnection     ' opened by Engine.OpenSession at login
    Public Transaction As NpgsqlTransaction   ' set while a TDS transaction (TM_BEGIN_XACT) is open
    Public Database As String = "dbZhiBan"    ' LOGIN7's database (Initial Catalog)
    Public BrowseMode As Boolean              ' SET NO_BROWSETABLE ON seen (CommandBehavior.KeyInfo)
    Public FmtOnly As Boolean                 ' SET FMTONLY ON seen (CommandBehavior.SchemaOnly): metadata, no rows
    Public InProcedure As Integer             ' nesting depth, for DONEINPROC
End Class
