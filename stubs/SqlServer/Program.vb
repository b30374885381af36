' SQL Server stand-in: entry point. Sets the PostgreSQL database up through the engine, then serves TDS
' on 127.0.0.1 (one thread per client connection).
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' Listens on loopback only, unlike SQL Server, which can also accept remote clients; each client
''' gets a background thread.
''' </summary>
Module Program
    Function Main(args As String()) As Integer
        Dim recreate = False
        Dim port = 1433
        For i = 0 To args.Length - 1
            Select Case args(i)
                Case "--recreate" : recreate = True
                Case "--port"
                    If i + 1 >= args.Length OrElse Not Integer.TryParse(args(i + 1), port) Then
                        Console.Error.WriteLine("--port needs a number")
                        Return 2
                    End If
                    i += 1
                Case Else
                    Console.Error.WriteLine("usage: SqlServer [--recreate] [--port N]")
                    Return 2
            End Select
        Next
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Engine.Setup(recreate)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in ready on 127.0.0.1:{0}", port)
        Do
            Dim client = listener.AcceptTcpClient()
            Dim connection As New TdsConnection(client)
            Dim t As New Thread(AddressOf connection.Run) With {.IsBackground = True}
            t.Start()
        Loop
    End Function
End Module
