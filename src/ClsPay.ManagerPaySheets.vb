' Builds, reads, resets and deletes one month's payroll rows in 工资_辊线 for employees whose duty
' matches a comma-separated list of duty codes. creatSuperGzBB gets serving employees through
' ClsPayRenYuan and inserts a blank row for each in 工资_辊线 and in 工资_绩效表. showSuperGzBB reads the
' month back with the department, name and duty text resolved. deleteSuperGzBB removes both
' tables' rows for the month on the caller's SqlCommand, and rereferGzBb clears the submit and
' approval state of the given rows. The show and delete methods build the same duty filter: each
' code becomes a charIndex test, and the tests are joined with OR.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Partial Public Class ClsPay

    ''' <summary>
    ''' 记录某车间某员工的工资公式
    ''' </summary>
    Private Structure theFomular
        '工资项目名称
        Dim theItem As String
        '工资项目公式
        Dim theFumular As String
    End Structure

    ''' <summary>
    ''' 用于记录员工基本信息
    ''' </summary>
    Public Structure basicInfo
        Dim theNum As String '员工编号
        Dim theName As String '员工名字
        Dim theChejian As String '员工车间名
        Dim theZhiwu As String '员工职务
        Dim companyJishu As Single '公司交纳基数
        Dim employeeJishu As Single '个人交纳基数
    End Structure

    ''' <summary>
    ''' 记录员工的基本信息
    ''' </summary>
    ''' <remarks>记录员工的基本信息：类别（记件员工或者行政员工）、姓名、编号、生产工序、所在车间、接单工序、所在车间</remarks>
    Public Structure personStruc
        Dim theType As String
        Dim theName As String
        Dim theId As String
        Dim theChejian As String
        Dim theGongxu As String
        Dim inputChejian As String
        Dim inputGongxu As String
    End Structure

    ''' <summary>
    ''' 重审查询出的工资_辊线表
    ''' </summary>
    Public Function rereferGzBb(ByVal currentTbl As DataTable, ByVal chejian As ArrayList, ByVal riqi As String) As Boolean
        Try
            Dim tmpStr As String
            Dim arrlist As New ArrayList


            ' AcceptChanges drops rows marked Deleted and commits any pending edits. The loop
            ' below therefore only builds statements for rows still in the table, and it reads
            ' their current id values.
            currentTbl.AcceptChanges()

            For i As Integer = 0 To currentTbl.Rows.Count - 1
                ' Each row gets its own statement that zeroes the three flags and nulls their
                ' timestamps, so the row goes back to the unsubmitted state.
                tmpStr = "update 工资_辊线 set [提交]=0,[经理审核]=0,[财务审核]=0,[提交时间]=null,[经理审核时间]=null,[财务审核时间]=null where [id]='" & EscapeSqlQuote(Convert.ToString(currentTbl.Rows(i)("id"))) & "' "
                arrlist.Add(tmpStr)
            Next

            ' The whole list is handed over in one call. If an exception is thrown, the message is
            ' shown and the function returns its default of False.
            Return g_Data.ExecuteNonQueryMulti(arrlist)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' 显示辊印工资表
    ''' </summary>
    Public Function showSuperGzBB(ByVal strDate As String, ByVal zhiwu As String) As DataTable
        Dim tmpTbl As DataTable = Nothing
        Dim tmpStr As String

        ' Only the department-name lookup differs between cultures. Outside zh-CN, the
        ' sb_Department column named after the culture is read, and cDeptName is used when that
        ' column is null.
        If g_CurrentCultureName = "zh-CN" Then
            ' The name and department text come from subqueries, and the duty names come from
            ' dbo.HD_fn_GetDutyNames, falling back to the raw 职务 value when it returns null. The
            ' raw codes are also returned as 车间编号, 工序编号 and 职务编号 so callers keep the keys.
            tmpStr = "select 月,(select top 1 [cDeptName] from sb_Department where cDeptCode= 车间) as 车间, 工序, 员工编号,(select cPerFeature2 " & _
                     "from sb_Person where cPerFeature1=员工编号) as 姓名, 类别, isnull((select dbo.HD_fn_GetDutyNames([职务])),[职务]) as 职务, 记工数, 生产支数, 其他记工, 工资定额, " & _
                     " 支数, 上浮记工, 线条, 层次, 记件工资, 满勤, 缺勤, 出勤, 返工罚款, 记条奖励, " & _
                     " 拼版记条罚款, 业务记条奖励, 补助, 车间奖罚, 返工支数, 返工率, 版费, 优惠, " & _
                     " 回款金额, 回款提成, 欠款, 欠款罚款, 工资系数, 学员工资, 生产工资, 质量工资, " & _
                     " 材料工资, 考试工资, 保密工资, 定置工资, 值班工资, 定置管理, 日常管理, 车间评价,  " & _
                     " 其它工资, 公积金, 物业, 水费, 电费, 宽带费, 有线费, 暖气费, 个人所得税, 公司基数, " & _
                     " 个人基数, 公司保险, 个人保险, 应发工资, 实发工资, 提交, 提交时间, 经理审核, " & _
                     " 经理审核时间, 财务审核, 财务审核时间, 备注, id,车间  as 车间编号,工序 as 工序编号,职务 as 职务编号,非生产工资" & _
                     " from 工资_辊线 where  月='" & EscapeSqlQuote(strDate) & "'"
        Else
            tmpStr = "select 月,(select top 1 isnull([" & g_CurrentCultureName & "],cDeptName) " & _
                                                  " from sb_Department where cDeptCode= 车间) as 车间, 工序, 员工编号,(select cPerFeature2 " & _
                     "from sb_Person where cPerFeature1=员工编号) as 姓名, 类别, isnull((select dbo.HD_fn_GetDutyNames([职务])),[职务]) as 职务, 记工数, 生产支数, 其他记工, 工资定额, " & _
                     " 支数, 上浮记工, 线条, 层次, 记件工资, 满勤, 缺勤, 出勤, 返工罚款, 记条奖励, " & _
                     " 拼版记条罚款, 业务记条奖励, 补助, 车间奖罚, 返工支数, 返工率, 版费, 优惠, " & _
                     " 回款金额, 回款提成, 欠款, 欠款罚款, 工资系数, 学员工资, 生产工资, 质量工资, " & _
                     " 材料工资, 考试工资, 保密工资, 定置工资, 值班工资, 定置管理, 日常管理, 车间评价,  " & _
                     " 其它工资, 公积金, 物业, 水费, 电费, 宽带费, 有线费, 暖气费, 个人所得税, 公司基数, " & _
                     " 个人基数, 公司保险, 个人保险, 应发工资, 实发工资, 提交, 提交时间, 经理审核, " & _
                     " 经理审核时间, 财务审核, 财务审核时间, 备注, id,车间 as 车间编号,工序 as 工序编号,职务 as 职务编号,非生产工资" & _
                     " from 工资_辊线 where  月='" & EscapeSqlQuote(strDate) & "'"

        End If


        Dim whereAdditional As String = ""
        ' String.Split always returns at least one element, so the filter is always appended. For
        ' example, "A,B" gives " and ( charIndex('A',职务)>0 or charIndex('B',职务)>0)".
        Dim tmpArr As String() = zhiwu.Split(",")
        If tmpArr.Length > 0 Then
            For i As Integer = 0 To tmpArr.Length - 1
                If whereAdditional = "" Then
                    whereAdditional = " charIndex('" & EscapeSqlQuote(tmpArr(i)) & "',职务)>0"
                Else
                    whereAdditional = whereAdditional & " or charIndex('" & EscapeSqlQuote(tmpArr(i)) & "',职务)>0"
                End If
            Next
            tmpStr = tmpStr & " and (" & whereAdditional & ")"
        End If


        Try

            ' On failure the message is shown and Nothing is returned.
            tmpTbl = g_Data.GetDataTable(tmpStr)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        Return tmpTbl

    End Function

    ''' <summary>
    ''' 删除所有的设计部工资单
    ''' </summary>
    Public Function deleteSuperGzBB(ByVal cmd As SqlCommand, ByVal strDate As String, ByVal zhiwu As String) As Boolean
        ' Both tables are cleared with the same month and duty filter, so the payroll row and the
        ' performance row for an employee are removed together.
        Dim strDelete1 As String = "delete from 工资_辊线 where 月='" & EscapeSqlQuote(strDate) & "'"
        Dim strDelete2 As String = "delete from 工资_绩效表 where 月='" & EscapeSqlQuote(strDate) & "'"

        Dim addSqlStr As String = ""
        Dim tmpArr As String() = zhiwu.Split(",")
        If tmpArr.Length > 0 Then
            For i As Integer = 0 To tmpArr.Length - 1
                If addSqlStr = "" Then
                    addSqlStr = " charIndex('" & EscapeSqlQuote(tmpArr(i)) & "',职务)>0"
                Else
                    addSqlStr = addSqlStr & " or  charIndex('" & EscapeSqlQuote(tmpArr(i)) & "',职务)>0"
                End If
            Next
            strDelete1 = strDelete1 & " and (" & addSqlStr & ")"
            strDelete2 = strDelete2 & " and (" & addSqlStr & ")"

            ' The statements run on the caller's SqlCommand, so they share whatever connection and
            ' transaction the caller gave it.
            g_Data.ExecuteNonQuery(cmd, strDelete1)
            g_Data.ExecuteNonQuery(cmd, strDelete2)
        End If
    End Function

    ''' <summary>
    ''' 创建辊印工资表
    ''' </summary>
    Public Function creatSuperGzBB(ByVal strDate As String, ByVal zhiwu As String) As DataTable
        Dim allRen As ClsRenInformation()
        Dim rowTemp As DataRow
        Dim i As Integer

        ' Holds Nothing when no employee with state "1" matches any of the duty codes. In that
        ' case nothing is inserted and the function returns Nothing.
        allRen = getSuperRenYuan(zhiwu)
        ' The condition 1<>1 matches no rows, so this only loads the table's columns and types,
        ' giving an empty table to fill.
        Dim tmpStr As String = "select * from 工资_辊线 where 1<>1"
        Dim tmpTbl As DataTable = g_Data.GetDataTable(tmpStr)

        For Each dc As DataColumn In tmpTbl.Columns
            ' Numeric columns default to 0, so the pay fields not set below start at 0 instead of
            ' DBNull.
            If dc.DataType.Equals(System.Type.GetType("System.Double")) Or dc.DataType.Equals(System.Type.GetType("System.Decimal")) Then
                dc.DefaultValue = 0

            End If
        Next

        Dim shouldShowStartDate As Date = ShouldShowFinanceBeginDate

        If allRen IsNot Nothing Then
            For i = 0 To allRen.GetLength(0) - 1
                ' InStr returns 0 when "005" is absent. Employees whose department code contains
                ' "005" get no 工资_辊线 row, but the second loop still gives them a 工资_绩效表 row.
                If InStr(allRen(i).bumenNum, "005") <= 0 Then
                    rowTemp = tmpTbl.NewRow
                    rowTemp("月") = strDate
                    rowTemp("车间") = allRen(i).bumenNum
                    rowTemp("员工编号") = allRen(i).employeeNum
                    rowTemp("职务") = allRen(i).employeeZhiWu
                    ' The full-attendance count is the number of days in the month of
                    ' ShouldShowFinanceBeginDate, not in strDate. For example, a 30-day month
                    ' gives 30.
                    rowTemp("满勤") = System.DateTime.DaysInMonth(shouldShowStartDate.Year, shouldShowStartDate.Month)
                    rowTemp("公司基数") = allRen(i).companyJishu
                    rowTemp("个人基数") = allRen(i).employeeJishu

                    tmpTbl.Rows.Add(rowTemp)
                End If

            Next
            ' The added rows and the same schema query are passed to g_Data.updateDataset.
            g_Data.updateDataset(tmpTbl, tmpStr)

            tmpStr = "SELECT * FROM 工资_绩效表 where 1<>1"
            Dim performanceTbl As DataTable = g_Data.GetDataTable(tmpStr)

            For Each dc As DataColumn In performanceTbl.Columns
                ' Here only Double columns get the 0 default, unlike the Decimal check used for
                ' the payroll table.
                If dc.DataType.Equals(System.Type.GetType("System.Double")) Then
                    dc.DefaultValue = 0
                End If
            Next

            For i = 0 To allRen.GetLength(0) - 1
                rowTemp = performanceTbl.NewRow
                rowTemp("月") = strDate
                rowTemp("车间") = allRen(i).bumenNum
                rowTemp("员工编号") = allRen(i).employeeNum
                rowTemp("职务") = allRen(i).employeeZhiWu
                performanceTbl.Rows.Add(rowTemp)

            Next
            g_Data.updateDataset(performanceTbl, tmpStr)




            Return tmpTbl
        End If
    End Function

    Private Function getSuperRenYuan(ByVal zhiwu As String) As ClsRenInformation()
        Dim clsRen As New ClsPayRenYuan
        Return clsRen.getRenYuansByZhiwu(zhiwu)

    End Function

    ''' <summary>
    ''' Doubles each single quote so the value stays inside its SQL string literal. For example,
    ''' O'Neil becomes O''Neil. Nothing is returned unchanged.
    ''' </summary>
    Private Shared Function EscapeSqlQuote(ByVal value As String) As String
        If value Is Nothing Then
            Return value
        End If
        Return value.Replace("'", "''")
    End Function


End Class
