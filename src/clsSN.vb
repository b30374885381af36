' Checks a serial number against a .NET Remoting server. The constructor registers a TCP client
' channel and builds a proxy to the Hello object on port 8086 of the host named by g_Data.Server.
' The checking members call ValideSN through that proxy. Most of them turn a missing proxy or a
' failed remote call into fallback values, but the string overload shows a message box. closetcpc
' unregisters the channel when it is no longer needed.
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels.Tcp
Imports System.Runtime.Remoting.Channels.Http
Imports RemoteHello
Public Class ClsSN
    Private obj As Hello
    Private tcpc As TcpClientChannel = New TcpClientChannel
    Public Sub New()
        ChannelServices.RegisterChannel(tcpc, False)
        Dim svr As String = g_Data.Server
        Dim ChanUrl As String = "tcp://" + svr + ":8086/Hi"
        Dim h As Hello = New RemoteHello.Hello
        Dim tt As Type = h.GetType
        ' GetObject only builds a proxy and does not contact the server, so an unreachable server
        ' shows up later as exceptions from the ValideSN calls.
        obj = DirectCast(Activator.GetObject(tt, ChanUrl), Hello)
    End Sub
    Public Sub closetcpc()
        Try
            ' Exceptions are ignored, so calling this again after the channel is already
            ' unregistered has no visible effect.
            ChannelServices.UnregisterChannel(tcpc)
        Catch
        End Try
    End Sub
    Public Function client() As Boolean
        Dim s As Boolean = False
        Try
            If obj Is Nothing Then
                Return s
            End If
            If obj.ValideSN() = False Then
                s = False
            Else
                s = True
            End If
        Catch ex As Exception
            ' Any remote failure, such as the server being down, counts as not valid.
            s = False
        End Try
        Return s
    End Function
    ''' <summary>
    ''' "0" means there is no proxy or the call failed, and "0000" means the server answered but
    ''' validation failed. The real serial is fetched only after a passing check.
    ''' </summary>
    Public ReadOnly Property ServerSerial() As String
        Get
            If obj Is Nothing Then
                Return "0"
            End If
            Try
                If obj.ValideSN() Then
                    Return obj.GetServerSN()
                Else
                    Return "0000"
                End If
            Catch
                Return "0"
            End Try
        End Get
    End Property
    Public Function client(ByVal p_strSN As String) As String
        Try
            ' obj is not checked here, so a Nothing proxy throws and lands in the Catch like a
            ' remote failure, showing the dialog and returning an empty string.
            Return obj.ValideSN(p_strSN)
        Catch ex As Exception
            MessageBox.Show("不能使用未经授权的程序，请检查服务器加密狗或者与技术支持人员联系。", "操作非法")
            Return ""
        End Try
    End Function
End Class
