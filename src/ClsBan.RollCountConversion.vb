' Finds a roll-count conversion factor: the first enabled rule matching product, roll category and
' classification whose length and circumference ranges both hold supplies 折算支数; otherwise the
' result is 1.
Imports TELLEVAN.DataBase

Partial Public Class ClsBan

    Public Function computeConvert(ByVal pinzhong As String, ByVal leibie As String, ByVal guilei As String, ByVal bchang As Single, ByVal zhchang As Single) As Double


        Dim sql As String = "select * from 生产_折算规则表 where 是否启用=1"
        Dim dt As DataTable
        dt = g_Data.GetDataTable(sql)


        Dim row() As DataRow
        Dim engine As New CSExpressionCalculatorClassLibrary.Calculator
        Dim banchang As String = ""
        Dim zhouchang As String = ""
        Dim bs As String = ""
        Dim ii As Integer

        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            ' Empty rule columns match anything, and matching rows are tried in table order.
            row = dt.Select("(产品品种='" & pinzhong & "' or 产品品种='') and (版辊类别='" & leibie & "' or 版辊类别='') and (归类='" & guilei & "' or 归类='')")
            If IsNothing(row) = False Then
                For ii = 0 To row.Length - 1
                    banchang = "" : zhouchang = "" : bs = ""
                    If GetTxt(row(ii)("版长范围")) <> "" Then
                        ' A chained range like 100<版长<200 becomes 100<150 and 150<200 when bchang
                        ' is 150.
                        bs = GetTxt(row(ii)("版长范围")).Replace("版长", "版长 and 版长")
                        banchang = engine.Calculate(bs.Replace("版长", bchang))
                    End If
                    If GetTxt(row(ii)("周长范围")) <> "" Then
                        bs = GetTxt(row(ii)("周长范围")).Replace("周长", "周长 and 周长")
                        zhouchang = engine.Calculate(bs.Replace("周长", zhchang))
                    End If
                    ' A blank range stays "", so only a range that evaluates to False rejects the
                    ' row.
                    If banchang <> "False" And zhouchang <> "False" Then
                        Exit For
                    End If
                Next
                ' With no passing row, ii ends at row.Length, giving the default 1.
                If ii > row.Length - 1 Then
                    Return 1
                Else
                    Return GetNum(row(ii)("折算支数"))
                End If
            End If
        End If
        ' This is also the default factor when no enabled rule exists.
        Return 1

    End Function


End Class
