' Stand-in for CSExpressionCalculatorClassLibrary.Calculator, the expression calculator that
' ClsBan (computeConvert: "100<600 and 600<=800" -> "True") and ClsPay (wage formulas) call.
' The evaluation itself is the framework's: DataTable.Compute.
Imports System.Data

Namespace CSExpressionCalculatorClassLibrary
    Public Class Calculator
        ' Evaluates the expression and returns its value as text: "True"/"False" for comparisons,
        ' the number for arithmetic (invariant culture, so "." is the decimal point).
        Public Function Calculate(ByVal expression As String) As String
            Dim value As Object
            Using table As New DataTable()
                table.Locale = Globalization.CultureInfo.InvariantCulture
                value = table.Compute(expression, "")
            End Using
            If value Is Nothing OrElse value Is DBNull.Value Then Return ""
            Return Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class
End Namespace
