' Builds plan-versus-completion series, per month or per day, over a date range for either the
' whole company or a set of workshops. Each method loads rows through g_Data into the shared dt
' field, then cuts them into consecutive buckets starting at strq with DataTable.Compute. For each
' bucket it fills caller-supplied arrays with a label, a plan total (jh) and a completion total
' (wc). Rows whose 版类 is '小版' count at half their 支数. The caller must size the arrays to at least
' the bucket count, since they are only assigned, never resized.
Imports System.Math
Imports System.String
Imports TELLEVAN.DataBase.Tools

Partial Public Class ClsJiHua
    ''' <summary>
    ''' Cjs must hold at least one element, because Cjs(0) is read first. Plan totals come from one
    ''' query and completion totals from a second query. Both queries overwrite the shared strSql
    ''' and dt fields.
    ''' </summary>
    Public Sub queryCjJihua_Month(ByVal Cjs() As String, ByVal strq As Date, ByVal edrq As Date, ByRef month() As String, ByRef jh() As Double, ByRef wc() As Double)
        Dim where_Cjs As String = "", sum_js As Double
        Dim i As Integer, j As Integer, k As Integer, m As Integer, n As Integer

        ' Only the first name decides the branch. If it contains 公司, the whole product master
        ' table is summed and every other entry in Cjs is ignored.
        If Cjs(0) Like "*公司*" Then
            strSql = "SELECT * FROM 生产_产品资料主表 where  预付日期 between '" & strq & "' and '" & edrq & "' And (dbo.[生产_产品资料主表].[State] =0 or dbo.[生产_产品资料主表].[State] is null)  order by 预付日期 "
            dt = g_Data.GetDataTable(strSql)
            ' DateDiff counts calendar-month boundaries. For strq = Jan 15 and edrq = Apr 15 it
            ' gives 3, so the buckets are [Jan 15, Feb 15), [Feb 15, Mar 15) and [Mar 15, Apr 15).
            ' If the result is zero or negative, the loop never runs and the arrays stay
            ' untouched.
            For i = 0 To DateDiff(DateInterval.Month, strq, edrq) - 1
                ' A bucket holding 4 支 of 小版 and 3 支 of other kinds totals 4/2 + 3 = 5.
                sum_js = GetNum(dt.Compute("sum(支数)", "版类='小版' and 预付日期>='" & strq.AddMonths(i) & "' and 预付日期<'" & strq.AddMonths(i + 1) & "'")) / 2
                sum_js = sum_js + GetNum(dt.Compute("sum(支数)", "版类<>'小版' and 预付日期>='" & strq.AddMonths(i) & "' and 预付日期<'" & strq.AddMonths(i + 1) & "'"))
                ' The label is the month after the bucket start, so the Jan 15 bucket is labelled
                ' 2.
                month(i) = strq.AddMonths(i + 1).Month
                jh(i) = sum_js
                sum_js = 0
            Next

            ' Completion uses 入库时间 in the same buckets. The loop below rewrites month() with the
            ' same labels.
            strSql = "SELECT * FROM 生产_产品资料主表 where  入库时间 between '" & strq & "' and '" & edrq & "'  And (dbo.[生产_产品资料主表].[State] =0 or dbo.[生产_产品资料主表].[State] is null) order by 入库时间 "
            dt = g_Data.GetDataTable(strSql)
            For j = 0 To DateDiff(DateInterval.Month, strq, edrq) - 1
                sum_js = GetNum(dt.Compute("sum(支数)", "版类='小版' and 入库时间>='" & strq.AddMonths(j) & "' and 入库时间<'" & strq.AddMonths(j + 1) & "'")) / 2
                sum_js = sum_js + GetNum(dt.Compute("sum(支数)", "版类<>'小版' and 入库时间>='" & strq.AddMonths(j) & "' and 入库时间<'" & strq.AddMonths(j + 1) & "'"))
                month(j) = strq.AddMonths(j + 1).Month
                wc(j) = sum_js
                sum_js = 0
            Next

        Else
            For k = 0 To Cjs.Length - 1
                If k <> 0 Then
                    where_Cjs &= " or "
                End If
                ' Names are joined with OR, and single quotes are doubled so that a name
                ' containing a quote stays inside its SQL literal.
                where_Cjs &= " 车间 = '" & Strings.Replace(Cjs(k), "'", "''") & "' "
            Next
            ' BETWEEN includes edrq. Rows dated after the last bucket end are loaded, but no
            ' Compute call counts them.
            strSql = "SELECT * FROM 生产_车间完成记录表 where (dbo.[生产_车间完成记录表].[State] =0 or dbo.[生产_车间完成记录表].[State] is null) and  (" & where_Cjs & ") and 计划时间 between '" & strq & "' and '" & edrq & "' order by 计划时间 "
            dt = g_Data.GetDataTable(strSql)
            For m = 0 To DateDiff(DateInterval.Month, strq, edrq) - 1
                sum_js = GetNum(dt.Compute("sum(支数)", "版类='小版' and 计划时间>='" & strq.AddMonths(m) & "' and 计划时间<'" & strq.AddMonths(m + 1) & "'")) / 2
                sum_js = sum_js + GetNum(dt.Compute("sum(支数)", "版类<>'小版' and 计划时间>='" & strq.AddMonths(m) & "' and 计划时间<'" & strq.AddMonths(m + 1) & "'"))
                month(m) = strq.AddMonths(m + 1).Month
                jh(m) = sum_js
                sum_js = 0
            Next

            ' Completion here is keyed on 完成时间, while plan is keyed on 计划时间 above. Both use the
            ' same workshop filter.
            strSql = "SELECT * FROM 生产_车间完成记录表 where (dbo.[生产_车间完成记录表].[State] =0 or dbo.[生产_车间完成记录表].[State] is null) and  (" & where_Cjs & ") and 完成时间 between '" & strq & "' and '" & edrq & "' order by 完成时间 "
            dt = g_Data.GetDataTable(strSql)
            For n = 0 To DateDiff(DateInterval.Month, strq, edrq) - 1
                sum_js = GetNum(dt.Compute("sum(支数)", "版类='小版' and 完成时间>='" & strq.AddMonths(n) & "' and 完成时间<'" & strq.AddMonths(n + 1) & "'")) / 2
                sum_js = sum_js + GetNum(dt.Compute("sum(支数)", "版类<>'小版' and 完成时间>='" & strq.AddMonths(n) & "' and 完成时间<'" & strq.AddMonths(n + 1) & "'"))
                month(n) = strq.AddMonths(n + 1).Month
                wc(n) = sum_js
                sum_js = 0
            Next
        End If

    End Sub

    ''' <summary>
    ''' Same flow as the monthly method, but each bucket spans one day and is labelled with its own
    ''' start day.
    ''' </summary>
    Public Sub queryCjJihua_Day(ByVal Cjs() As String, ByVal strq As Date, ByVal edrq As Date, ByRef day() As String, ByRef jh() As Double, ByRef wc() As Double)
        Dim where_Cjs As String = "", sum_js As Double
        Dim i As Integer, j As Integer, k As Integer, m As Integer, n As Integer

        If Cjs(0) Like "*公司*" Then
            strSql = "SELECT * FROM 生产_产品资料主表 where  预付日期 between '" & strq & "' and '" & edrq & "'  And (dbo.[生产_产品资料主表].[State] =0 or dbo.[生产_产品资料主表].[State] is null) order by 预付日期 "
            dt = g_Data.GetDataTable(strSql)
            ' For strq = Mar 1 and edrq = Mar 4 there are 3 buckets, Mar 1–3, labelled 1, 2 and 3.
            ' Mar 4 itself is fetched but not summed.
            For i = 0 To DateDiff(DateInterval.Day, strq, edrq) - 1
                sum_js = GetNum(dt.Compute("sum(支数)", "版类='小版' and 预付日期>='" & strq.AddDays(i) & "' and 预付日期<'" & strq.AddDays(i + 1) & "'")) / 2
                sum_js = sum_js + GetNum(dt.Compute("sum(支数)", "版类<>'小版' and 预付日期>='" & strq.AddDays(i) & "' and 预付日期<'" & strq.AddDays(i + 1) & "'"))
                ' Unlike the monthly label, this uses the bucket's start date, not the following
                ' one.
                day(i) = strq.AddDays(i).Day
                jh(i) = sum_js
                sum_js = 0
            Next

            strSql = "SELECT * FROM 生产_产品资料主表 where  入库时间 between '" & strq & "' and '" & edrq & "'  And (dbo.[生产_产品资料主表].[State] =0 or dbo.[生产_产品资料主表].[State] is null) order by 入库时间 "
            dt = g_Data.GetDataTable(strSql)
            For j = 0 To DateDiff(DateInterval.Day, strq, edrq) - 1
                sum_js = GetNum(dt.Compute("sum(支数)", "版类='小版' and 入库时间>='" & strq.AddDays(j) & "' and 入库时间<'" & strq.AddDays(j + 1) & "'")) / 2
                sum_js = sum_js + GetNum(dt.Compute("sum(支数)", "版类<>'小版' and 入库时间>='" & strq.AddDays(j) & "' and 入库时间<'" & strq.AddDays(j + 1) & "'"))
                day(j) = strq.AddDays(j).Day
                wc(j) = sum_js
                sum_js = 0
            Next
        Else
            For k = 0 To Cjs.Length - 1
                If k <> 0 Then
                    where_Cjs &= " or "
                End If
                where_Cjs &= " 车间 = '" & Strings.Replace(Cjs(k), "'", "''") & "' "
            Next
            strSql = "SELECT * FROM 生产_车间完成记录表 where (dbo.[生产_车间完成记录表].[State] =0 or dbo.[生产_车间完成记录表].[State] is null) and  (" & where_Cjs & ") and 计划时间 between '" & strq & "' and '" & edrq & "' order by 计划时间 "
            dt = g_Data.GetDataTable(strSql)
            For m = 0 To DateDiff(DateInterval.Day, strq, edrq) - 1
                sum_js = GetNum(dt.Compute("sum(支数)", "版类='小版' and 计划时间>='" & strq.AddDays(m) & "' and 计划时间<'" & strq.AddDays(m + 1) & "'")) / 2
                sum_js = sum_js + GetNum(dt.Compute("sum(支数)", "版类<>'小版' and 计划时间>='" & strq.AddDays(m) & "' and 计划时间<'" & strq.AddDays(m + 1) & "'"))
                day(m) = strq.AddDays(m).Day
                jh(m) = sum_js
                sum_js = 0
            Next

            strSql = "SELECT * FROM 生产_车间完成记录表 where (dbo.[生产_车间完成记录表].[State] =0 or dbo.[生产_车间完成记录表].[State] is null) and  (" & where_Cjs & ") and 完成时间 between '" & strq & "' and '" & edrq & "' order by 完成时间 "
            dt = g_Data.GetDataTable(strSql)
            ' When a bucket matches no rows, its total still passes through GetNum, and every slot
            ' up to the bucket count is written.
            For n = 0 To DateDiff(DateInterval.Day, strq, edrq) - 1
                sum_js = GetNum(dt.Compute("sum(支数)", "版类='小版' and 完成时间>='" & strq.AddDays(n) & "' and 完成时间<'" & strq.AddDays(n + 1) & "'")) / 2
                sum_js = sum_js + GetNum(dt.Compute("sum(支数)", "版类<>'小版' and  完成时间>='" & strq.AddDays(n) & "' and 完成时间<'" & strq.AddDays(n + 1) & "'"))
                day(n) = strq.AddDays(n).Day
                wc(n) = sum_js
                sum_js = 0
            Next
        End If

    End Sub

End Class
