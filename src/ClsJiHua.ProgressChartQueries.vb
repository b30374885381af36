Imports TELLEVAN.DataBase

Partial Public Class ClsJiHua
    '部门领导--进度图--计划基本图表查找(计划)
    Public Sub queryJjJh(ByVal strq As Date, ByRef cj() As String, ByRef zs() As Double)
        ' The query returns every in-production row with no date filter. The day window and the
        ' workshop column are applied in the loops below, so all rows are scanned once per
        ' workshop code.
        strSql = "select a.版类,a.支数,a.折合支数,b.* from 生产_产品资料表 a inner join 生产_生产进度表 b " & _
                 "on  a.版号=b.版号  where (b.[State] =0 or b.[State] is null) and  (a.[State] =0 or a.[State] is null) and  状态='在制'   "
        dt = g_Data.GetDataTable(strSql)
        Dim i As Integer, j As Integer
        Try
            ' zs(i) is added to and never reset, so zs must be at least as long as cj, and any
            ' value it already holds is kept in the total.
            For i = 0 To cj.Length - 1
                For j = 0 To dt.Rows.Count - 1
                    drow = dt.Rows(j)
                    ' The plan column is picked by name from getcj(cj(i)) plus 计划. A code whose
                    ' mapping names no such column throws and lands in the Catch.
                    If Not IsDBNull(drow(getcj(cj(i)) & "计划")) Then
                        ' Both bounds are strict, so a plan at exactly strq, or at strq plus one
                        ' day, is left out.
                        If drow(getcj(cj(i)) & "计划") > strq And drow(getcj(cj(i)) & "计划") < strq.AddDays(1) Then
                            If drow("版类") = "BZ00001" Then
                                ' BZ00001 rows count as half. Example: 支数 5 adds 2.5.
                                zs(i) += g_Data.Tools.GetNum(drow("支数")) / 2
                            Else
                                zs(i) += g_Data.Tools.GetNum(drow("支数"))
                            End If
                        End If
                    End If
                Next
            Next
        Catch ex As Exception
            ' Totals added before the failure stay in zs, and the error is only displayed.
            MsgBox(ex.ToString)
        End Try
    End Sub
    '计划查询--根据一个时间段获取七天时间的数据
    Public Sub queryJjJh(ByVal strq As Date, ByVal edrq As Date, ByRef day() As String, ByRef zs() As Double)
        Dim k As Integer, j As Integer, tempdt As Date
        Dim tempzs As Double, conversionzs As Double
        ' Unlike the overload above, this one applies the date window in SQL. The dates are
        ' spliced in through their default string form, so the database must be able to parse that
        ' format.
        strSql = "select a.版类,a.支数,b.机加工计划 from 生产_产品资料表 a inner join (select 版号, 机加工计划 from 生产_生产进度表 " & _
                 "where (dbo.[生产_生产进度表].[State] =0 or dbo.[生产_生产进度表].[State] is null) and  " & _
                 "机加工计划 between '" & strq & "' and '" & edrq & "') b " & _
                 "on a.版号=b.版号 where (a.[State] =0 or a.[State] is null) and  a.状态='在制' " & _
                 "order by b.机加工计划 "
        dt = g_Data.GetDataTable(strSql)
        ' k covers every day from strq to edrq inclusive, so day and zs need DateDiff + 1 slots.
        ' Example: strq 30 March and edrq 2 April give k from 0 to 3.
        For k = 0 To DateDiff(DateInterval.Day, strq, edrq)
            For j = 0 To dt.Rows.Count - 1
                tempdt = dt.Rows(j)("机加工计划")
                ' A row counts for the current day only when NowToStandard of its plan time
                ' renders as the same string as strq. The match therefore depends on strq carrying
                ' the time of day that NowToStandard produces.
                If CStr(strq) = CStr(NowToStandard(tempdt)) Then
                    If dt.Rows(j)("版类") = "BZ00001" Then
                        conversionzs = g_Data.Tools.GetNum(dt.Rows(j)("支数")) / 2
                    Else
                        conversionzs = g_Data.Tools.GetNum(dt.Rows(j)("支数"))
                    End If
                    tempzs += conversionzs
                End If
            Next
            ' Only the day of the month is kept, so the example above yields 30, 31, 1, 2. A range
            ' longer than a month can repeat a label.
            day(k) = strq.Day
            zs(k) = tempzs
            ' Resetting here keeps each day's total separate. The whole row set is scanned again
            ' for each day.
            tempzs = 0
            ' strq is ByVal, so moving it forward does not change the caller's date.
            strq = strq.AddDays(1)
        Next
    End Sub
    '业务员接入数量--开始时间--结束时间--查询条件
    Public Function queryBHLh(ByVal strq As Date, ByVal edrq As Date, ByVal tj As String) As DataTable
        ' tj is spliced in as raw SQL and must be a complete condition. 面积 is 版长*周长*支数 divided by
        ' 1,000,000, and 标准版支数 is the same product divided by 550,000. Example: 版长 1000, 周长 500
        ' and 支数 4 give 2.00 and 3.64. Rows whose 归类 starts with 退镀 or 外返 are left out.
        strSql = "select 接稿日期,版号,支数,品名,版长,周长," & _
                 "(select 客户名称 from 权限_客户管理表 where 权限_客户管理表.客户名称 = 生产_产品资料主表.客户名称) as 客户名称," & _
                 "业务员,cast((版长*周长*支数)/1000000 as decimal(20,2)) as 面积,cast((版长*周长*支数)/550000 as decimal(20,2)) as 标准版支数 " & _
                 "from 生产_产品资料主表 where ( 归类 not like '退镀%' and 归类 not like '外返%') and " & tj & " and 接稿日期 between '" & strq & _
                 "' and '" & edrq & _
                 "' And (dbo.[生产_产品资料主表].[State] =0 or dbo.[生产_产品资料主表].[State] is null)  order by 接稿日期 "
        Return g_Data.GetDataTable(strSql)
    End Function
    '公司发版--分日志表
    '-->按每日输出数据
    '发版以发版时间为准(在此阶段代表板已经转成PAF文件流到印刷机)
    Public Sub queryGsfb(ByVal strq As Date, ByVal edrq As Date, ByRef day() As String, ByRef zs() As Double)
        Dim objBan As New ClsBan
        Dim k As Integer, j As Integer, tempdt As Date
        Dim tempzs As Double, conversionzs As Double
        ' 入库时间 is renamed 发版时间, the name the loop reads.
        strSql = "select 版类,支数,入库时间 as 发版时间 from 生产_产品资料主表 where 入库时间 between '" & strq & "' and '" & edrq & _
                 "' And (dbo.[生产_产品资料主表].[State] =0 or dbo.[生产_产品资料主表].[State] is null)  order by 入库时间 "
        dt = g_Data.GetDataTable(strSql)
        For k = 0 To DateDiff(DateInterval.Day, strq, edrq)
            For j = 0 To dt.Rows.Count - 1
                ' Rows with no release time are skipped rather than converted.
                If Not IsDBNull(dt.Rows(j)("发版时间")) Then
                    tempdt = dt.Rows(j)("发版时间")
                    tempdt = objBan.procJh.NowToStandard(tempdt)
                    If CStr(strq) = CStr(tempdt) Then
                        ' Half-counting here depends on the category name looked up for 版类 being
                        ' 小版. queryJjJh instead tests for a fixed code.
                        If ClsEmployee.getBanGeWenNameByNum(g_Data.Tools.GetTxt(dt.Rows(j)("版类")), "类别名称", Nothing) = "小版" Then
                            conversionzs = g_Data.Tools.GetNum(dt.Rows(j)("支数")) / 2
                        Else
                            conversionzs = g_Data.Tools.GetNum(dt.Rows(j)("支数"))
                        End If
                        tempzs += conversionzs
                    End If
                End If
            Next
            ' The check comes after the scan but before the write, so at most 31 days (k 0 to 30)
            ' are stored. A longer range stops there, and day and zs need min(DateDiff + 1, 31)
            ' slots.
            If k = 31 Then Exit For
            day(k) = strq.Day
            zs(k) = tempzs
            tempzs = 0
            strq = strq.AddDays(1)
        Next
    End Sub
    '公司接版--分日志表
    '-->按每日输出数据
    ' 业务员接入和公司接版
    '公司接版以接稿日期为准
    Public Sub queryGslh(ByVal strq As Date, ByVal edrq As Date, ByRef day() As String, ByRef zs() As Double)
        Dim objBan As New ClsBan
        Dim k As Integer, j As Integer, tempdt As Date
        Dim tempzs As Double, conversionzs As Double
        ' This uses the same daily bucketing and 31-day cap as queryGsfb, keyed on 接稿日期 instead of
        ' 入库时间.
        strSql = "select 版类,支数,接稿日期 from 生产_产品资料主表 where 接稿日期 between '" & strq & "' and '" & edrq & _
                "' And (dbo.[生产_产品资料主表].[State] =0 or dbo.[生产_产品资料主表].[State] is null)  order by 接稿日期 "
        dt = g_Data.GetDataTable(strSql)
        For k = 0 To DateDiff(DateInterval.Day, strq, edrq)
            For j = 0 To dt.Rows.Count - 1
                tempdt = dt.Rows(j)("接稿日期")
                tempdt = objBan.procJh.NowToStandard(tempdt)
                If CStr(strq) = CStr(tempdt) Then
                    If ClsEmployee.getBanGeWenNameByNum(g_Data.Tools.GetTxt(dt.Rows(j)("版类")), "类别名称", Nothing) = "小版" Then
                        conversionzs = g_Data.Tools.GetNum(dt.Rows(j)("支数")) / 2
                    Else
                        conversionzs = g_Data.Tools.GetNum(dt.Rows(j)("支数"))
                    End If
                    tempzs += conversionzs
                End If
            Next
            If k = 31 Then Exit For
            day(k) = strq.Day
            zs(k) = tempzs
            tempzs = 0
            strq = strq.AddDays(1)
        Next
    End Sub
    '公司发版计划
    '公司发版计划以预付日期为准
    Public Sub queryGsscjh(ByVal strq As Date, ByVal edrq As Date, ByRef day() As String, ByRef zs() As Double)
        Dim objBan As New ClsBan
        Dim k As Integer, j As Integer, tempdt As Date
        Dim tempzs As Double, conversionzs As Double
        ' Due dates come from 预付日期, renamed 发版计划. Rows with no due date are skipped in the loop.
        strSql = "select a.版类,a.支数,a.预付日期 as 发版计划 from 生产_产品资料主表 a " & _
                 "where 预付日期 between '" & strq & "' and '" & edrq & _
                 "' And (a.[State] =0 or a.[State] is null) order by a.预付日期 "
        dt = g_Data.GetDataTable(strSql)
        For k = 0 To DateDiff(DateInterval.Day, strq, edrq)
            For j = 0 To dt.Rows.Count - 1
                If Not IsDBNull(dt.Rows(j)("发版计划")) Then
                    tempdt = dt.Rows(j)("发版计划")
                    tempdt = objBan.procJh.NowToStandard(tempdt)
                    If CStr(strq) = CStr(tempdt) Then
                        If ClsEmployee.getBanGeWenNameByNum(g_Data.Tools.GetTxt(dt.Rows(j)("版类")), "类别名称", Nothing) = "小版" Then
                            conversionzs = g_Data.Tools.GetNum(dt.Rows(j)("支数")) / 2
                        Else
                            conversionzs = g_Data.Tools.GetNum(dt.Rows(j)("支数"))
                        End If
                        tempzs += conversionzs
                    End If
                End If
            Next
            If k = 31 Then Exit For
            day(k) = strq.Day
            zs(k) = tempzs
            tempzs = 0
            strq = strq.AddDays(1)
        Next
    End Sub
    '业务员接版--开始时间--结束时间--按ID分组
    Public Function queryYeWuLh(ByVal strq As Date, ByVal edrq As Date, ByVal tj As String, ByVal groupby As String) As DataTable
        Dim strCName As String
        ' For zh-CN the base cDeptName column is used. Otherwise the column named after the
        ' culture is read, falling back to cDeptName when that column is null.
        If g_CurrentCultureName = "zh-CN" Then
            strCName = "cDeptName"
        Else
            strCName = "isnull([" & g_CurrentCultureName & "],cDeptName) "
        End If
        ' Each branch overwrites groupby with a subquery expression, so the later comparisons
        ' cannot match and only one query is built.
        If groupby = "客户名称" Then
            ' Here a.客户名称 holds the customer id, which is mapped to the name for display.
            groupby = "(select 客户名称 from 权限_客户管理表 where 权限_客户管理表.id = a.客户名称) as 客户名称"
            ' 折合数 is 0.5 when 版类 is 小版 by name, or is a code listed under 小版 in 生产_品种版类; otherwise
            ' it is 1. The outer SUM weights 支数 by it. Example: 4 small and 2 normal cylinders
            ' give 接版数 6 and 折合数 4. Groups are sorted by that weighted total, largest first.
            strSql = "SELECT " & groupby & ", sum(支数) AS 接版数, SUM(折合数*支数) AS 折合数,cast(sum(版长*周长*支数)/1000000 as decimal(20,2)) as 接版面积," & _
                     "cast(sum(版长*周长*支数)/550000 as decimal(20,2)) as 标准版支数 FROM " & _
                     "(SELECT CASE WHEN 版类='小版' OR 版类 IN (SELECT 类别编号 FROM 生产_品种版类 WHERE 类别名称='小版') THEN 0.5 ELSE 1 END AS 折合数, * from 生产_产品资料主表 " & _
                     "where ( 归类 <>'3' and 归类 <> '2') " & _
                     "And (dbo.[生产_产品资料主表].[State] =0 or dbo.[生产_产品资料主表].[State] is null) and " & tj & " and 接稿日期 between '" & strq & "' and '" & edrq & "') a  " & _
                     "GROUP BY 客户名称 order by 折合数 desc"
        End If
        If groupby = "市场部" Then
            groupby = " (select " & strCName & " from sb_Department where cdeptcode = 市场部) as 市场部 "
            strSql = "SELECT " & groupby & ", sum(支数) AS 接版数, SUM(折合数*支数) AS 折合数,cast(sum(版长*周长*支数)/1000000 as decimal(20,2)) as 接版面积," & _
                     "cast(sum(版长*周长*支数)/550000 as decimal(20,2)) as 标准版支数 FROM " & _
                     "(SELECT CASE WHEN 版类='小版' OR 版类 IN (SELECT 类别编号 FROM 生产_品种版类 WHERE 类别名称='小版') THEN 0.5 ELSE 1 END AS 折合数, * from 生产_产品资料主表 " & _
                     "where ( 归类 <>'3' and 归类 <> '2')  " & _
                     "And (dbo.[生产_产品资料主表].[State] =0 or dbo.[生产_产品资料主表].[State] is null)  and " & tj & " and 接稿日期 between '" & strq & "' and '" & edrq & "') a " & _
                     "GROUP BY 市场部 order by 折合数 desc"
        End If
        If groupby = "办事处" Then
            groupby = " (select " & strCName & " from sb_Department where cdeptcode = 办事处) as 办事处 "
            strSql = "SELECT " & groupby & ", sum(支数) AS 接版数, SUM(折合数*支数) AS 折合数,cast(sum(版长*周长*支数)/1000000 as decimal(20,2)) as 接版面积," & _
                     "cast(sum(版长*周长*支数)/550000 as decimal(20,2)) as 标准版支数 FROM " & _
                     "(SELECT CASE WHEN 版类='小版' OR 版类 IN (SELECT 类别编号 FROM 生产_品种版类 WHERE 类别名称='小版') THEN 0.5 ELSE 1 END AS 折合数, * from 生产_产品资料主表" & _
                     " where ( 归类 <>'3' and 归类 <> '2')  " & _
                     "And (dbo.[生产_产品资料主表].[State] =0 or dbo.[生产_产品资料主表].[State] is null) and " & tj & " and 接稿日期 between '" & strq & "' and '" & edrq & "') a " & _
                     "GROUP BY 办事处 order by 折合数 desc"
        End If
        If groupby = "业务员" Then
            ' Rows are grouped by 业务员编号 and labelled with the cPerFeature2 of the sb_Person row
            ' whose cPerFeature1 equals it.
            groupby = " (select cPerFeature2 from sb_Person where cPerFeature1 = 业务员编号) as 业务员 "
            strSql = "SELECT " & groupby & ", sum(支数) AS 接版数, SUM(折合数*支数) AS 折合数,cast(sum(版长*周长*支数)/1000000 as decimal(20,2)) as 接版面积," & _
                     "cast(sum(版长*周长*支数)/550000 as decimal(20,2)) as 标准版支数 FROM " & _
                     "(SELECT CASE WHEN 版类='小版' OR 版类 IN (SELECT 类别编号 FROM 生产_品种版类 WHERE 类别名称='小版') THEN 0.5 ELSE 1 END AS 折合数, * from 生产_产品资料主表 " & _
                     "where ( 归类 <>'3' and 归类 <> '2') And (dbo.[生产_产品资料主表].[State] =0 or dbo.[生产_产品资料主表].[State] is null) and " & tj & " and 接稿日期 between '" & strq & "' and '" & edrq & "') a " & _
                     "GROUP BY 业务员编号 order by 折合数 desc"
        End If
        ' All four branches share the same filters: 归类 neither 2 nor 3, a State of 0 or null, tj,
        ' and a 接稿日期 window that includes both ends.
        Return g_Data.GetDataTable(strSql)
    End Function
End Class
