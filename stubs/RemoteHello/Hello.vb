' Stand-in for the licence server's remote object RemoteHello.Hello, which clsSN.vb reaches by .NET
' Remoting at tcp://<server>:8086/Hi. This server holds no licence at all, so it refuses every check:
' no key, setting or date makes it accept.
Namespace RemoteHello
    Public Class Hello
        Inherits MarshalByRefObject

        ' The serial a refusing server shows (ClsSN.ServerSerial gives the same text on refusal).
        Private Const NoSerial As String = "0000"

        ' Is this installation licensed? There is no licence here, so never.
        Public Function ValideSN() As Boolean
            Return HasLicence()
        End Function

        ' Validates a client's serial. With no licence there is nothing to check a serial against,
        ' so every serial is refused: the refusal reaches the client as an exception, which
        ' ClsSN.client(sn) answers with its "unauthorised program" message.
        Public Function ValideSN(ByVal sn As String) As String
            If Not HasLicence() Then
                Throw New System.Security.SecurityException("序列号无效: " & If(sn, ""))
            End If
            Return sn
        End Function

        ' The server's own serial; a server without a licence has none.
        Public Function GetServerSN() As String
            Return NoSerial
        End Function

        Private Shared Function HasLicence() As Boolean
            Return False
        End Function

        ' A well-known object lives as long as the server runs.
        Public Overrides Function InitializeLifetimeService() As Object
            Return Nothing
        End Function
    End Class
End Namespace
