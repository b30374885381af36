' SQL Server stand-in, TDS front end: TYPE_INFO and values of RPC parameters (MS-TDS 2.2.5.4 - 2.2.5.5).
Imports System.Numerics

''' <summary>One TYPE_INFO as the client sent it.</summary>
Public Class TdsTypeInfo
    Public Type As Integer
    Public MaxLength As Integer       ' for variable-length types (0xFFFF = MAX, sent as PLP)
    Public Precision As Integer
    Public Scale As Integer
    Public Collation As Byte()
End Class

Public Module TdsTypes
    ' Type bytes (MS-TDS 2.2.5.4).
    Public Const TNull = &H1F, TInt1 = &H30, TBit = &H32, TInt2 = &H34, TInt4 = &H38, TDateTim4 = &H3A, TFlt4 = &H3B
    Public Const TMoney = &H3C, TDateTime = &H3D, TFlt8 = &H3E, TMoney4 = &H7A, TInt8 = &H7F
    Public Const TGuid = &H24, TIntN = &H26, TBitN = &H68, TDecimal = &H37, TNumeric = &H3F, TDecimalN = &H6A, TNumericN = &H6C
    Public Const TFltN = &H6D, TMoneyN = &H6E, TDateTimN = &H6F, TDateN = &H28, TTimeN = &H29, TDateTime2N = &H2A, TDateTimeOffsetN = &H2B
    Public Const TChar = &H2F, TVarChar = &H27, TBinary = &H2D, TVarBinary = &H25
    Public Const TBigVarBin = &HA5, TBigVarChr = &HA7, TBigBinary = &HAD, TBigChar = &HAF, TNVarChar = &HE7, TNChar = &HEF
    Public Const TText = &H23, TImage = &H22, TNText = &H63, TXml = &HF1, TVariant = &H62

    Private ReadOnly Epoch1900 As New DateTime(1900, 1, 1)

    Private Function FixedSize(t As Integer) As Integer
        Select Case t
            Case TNull : Return 0
            Case TInt1, TBit : Return 1
            Case TInt2 : Return 2
            Case TInt4, TDateTim4, TFlt4, TMoney4 : Return 4
            Case TMoney, TDateTime, TFlt8, TInt8 : Return 8
        End Select
        Return -1
    End Function

    Private Function IsCharType(t As Integer) As Boolean
        Return t = TBigVarChr OrElse t = TBigChar OrElse t = TNVarChar OrElse t = TNChar OrElse t = TText OrElse t = TNText OrElse t = TChar OrElse t = TVarChar
    End Function

    Public Function ReadTypeInfo(r As TdsReader) As TdsTypeInfo
        Dim ti As New TdsTypeInfo With {.Type = r.U8()}
        Dim t = ti.Type
        If FixedSize(t) >= 0 Then Return ti
        Select Case t
            Case TGuid, TIntN, TBitN, TFltN, TMoneyN, TDateTimN, TChar, TVarChar, TBinary, TVarBinary
                ti.MaxLength = r.U8()
            Case TDecimal, TNumeric, TDecimalN, TNumericN
                ti.MaxLength = r.U8() : ti.Precision = r.U8() : ti.Scale = r.U8()
            Case TDateN
            Case TTimeN, TDateTime2N, TDateTimeOffsetN
                ti.Scale = r.U8()
            Case TBigVarBin, TBigVarChr, TBigBinary, TBigChar, TNVarChar, TNChar
                ti.MaxLength = r.U16()
            Case TText, TNText, TImage, TVariant
                ti.MaxLength = r.I32()
            Case TXml
                ' The schema collection named by a typed xml parameter is read past and dropped,
                ' so the value is never checked against it as SQL Server would.
                If r.U8() <> 0 Then r.BVarChar() : r.BVarChar() : r.Unicode(r.U16())
                ti.MaxLength = &HFFFF
            Case Else
                ' Types outside this list, such as CLR UDT and table-valued parameters, are
                ' refused with NotSupportedException, while SQL Server accepts them.
                Throw New NotSupportedException(String.Format("parameter type 0x{0:X2} is not supported", t))
        End Select
        If IsCharType(t) AndAlso t <> TChar AndAlso t <> TVarChar Then ti.Collation = r.Bytes(5)
        Return ti
    End Function

    ''' <summary>The declared T-SQL type of a TYPE_INFO, e.g. nvarchar(50).</summary>
    Public Function TypeName(ti As TdsTypeInfo) As String
        Dim n = ti.MaxLength
        Dim sz = Function(div As Integer) If(n = &HFFFF, "max", CStr(n \ div))
        Select Case ti.Type
            Case TInt1 : Return "tinyint"
            Case TBit, TBitN : Return "bit"
            Case TInt2 : Return "smallint"
            Case TInt4 : Return "int"
            Case TInt8 : Return "bigint"
            Case TIntN : Return If(n = 1, "tinyint", If(n = 2, "smallint", If(n = 8, "bigint", "int")))
            Case TFlt4 : Return "real"
            Case TFlt8 : Return "float"
            Case TFltN : Return If(n = 4, "real", "float")
            Case TMoney : Return "money"
            Case TMoney4 : Return "smallmoney"
            Case TMoneyN : Return If(n = 4, "smallmoney", "money")
            Case TDateTime : Return "datetime"
            Case TDateTim4 : Return "smalldatetime"
            Case TDateTimN : Return If(n = 4, "smalldatetime", "datetime")
            Case TDateN : Return "date"
            Case TTimeN : Return "time(" & ti.Scale & ")"
            Case TDateTime2N : Return "datetime2(" & ti.Scale & ")"
            Case TDateTimeOffsetN : Return "datetimeoffset(" & ti.Scale & ")"
            Case TDecimal, TDecimalN : Return "decimal(" & ti.Precision & "," & ti.Scale & ")"
            Case TNumeric, TNumericN : Return "numeric(" & ti.Precision & "," & ti.Scale & ")"
            Case TGuid : Return "uniqueidentifier"
            Case TNVarChar : Return "nvarchar(" & sz(2) & ")"
            Case TNChar : Return "nchar(" & sz(2) & ")"
            Case TBigVarChr, TVarChar : Return "varchar(" & sz(1) & ")"
            Case TBigChar, TChar : Return "char(" & sz(1) & ")"
            Case TBigVarBin, TVarBinary : Return "varbinary(" & sz(1) & ")"
            Case TBigBinary, TBinary : Return "binary(" & sz(1) & ")"
            Case TText : Return "text"
            Case TNText : Return "ntext"
            Case TImage : Return "image"
            Case TXml : Return "xml"
            Case TVariant : Return "sql_variant"
        End Select
        Return "sql_variant"
    End Function

    ''' <summary>Reads one parameter value (MS-TDS ParamLenData) as a .NET value or DBNull.Value.</summary>
    Public Function ReadValue(r As TdsReader, ti As TdsTypeInfo) As Object
        Dim t = ti.Type
        Dim fixedLen = FixedSize(t)
        Dim len As Integer
        If fixedLen >= 0 Then
            If t = TNull Then Return DBNull.Value
            len = fixedLen
        Else
            Select Case t
                Case TBigVarBin, TBigVarChr, TBigBinary, TBigChar, TNVarChar, TNChar, TXml
                    If ti.MaxLength = &HFFFF Then
                        Dim plp = ReadPlp(r)
                        If plp Is Nothing Then Return DBNull.Value
                        Return Convert(ti, plp, 0, plp.Length)
                    End If
                    len = r.U16()
                    If len = &HFFFF Then Return DBNull.Value
                Case TText, TNText, TImage, TVariant
                    len = r.I32()
                    If len = -1 Then Return DBNull.Value
                Case Else
                    len = r.U8()
                    ' Nullable fixed types use length 0 for NULL; (var)char/binary of the old kind use 0xFF.
                    If len = 0 AndAlso t <> TChar AndAlso t <> TVarChar AndAlso t <> TBinary AndAlso t <> TVarBinary Then Return DBNull.Value
                    If len = &HFF AndAlso (t = TChar OrElse t = TVarChar OrElse t = TBinary OrElse t = TVarBinary) Then Return DBNull.Value
            End Select
        End If
        Dim start = r.Pos
        r.Bytes(len)
        Return Convert(ti, r.Buf, start, len)
    End Function

    ''' <summary>PLP data (MS-TDS 2.2.5.2.3): total length, then chunks up to a zero-length terminator. Nothing for NULL.</summary>
    Private Function ReadPlp(r As TdsReader) As Byte()
        Dim total = r.I64()
        If total = -1 Then Return Nothing
        Dim ms As New MemoryStream()
        Do
            Dim chunk = CInt(r.U32())
            If chunk = 0 Then Exit Do
            ms.Write(r.Bytes(chunk), 0, chunk)
        Loop
        Return ms.ToArray()
    End Function

    Private Function CodePageOf(collation As Byte()) As Encoding
        If collation Is Nothing Then Return Encoding.GetEncoding(936)
        Dim lcid = collation(0) Or (CInt(collation(1)) << 8) Or ((CInt(collation(2)) And &HF) << 16)
        Select Case lcid
            Case &H804, &H1004 : Return Encoding.GetEncoding(936)
            Case &H404, &HC04, &H1404 : Return Encoding.GetEncoding(950)
        End Select
        ' Only the listed Chinese LCIDs get their own code page, and a missing collation gives
        ' 936. Every other collation decodes as 1252, unlike SQL Server, which uses the code page
        ' of the collation's own locale.
        Return Encoding.GetEncoding(1252)
    End Function

    Private Function Convert(ti As TdsTypeInfo, b As Byte(), p As Integer, len As Integer) As Object
        Select Case ti.Type
            Case TNVarChar, TNChar, TNText, TXml
                Return Encoding.Unicode.GetString(b, p, len)
            Case TBigVarChr, TBigChar, TText, TChar, TVarChar
                Return CodePageOf(ti.Collation).GetString(b, p, len)
            Case TBigVarBin, TBigBinary, TImage, TBinary, TVarBinary
                Dim a(len - 1) As Byte
                Array.Copy(b, p, a, 0, len)
                Return a
            Case TInt1, TBit, TBitN, TInt2, TInt4, TInt8, TIntN
                If ti.Type = TBit OrElse ti.Type = TBitN Then Return b(p) <> 0
                Select Case len
                    Case 1 : Return b(p)
                    Case 2 : Return BitConverter.ToInt16(b, p)
                    Case 4 : Return BitConverter.ToInt32(b, p)
                    Case Else : Return BitConverter.ToInt64(b, p)
                End Select
            Case TFlt4, TFlt8, TFltN
                If len = 4 Then Return BitConverter.ToSingle(b, p)
                Return BitConverter.ToDouble(b, p)
            Case TMoney, TMoney4, TMoneyN
                If len = 4 Then Return BitConverter.ToInt32(b, p) / 10000D
                Dim v = (CLng(BitConverter.ToInt32(b, p)) << 32) Or BitConverter.ToUInt32(b, p + 4)
                Return v / 10000D
            Case TDateTime, TDateTim4, TDateTimN
                If len = 4 Then Return Epoch1900.AddDays(BitConverter.ToUInt16(b, p)).AddMinutes(BitConverter.ToUInt16(b, p + 2))
                Dim days = BitConverter.ToInt32(b, p)
                Dim ticks300 = BitConverter.ToUInt32(b, p + 4)
                ' to whole milliseconds, as the datetime columns keep it: a value read back matches in a WHERE
                Return Epoch1900.AddDays(days).AddMilliseconds(Math.Round(ticks300 * 1000.0 / 300.0))
            Case TDateN
                Return DateTime.MinValue.AddDays(Int24(b, p))
            Case TTimeN
                Return TimeOf(b, p, len, ti.Scale)
            Case TDateTime2N
                Dim tlen = len - 3
                Return DateTime.MinValue.AddDays(Int24(b, p + tlen)).Add(TimeOf(b, p, tlen, ti.Scale))
            Case TDateTimeOffsetN
                Dim tlen = len - 5
                Dim utc = DateTime.MinValue.AddDays(Int24(b, p + tlen)).Add(TimeOf(b, p, tlen, ti.Scale))
                Dim offset = TimeSpan.FromMinutes(BitConverter.ToInt16(b, p + len - 2))
                Return New DateTimeOffset(utc.Add(offset), offset)
            Case TDecimal, TNumeric, TDecimalN, TNumericN
                Dim mag(len - 1) As Byte ' little-endian magnitude plus a zero byte so it stays positive
                Array.Copy(b, p + 1, mag, 0, len - 1)
                Dim n As New BigInteger(mag)
                If b(p) = 0 Then n = -n
                Dim d As Decimal
                If Decimal.TryParse(Scaled(n, ti.Scale), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, d) Then Return d
                Return Double.Parse(Scaled(n, ti.Scale), Globalization.CultureInfo.InvariantCulture)
            Case TGuid
                Dim g(15) As Byte
                Array.Copy(b, p, g, 0, 16)
                Return New Guid(g)
        End Select
        Throw New NotSupportedException(String.Format("parameter type 0x{0:X2} is not supported", ti.Type))
    End Function

    Private Function Int24(b As Byte(), p As Integer) As Integer
        Return b(p) Or (CInt(b(p + 1)) << 8) Or (CInt(b(p + 2)) << 16)
    End Function

    Private Function TimeOf(b As Byte(), p As Integer, len As Integer, scale As Integer) As TimeSpan
        Dim v As Long = 0
        For i = len - 1 To 0 Step -1
            v = (v << 8) Or b(p + i)
        Next
        For i = scale To 6
            v *= 10
        Next
        Return TimeSpan.FromTicks(v)
    End Function

    Private Function Scaled(n As BigInteger, scale As Integer) As String
        Dim s = BigInteger.Abs(n).ToString().PadLeft(scale + 1, "0"c)
        If scale > 0 Then s = s.Substring(0, s.Length - scale) & "." & s.Substring(s.Length - scale)
        Return If(n.Sign < 0, "-", "") & s
    End Function

    ' ---- Values written to the client (COLMETADATA / ROW) ----

    ''' <summary>DATETIME: days since 1900-01-01 and three-hundredths of a second since midnight.</summary>
    Public Sub WriteDateTime(w As TdsBuffer, d As DateTime)
        Dim days = CInt((d.Date - Epoch1900).TotalDays)
        Dim ticks = CLng(Math.Round(d.TimeOfDay.Ticks * 300.0 / 10000000.0))
        If ticks >= 25920000 Then days += 1 : ticks = 0
        w.I32(days) : w.U32(CUInt(ticks))
    End Sub

    ''' <summary>DECIMALN value body: length byte, sign, magnitude of value * 10^scale.</summary>
    Public Sub WriteDecimal(w As TdsBuffer, v As Decimal, precision As Integer, scale As Integer)
        Dim scaledValue = Decimal.Round(v, Math.Min(scale, 28), MidpointRounding.AwayFromZero)
        Dim bits = Decimal.GetBits(scaledValue)
        Dim mant As BigInteger = (New BigInteger(CUInt(bits(2) And &HFFFFFFFFL)) << 64) Or (New BigInteger(CUInt(bits(1) And &HFFFFFFFFL)) << 32) Or New BigInteger(CUInt(bits(0) And &HFFFFFFFFL))
        Dim valueScale = (bits(3) >> 16) And &HFF
        mant *= BigInteger.Pow(10, scale - valueScale)
        Dim size = If(precision <= 9, 4, If(precision <= 19, 8, If(precision <= 28, 12, 16)))
        Dim mag = mant.ToByteArray()
        Dim outBytes(size - 1) As Byte
        Array.Copy(mag, outBytes, Math.Min(mag.Length, size))
        w.U8(size + 1)
        w.U8(If(scaledValue < 0, 0, 1))
        w.Bytes(outBytes)
    End Sub
End Module
