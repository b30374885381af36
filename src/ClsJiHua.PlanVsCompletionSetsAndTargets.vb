' Builds plan-versus-completion counts per month or per day, either company-wide or for chosen
' workshops, and reads and writes production and business targets. It also summarizes overdue sets
' by sales level. Every method writes its SQL into the shared strSql field and runs it through
' g_Data. The period methods load the shared dt field and then slice it in memory with
' DataTable.Compute. The plan pass reloads dt before the completion pass, so each loop reads only
' its own result set. Callers must size the label, jh and wc arrays to at least the bucket count,
' or the loops throw.
Imports TELLEVAN.DataBase
Imports TELLEVAN.DataBase.Tools

Partial Public Class ClsJiHua

    ''' <summary>
    ''' The bucket count is DateDiff in months, which counts month boundaries crossed. For example,
    ''' strq on the 15th of January and edrq on the 10th of April give 3 buckets, each starting on
    ''' the 15th. The last bucket reaches past edrq, but the SQL between already cuts rows off at
    ''' edrq.
    ''' </summary>
    Public Sub queryCjJihuaT_Month(ByVal Cjs() As String, ByVal strq As Date, ByVal edrq As Date _
  , ByRef month() As String, ByRef jh() As Double, ByRef wc() As Double)
        Dim strWhere As String = ""
        Dim tmp As Double
        ' Only Cjs(0) is tested, so an empty array throws. A first name containing 公司 switches to
        ' the company-wide product master, and any workshop names after it are ignored.
        If Cjs(0) Like "*公司*" Then
            ' Both date bounds of between are inclusive, and only rows with State 0 or null are
            ' counted.
            strSql = "SELECT * FROM 生产_产品资料主表 where " _
        & " 预付日期 between '" & strq & "' and '" & edrq & _
        "'  And (dbo.[生产_产品资料主表].[State] =0 or dbo.[生产_产品资料主表].[State] is null)" _
       & " order by 预付日期 "
            dt = g_Data.GetDataTable(strSql)

            ' Bucket i runs from strq.AddMonths(i), inclusive, to strq.AddMonths(i + 1), exclusive.
            ' A small plate (小版) counts as half a job. For example, 3 small and
            ' 2 other plates give 1.5 + 2 = 3.5.
            For i As Integer = 0 To DateDiff(DateInterval.Month, strq, edrq) - 1
                tmp = GetNum(dt.Compute("count(版类)", "版类='小版' and 预付日期>='" & strq.AddMonths(i) _
                & "' and 预付日期<'" & strq.AddMonths(i + 1) & "'")) / 2
                tmp += GetNum(dt.Compute("count(版类)", "版类<>'小版' and 预付日期>='" & strq.AddMonths(i) _
                & "' and 预付日期<'" & strq.AddMonths(i + 1) & "'"))
                ' The label is the month in which the bucket ends, not where it starts. For a
                ' bucket beginning in January, strq.AddMonths(1).Month gives 2.
                month(i) = strq.AddMonths(i + 1).Month
                jh(i) = tmp
                tmp = 0
            Next

            ' Company completion for a month sums 支数 rather than counting rows, and halves it for
            ' small plates. For example, a small plate with 支数 4 adds 2.
            strSql = "SELECT * FROM 生产_产品资料主表 where " _
        & " 入库时间 between '" & strq & "' and '" & edrq & _
        "'  And (dbo.[生产_产品资料主表].[State] =0 or dbo.[生产_产品资料主表].[State] is null)" _
       & " order by 入库时间 "
            dt = g_Data.GetDataTable(strSql)
            For i As Integer = 0 To DateDiff(DateInterval.Month, strq, edrq) - 1
                tmp = GetNum(dt.Compute("sum(支数)", "版类='小版' and 入库时间>='" & strq.AddMonths(i) _
                & "' and 入库时间<'" & strq.AddMonths(i + 1) & "'")) / 2
                tmp += GetNum(dt.Compute("sum(支数)", "版类<>'小版' and 入库时间>='" & strq.AddMonths(i) _
                & "' and 入库时间<'" & strq.AddMonths(i + 1) & "'"))
                month(i) = strq.AddMonths(i + 1).Month
                wc(i) = tmp
                tmp = 0
            Next
        Else
            ' Joins the workshops with OR and doubles any single quotes. For example, {"A","B"}
            ' becomes "( 车间 = 'A'  or  车间 = 'B' )".
            For i As Integer = 0 To Cjs.Length - 1
                If i <> 0 Then
                    strWhere += " or "
                End If
                strWhere += " 车间 = '" & Replace(Cjs(i), "'", "''") & "' "
            Next
            strWhere = "(" & strWhere & ")"

            ' GROUP BY 版号 collapses records of the same plate into one row. A plate reported by
            ' several selected workshops therefore counts once, in the bucket of its latest 计划时间.
            ' The between filter is applied before grouping.
            strSql = "SELECT  MAX(计划时间) AS 计划时间, MAX(版类) AS 版类 FROM 生产_车间完成记录表 where (dbo.[生产_车间完成记录表].[State] =0 or dbo.[生产_车间完成记录表].[State] is null) and  " & strWhere & " and 计划时间 between '" & strq & "' and '" & edrq & "' GROUP BY 版号  order by 计划时间 "

            dt = g_Data.GetDataTable(strSql)
            For i As Integer = 0 To DateDiff(DateInterval.Month, strq, edrq) - 1
                tmp = GetNum(dt.Compute("count(版类)", "版类='小版' and 计划时间>='" & strq.AddMonths(i) _
                & "' and 计划时间<'" & strq.AddMonths(i + 1) & "'")) / 2
                tmp += GetNum(dt.Compute("count(版类)", "版类<>'小版' and 计划时间>='" & strq.AddMonths(i) _
                & "' and 计划时间<'" & strq.AddMonths(i + 1) & "'"))
                month(i) = strq.AddMonths(i + 1).Month
                jh(i) = tmp
                tmp = 0
            Next

            ' Uses the same one-row-per-plate grouping as the plan query, keyed on the latest
            ' 完成时间, so a plate finished by two workshops counts once.
            strSql = "SELECT  MAX(完成时间) AS 完成时间, MAX(版类) AS 版类 " _
            & " FROM 生产_车间完成记录表 where (dbo.[生产_车间完成记录表].[State] =0 or dbo.[生产_车间完成记录表].[State] is null) and  " & strWhere & " and 完成时间 between '" _
            & strq & "' and '" & edrq & "' GROUP BY 版号  order by 完成时间 "
            dt = g_Data.GetDataTable(strSql)
            For i As Integer = 0 To DateDiff(DateInterval.Month, strq, edrq) - 1
                tmp = GetNum(dt.Compute("count(版类)", "版类='小版' and 完成时间>='" & strq.AddMonths(i) _
                & "' and 完成时间<'" & strq.AddMonths(i + 1) & "'")) / 2
                tmp += GetNum(dt.Compute("count(版类)", "版类<>'小版' and 完成时间>='" & strq.AddMonths(i) _
                & "' and 完成时间<'" & strq.AddMonths(i + 1) & "'"))
                month(i) = strq.AddMonths(i + 1).Month
                wc(i) = tmp
                tmp = 0
            Next
        End If

    End Sub

    ''' <summary>
    ''' The day count is DateDiff in days. For example, strq on the 1st and edrq on the 4th at
    ''' midnight give 3 buckets, for the 1st, 2nd and 3rd. Rows on edrq's own date pass the SQL
    ''' filter but fall in no bucket.
    ''' </summary>
    Public Sub queryCjJihuaT_Day(ByVal Cjs() As String, ByVal strq As Date, ByVal edrq As Date _
   , ByRef day() As String, ByRef jh() As Double, ByRef wc() As Double)

        Dim strWhere As String = ""
        Dim tmp As Double
        If Cjs(0) Like "*公司*" Then
            strSql = "SELECT * FROM 生产_产品资料主表 where " _
             & " 预付日期 between '" & strq & "' and '" & edrq & _
             "'  And (dbo.[生产_产品资料主表].[State] =0 or dbo.[生产_产品资料主表].[State] is null) " _
            & " order by 预付日期 "
            dt = g_Data.GetDataTable(strSql)

            For i As Integer = 0 To DateDiff(DateInterval.Day, strq, edrq) - 1
                tmp = GetNum(dt.Compute("count(版类)", "版类='小版' and 预付日期>='" & strq.AddDays(i) _
                & "' and 预付日期<'" & strq.AddDays(i + 1) & "'")) / 2
                tmp += GetNum(dt.Compute("count(版类)", "版类<>'小版' and 预付日期>='" & strq.AddDays(i) _
                & "' and 预付日期<'" & strq.AddDays(i + 1) & "'"))
                ' Unlike the monthly labels, a daily label is the day the bucket starts.
                day(i) = strq.AddDays(i).Day
                jh(i) = tmp
                tmp = 0
            Next
            strSql = "SELECT * FROM 生产_产品资料主表 where " _
           & " 入库时间 between '" & strq & "' and '" & edrq & _
           "'  And (dbo.[生产_产品资料主表].[State] =0 or dbo.[生产_产品资料主表].[State] is null) " _
          & " order by 入库时间 "
            dt = g_Data.GetDataTable(strSql)
            For i As Integer = 0 To DateDiff(DateInterval.Day, strq, edrq) - 1

                ' Daily company completion counts rows, where the monthly version sums 支数.
                tmp = GetNum(dt.Compute("count(版类)", "版类='小版' and 入库时间>='" & strq.AddDays(i) _
                & "' and 入库时间<'" & strq.AddDays(i + 1) & "'")) / 2
                tmp += GetNum(dt.Compute("count(版类)", "版类<>'小版' and 入库时间>='" & strq.AddDays(i) _
                & "' and 入库时间<'" & strq.AddDays(i + 1) & "'"))
                day(i) = strq.AddDays(i).Day
                wc(i) = tmp
                tmp = 0
            Next
        Else
            For i As Integer = 0 To Cjs.Length - 1
                If i <> 0 Then
                    strWhere += " or "
                End If
                strWhere += " 车间 = '" & Replace(Cjs(i), "'", "''") & "' "
            Next
            strWhere = "(" & strWhere & ")"
            strSql = "SELECT   MAX(计划时间) AS 计划时间, MAX(版类) AS 版类  FROM 生产_车间完成记录表 where (dbo.[生产_车间完成记录表].[State] =0 or dbo.[生产_车间完成记录表].[State] is null) and  " & strWhere & " and 计划时间 between '" & strq & "' and '" & edrq & "' GROUP BY 版号  order by 计划时间 "

            dt = g_Data.GetDataTable(strSql)

            For i As Integer = 0 To DateDiff(DateInterval.Day, strq, edrq) - 1
                tmp = GetNum(dt.Compute("count(版类)", "版类='小版' and 计划时间>='" & strq.AddDays(i) _
                & "' and 计划时间<'" & strq.AddDays(i + 1) & "'")) / 2
                tmp += GetNum(dt.Compute("count(版类)", "版类<>'小版' and 计划时间>='" & strq.AddDays(i) _
                & "' and 计划时间<'" & strq.AddDays(i + 1) & "'"))
                day(i) = strq.AddDays(i).Day
                jh(i) = tmp
                tmp = 0
            Next
            strSql = "SELECT   MAX(完成时间) AS 完成时间, MAX(版类) AS 版类  FROM 生产_车间完成记录表 where (dbo.[生产_车间完成记录表].[State] =0 or dbo.[生产_车间完成记录表].[State] is null) and  " _
                    & strWhere & " and 完成时间 between '" _
                    & strq & "' and '" & edrq & "' GROUP BY 版号 order by 完成时间 "

            dt = g_Data.GetDataTable(strSql)
            For i As Integer = 0 To DateDiff(DateInterval.Day, strq, edrq) - 1
                tmp = GetNum(dt.Compute("count(版类)", "版类='小版' and 完成时间>='" & strq.AddDays(i) _
                & "' and 完成时间<'" & strq.AddDays(i + 1) & "'")) / 2
                tmp += GetNum(dt.Compute("count(版类)", "版类<>'小版' and 完成时间>='" & strq.AddDays(i) _
                & "' and 完成时间<'" & strq.AddDays(i + 1) & "'"))
                day(i) = strq.AddDays(i).Day
                wc(i) = tmp
                tmp = 0
            Next
        End If
    End Sub

    ''' <summary>
    ''' Target ranges are told apart by their text length, which also picks the alias of the range
    ''' column. A length of 4 is labelled a year, 6 a quarter and 7 a month.
    ''' </summary>
    Public Function ListSCMB(ByVal cj As String, ByVal len As Integer) As DataTable
        Dim substrq As String = ""
        Select Case len
            Case 4
                substrq = "年度"
            Case 6
                substrq = "季度"
            Case 7
                substrq = "月份"
        End Select
        ' { fn LENGTH(...) } is the ODBC escape for string length, and it keeps only targets of
        ' the requested granularity.
        Dim strWhere As String = " 车间名称='" & Replace(cj, "'", "''") & "' and " & "{ fn LENGTH(目标范围) } =" & len & " "
        ' Sorts descending on the range text, so the highest range string comes first.
        strSql = "select 目标范围 as " & substrq & ",目标 from 生产目标 where " & strWhere & "order by 目标范围 desc"
        Return g_Data.GetDataTable(strSql)
    End Function

    ''' <summary>
    ''' Level picks both the grouping column and the parent filter. Level 1 groups by market
    ''' department with no filter. Level 2 groups by office within the market department named by
    ''' YeWu. Level 3 groups by salesperson within the office named by YeWu. Level 4 groups by
    ''' customer for the salesperson code YeWu.
    ''' </summary>
    Public Function ShowYewuWq(ByVal Level As Integer, ByVal YeWu As String, ByVal strq As Date, ByVal edrq As Date) As DataTable
        Dim subString As String = ""
        Dim pString As String = ""
        Dim str As String = ""
        Select Case Level
            Case 1
                subString = " 市场部 "
                ' The subquery turns the grouped department code into its cdeptname for display.
                str = "(select cdeptname from sb_Department where 市场部 = sb_Department.cDeptCode) as 市场部"
                pString = " "
            Case 2
                subString = " 办事处 "
                str = "(select cdeptname from sb_Department where 办事处 = sb_Department.cDeptCode) as 办事处"
                ' YeWu arrives as a name here and is turned into a department code before
                ' filtering. At level 4 it is used directly as a salesperson code.
                pString = " 市场部='" & ClsEmployee.getBumenNumByName(YeWu) & "' and "
            Case 3
                subString = "业务员"
                str = "业务员"
                pString = " 办事处='" & ClsEmployee.getBumenNumByName(YeWu) & "' and "
            Case 4
                subString = "客户名称"
                ' Refers to the derived table through its alias a, so that the stored customer id
                ' is shown as a name.
                str = "(select 客户名称 from 权限_客户管理表 where 权限_客户管理表.id = a.客户名称 ) as 客户名称"
                pString = " 业务员编号='" & Replace(YeWu, "'", "''") & "' and "
        End Select

        ' The inner query flags each set 1 when it was stored after its due date, and 0 otherwise.
        ' A null 预付日期 falls to ELSE and counts as overdue. For example, 5 sets with 2 stored late
        ' give 总套数 5 and 误期数 2.
        strSql = "SELECT " & str & ", COUNT(*) AS 总套数, SUM(误期数) AS 误期数 FROM (SELECT  CASE WHEN 入库时间 <= 预付日期 THEN 0 ELSE 1 END AS 误期数, " _
            & subString & " from 生产_产品资料主表 where  " & pString & " 入库时间 between '" & strq & "' and '" & edrq & _
            "'  And (dbo.[生产_产品资料主表].[State] =0 or dbo.[生产_产品资料主表].[State] is null)) a GROUP BY " & subString & " order by 总套数"

        Return g_Data.GetDataTable(strSql)

    End Function

    Public Function ListYewuMubiao(ByVal itemName As String, ByVal aimTime As String) As DataTable
        ' Looks up a business target by the exact pair of item name and range.
        Dim strWhere As String = " 项目名称='" & Replace(itemName, "'", "''") & "' and 目标范围='" & Replace(aimTime, "'", "''") & "' "
        strSql = "select  * from 业务目标 where " & strWhere
        Return g_Data.GetDataTable(strSql)
    End Function

    ''' <summary>
    ''' Fetches the targets of several items within one range, sorted by target value.
    ''' </summary>
    Public Function ShowYewuMubiao(ByVal itemName() As String, ByVal aimTime As String) As DataTable
        Dim strWhere As String = "("
        For i As Integer = 0 To itemName.Length - 1
            strWhere += " 项目名称='" & Replace(itemName(i), "'", "''") & "' "
            If i <> itemName.Length - 1 Then
                strWhere += " or "
            End If
        Next
        strWhere += ")"
        ' The ORDER BY is appended to strWhere, so it ends up as the last clause of the statement.
        strWhere = " 目标范围='" & Replace(aimTime, "'", "''") & "' and " & strWhere & " order by 目标 "
        strSql = "select  * from 业务目标 where " & strWhere
        Return g_Data.GetDataTable(strSql)
    End Function

    Public Function ListShengchanMubiao(ByVal cj As String, ByVal aimTime As String) As DataTable
        ' Looks up a production target by the exact pair of workshop name and range.
        Dim strWhere As String = " 车间名称='" & Replace(cj, "'", "''") & "' and 目标范围='" & Replace(aimTime, "'", "''") & "' "
        strSql = "select  * from 生产目标 where " & strWhere
        Return g_Data.GetDataTable(strSql)
    End Function

    ''' <summary>
    ''' Saves a business target, keyed on item name plus range. An existing row decides whether the
    ''' statement is an update or an insert.
    ''' </summary>
    Public Sub AddYewuMubiao(ByVal itemName As String, ByVal aim As Integer, ByVal aimTime As String)
        Dim strWhere As String = " 项目名称='" & Replace(itemName, "'", "''") & "' and 目标范围='" & Replace(aimTime, "'", "''") & "' "
        strSql = "select  * from 业务目标 where " & strWhere
        ds = g_Data.GetDataSet(strSql)
        dt = ds.Tables(0)
        ' The composer is reset first, so that the Set calls that follow are the only columns
        ' ComposetoStr uses.
        Tools.InitcomposeStr()
        SetTxtValue("项目名称", itemName)
        SetNumValue("目标", aim)
        SetTxtValue("目标范围", aimTime)
        If dt.Rows.Count > 0 Then
            ' The update reuses the same strWhere as the lookup, so only the matched
            ' item-and-range row changes.
            strSql = ComposetoStr("update", "业务目标", strWhere)
        Else
            strSql = ComposetoStr("insert", "业务目标", "")
        End If
        g_Data.ExecuteNonQuery(strSql)
    End Sub

    ''' <summary>
    ''' Saves a production target with the same select-then-update-or-insert steps, keyed on
    ''' workshop name plus range. ListShengchanMubiao reads it back with that same key.
    ''' </summary>
    Public Sub AddShengchanMubiao(ByVal cj As String, ByVal aim As Integer, ByVal aimTime As String)
        Dim strWhere As String = " 车间名称='" & Replace(cj, "'", "''") & "' and 目标范围='" & Replace(aimTime, "'", "''") & "' "
        strSql = "select  * from 生产目标 where " & strWhere
        ds = g_Data.GetDataSet(strSql)
        dt = ds.Tables(0)
        Tools.InitcomposeStr()
        SetTxtValue("车间名称", cj)
        SetNumValue("目标", aim)
        SetTxtValue("目标范围", aimTime)
        If dt.Rows.Count > 0 Then
            strSql = ComposetoStr("update", "生产目标", strWhere)
        Else
            strSql = ComposetoStr("insert", "生产目标", "")
        End If
        g_Data.ExecuteNonQuery(strSql)
    End Sub


End Class
