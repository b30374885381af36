' Stand-in for the licence server that clsSN.vb asks over .NET Remoting (tcp://<server>:8086/Hi).
' It publishes RemoteHello.Hello, which refuses every licence check, on 127.0.0.1 only.
' Run under Mono: mono stubs/LicenceServer/bin/Release/net48/LicenceServer.exe
Imports System.Collections
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp

Namespace LicenceServer
    Module Program
        Sub Main()
            Dim props As New Hashtable()
            props("name") = "licence"
            props("port") = 8086
            props("bindTo") = "127.0.0.1"
            props("rejectRemoteRequests") = True
            ChannelServices.RegisterChannel(New TcpServerChannel(props, Nothing), False)
            RemotingConfiguration.RegisterWellKnownServiceType(GetType(RemoteHello.Hello), "Hi", WellKnownObjectMode.Singleton)
            Console.WriteLine("licence server stand-in: tcp://127.0.0.1:8086/Hi (refuses every check)")
            Threading.Thread.Sleep(Threading.Timeout.Infinite)
        End Sub
    End Module
End Namespace
