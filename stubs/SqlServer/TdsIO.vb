' SQL Server stand-in, TDS front end: byte-level reading and writing of TDS messages and packets (MS-TDS 2.2).

''' <summary>Little-endian writer over a growing buffer; tokens are built here and then cut into packets.</summary>
Public Class TdsBuffer
    Public ReadOnly Data As New MemoryStream()

    Public ReadOnly Property Length As Integer
        Get
            Return CInt(Data.Length)
        End Get
    End Property

    Public Sub U8(v As Integer)
        Data.WriteByte(CByte(v And &HFF))
    End Sub

    Public Sub U16(v As Integer)
        U8(v) : U8(v >> 8)
    End Sub

    Public Sub U16BE(v As Integer)
        U8(v >> 8) : U8(v)
    End Sub

    Public Sub I32(v As Integer)
        Bytes(BitConverter.GetBytes(v))
    End Sub

    Public Sub U32(v As UInteger)
        Bytes(BitConverter.GetBytes(v))
    End Sub

    Public Sub I64(v As Long)
        Bytes(BitConverter.GetBytes(v))
    End Sub

    Public Sub Bytes(b As Byte())
        Data.Write(b, 0, b.Length)
    End Sub

    Public Sub Unicode(s As String)
        Bytes(Encoding.Unicode.GetBytes(s))
    End Sub

    ''' <summary>B_VARCHAR: length in characters as one byte, then UCS-2.</summary>
    Public Sub BVarChar(s As String)
        If s Is Nothing Then s = ""
        If s.Length > 255 Then s = s.Substring(0, 255)
        U8(s.Length) : Unicode(s)
    End Sub

    ''' <summary>US_VARCHAR: length in characters as two bytes, then UCS-2.</summary>
    Public Sub UsVarChar(s As String)
        If s Is Nothing Then s = ""
        If s.Length > 65535 Then s = s.Substring(0, 65535)
        U16(s.Length) : Unicode(s)
    End Sub

    ''' <summary>A token whose body follows a two-byte length: the body is built by fill into its own buffer.</summary>
    Public Sub LengthToken(token As Integer, fill As Action(Of TdsBuffer))
        Dim body As New TdsBuffer()
        fill(body)
        U8(token) : U16(body.Length)
        body.Data.Position = 0
        body.Data.CopyTo(Data)
    End Sub

    Public Function ToArray() As Byte()
        Return Data.ToArray()
    End Function

    Public Sub Clear()
        Data.SetLength(0)
    End Sub
End Class

''' <summary>Little-endian reader over one received message.</summary>
Public Class TdsReader
    Public ReadOnly Buf As Byte()
    Public Pos As Integer

    Public Sub New(b As Byte(), Optional start As Integer = 0)
        Buf = b : Pos = start
    End Sub

    Public ReadOnly Property Remaining As Integer
        Get
            Return Buf.Length - Pos
        End Get
    End Property

    Private Sub Need(n As Integer)
        If n < 0 OrElse Pos + n > Buf.Length Then Throw New InvalidDataException("TDS message ends too early")
    End Sub

    Public Function U8() As Integer
        Need(1) : Pos += 1
        Return Buf(Pos - 1)
    End Function

    Public Function Peek() As Integer
        Return If(Pos < Buf.Length, CInt(Buf(Pos)), -1)
    End Function

    Public Function U16() As Integer
        Need(2) : Pos += 2
        Return BitConverter.ToUInt16(Buf, Pos - 2)
    End Function

    Public Function I32() As Integer
        Need(4) : Pos += 4
        Return BitConverter.ToInt32(Buf, Pos - 4)
    End Function

    Public Function U32() As UInteger
        Need(4) : Pos += 4
        Return BitConverter.ToUInt32(Buf, Pos - 4)
    End Function

    Public Function I64() As Long
        Need(8) : Pos += 8
        Return BitConverter.ToInt64(Buf, Pos - 8)
    End Function

    Public Function Bytes(n As Integer) As Byte()
        Need(n)
        Dim b(n - 1) As Byte
        Array.Copy(Buf, Pos, b, 0, n)
        Pos += n
        Return b
    End Function

    Public Function Unicode(chars As Integer) As String
        Need(chars * 2)
        Dim s = Encoding.Unicode.GetString(Buf, Pos, chars * 2)
        Pos += chars * 2
        Return s
    End Function

    Public Function BVarChar() As String
        Return Unicode(U8())
    End Function

    ''' <summary>A UCS-2 string at an offset/length pair of a LOGIN7 record.</summary>
    Public Function At(offset As Integer, chars As Integer) As String
        If chars <= 0 OrElse offset + chars * 2 > Buf.Length Then Return ""
        Return Encoding.Unicode.GetString(Buf, offset, chars * 2)
    End Function
End Class

''' <summary>TDS packets over one TCP stream: whole messages in, packets of the negotiated size out.</summary>
Public Class TdsPacketStream
    Public Const StatusEom As Integer = &H1
    Public Const StatusIgnore As Integer = &H2
    Public Const StatusReset As Integer = &H8
    Public Const StatusResetSkipTran As Integer = &H10

    Private ReadOnly _net As Stream
    Private _packetId As Integer = 1
    Public PacketSize As Integer = 4096
    Public Spid As Integer = 51
    ''' <summary>The message being written; cut into packets as it grows.</summary>
    Public ReadOnly Out As New TdsBuffer()

    Public Sub New(net As Stream)
        _net = net
    End Sub

    Private Function ReadExact(buf As Byte(), n As Integer) As Boolean
        Dim got = 0
        While got < n
            Dim k = _net.Read(buf, got, n - got)
            If k <= 0 Then Return False
            got += k
        End While
        Return True
    End Function

    ''' <summary>Reads packets up to the end of one message; Nothing at end of stream. status is the first packet's status.</summary>
    Public Function ReadMessage(ByRef type As Integer, ByRef status As Integer) As Byte()
        Dim payload As New MemoryStream()
        Dim header(7) As Byte
        Dim first = True
        Do
            If Not ReadExact(header, 8) Then Return Nothing
            Dim len = (CInt(header(2)) << 8) Or header(3)
            If len < 8 Then Throw New InvalidDataException("bad TDS packet length")
            Dim body(len - 9) As Byte
            If Not ReadExact(body, len - 8) Then Return Nothing
            If first Then type = header(0) : status = header(1) : first = False
            payload.Write(body, 0, body.Length)
            If (header(1) And StatusEom) <> 0 Then
                If (header(1) And StatusIgnore) <> 0 Then
                    ' The client gave up on this message: drop it and wait for the next one.
                    payload.SetLength(0) : first = True : Continue Do
                End If
                Return payload.ToArray()
            End If
        Loop
    End Function

    Private Sub SendPacket(all As Byte(), start As Integer, n As Integer, isLast As Boolean)
        Dim packet(n + 7) As Byte
        packet(0) = 4 ' tabular result
        packet(1) = CByte(If(isLast, StatusEom, 0))
        packet(2) = CByte((n + 8) >> 8) : packet(3) = CByte((n + 8) And &HFF)
        packet(4) = CByte(Spid >> 8) : packet(5) = CByte(Spid And &HFF)
        packet(6) = CByte(_packetId And &HFF) : packet(7) = 0
        _packetId = (_packetId + 1) And &HFF
        Array.Copy(all, start, packet, 8, n)
        _net.Write(packet, 0, packet.Length)
    End Sub

    ''' <summary>Sends every full packet of Out; with last, sends the rest as the final packet of the message.</summary>
    Public Sub Flush(last As Boolean)
        Dim room = PacketSize - 8
        Dim all = Out.Data.GetBuffer()
        Dim total = Out.Length
        Dim sent = 0
        ' Always keep some bytes back until the end, so the final packet is never empty.
        While total - sent > room
            SendPacket(all, sent, room, False)
            sent += room
        End While
        If last Then
            SendPacket(all, sent, total - sent, True)
            sent = total
        End If
        ' Keep what did not fill a packet.
        Dim rest = total - sent
        If rest > 0 Then Array.Copy(all, sent, all, 0, rest)
        Out.Data.SetLength(rest)
        Out.Data.Position = rest
        If last Then _net.Flush()
    End Sub
End Class
