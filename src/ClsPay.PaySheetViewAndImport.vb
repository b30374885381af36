' Builds and fills the monthly roller-line payroll sheet held in dbo.工资_辊线. The two show functions
' read one month's rows for the management-cadre group or for one workshop, and turn department
' and duty codes into names, using translated names when the UI culture is not zh-CN. The two
' importParameter overloads fill computed columns of a payroll DataTable in place: insurance, work
' or sales figures, rework data and assessment items, with formulas applied last. useSetting maps
' assessment totals onto wage columns from a per-workshop configuration string. All reads go
' through g_Data.GetDataTable with SQL built by concatenation, doubling single quotes in the month
' and workshop values.
Imports TELLEVAN.DataBase

Partial Public Class ClsPay

    ''' <summary>
    ''' Returns one month of the editable sheet. Unlike showGzBB it has no 提交 filter, so unsubmitted
    ''' rows appear, and it adds 职务编号 and 非生产工资. On any error it shows the message in a box and
    ''' returns Nothing, so callers must check for Nothing.
    ''' </summary>
    Public Function showGzBB_ZhiBiao(ByVal chejian As String, ByVal strDate As String) As DataTable
        Try
            Dim strSql As String
            ' "管理干部" selects cadres across all workshops: rows whose duty code contains 3 or 9.
            ' Any other value is used as a workshop code and gets that workshop's rows whose duty
            ' code contains neither. For example, duty '03' appears only in the cadre view and
            ' '01' only in its workshop's view.
            If chejian = "管理干部" Then
                strSql = "SELECT 月,(select cDeptName from dbo.sb_Department where cDeptCode=车间 and cFeeType <> 'LB0005') as 车间, " & _
"(select cDeptName from dbo.sb_Department where cDeptCode=工序 and cFeeType <> 'LB0005') as 工序,员工编号, (select cPerFeature2 from sb_Person where cPerFeature1=员工编号) as 姓名, 类别,  " & _
"(SELECT cText FROM sb_NormalType WHERE cType = 'EmpDuty' and cCode = 职务) as 职务, 记工数, 生产支数, 其他记工, " & _
"上浮记工,工资定额, 支数, 线条, 层次, 记件工资, 满勤, 缺勤, 出勤, 返工罚款, 记条奖励,拼版记条罚款, 业务记条奖励, 补助, 车间奖罚, 返工支数, 返工率, 版费, " & _
"优惠,回款金额, 回款提成, 欠款, 欠款罚款, 工资系数, 学员工资, 生产工资, 质量工资,材料工资, 考试工资, 保密工资, 定置工资, 值班工资, 定置管理, 日常管理, 车间评价,其它工资, 公积金, 物业, 水费, 电费, 宽带费, 有线费, " & _
"暖气费, 个人所得税, 公司基数,个人基数, 公司保险, 个人保险, 应发工资, 实发工资, 提交, 提交时间, 经理审核,经理审核时间,财务审核, 财务审核时间, 备注, id,车间 as 车间编号,工序 as 工序编号,职务 as 职务编号,非生产工资 FROM dbo.工资_辊线 " & _
"where  月='" & Replace(strDate, "'", "''") & "' and (职务 like '%3%' or 职务 like '%9%')"
                ' For other cultures the culture name becomes a column name in sb_Department and
                ' sb_NormalType. isnull falls back to the Chinese name when that column is null,
                ' and top 1 keeps the subquery to a single value when a code matches several rows.
                If g_CurrentCultureName <> "zh-CN" Then
                    strSql = "SELECT 月,( select top 1 isnull([" & g_CurrentCultureName & "],cDeptName)  as cDeptName " & _
                        "from dbo.sb_Department where cDeptCode=车间 and cFeeType <> 'LB0005') as 车间, " & _
                        "( select top 1 isnull([" & g_CurrentCultureName & "],cDeptName)  as cDeptName " & _
                        "from dbo.sb_Department where cDeptCode=工序 and cFeeType <> 'LB0005') as 工序, " & _
                        "员工编号,  (select cPerFeature2 from sb_Person where cPerFeature1=员工编号) as 姓名, " & _
                        "类别, ( select top 1 isnull([" & g_CurrentCultureName & "],cText)  as cText " & _
                        "from dbo.sb_NormalType where cCode=职务 and cType = 'EmpDuty') as 职务," & _
                        " 记工数, 生产支数, 其他记工, 上浮记工,工资定额, 支数, 线条, 层次," & _
                        " 记件工资, 满勤, 缺勤, 出勤, 返工罚款, 记条奖励,拼版记条罚款," & _
                        " 业务记条奖励, 补助, 车间奖罚, 返工支数, 返工率, 版费, 优惠,回款金额," & _
                        " 回款提成, 欠款, 欠款罚款, 工资系数, 学员工资, 生产工资, 质量工资," & _
                        "材料工资, 考试工资, 保密工资, 定置工资, 值班工资, 定置管理, 日常管理," & _
                        " 车间评价,其它工资, 公积金, 物业, 水费, 电费, 宽带费, 有线费," & _
                        " 暖气费, 个人所得税, 公司基数,个人基数, 公司保险, 个人保险," & _
                        " 应发工资, 实发工资, 提交, 提交时间, 经理审核,经理审核时间,财务审核," & _
                        " 财务审核时间, 备注, id,车间 as 车间编号,工序 as 工序编号,职务 as 职务编号,非生产工资 FROM dbo.工资_辊线 " &
                        "where  月='" & Replace(strDate, "'", "''") & "' and (职务 like '%3%' or 职务 like '%9%')"
                End If
            Else
                strSql = "SELECT 月," & _
"(select cDeptName from dbo.sb_Department where cDeptCode=车间 and cFeeType <> 'LB0005') as 车间," & _
"(select cDeptName from dbo.sb_Department where cDeptCode=工序 and cFeeType <> 'LB0005') as 工序," & _
" 员工编号,(select cPerFeature2 from sb_Person where cPerFeature1=员工编号) as 姓名, 类别, " & _
"(SELECT cText FROM sb_NormalType WHERE cType = 'EmpDuty' and cCode = 职务) as 职务," & _
" 记工数, 生产支数, 其他记工, 上浮记工,工资定额, 支数, 线条, 层次, 记件工资, 满勤, 缺勤," & _
" 出勤, 返工罚款, 记条奖励,拼版记条罚款, 业务记条奖励, 补助, 车间奖罚, 返工支数, 返工率," & _
" 版费, 优惠,回款金额, 回款提成, 欠款, 欠款罚款, 工资系数, 学员工资, 生产工资, 质量工资," & _
"材料工资, 考试工资, 保密工资, 定置工资, 值班工资, 定置管理, 日常管理, 车间评价,其它工资," & _
" 公积金, 物业, 水费, 电费, 宽带费, 有线费, 暖气费, 个人所得税, 公司基数, 个人基数, 公司保险," & _
" 个人保险, 应发工资, 实发工资, 提交, 提交时间, 经理审核, 经理审核时间, 财务审核, 财务审核时间," & _
" 备注, id,车间 as 车间编号,工序 as 工序编号,职务 as 职务编号,非生产工资 FROM dbo.工资_辊线 where 车间='" & Replace(chejian, "'", "''") & "' and 月='" & Replace(strDate, "'", "''") & "' and (职务 not  like '%3%' and  职务 not like '%9%')"
                If g_CurrentCultureName <> "zh-CN" Then
                    strSql = "SELECT 月,(select top 1 isnull ([" & g_CurrentCultureName & "],cDeptName)" & _
                        " as cDeptName from dbo.sb_Department where cDeptCode=车间 and cFeeType <> 'LB0005') as 车间," & _
                        "( select top 1 isnull([" & g_CurrentCultureName & "],cDeptName)  as cDeptName " & _
                        "from dbo.sb_Department where cDeptCode=工序 and cFeeType <> 'LB0005') as 工序, " & _
                        "员工编号,  (select cPerFeature2 from sb_Person where cPerFeature1=员工编号) as 姓名, " & _
                        "类别, ( select top 1 isnull([" & g_CurrentCultureName & "],cText)" & _
                        "  as cText from dbo.sb_NormalType where cCode=职务 and cType = 'EmpDuty') as 职务," & _
                        " 记工数, 生产支数, 其他记工, 上浮记工,工资定额, 支数, 线条, 层次, 记件工资, 满勤, 缺勤," & _
                        " 出勤, 返工罚款, 记条奖励,拼版记条罚款, 业务记条奖励, 补助, 车间奖罚, 返工支数, 返工率," & _
                        " 版费, 优惠,回款金额, 回款提成, 欠款, 欠款罚款, 工资系数, 学员工资, 生产工资, 质量工资," & _
                        "材料工资, 考试工资, 保密工资, 定置工资, 值班工资, 定置管理, 日常管理, 车间评价,其它工资," & _
                        " 公积金, 物业, 水费, 电费, 宽带费, 有线费, 暖气费, 个人所得税, 公司基数, 个人基数, 公司保险," & _
                        " 个人保险, 应发工资, 实发工资, 提交, 提交时间, 经理审核, 经理审核时间, 财务审核, 财务审核时间," & _
                        " 备注, id,车间 as 车间编号,工序 as 工序编号,职务 as 职务编号,非生产工资 FROM dbo.工资_辊线 where 车间='" & Replace(chejian, "'", "''") & "' and 月='" & Replace(strDate, "'", "''") & "' and (职务 not  like '%3%' and  职务 not  like '%9%')"
                End If
            End If
            ' Both branches leave the complete SQL in strSql, so this single call serves all four
            ' query variants.
            Return g_Data.GetDataTable(strSql)
        Catch ex As Exception
            MsgBox(ex.Message)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Same shape as showGzBB_ZhiBiao, but it returns only rows with 提交 = '1' and omits 职务编号 and
    ''' 非生产工资. In its localized branches 姓名 is read from the payroll table itself rather than looked
    ''' up in sb_Person.
    ''' </summary>
    Public Function showGzBB(ByVal chejian As String, ByVal strDate As String) As DataTable
        Try
            Dim strSql As String
            If chejian = "管理干部" Then
                strSql = "SELECT 月,(select cDeptName from dbo.sb_Department where cDeptCode=车间 and cFeeType <> 'LB0005') as 车间, (select cDeptName from dbo.sb_Department where cDeptCode=工序 and cFeeType <> 'LB0005') as 工序, 员工编号," & _
                "(select cPerFeature2 from sb_Person where cPerFeature1=员工编号) as 姓名, 类别,  (SELECT cText FROM sb_NormalType WHERE cType = 'EmpDuty' and cCode = 职务) as 职务, 记工数, 生产支数, 其他记工, 上浮记工,工资定额, 支数, 线条, 层次, 记件工资, 满勤, 缺勤, 出勤, 返工罚款, 记条奖励," & _
                "拼版记条罚款, 业务记条奖励, 补助, 车间奖罚, 返工支数, 返工率, 版费, 优惠,回款金额, 回款提成, 欠款, 欠款罚款, 工资系数, 学员工资, 生产工资, 质量工资,材料工资, 考试工资, 保密工资, 定置工资, 值班工资, 定置管理, 日常管理, 车间评价,其它工资, 公积金, 物业, 水费, 电费, 宽带费, 有线费, " & _
"暖气费, 个人所得税, 公司基数,个人基数, 公司保险, 个人保险, 应发工资, 实发工资, 提交, 提交时间, 经理审核,经理审核时间,财务审核, 财务审核时间, 备注, id,车间 as 车间编号,工序 as 工序编号 FROM dbo.工资_辊线 " & _
"where  提交 = '1' and 月='" & Replace(strDate, "'", "''") & "' and (职务 like '%3%' or 职务 like '%9%')"
                ' The localized cadre query keeps the same filters and changes only how the
                ' workshop, process and duty names are looked up.
                If g_CurrentCultureName <> "zh-CN" Then
                    strSql = "SELECT 月,( select top 1 isnull([" & g_CurrentCultureName & "],cDeptName)  as cDeptName from dbo.sb_Department where cDeptCode=车间 and cFeeType <> 'LB0005') as 车间," & _
                        "( select top 1 isnull([" & g_CurrentCultureName & "],cDeptName)  as cDeptName from dbo.sb_Department where cDeptCode=工序 and cFeeType <> 'LB0005') as 工序, 员工编号, 姓名, 类别," & _
                        " ( select top 1 isnull([" & g_CurrentCultureName & "],cText)  as cText from dbo.sb_NormalType where cCode=职务 and cType = 'EmpDuty') as 职务," & _
                        " 记工数, 生产支数, 其他记工, 上浮记工,工资定额, 支数, 线条, 层次, 记件工资, 满勤, 缺勤, 出勤, 返工罚款, 记条奖励," & _
                        "拼版记条罚款, 业务记条奖励, 补助, 车间奖罚, 返工支数, 返工率, 版费, 优惠,回款金额, 回款提成, 欠款, 欠款罚款, 工资系数," & _
                        " 学员工资, 生产工资, 质量工资,材料工资, 考试工资, 保密工资, 定置工资, 值班工资, 定置管理, 日常管理, 车间评价,其它工资," & _
                        " 公积金, 物业, 水费, 电费, 宽带费, 有线费, 暖气费, 个人所得税, 公司基数,个人基数, 公司保险, 个人保险, 应发工资, 实发工资," & _
                        " 提交, 提交时间, 经理审核,经理审核时间,财务审核, 财务审核时间, 备注, id,车间 as 车间编号,工序 as 工序编号 FROM dbo.工资_辊线 " & _
                        "where  提交 = '1' and 月='" & Replace(strDate, "'", "''") & "' and (职务 like '%3%' or 职务 like '%9%')"
                End If
            Else
                strSql = "SELECT 月," & _
                    "(select cDeptName from dbo.sb_Department where cDeptCode=车间 and cFeeType <> 'LB0005') as 车间," & _
                    "(select cDeptName from dbo.sb_Department where cDeptCode=工序 and cFeeType <> 'LB0005') as 工序," & _
                    " 员工编号,(select cPerFeature2 from sb_Person where cPerFeature1=员工编号) as 姓名, 类别, " & _
                    " (SELECT cText FROM sb_NormalType WHERE cType = 'EmpDuty' and cCode = 职务) as 职务," & _
                    " 记工数, 生产支数, 其他记工, 上浮记工,工资定额, 支数, 线条, 层次, 记件工资, 满勤, 缺勤," & _
                    " 出勤, 返工罚款, 记条奖励,拼版记条罚款, 业务记条奖励, 补助, 车间奖罚, 返工支数, 返工率," & _
                    " 版费, 优惠,回款金额, 回款提成, 欠款, 欠款罚款, 工资系数, 学员工资, 生产工资, 质量工资," & _
                    "材料工资, 考试工资, 保密工资, 定置工资, 值班工资, 定置管理, 日常管理, 车间评价,其它工资," & _
                    " 公积金, 物业, 水费, 电费, 宽带费, 有线费, 暖气费, 个人所得税, 公司基数, 个人基数, 公司保险," & _
                    " 个人保险, 应发工资, 实发工资, 提交, 提交时间, 经理审核, 经理审核时间, 财务审核, 财务审核时间," & _
                    " 备注, id,车间 as 车间编号,工序 as 工序编号 FROM dbo.工资_辊线 where 提交 = '1' and 车间='" & Replace(chejian, "'", "''") & "' and 月='" & Replace(strDate, "'", "''") & "' and (职务 not like '%3%' and 职务 not like '%9%')"
                If g_CurrentCultureName <> "zh-CN" Then
                    strSql = "SELECT 月,(select top 1 isnull ([" & g_CurrentCultureName & "],cDeptName)" & _
                        " as cDeptName from dbo.sb_Department where cDeptCode=车间 and cFeeType <> 'LB0005') as 车间," & _
                        "( select top 1 isnull([" & g_CurrentCultureName & "],cDeptName)  as cDeptName from dbo.sb_Department " & _
                        "where cDeptCode=工序 and cFeeType <> 'LB0005') as 工序, 员工编号, 姓名, 类别, ( select top 1 " & _
                        "isnull([" & g_CurrentCultureName & "],cText)  " & _
                        "as cText from dbo.sb_NormalType where cCode=职务 and cType = 'EmpDuty') as 职务, " & _
                        "记工数, 生产支数, 其他记工, 上浮记工,工资定额, 支数, 线条, 层次, 记件工资, 满勤, 缺勤," & _
                        " 出勤, 返工罚款, 记条奖励,拼版记条罚款, 业务记条奖励, 补助, 车间奖罚, 返工支数, 返工率," & _
                        " 版费, 优惠,回款金额, 回款提成, 欠款, 欠款罚款, 工资系数, 学员工资, 生产工资, 质量工资," & _
                        "材料工资, 考试工资, 保密工资, 定置工资, 值班工资, 定置管理, 日常管理, 车间评价,其它工资," & _
                        " 公积金, 物业, 水费, 电费, 宽带费, 有线费, 暖气费, 个人所得税, 公司基数, 个人基数, 公司保险," & _
                        " 个人保险, 应发工资, 实发工资, 提交, 提交时间, 经理审核, 经理审核时间, 财务审核, 财务审核时间," & _
                        " 备注, id,车间 as 车间编号,工序 as 工序编号 FROM dbo.工资_辊线 " & _
                        "where 提交 = '1' and 车间='" & Replace(chejian, "'", "''") & "' and 月='" & Replace(strDate, "'", "''") & "' and (职务 not like '%3%' and 职务 not  like '%9%')"
                End If
            End If
            Return g_Data.GetDataTable(strSql)
        Catch ex As Exception
            MsgBox(ex.Message)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' 干部一次带入参数
    ''' </summary>
    Public Function importParameter(ByVal currentTbl As DataTable, ByVal strDate As String) As DataTable
        ' Cadre import: fills the given table in place and returns that same table. Steps run in a
        ' fixed order: production wage, insurance, assessment settings, then the "车间主任" formulas.
        Dim intI As Integer
        Dim filterStartDate, filterEndDate As Date
        ' setDate receives the month string together with the two date variables. Those variables
        ' are then used as the range for every query below.
        setDate(strDate, filterStartDate, filterEndDate)
        Dim tbl As DataTable = queryGZ_GLSC(filterStartDate, filterEndDate)
        For intI = 0 To currentTbl.Rows.Count - 1
            If currentTbl.Rows(intI).RowState <> DataRowState.Deleted Then
                ' Each cadre's 生产工资 is the sum of 当日生产工资 over the queryGZ_GLSC rows whose 车间
                ' equals this row's 车间 value, so every cadre with the same 车间 gets the same total.
                ' Example: rows of 500 and 700 for a workshop give 1200. Deleted rows are skipped
                ' because reading fields of a deleted DataRow throws.
                currentTbl.Rows(intI)("生产工资") = GetNum(tbl.Compute("SUM(当日生产工资)", "车间='" & GetTxt(currentTbl.Rows(intI)("车间")) & "'"))
            End If
        Next
        computeBaoxian(currentTbl)
        ' Performance is computed here with its three filter arguments left empty. The
        ' two-argument useSetting then applies it, and useFormula runs last, after every input
        ' column has been filled.
        Dim jixiaoTbl As DataTable = computePerformance(filterStartDate, filterEndDate, "", "", "")
        useSetting(currentTbl, jixiaoTbl)
        useFormula(currentTbl, "车间主任")
        Return currentTbl
    End Function

    '*********工资二次带入******************
    Public Function importParameter(ByVal currentTbl As DataTable, ByVal chejian As String, ByVal strDate As String) As DataTable
        ' Second import for one workshop: writes work counts or sales figures, rework data and
        ' assessment items into currentTbl in place and returns it.
        Dim workCls As New ClsWork
        Dim perfmncCls As New ClsPerformance
        Dim gatherWorkTbl, gatherQuanlityTbl, jixiaoTbl As DataTable
        Dim intI As Integer
        Dim drNJ() As DataRow = Nothing, drGX() As DataRow, dr As DataRow, drs() As DataRow = Nothing
        Dim startDate, endDate As Date
        ' The date range comes from the machining-period helpers applied to the month string, not
        ' from setDate as in the cadre import.
        startDate = SingleMonthMachiningBeginDate(strDate)
        endDate = SingleMonthMachiningEndDate(strDate)
        '*****对于入库保险数据的计算****************************************
        computeBaoxian(currentTbl)

        '***********记工数、生产支数、其他记工*********************************
        If InStr(chejian, "005") > 0 Then
            ' Workshop codes containing "005" take the sales path, where figures are matched by
            ' person name rather than by employee ID. The names of all non-deleted rows are
            ' collected, duplicates included.
            Dim nameAl As New ArrayList
            For intI = 0 To currentTbl.Rows.Count - 1
                If currentTbl.Rows(intI).RowState <> DataRowState.Deleted Then nameAl.Add(GetTxt(currentTbl.Rows(intI)("姓名")))
            Next
            ' mergeTbl combines plate fees, discounts, collected funds and penalties for those
            ' names into one table, which is searched by 业务员 below.
            Dim tbl As DataTable = mergeTbl(nameAl, getBanFee(nameAl, startDate, endDate), getYouHui(nameAl, startDate, endDate), getFunds(nameAl, startDate, endDate), getPenalty(nameAl, startDate, endDate))
            Dim dr0 As DataRow
            Dim drTrue() As DataRow
            For intI = 0 To currentTbl.Rows.Count - 1
                dr0 = currentTbl.Rows(intI)
                If dr0.RowState = DataRowState.Deleted Then Continue For
                ' Quotes in the name are doubled to fit the Select filter syntax. Only the first
                ' matching row is used, and rows without a match keep their existing values.
                drTrue = tbl.Select("业务员='" & Replace(GetTxt(dr0("姓名")), "'", "''") & "'")
                If drTrue.Length > 0 Then
                    dr0("版费") = GetNum(drTrue(0)("版费"))
                    dr0("优惠") = GetNum(drTrue(0)("优惠"))
                    dr0("回款金额") = GetNum(drTrue(0)("回款金额"))
                    dr0("回款提成") = GetNum(drTrue(0)("回款提成"))
                    dr0("欠款") = drTrue(0)("欠款")
                    ' Arrears penalty = 欠款 × the rate executeRegular returns for this person and
                    ' the absolute arrears, rounded to 2 places. Example: 欠款 1000 with a rate of
                    ' 0.02 gives 20.00. Negative arrears give a negative penalty, because the
                    ' absolute value is used only in the rate lookup.
                    dr0("欠款罚款") = Math.Round(GetNum(dr0("欠款")) * executeRegular(GetTxt(dr0("姓名")), CSng(Math.Abs(GetNum(dr0("欠款")))), 1), 2)
                End If
            Next
        Else
            ' Other workshops use gatherWorks totals for the range. If it returns Nothing, no row
            ' is matched and all rows keep their values.
            gatherWorkTbl = workCls.gatherWorks(chejian, startDate, endDate, "", "")
            For intI = 0 To currentTbl.Rows.Count - 1
                dr = currentTbl.Rows(intI)
                If dr.RowState <> DataRowState.Deleted Then
                    If gatherWorkTbl IsNot Nothing Then
                        ' The match key depends on the workshop. "008" matches on employee ID
                        ' alone. "011" matches on employee and process, and only when the row has
                        ' a process. Every other workshop needs the employee, workshop and process
                        ' codes to agree.
                        If chejian = "008" Then
                            drs = gatherWorkTbl.Select("员工编号 = '" & GetTxt(dr("员工编号")) & "'")
                        ElseIf chejian = "011" Then
                            If dr("工序").ToString <> "" Then
                                drs = gatherWorkTbl.Select("员工编号 = '" & GetTxt(dr("员工编号")) & "' and 工序编号='" & GetTxt(dr("工序编号")) & "'")
                            Else
                                drs = Nothing
                            End If
                        Else
                            drs = gatherWorkTbl.Select("员工编号 = '" & GetTxt(dr("员工编号")) & "' and 车间编号='" & GetTxt(dr("车间编号")) & "' and  工序编号='" & GetTxt(dr("工序编号")) & "'")
                        End If
                    Else
                        drs = Nothing
                    End If
                    ' 记工数 comes from 记工合计 and 生产支数 from 生产支数, both rounded to 2 places. Columns
                    ' missing from currentTbl are skipped, and unmatched rows keep their old
                    ' values.
                    If currentTbl.Columns.Contains("记工数") Then
                        If drs IsNot Nothing AndAlso drs.Length > 0 Then
                            dr("记工数") = Math.Round(GetNum(drs(0)("记工合计")), 2)
                        End If
                    End If
                    If currentTbl.Columns.Contains("生产支数") AndAlso drs IsNot Nothing AndAlso drs.Length > 0 Then
                        dr("生产支数") = Math.Round(GetNum(drs(0)("生产支数")), 2)
                    End If
                    If currentTbl.Columns.Contains("其他记工") AndAlso drNJ IsNot Nothing AndAlso drNJ.Length > 0 Then
                        dr("其他记工") = Math.Round(GetNum(drNJ(0)("其他记工")), 2)
                    End If
                End If
            Next
        End If
        '***********返工支数、返工罚款、记条奖励*********************************
        gatherQuanlityTbl = gatherQuanlity(chejian, startDate, endDate, "", "")
        ' These performance results are limited to this workshop and feed useSetting below.
        jixiaoTbl = perfmncCls.computePerformance(startDate, endDate, chejian, "", "")
        If gatherQuanlityTbl IsNot Nothing Then
            For intI = 0 To gatherQuanlityTbl.Rows.Count - 1
                drGX = Nothing
                dr = gatherQuanlityTbl.Rows(intI)
                ' Select returns only non-deleted rows, and only the first row with this 员工编号 is
                ' updated. If one person has several quality records, the last one processed wins.
                ' People with no record keep their previous rework values.
                drGX = currentTbl.Select("员工编号='" & dr("责任人编号") & "'")
                If drGX.Length > 0 Then
                    drGX(0)("返工支数") = dr("出错支数")
                    drGX(0)("返工罚款") = dr("罚款")
                    drGX(0)("记条奖励") = dr("记条奖励")
                End If
            Next
        End If
        ' Settings and formulas run after all the figures above are in place. useFormula receives
        ' the workshop code here instead of "车间主任".
        useSetting(currentTbl, jixiaoTbl, chejian)
        useFormula(currentTbl, chejian)
        Return currentTbl
    End Function

    ''' <summary>
    ''' Copies assessment totals into wage columns as set by the workshop's entry in 工资考核对应表. The
    ''' entry is a ";"-separated list of "column=typeA+typeB" segments. For example, "车间奖罚=A+B"
    ''' builds the filter (考核类型='A' or 考核类型='B'), and each person's 车间奖罚 becomes the sum of 奖罚汇总
    ''' over matching rows with the same name and ID.
    ''' </summary>
    Private Sub useSetting(ByVal gongziTbl As DataTable, ByVal jixiaoTbl As DataTable, ByVal chejian As String)
        Dim strSql As String = "select 工资考核对应项 from 工资考核对应表 where 车间='" & Replace(chejian, "'", "''") & "'"
        Dim data As DataTable = g_Data.GetDataTable(strSql)
        ' With no configuration row or an empty value, the table is left untouched.
        If data.Rows.Count > 0 Then
            If GetTxt(data.Rows(0)("工资考核对应项")) = "" Then Exit Sub
            Dim tmpAl As ArrayList
            Dim settingTxt As String = GetTxt(data.Rows(0)("工资考核对应项"))
            Dim str As String
            Dim kouFaArr() As String, setingType() As String
            setingType = settingTxt.Split(";")
            For settingIdx = 0 To setingType.Length - 1
                tmpAl = New ArrayList
                ' Every segment must contain "="; otherwise index (1) is out of range and an
                ' exception is thrown. A trailing ";" also produces such an empty segment.
                Dim gzType As String = setingType(settingIdx).Split("=")(0)
                Dim kf As String = setingType(settingIdx).Split("=")(1)
                ' Each "+"-separated assessment type becomes one OR term inside the parentheses
                ' closed below. The full condition is then ANDed with the person match.
                kouFaArr = kf.Split("+")
                str = ""
                For kouFaIdx = 0 To kouFaArr.Length - 1
                    If str = "" Then
                        str = "(考核类型='" & kouFaArr(kouFaIdx) & "'"
                    Else
                        str &= " or 考核类型='" & kouFaArr(kouFaIdx) & "'"
                    End If
                Next
                str &= ")"
                For intI = 0 To gongziTbl.Rows.Count - 1
                    If gongziTbl.Rows(intI).RowState <> DataRowState.Deleted Then
                        ' tmpAl is reset for each segment, so only the first row with a given name
                        ' receives the sum. Later rows with the same name keep whatever the column
                        ' already held.
                        If Not tmpAl.Contains(GetTxt(gongziTbl.Rows(intI)("姓名"))) Then
                            tmpAl.Add(GetTxt(gongziTbl.Rows(intI)("姓名")))
                            gongziTbl.Rows(intI)(gzType) = jixiaoTbl.Compute("Sum(奖罚汇总)", str & " and 被考核人='" & Replace(GetTxt(gongziTbl.Rows(intI)("姓名")), "'", "''") & "' and 被考核人编号='" & GetTxt(gongziTbl.Rows(intI)("员工编号")) & "'")
                        End If
                        ' An explicit 0 is written wherever GetNum reads the cell as zero, so that
                        ' column always holds a number afterwards.
                        If GetNum(gongziTbl.Rows(intI)(gzType)) = 0 Then
                            gongziTbl.Rows(intI)(gzType) = 0
                        End If
                        ' 工资系数 is recomputed for every row, duplicates included. It defaults to 1
                        ' instead of 0 when the sum reads as zero.
                        If gzType = "工资系数" Then
                            gongziTbl.Rows(intI)(gzType) = jixiaoTbl.Compute("Sum(奖罚汇总)", str & " and 被考核人='" & Replace(GetTxt(gongziTbl.Rows(intI)("姓名")), "'", "''") & "' and 被考核人编号='" & GetTxt(gongziTbl.Rows(intI)("员工编号")) & "'")
                            If GetNum(gongziTbl.Rows(intI)(gzType)) = 0 Then
                                gongziTbl.Rows(intI)(gzType) = 1
                            End If
                        End If
                    End If
                Next
            Next
        End If
    End Sub
End Class
