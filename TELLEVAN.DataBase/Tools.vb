Imports System.Data
Imports System.Globalization

' SQL text helpers: value conversion and the insert/update composer
' (InitcomposeStr, then Set...Value calls, then ComposetoStr).
Public Class Tools
    <ThreadStatic> Private Shared _fields As List(Of String)
    <ThreadStatic> Private Shared _values As List(Of String)

    Public Sub New()
    End Sub

    Private Shared ReadOnly Property Fields() As List(Of String)
        Get
            If _fields Is Nothing Then InitcomposeStr()
            Return _fields
        End Get
    End Property

    ''' <summary>Starts a new statement: forgets the fields set so far.</summary>
    Public Shared Sub InitcomposeStr()
        _fields = New List(Of String)
        _values = New List(Of String)
    End Sub

    ''' <summary>Sets a field to a raw SQL expression (getdate(), 支数+1, null ...).</summary>
    Public Shared Sub SetValue(ByVal field As String, ByVal value As Object)
        Fields.Add(field)
        If value Is Nothing OrElse IsDBNull(value) Then
            _values.Add("NULL")
        ElseIf TypeOf value Is Boolean Then
            _values.Add(If(CBool(value), "1", "0"))
        Else
            _values.Add(Convert.ToString(value, CultureInfo.InvariantCulture))
        End If
    End Sub

    ''' <summary>Sets a field to a quoted text value; Nothing/DBNull give NULL, dates yyyy-MM-dd HH:mm:ss.</summary>
    Public Shared Sub SetTxtValue(ByVal field As String, ByVal value As Object)
        SetValue(field, Quote(value, "'"))
    End Sub

    ''' <summary>As SetTxtValue, as a Unicode N'...' literal.</summary>
    Public Shared Sub SetTxtValueN(ByVal field As String, ByVal value As Object)
        SetValue(field, Quote(value, "N'"))
    End Sub

    ''' <summary>Sets a field to a number; Boolean gives 1/0, Nothing/DBNull/blank give NULL.</summary>
    Public Shared Sub SetNumValue(ByVal field As String, ByVal value As Object)
        If TypeOf value Is String AndAlso Trim(CStr(value)) = "" Then value = Nothing
        SetValue(field, If(TypeOf value Is String, Trim(CStr(value)), value))
    End Sub

    Private Shared Function Quote(ByVal value As Object, ByVal open As String) As Object
        If value Is Nothing OrElse IsDBNull(value) Then Return Nothing
        Return open & GetTxt(value).Replace("'", "''") & "'"
    End Function

    ''' <summary>"insert into T (f,...) values (v,...)" or "update T set f=v,... [where w]".</summary>
    Public Shared Function ComposetoStr(ByVal op As String, ByVal table As String, Optional ByVal where As String = "") As String
        Dim f As List(Of String) = Fields
        If String.Equals(Trim(op), "insert", StringComparison.OrdinalIgnoreCase) Then
            Return "insert into " & table & " (" & String.Join(",", f) & ") values (" & String.Join(",", _values) & ")"
        End If
        Dim sets As New List(Of String)
        For i As Integer = 0 To f.Count - 1
            sets.Add(f(i) & "=" & _values(i))
        Next
        Dim sql As String = "update " & table & " set " & String.Join(",", sets)
        If Trim(where) <> "" Then sql &= " where " & where
        Return sql
    End Function

    ''' <summary>Appends a condition to a where clause with "and"; an empty clause takes the condition alone.</summary>
    Public Shared Sub addTj(ByRef where As String, ByVal condition As String)
        If Trim(where) = "" Then
            where = condition
        Else
            where = where & " and " & condition
        End If
    End Sub

    ''' <summary>Text of a value: "" for Nothing/DBNull, dates as yyyy-MM-dd HH:mm:ss[.fff], numbers invariant.</summary>
    Public Shared Function GetTxt(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        If TypeOf value Is Date Then
            Dim d As Date = CDate(value)
            Return d.ToString(If(d.Millisecond = 0, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.fff"), CultureInfo.InvariantCulture)
        End If
        Return Convert.ToString(value, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Number of a value: 0 for Nothing/DBNull/blank/non-numeric text, 1/0 for Boolean.</summary>
    Public Shared Function GetNum(ByVal value As Object) As Double
        If TypeOf value Is Double OrElse TypeOf value Is Single Then Return Convert.ToDouble(value)
        Return CDbl(SetNum(value))
    End Function

    ''' <summary>As GetNum, as a Decimal.</summary>
    Public Shared Function SetNum(ByVal value As Object) As Decimal
        If value Is Nothing OrElse IsDBNull(value) Then Return 0D
        If TypeOf value Is Boolean Then Return If(CBool(value), 1D, 0D)
        If TypeOf value Is String Then
            Dim d As Decimal
            Dim s As String = Trim(CStr(value))
            If Decimal.TryParse(s, NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, d) Then Return d
            If Decimal.TryParse(s, NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.CurrentCulture, d) Then Return d
            Return 0D
        End If
        If TypeOf value Is IConvertible AndAlso Not TypeOf value Is Date AndAlso Not TypeOf value Is Char Then
            Try
                Return Convert.ToDecimal(value, CultureInfo.InvariantCulture)
            Catch ex As OverflowException
                Return 0D
            End Try
        End If
        Return 0D
    End Function

    ''' <summary>True when the text is one or more decimal digits (so Integer.Parse may take it).</summary>
    Public Shared Function IsNumber(ByVal text As String) As Boolean
        If String.IsNullOrEmpty(text) Then Return False
        For Each c As Char In text
            If c < "0"c OrElse c > "9"c Then Return False
        Next
        Return True
    End Function

    ' Reached as ExpressionParser.CalculateExpressByIIF through Imports TELLEVAN.DataBase.Tools.
    Public Class ExpressionParser
        ''' <summary>Evaluates a formula (IIF allowed) with DataTable.Compute; the result as text, "" when it does not evaluate.</summary>
        Public Shared Function CalculateExpressByIIF(ByVal expression As String) As String
            Using dt As New DataTable
                Try
                    Return GetTxt(dt.Compute(expression, ""))
                Catch ex As DataException
                    Return ""
                End Try
            End Using
        End Function
    End Class
End Class

' Reached as Converter.ParseToDecimal through Imports TELLEVAN.DataBase.
Public Class Converter
    Public Shared Function ParseToDecimal(ByVal value As Object) As Decimal
        Return Tools.SetNum(value)
    End Function
End Class
