' Reads 考核 assessment records for a date range, optionally for one department, and totals their 奖罚
' amounts for each assessment type and person. computePerformance uses the table from
' queryPerformance twice: first to collect the distinct type, name and id combinations, then,
' through DataTable.Compute, to sum the amounts of each.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports TELLEVAN.DataBase
Public Class ClsPerformance

    Structure personStruc
        Public theType As String
        Public theName As String
        Public theId As String
        Public theChejian As String
        Public theGongxu As String
        Public inputChejian As String
        Public inputGongxu As String
    End Structure
    Private detailItems As String
    Public Sub New()
        ' The column list shared by every query in queryPerformance.
        detailItems = " 日期, 考核类型, 考核摘要, 考核人编号, 奖罚, 被考核人, 被考核人编号,被考核人部门, 被考核人工序 "
    End Sub

    Public Function queryPerformance(ByVal startDate As String, ByVal endDate As String, Optional ByVal chejian As String = "") As DataTable
        Dim tmpStr As String

        If chejian = "" Then
            ' BETWEEN includes both end dates. The dates are compared as the string forms passed
            ' in.
            tmpStr = "select " & detailItems & " from 考核 where 日期 between '" & EscapeSqlQuote(startDate) & "'" & _
                     "and '" & EscapeSqlQuote(endDate) & "'"
        Else
            tmpStr = "select " & detailItems & " from 考核 where 日期 between '" & EscapeSqlQuote(startDate) & "'" & _
                     "and '" & EscapeSqlQuote(endDate) & "' and 被考核人部门='" & EscapeSqlQuote(chejian) & "'"
        End If

        Return g_Data.GetDataTable(tmpStr)
    End Function

    Public Function computePerformance(ByVal startDate As Date, ByVal endDate As Date, Optional ByVal chejian As String = "", Optional ByVal name As String = "", Optional ByVal banhao As String = "") As DataTable
        Dim tmpArray As New ArrayList
        Dim tmpTable As DataTable = queryPerformance(startDate, endDate, chejian)
        Dim tmpStruc As personStruc = Nothing

        Dim i As Integer

        For i = 0 To tmpTable.Rows.Count - 1
            tmpStruc.theType = Tools.GetTxt(tmpTable.Rows(i)("考核类型"))
            tmpStruc.theName = Tools.GetTxt(tmpTable.Rows(i)("被考核人"))
            tmpStruc.theId = Tools.GetTxt(tmpTable.Rows(i)("被考核人编号"))

            ' ArrayList.Contains compares structures field by field. Only three fields are ever
            ' set and the rest stay Nothing, so each distinct type, name and id combination is
            ' added once.
            If Not tmpArray.Contains(tmpStruc) Then
                tmpArray.Add(tmpStruc)
            End If
        Next
        Dim myTable As New DataTable
        Dim myrow As DataRow


        myTable.Columns.Add("考核类型", System.Type.GetType("System.String"))
        myTable.Columns.Add("被考核人", System.Type.GetType("System.String"))
        myTable.Columns.Add("被考核人编号", System.Type.GetType("System.String"))
        myTable.Columns.Add("被考核人部门", System.Type.GetType("System.String"))
        myTable.Columns.Add("奖罚汇总", System.Type.GetType("System.Double"))
        For i = 0 To tmpArray.Count - 1
            myrow = myTable.NewRow

            myrow("考核类型") = tmpArray(i).thetype
            myrow("被考核人") = tmpArray(i).thename
            myrow("被考核人编号") = tmpArray(i).theId
            ' The department column repeats the chejian argument, so it is empty when no
            ' department was given.
            myrow("被考核人部门") = chejian
            ' The filter picks the source rows with this combination and sums their 奖罚. For
            ' example, two rows of 50 and -20 give 30.
            myrow("奖罚汇总") = tmpTable.Compute("Sum(奖罚)", "考核类型='" & EscapeSqlQuote(tmpArray(i).thetype) & "' and 被考核人='" & EscapeSqlQuote(tmpArray(i).thename) & "' and 被考核人编号='" & EscapeSqlQuote(tmpArray(i).theId) & "'")

            myTable.Rows.Add(myrow)
        Next

        Return myTable

    End Function

    Private Shared Function EscapeSqlQuote(ByVal value As String) As String
        If value Is Nothing Then
            Return value
        End If
        Return value.Replace("'", "''")
    End Function

End Class
