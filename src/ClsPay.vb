' Reads and writes payroll settings and submitted roll-line wage rows through the shared g_Data
' helper. Every query is built as text, with single quotes in the arguments doubled. getChejians
' and setChejians both run the same lookup on 工资车间设定表, keyed by the responsible person's number.
' setChejians then edits or adds that row and sends the table back through g_Data.updateDataset on
' the caller's SqlCommand. showGz returns one month's submitted 工资_辊线 rows, with a separate query
' for management cadre and culture-specific name columns outside zh-CN.
Imports System.Data
Imports System.Data.SqlClient

Partial Public Class ClsPay

    Sub New()
        ' Column list for detail queries. Assessee department names are looked up only under fee
        ' type 'LB0005'. Process names are looked up without a fee-type filter.
        detailItems = " 日期, 考核类型, 考核摘要, 考核人编号, 奖罚, 被考核人, 被考核人编号,(select cDeptName from dbo.sb_Department where cDeptCode=被考核人部门 and cFeeType = 'LB0005') as 被考核人部门, (select cDeptName from dbo.sb_Department where cDeptCode=被考核人工序 ) as 被考核人工序 "
    End Sub
    Private detailItems As String

    Public Function getChejians(ByVal theNum As String) As String
        ' Doubling quotes keeps the number inside the SQL literal, so an input of A'1 is sent as
        ' 'A''1'.
        Dim str As String = "select * from 工资车间设定表 where 负责人编号='" & Replace(theNum, "'", "''") & "'"
        Dim dt As DataTable = g_Data.GetDataTable(str)
        If dt.Rows.Count > 0 Then
            ' Only the first matching row is read, even if several rows share the same number.
            getChejians = TELLEVAN.DataBase.Tools.GetTxt(dt.Rows(0)("负责车间"))
        Else
            ' An empty string means no workshops are set for this person.
            getChejians = ""
        End If
    End Function

    Public Function setChejians(ByVal cmd As SqlCommand, ByVal theNum As String, ByVal thePrinciple As String, ByVal theChejians As String) As Boolean
        Dim str As String = "select * from 工资车间设定表 where 负责人编号='" & Replace(theNum, "'", "''") & "'"
        ' Uses the same select text as getChejians, because str is later passed to updateDataset
        ' with this table.
        Dim dt As DataTable = g_Data.GetDataTable(str)
        If dt.Rows.Count > 0 Then
            ' An existing row only has its workshop list changed. Its stored 负责人 is kept even if
            ' thePrinciple differs.
            dt.Rows(0)("负责车间") = theChejians
        Else
            Dim dr As DataRow = dt.NewRow
            dr("负责人编号") = theNum
            dr("负责人") = thePrinciple
            dr("负责车间") = theChejians
            dt.Rows.Add(dr)
        End If
        ' The caller supplies cmd, so the write runs on whatever connection that command carries.
        g_Data.updateDataset(cmd, dt, str)
        ' Returns True whenever updateDataset returns without throwing.
        Return True
    End Function

    Public Function showGz(ByVal chejian As String, ByVal strDate As String) As DataTable
        Try
            Dim str As String
            ' The value 管理干部 selects rows from every workshop whose duty code contains 3 or 9. Any
            ' other value filters to that workshop and excludes those codes, so the two views of a
            ' month do not overlap.
            If chejian = "管理干部" Then
                str = "SELECT 月,(select cDeptName from dbo.sb_Department where cDeptCode=车间 and cFeeType <> 'LB0005') as 车间, (select cDeptName from dbo.sb_Department where cDeptCode=工序 and cFeeType <> 'LB0005') as 工序, 员工编号, (select cPerFeature2 from sb_Person where cPerFeature1=员工编号) 姓名, 类别,  (SELECT cText FROM sb_NormalType WHERE cType = 'EmpDuty' and cCode = 职务) as 职务, 记工数, 生产支数, 其他记工, 上浮记工,工资定额, 支数, 线条, 层次, 记件工资, 满勤, 缺勤, 出勤, 返工罚款, 记条奖励,拼版记条罚款, 业务记条奖励, 补助, 车间奖罚, 返工支数, 返工率, 版费, 优惠,回款金额, 回款提成, 欠款, 欠款罚款, 工资系数, 学员工资, 生产工资, 质量工资,材料工资, 考试工资, 保密工资, 定置工资, 值班工资, 定置管理, 日常管理, 车间评价,其它工资, 公积金, 物业, 水费, 电费, 宽带费, 有线费, 暖气费, 个人所得税, 公司基数,个人基数, 公司保险, 个人保险, 应发工资, 实发工资, 提交, 提交时间, 经理审核,经理审核时间,财务审核, 财务审核时间, 备注, id,车间 as 车间编号,工序 as 工序编号,职务 as 职务编号,非生产工资  FROM dbo.工资_辊线 where  月='" & Replace(strDate, "'", "''") & "' and (职务 like '%3%' or 职务 like '%9%')  and 提交=1"
                If g_CurrentCultureName <> "zh-CN" Then
                    ' The culture name is used as a bracketed column name. isnull falls back to
                    ' the Chinese name when no translation is stored, and top 1 keeps each
                    ' subquery to one value. 姓名 is read from the wage table here instead of from
                    ' sb_Person.
                    str = "SELECT 月,( select top 1 isnull([" & g_CurrentCultureName & "],cDeptName)  as cDeptName from dbo.sb_Department where cDeptCode=车间 and cFeeType <> 'LB0005') as 车间, ( select top 1 isnull([" & g_CurrentCultureName & "],cDeptName)  as cDeptName from dbo.sb_Department where cDeptCode=工序 and cFeeType <> 'LB0005') as 工序, 员工编号, 姓名, 类别, ( select top 1 isnull([" & g_CurrentCultureName & "],cText)  as cText from dbo.sb_NormalType where cCode=职务 and cType = 'EmpDuty') as 职务, 记工数, 生产支数, 其他记工, 上浮记工,工资定额, 支数, 线条, 层次, 记件工资, 满勤, 缺勤, 出勤, 返工罚款, 记条奖励,拼版记条罚款, 业务记条奖励, 补助, 车间奖罚, 返工支数, 返工率, 版费, 优惠,回款金额, 回款提成, 欠款, 欠款罚款, 工资系数, 学员工资, 生产工资, 质量工资,材料工资, 考试工资, 保密工资, 定置工资, 值班工资, 定置管理, 日常管理, 车间评价,其它工资, 公积金, 物业, 水费, 电费, 宽带费, 有线费, 暖气费, 个人所得税, 公司基数,个人基数, 公司保险, 个人保险, 应发工资, 实发工资, 提交, 提交时间, 经理审核,经理审核时间,财务审核, 财务审核时间, 备注, id,车间 as 车间编号,工序 as 工序编号,职务 as 职务编号,非生产工资 FROM dbo.工资_辊线 where  月='" & Replace(strDate, "'", "''") & "' and (职务 like '%3%' or 职务 like '%9%')  and 提交=1"
                End If
            Else
                str = "SELECT 月,(select cDeptName from dbo.sb_Department where cDeptCode=车间 and cFeeType <> 'LB0005') as 车间,(select cDeptName from dbo.sb_Department where cDeptCode=工序 and cFeeType <> 'LB0005') as 工序, 员工编号, (select cPerFeature2 from sb_Person where cPerFeature1=员工编号) 姓名, 类别, (SELECT cText FROM sb_NormalType WHERE cType = 'EmpDuty' and cCode = 职务) as 职务, 记工数, 生产支数, 其他记工, 上浮记工,工资定额, 支数, 线条, 层次, 记件工资, 满勤, 缺勤, 出勤, 返工罚款, 记条奖励,拼版记条罚款, 业务记条奖励, 补助, 车间奖罚, 返工支数, 返工率, 版费, 优惠,回款金额, 回款提成, 欠款, 欠款罚款, 工资系数, 学员工资, 生产工资, 质量工资,材料工资, 考试工资, 保密工资, 定置工资, 值班工资, 定置管理, 日常管理, 车间评价,其它工资, 公积金, 物业, 水费, 电费, 宽带费, 有线费, 暖气费, 个人所得税, 公司基数, 个人基数, 公司保险, 个人保险, 应发工资, 实发工资, 提交, 提交时间, 经理审核, 经理审核时间, 财务审核, 财务审核时间, 备注, id,车间 as 车间编号,工序 as 工序编号,职务 as 职务编号,非生产工资 FROM dbo.工资_辊线 where 车间='" & Replace(chejian, "'", "''") & "' and 月='" & Replace(strDate, "'", "''") & "' and (职务 not like '%3%' and  职务 not like '%9%') and 提交=1"
                If g_CurrentCultureName <> "zh-CN" Then
                    str = "SELECT 月,(select top 1 isnull ([" & g_CurrentCultureName & "],cDeptName) as cDeptName from dbo.sb_Department where cDeptCode=车间 and cFeeType <> 'LB0005') as 车间,( select top 1 isnull([" & g_CurrentCultureName & "],cDeptName)  as cDeptName from dbo.sb_Department where cDeptCode=工序 and cFeeType <> 'LB0005') as 工序, 员工编号, 姓名, 类别, ( select top 1 isnull([" & g_CurrentCultureName & "],cText)  as cText from dbo.sb_NormalType where cCode=职务 and cType = 'EmpDuty') as 职务, 记工数, 生产支数, 其他记工, 上浮记工,工资定额, 支数, 线条, 层次, 记件工资, 满勤, 缺勤, 出勤, 返工罚款, 记条奖励,拼版记条罚款, 业务记条奖励, 补助, 车间奖罚, 返工支数, 返工率, 版费, 优惠,回款金额, 回款提成, 欠款, 欠款罚款, 工资系数, 学员工资, 生产工资, 质量工资,材料工资, 考试工资, 保密工资, 定置工资, 值班工资, 定置管理, 日常管理, 车间评价,其它工资, 公积金, 物业, 水费, 电费, 宽带费, 有线费, 暖气费, 个人所得税, 公司基数, 个人基数, 公司保险, 个人保险, 应发工资, 实发工资, 提交, 提交时间, 经理审核, 经理审核时间, 财务审核, 财务审核时间, 备注, id,车间 as 车间编号,工序 as 工序编号,职务 as 职务编号,非生产工资 FROM dbo.工资_辊线 where 车间='" & Replace(chejian, "'", "''") & "' and 月='" & Replace(strDate, "'", "''") & "' and (职务 not  like '%3%' and 职务 not  like '%9%') and 提交=1"
                End If
            End If
            ' Only rows with 提交=1 are returned, so unsubmitted wages never appear.
            Return g_Data.GetDataTable(str)
        Catch ex As Exception
            ' A failure is shown in a message box and Nothing is returned, so callers must check
            ' for Nothing before using the table.
            MsgBox(ex.Message)
            Return Nothing
        End Try
    End Function

End Class
