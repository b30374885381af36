Imports System.IO
Imports System.Net.Sockets
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Connects the library to the SQL Server stand-in: starts it (stubs/SqlServer) when nothing
''' listens on 127.0.0.1:1433, then sets g_Data, g_DataStore and g_CurrentCultureName. Once per run.
''' Also the helpers the test classes share (the test project imports this class).
''' </summary>
Public NotInheritable Class TestDb
    Private Shared ReadOnly Gate As New Object
    Private Shared _ready As Boolean
    Public Const Conn As String = "Data Source=127.0.0.1;Initial Catalog=dbZhiBan;User ID=sa;Password=sa"
    Public Const ConnStore As String = "Data Source=127.0.0.1;Initial Catalog=dbStore;User ID=sa;Password=sa"

    Public Shared Sub Init()
        SyncLock Gate
            If _ready Then Return
            If Not Listening() Then
                Dim repo As String = AppDomain.CurrentDomain.BaseDirectory
                Do Until Directory.Exists(Path.Combine(repo, "stubs", "SqlServer"))
                    repo = Path.GetDirectoryName(repo.TrimEnd("/"c))
                Loop
                Dim tmp As String = Path.GetTempPath()
                ' setsid: the stand-in outlives the test host; .ci/run stops its process group by the pid file.
                Process.Start(New ProcessStartInfo("/bin/sh", "-c ""setsid dotnet run --project '" &
                    Path.Combine(repo, "stubs", "SqlServer") & "' -c Release > '" & tmp & "sqlserver-standin.log' 2>&1 < /dev/null & echo $! > '" &
                    tmp & "sqlserver-standin.pid'""") With {.UseShellExecute = False}).WaitForExit()
                Dim deadline As Date = Now.AddSeconds(180)
                Do Until Listening()
                    If Now > deadline Then Throw New TimeoutException("SQL Server stand-in not listening on 127.0.0.1:1433; see " & tmp & "sqlserver-standin.log")
                    Thread.Sleep(1000)
                Loop
            End If
            ModCommonVariable.g_Data = New DataBase(Conn)
            ModCommonVariable.g_DataStore = New DataBase(ConnStore)
            ModCommonVariable.g_CurrentCultureName = "zh-CN"
            _ready = True
        End SyncLock
    End Sub

    ''' <summary>First column of the first row of a query on g_Data (or db) as text.</summary>
    Public Shared Function One(ByVal sql As String) As String
        Return ModCommonVariable.g_Data.GetOneResult(sql)
    End Function

    Public Shared Function One(ByVal db As DataBase, ByVal sql As String) As String
        Return db.GetOneResult(sql)
    End Function

    ''' <summary>Runs one statement through g_Data (or db), as the library runs its own.</summary>
    Public Shared Sub Exec(ByVal sql As String)
        ModCommonVariable.g_Data.ExecuteNonQuery(sql)
    End Sub

    Public Shared Sub Exec(ByVal db As DataBase, ByVal sql As String)
        db.ExecuteNonQuery(sql)
    End Sub

    ''' <summary>Runs one statement of the test's own on g_Data's database with @p0, @p1 ... bound to values.</summary>
    Public Shared Sub Exec(ByVal sql As String, ByVal ParamArray values() As Object)
        Using cn As New SqlConnection(ModCommonVariable.g_Data.ConnectionString), cmd As New SqlCommand(sql, cn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            cn.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Runs work on a command in one transaction of its own connection to db, as the forms do, and commits.</summary>
    Public Shared Sub InTx(ByVal db As DataBase, ByVal work As Action(Of SqlCommand))
        Using cn As New SqlConnection(db.ConnectionString)
            cn.Open()
            Using tx As SqlTransaction = cn.BeginTransaction(), cmd As SqlCommand = cn.CreateCommand()
                cmd.Transaction = tx
                work(cmd)
                tx.Commit()
            End Using
        End Using
    End Sub

    ''' <summary>prefix and 10 hex digits of a new Guid.</summary>
    Public Shared Function Key(ByVal prefix As String) As String
        Return prefix & Guid.NewGuid().ToString("N").Substring(0, 10)
    End Function

    ''' <summary>8 hex digits of a new Guid.</summary>
    Public Shared Function Uid() As String
        Return Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    ''' <summary>Five upper-case letters without G, T and F (the letters of the derived-number suffixes).</summary>
    Public Shared Function Uniq() As String
        Const letters As String = "ABCDEHJKLMNPQRSUVWXYZ"
        Dim r As New Random(Guid.NewGuid().GetHashCode())
        Return New String(Enumerable.Range(0, 5).Select(Function(i) letters(r.Next(letters.Length))).ToArray())
    End Function

    Private Shared Function Listening() As Boolean
        Try
            Using c As New TcpClient
                Return c.ConnectAsync("127.0.0.1", 1433).Wait(1000) AndAlso c.Connected
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
