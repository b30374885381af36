Imports System.IO
Imports System.Net.Sockets
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Connects the library to the SQL Server stand-in: starts it (stubs/SqlServer) when nothing
''' listens on 127.0.0.1:1433, then sets g_Data, g_DataStore and g_CurrentCultureName. Once per run.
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
