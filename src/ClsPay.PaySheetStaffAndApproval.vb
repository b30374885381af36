' Builds the people lists and department trees that the workshop pay sheet screens use, and
' records the submit, manager-approval and finance-approval states of rows in 工资_辊线. getRenYuan
' merges the staff list from ClsPayRenYuan with everyone who logged work in the month, using
' getAllChejiansByNum to widen a workshop to all its descendant departments. getBuMenInfo returns
' one level of child departments. The private getallChejians and getAllEmployees recurse into each
' child, while addChejians and addEmPloyees grow a ByRef array. The approval methods either run
' UPDATE statements directly or edit the DataTable in memory and pass it to g_Data.updateDataset
' with a SELECT that fixes which rows it is saved against.
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.Data
Imports TELLEVAN.DataBase

Partial Public Class ClsPay


#Region "工资报表"
    ''' <summary>
    ''' 获得要统计的人员列表
    ''' </summary>
    ''' <param name="chejian"></param>
    Public Function getRenYuan(ByVal chejian As String, ByVal strdate As String) As ArrayList
        ' Returns the ClsPayRenYuan list for the workshop plus one extra entry, with 职务 "4", for
        ' each worker/process pair (or worker/workshop pair) in the month's work records that the
        ' list does not already hold. The result mixes the objects from getRenYuansNumAndName with
        ' basicInfo values.
        Dim renyuanArray As New ArrayList
        Dim i As Integer
        Dim j As Integer
        Dim rows As Integer
        Dim AllChejian() As ClsCheJianInfo = Nothing
        Dim totalList As New ArrayList
        Dim totalList2 As New ArrayList

        Dim dt As DataTable
        Dim deptFilter As String
        Dim sql As String
        Dim beginDate As DateTime
        Dim endDate As DateTime
        ' strdate picks the month. The window runs from just after beginDate up to and including
        ' endDate, because the filters below use > and <=.
        beginDate = SingleMonthMachiningBeginDate(strdate)
        endDate = SingleMonthMachiningEndDate(strdate)
        Dim separateLk As Integer = 0
        Dim s As String = "select * from 参数表 where 参数名称='是否将料库从机加工中分离'"
        Dim tdt As DataTable = g_Data.GetDataTable(s)
        ' A missing parameter row leaves separateLk at 0, so no separation is applied.
        If tdt.Rows.Count > 0 Then
            separateLk = CInt(TELLEVAN.DataBase.Tools.GetNum(tdt.Rows(0).Item("参数")))
        End If
        Dim payRenYuan As New ClsPayRenYuan
        ' 011 is handled by process within 记工_机加工, so the department tree is only needed for other
        ' workshops. AllChejian stays Nothing for 011, and also when the workshop has no child
        ' departments.
        If chejian <> "011" Then
            AllChejian = getAllChejiansByNum(chejian)
        End If
        totalList = payRenYuan.getRenYuansNumAndName(chejian)
        Dim table As String
        If chejian = "011" AndAlso separateLk <> 0 Then '车间一和车间二合并,添加了一个0、下面这部分是为了去掉"料库"
            i = 0
            rows = totalList.Count
            ' Entries are removed while walking the list. After RemoveAt the index steps back and
            ' the bound shrinks, so the item that slid into slot i is checked too. With codes
            ' 0115, 0116, 0116, 0117, both 0116 entries go and the list ends as 0115, 0117.
            Do While i <= rows - 1
                If totalList(i).thechejian = "0116" Then
                    totalList.RemoveAt(i)
                    rows -= 1
                    i -= 1
                End If
                i += 1
            Loop
        End If
        If totalList Is Nothing Then
        Else
            ' totalList2 holds only matching keys: the workshop or process code and the employee
            ' number, with name and 职务 blank and both bases zero. Rows from the work records are
            ' built in the same shape, so Contains matches on code and number alone.
            For i = 0 To totalList.Count - 1
                Dim blank As ClsPay.basicInfo
                blank.theName = ""
                blank.theChejian = CStr(totalList(i).theChejian)
                blank.theNum = CStr(totalList(i).theNum)
                blank.theZhiwu = ""
                blank.companyJishu = 0.0F
                blank.employeeJishu = 0.0F
                totalList2.Add(blank)
            Next
            Select Case chejian
                Case "011"
                    table = "记工_机加工"
                    Dim timeFilter As String
                    ' With separation on, work booked under process 0110 is left out here. The
                    ' 0110 case reads exactly that work, so each record falls into only one of the
                    ' two lists.
                    If separateLk <> 0 Then
                        timeFilter = " 输入时间 > '" & beginDate & "' and 输入时间 <= '" & endDate & "' and 工序<>'0110'"
                    Else
                        timeFilter = " 输入时间 > '" & beginDate & "' and 输入时间 <= '" & endDate & "'"
                    End If
                    sql = "select 员工编号, 姓名,工序  from " & table & " where " & timeFilter & " group by 员工编号,姓名,工序 "
                Case "0110"
                    table = "记工_机加工"
                    Dim timeFilter As String
                    ' Like the other branches, this uses > beginDate and <= endDate.
                    timeFilter = " 输入时间 > '" & beginDate & "' and 输入时间 <= '" & endDate & "'  and 工序='0110'"
                    sql = "select 员工编号, 姓名,工序  from " & table & " where " & timeFilter & " group by 员工编号,姓名,工序 "
                Case Else
                    table = "记工表"
                    ' Any other code reads 记工表 for the workshop itself or any of its descendants.
                    ' For example, workshop 02 with children 021 and 022 gives 车间='02' or 车间='021'
                    ' or 车间='022'.
                    Dim condition As String = "车间='" & Replace(chejian, "'", "''") & "'"
                    If AllChejian IsNot Nothing Then
                        condition += " or 车间='" + AllChejian(0).departmentNum + "'"
                        For j = 1 To AllChejian.Length - 1
                            condition += " or 车间='" + AllChejian(j).departmentNum + "'"
                        Next
                    End If
                    If condition = "" Then
                        deptFilter = " 时间 > '" & beginDate & "'and 时间 <= '" & endDate & "'"
                    Else
                        deptFilter = "(" & condition & ") and  时间 > '" & beginDate & "'and 时间 <= '" & endDate & "'"
                    End If
                    ' Grouping returns each employee/name/workshop/process combination once. One
                    ' person working two processes in the same workshop therefore yields two rows
                    ' that share a key below, and only the first is added.
                    sql = "select 员工编号,姓名,车间,工序 from " + table + " where " + deptFilter + " group by 姓名,员工编号,车间,工序 "
            End Select
            dt = g_Data.GetDataTable(sql)
            '*********************************查询结束
            Select Case chejian
                Case "011", "0110"
                    '在机加工表中查找
                    For i = 0 To dt.Rows.Count - 1
                        Dim newFr1 As basicInfo
                        newFr1.theName = ""
                        newFr1.theChejian = Tools.GetTxt(dt.Rows(i).Item("工序"))
                        newFr1.theNum = Tools.GetTxt(dt.Rows(i).Item("员工编号"))
                        newFr1.theZhiwu = ""
                        newFr1.companyJishu = 0
                        newFr1.employeeJishu = 0
                        If totalList2.Contains(newFr1) = False Then
                            ' The key is stored before the name and 职务 are filled in. It therefore
                            ' keeps the same blank-field shape as the seed keys, and a later
                            ' record with the same code and number is skipped.
                            totalList2.Add(newFr1)
                            newFr1.theNum = Tools.GetTxt(dt.Rows(i).Item("员工编号"))
                            newFr1.theName = Tools.GetTxt(dt.Rows(i).Item("姓名"))
                            newFr1.theChejian = Tools.GetTxt(dt.Rows(i).Item("工序"))
                            newFr1.theZhiwu = "4"

                            totalList.Add(newFr1)
                        End If
                    Next

                Case Else
                    '在记工表中查找
                    For i = 0 To dt.Rows.Count - 1
                        Dim newFr1 As basicInfo
                        newFr1.theName = ""
                        newFr1.theChejian = Tools.GetTxt(dt.Rows(i).Item("车间"))
                        newFr1.theNum = Tools.GetTxt(dt.Rows(i).Item("员工编号"))
                        newFr1.theZhiwu = ""
                        newFr1.companyJishu = 0
                        newFr1.employeeJishu = 0
                        If totalList2.Contains(newFr1) = False Then
                            totalList2.Add(newFr1)
                            newFr1.theNum = Tools.GetTxt(dt.Rows(i).Item("员工编号"))
                            newFr1.theName = Tools.GetTxt(dt.Rows(i).Item("姓名"))
                            newFr1.theChejian = Tools.GetTxt(dt.Rows(i).Item("车间"))
                            newFr1.theZhiwu = "4"
                            totalList.Add(newFr1)
                        End If

                    Next

            End Select
            renyuanArray = totalList
        End If
        ' When ClsPayRenYuan returned no list, an empty ArrayList comes back.
        Return renyuanArray
    End Function

    ''通过车间名称获取人员列表（车间一显示包括料库的人员)
    Public Function getRenYuan(ByVal chejian As String) As ArrayList

        Dim payRenYuan As New ClsPayRenYuan
        ' Returns only the ClsPayRenYuan list, with no work-record merge and no removal of 0116
        ' entries.
        Return payRenYuan.getRenYuansNumAndName(chejian)
    End Function

    Private Sub getallChejians(ByRef chejianArray As ClsCheJianInfo(), Optional ByVal chejianbh As String = "")
        Dim childDepts() As ClsCheJianInfo
        Dim chejian As ClsCheJianInfo
        ' Depth-first walk. The direct children of chejianbh are appended as one block, then each
        ' child is walked in turn. For root A with children B and C, and D under B, the array ends
        ' as B, C, D. A department with no children ends its branch.
        childDepts = getBuMenInfo(chejianbh)
        If childDepts.Length = 0 Then Return
        addChejians(chejianArray, childDepts)
        For Each chejian In childDepts
            getallChejians(chejianArray, chejian.departmentNum)
        Next
    End Sub

    '添加改部门下的所有车间
    Private Sub addChejians(ByRef theArray As ClsCheJianInfo(), ByVal newArray As ClsCheJianInfo())
        Dim i As Integer
        ' The first block becomes the array itself. Later blocks grow it with ReDim Preserve and
        ' are copied onto the tail; for example, 2 held plus 3 new resizes to 5 and fills slots 2
        ' to 4.
        If theArray Is Nothing Then
            theArray = newArray
        Else
            Dim length1 As Integer = theArray.Length
            Dim length2 As Integer = theArray.Length + (newArray.Length)
            ReDim Preserve theArray(length2 - 1)
            For i = length1 To length2 - 1
                theArray(i) = newArray(i - length1)
            Next i
        End If
    End Sub

#Region "******""根据部门编码获取下属所有车间列表(不含自己和自己的子部门)./"
    Public Function getBuMenInfo(Optional ByVal bumenNum As String = "") As ClsCheJianInfo()
        Dim subDeptTbl As DataTable = ClsEmployee.getAllSubBumenByNum(bumenNum)
        Dim theBumen As ClsCheJianInfo
        Dim i As Integer
        Dim theArray() As ClsCheJianInfo
        Dim bumenArray As New ArrayList
        If subDeptTbl Is Nothing Then
            Return Nothing
        End If
        For i = 0 To subDeptTbl.Rows.Count - 1
            Dim row As DataRow = subDeptTbl.Rows(i)
            If CInt(row.Item("iLevel")) <> 1 Then Continue For ' the children only: the callers recurse into them
            theBumen = New ClsCheJianInfo
            theBumen.departmentNum = CStr(row.Item("cDeptCode"))
            theBumen.departmentName = CStr(row.Item("cDeptName"))
            theBumen.feeType = CStr(row.Item("cFeeType"))
            bumenArray.Add(theBumen)
        Next
        ' With no level-1 rows, ReDim to -1 yields a zero-length array rather than Nothing. The
        ' recursive walkers stop when Length = 0.
        ReDim theArray(bumenArray.Count - 1)
        For i = 0 To bumenArray.Count - 1
            theArray(i) = CType(bumenArray(i), ClsCheJianInfo)
        Next
        Return theArray
    End Function
#End Region

#Region "**********根据部门编号获取子部门下的所有员工/"
    Public Function getAllRenYuans(Optional ByVal chejianBH As String = "") As ClsRenInformation()
        ' Starts from Nothing so that the first batch becomes the array.
        Dim totalArray As ClsRenInformation() = Nothing
        getAllEmployees(totalArray, chejianBH)
        Return totalArray
    End Function
    Private Sub getAllEmployees(ByRef renArray As ClsRenInformation(), Optional ByVal chejianBH As String = "")
        Dim childDepts() As ClsCheJianInfo
        Dim chejian As ClsCheJianInfo
        ' A department's own staff are added before its children are walked, so each department's
        ' people come ahead of its descendants' people.
        addEmPloyees(renArray, getEmployeeInforByCheJianBianH(chejianBH))
        childDepts = getBuMenInfo(chejianBH)
        If childDepts.Length = 0 Then Return
        For Each chejian In childDepts
            getAllEmployees(renArray, chejian.departmentNum)
        Next
    End Sub
    Private Sub addEmPloyees(ByRef theArray As ClsRenInformation(), ByVal newArray As ClsRenInformation())
        Dim i As Integer
        ' Same growth rule as addChejians: the first batch is taken as is, and later batches are
        ' appended with ReDim Preserve.
        If theArray Is Nothing Then
            theArray = newArray
        Else
            Dim length1 As Integer = theArray.Length
            Dim length2 As Integer = theArray.Length + (newArray.Length)
            ReDim Preserve theArray(length2 - 1)
            For i = length1 To length2 - 1
                theArray(i) = newArray(i - length1)
            Next i
        End If
    End Sub
#End Region

#Region "************/根据部门编号获取直属的所有员工基本信息/"
    Public Function getEmployeeInforByCheJianBianH(Optional ByVal chejianBH As String = "") As ClsRenInformation()
        Dim theListArray As New ArrayList
        Dim dtSun As DataTable = getEmployeeS(chejianBH)
        Dim theRenyuan As ClsRenInformation
        Dim theArray() As ClsRenInformation
        Dim i As Integer
        If dtSun Is Nothing Then
            Return Nothing
        End If
        ' Each sb_Person row maps to one ClsRenInformation from fixed cPerFeature columns. Text
        ' goes through Tools.GetTxt; the two bases and the basic salary go through Tools.GetNum
        ' and then CSng.
        For i = 0 To dtSun.Rows.Count - 1
            Dim row As DataRow = dtSun.Rows(i)
            theRenyuan = New ClsRenInformation
            theRenyuan.employeeNum = Tools.GetTxt(row.Item("cPerFeature1"))
            theRenyuan.employeeName = Tools.GetTxt(row.Item("cPerFeature2"))
            theRenyuan.employeeTelephone = Tools.GetTxt(row.Item("cPerFeature13"))
            theRenyuan.bumenName = Tools.GetTxt(row.Item("cPerFeature27"))
            theRenyuan.bumenNum = Tools.GetTxt(row.Item("cPerFeature28"))
            theRenyuan.employeeZhiWu = Tools.GetTxt(row.Item("cPerFeature29"))
            theRenyuan.companyJishu = CSng(Tools.GetNum(row.Item("cPerFeature38")))
            theRenyuan.employeeJishu = CSng(Tools.GetNum(row.Item("cPerFeature37")))

            theRenyuan.basicSalary = CSng(Tools.GetNum(row.Item("cPerFeature48")))
            theRenyuan.employeeState = Tools.GetTxt(row.Item("cPerFeature26"))
            theListArray.Add(theRenyuan)
        Next
        ' An empty query gives a zero-length array.
        ReDim theArray(theListArray.Count - 1)
        For i = 0 To theListArray.Count - 1
            theArray(i) = CType(theListArray(i), ClsRenInformation)
        Next
        Return theArray
    End Function

    Public Function getEmployeeS(Optional ByVal chejianBH As String = "") As DataTable
        ' Quotes are doubled first, then each comma becomes ',' so that a comma-separated list
        ' works in the IN clause: "01,02" becomes in( '01','02'). An empty code reads every row of
        ' sb_Person.
        chejianBH = chejianBH.Replace("'", "''").Replace(",", "','")
        Dim fcd As String
        If chejianBH = "" Then
            fcd = "select * from sb_Person"
        Else
            fcd = "select * from sb_person where cPerFeature28 in( '" & chejianBH & "')"
        End If
        Return g_Data.GetDataTable(fcd)
    End Function

#End Region

#Region "*******/传入员工编号，返回员工所属部门的基本信息/"
    Public Function getTheBuMenbyNum(ByVal theNum As String) As ClsCheJianInfo
        Dim bumen As ClsCheJianInfo = Nothing
        Dim fcd As String
        Dim theBumen As New ClsCheJianInfo
        Dim dt As DataTable
        ' The value is matched against cDeptCode, so a department code is expected. Nothing is
        ' returned when no department has it; otherwise only the first row is used.
        fcd = "select * from sb_Department where cDeptCode='" & Replace(theNum, "'", "''") & "'"
        dt = g_Data.GetDataTable(fcd)
        If dt.Rows.Count > 0 Then
            theBumen.departmentNum = Tools.GetTxt(dt.Rows(0).Item("cDeptCode"))
            theBumen.departmentName = Tools.GetTxt(dt.Rows(0).Item("cDeptName"))
            theBumen.departmentParentNum = Tools.GetTxt(dt.Rows(0).Item("cFaCode"))
            theBumen.feeType = Tools.GetTxt(dt.Rows(0).Item("cFeeType"))
            theBumen.solidNum = Tools.GetTxt(dt.Rows(0).Item("iEmployeeQty"))
            theBumen.workAbility = Tools.GetTxt(dt.Rows(0).Item("iLimit"))
            theBumen.jiagongAge = Tools.GetTxt(dt.Rows(0).Item("iZhQA"))
            theBumen.fangongAge = Tools.GetTxt(dt.Rows(0).Item("iZhQB"))
            bumen = theBumen
        End If
        Return bumen
    End Function
#End Region

#Region "************根据编号获取所有子部门，包括子子部门/"
    Public Function getAllChejiansByNum(Optional ByVal chejianBH As String = "") As ClsCheJianInfo()
        ' allBuMen stays Nothing when the department has no children, because getallChejians
        ' returns before adding anything. getRenYuan relies on that Nothing test.
        Dim allBuMen As ClsCheJianInfo() = Nothing

        getallChejians(allBuMen, chejianBH)

        Return allBuMen

    End Function
#End Region

#Region "************根据车间名称获取它下属的所有车间，包括子部门      针对车间的，一般水平"

    Public Function getAllChejiansByName(ByVal chejianName As String) As ClsCheJianInfo()
        Dim allBuMen As ClsCheJianInfo() = Nothing
        ' The first matching row's cDeptCode is the root. Its descendants are returned, not the
        ' department itself, and Nothing comes back when no row matches or there are no children.
        If ClsEmployee.getAllBumenByNum(chejianName).Rows.Count = 0 Then
            Return Nothing
        End If
        Dim str As String = CStr(ClsEmployee.getAllBumenByNum(chejianName).Rows(0).Item("cDeptCode"))
        If str Is Nothing Then
        Else
            getallChejians(allBuMen, str)
        End If

        Return allBuMen

    End Function
#End Region

#Region "*/保存时更新"


    '经理审核车间工资报表
    Public Function auditingGzBB(ByVal currentTbl As DataTable, ByVal chejian As String, ByVal riqi As String) As Boolean
        Dim returnVlaue As Boolean
        Dim i As Integer
        Dim s As String
        ' The server's clock stamps the approval, and every statement carries the same time.
        Dim shijian As DateTime = ClsCommon.GetServerTime
        Dim GzBBList As New ArrayList
        For i = 0 To currentTbl.Rows.Count - 1
            ' 高层管理 selects the month's rows whose 职务 contains 3 or 9, in any workshop. Any other
            ' name selects that workshop's rows without them, so the two scopes do not overlap.
            ' The text does not depend on the row, so the same statement is queued once per table
            ' row.
            If chejian = "高层管理" Then
                s = "update   工资_辊线 set[经理审核]=1,[经理审核时间]='" & shijian & "'  where  月='" & Replace(riqi, "'", "''") & "' and (职务 like '%3%' or 职务 like '%9%')"
            Else
                s = "update  工资_辊线 set[经理审核]=1,[经理审核时间]='" & shijian & "' where 车间='" & Replace(chejian, "'", "''") & "' and 月='" & Replace(riqi, "'", "''") & "' and (职务 not like '%3%' and  职务 not like '%9%')"
            End If
            GzBBList.Add(s)
        Next
        Try
            ' The result of ExecuteNonQueryMulti is returned. An exception shows a message box and
            ' leaves the result False.
            returnVlaue = g_Data.ExecuteNonQueryMulti(GzBBList)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Return returnVlaue
    End Function
    ''' <summary>
    ''' 财务审核
    ''' </summary>
    ''' <param name="currentTbl"></param>
    ''' <param name="chejian"></param>
    ''' <param name="riqi"></param>
    ''' <returns></returns>
    Public Function auditingGzBB_F(ByVal currentTbl As DataTable, ByVal chejian As ArrayList, ByVal riqi As String) As Boolean
        Dim returnVlaue As Boolean
        Dim i As Integer
        Dim s As String
        Dim shijian As DateTime = ClsCommon.GetServerTime
        ' The finance flag and time are set on the in-memory rows first. Nothing reaches the
        ' database until updateDataset runs below.
        For i = 0 To currentTbl.Rows.Count - 1
            Dim thedr As DataRow
            thedr = currentTbl.Rows(i)
            thedr.Item("财务审核") = 1
            thedr.Item("财务审核时间") = shijian
        Next
        Try
            For i = 0 To chejian.Count - 1
                ' For each workshop code, the SELECT names that month's submitted rows (提交=1)
                ' whose 职务 is neither exactly 3 nor 9. It has the table's columns, with 车间, 工序 and
                ' 职务 shown as names and the codes kept as 车间编号 and 工序编号.
                s = "SELECT 月,(select cDeptName from dbo.sb_Department where cDeptCode=车间 and cFeeType = 'LB0005') as 车间,(select cDeptName from dbo.sb_Department where cDeptCode=工序) as 工序, 员工编号, 姓名, 类别, (SELECT cText FROM sb_NormalType WHERE cType = 'EmpDuty' and cCode = 职务) as 职务, 记工数, 生产支数, 其他记工, 上浮记工,工资定额, 支数, 线条, 层次, 记件工资, 满勤, 缺勤, 出勤, 返工罚款, 记条奖励,拼版记条罚款, 业务记条奖励, 补助, 车间奖罚, 返工支数, 返工率, 版费, 优惠,回款金额, 回款提成, 欠款, 欠款罚款, 工资系数, 学员工资, 生产工资, 质量工资,材料工资, 考试工资, 保密工资, 定置工资, 值班工资, 定置管理, 日常管理, 车间评价,其它工资, 公积金, 物业, 水费, 电费, 宽带费, 有线费, 暖气费, 个人所得税, 公司基数, 个人基数, 公司保险, 个人保险, 应发工资, 实发工资, 提交, 提交时间, 经理审核, 经理审核时间, 财务审核, 财务审核时间, 备注, id,车间 as 车间编号,工序 as 工序编号 FROM dbo.工资_辊线 where 车间='" & Replace(Convert.ToString(chejian(i)), "'", "''") & "' and 月='" & Replace(riqi, "'", "''") & "' and (职务 <> '3' and 职务 <> '9') and 提交=1"
                ' Outside zh-CN, names come from the sb_Department or sb_NormalType column named
                ' after the culture. When that column is null, they fall back to the Chinese name.
                If g_CurrentCultureName <> "zh-CN" Then
                    s = "SELECT 月,(select top 1 isnull ([" & g_CurrentCultureName & "],cDeptName) as cDeptName from dbo.sb_Department where cDeptCode=车间 and cFeeType = 'LB0005') as 车间,( select top 1 isnull([" & g_CurrentCultureName & "],cDeptName)  as cDeptName from dbo.sb_Department where cDeptCode=工序 ) as 工序, 员工编号, 姓名, 类别, ( select top 1 isnull([" & g_CurrentCultureName & "],cText)  as cText from dbo.sb_NormalType where cCode=职务 and cType = 'EmpDuty') as 职务, 记工数, 生产支数, 其他记工, 上浮记工,工资定额, 支数, 线条, 层次, 记件工资, 满勤, 缺勤, 出勤, 返工罚款, 记条奖励,拼版记条罚款, 业务记条奖励, 补助, 车间奖罚, 返工支数, 返工率, 版费, 优惠,回款金额, 回款提成, 欠款, 欠款罚款, 工资系数, 学员工资, 生产工资, 质量工资,材料工资, 考试工资, 保密工资, 定置工资, 值班工资, 定置管理, 日常管理, 车间评价,其它工资, 公积金, 物业, 水费, 电费, 宽带费, 有线费, 暖气费, 个人所得税, 公司基数, 个人基数, 公司保险, 个人保险, 应发工资, 实发工资, 提交, 提交时间, 经理审核, 经理审核时间, 财务审核, 财务审核时间, 备注, id,车间 as 车间编号,工序 as 工序编号 FROM dbo.工资_辊线 where 车间='" & Replace(Convert.ToString(chejian(i)), "'", "''") & "' and 月='" & Replace(riqi, "'", "''") & "' and (职务 <> '3' and 职务 <> '9') and 提交=1"

                End If
                g_Data.updateDataset(currentTbl, s)
            Next

            ' True is returned once every workshop has been saved. An exception shows a message
            ' and returns False.
            Return True
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Return returnVlaue
    End Function
    '经理审核车间工资报表
    Public Function auditingGzBB(ByVal currentTbl As DataTable, ByVal chejian As ArrayList, ByVal riqi As String) As Boolean
        Dim returnVlaue As Boolean
        Dim i As Integer
        Dim s As String
        Dim GzBBList As New ArrayList
        Dim shijian As DateTime = ClsCommon.GetServerTime
        ' AcceptChanges clears pending edits and drops rows marked deleted, so reading Item("id")
        ' below cannot hit a deleted row. Rows dropped this way are not approved.
        currentTbl.AcceptChanges()
        For i = 0 To currentTbl.Rows.Count - 1
            ' Each row is approved by its id, with one statement per row.
            s = "update 工资_辊线 set 经理审核 = 1 , 经理审核时间 = '" & shijian & "' where [id]='" & currentTbl.Rows(i).Item("id") & "'"
            GzBBList.Add(s)
        Next
        Try
            g_Data.ExecuteNonQueryMulti(GzBBList)
            ' True follows any call that completes, whatever value ExecuteNonQueryMulti returns.
            returnVlaue = True
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Return returnVlaue
    End Function
    Public Function rereferGzBb(ByVal currentTbl As DataTable, ByVal chejian As String, ByVal riqi As String) As Boolean
        Dim returnVlaue As Boolean
        Dim i As Integer
        Dim s As String
        ' Clears submission and both approvals, along with their times, so the sheet returns to
        ' the unsubmitted state and must be submitted and approved again.
        For i = 0 To currentTbl.Rows.Count - 1
            Dim dr As DataRow
            dr = currentTbl.Rows(i)
            dr.Item("提交") = 0
            dr.Item("经理审核") = 0
            dr.Item("财务审核") = 0
            dr.Item("提交时间") = DBNull.Value
            dr.Item("经理审核时间") = DBNull.Value
            dr.Item("财务审核时间") = DBNull.Value
        Next
        ' The SELECT uses the same scope split as the manager approval: 高层管理 covers 职务 containing
        ' 3 or 9, and any other name covers that workshop without them.
        If chejian = "高层管理" Then
            s = "select * from 工资_辊线 where 月='" & Replace(riqi, "'", "''") & "' and (职务 like '%3%' or 职务 like '%9%')"
        Else
            s = "select * from 工资_辊线 where 车间='" & Replace(chejian, "'", "''") & "' and 月='" & Replace(riqi, "'", "''") & "' and (职务 not like '%3%' and  职务 not like '%9%')"
        End If
        Try
            g_Data.updateDataset(currentTbl, s)
            returnVlaue = True
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Return returnVlaue
    End Function
#End Region

#End Region
End Class
