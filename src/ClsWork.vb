' Builds SQL SELECT statements for work-record tables, runs them through g_Data, and rolls the
' detail rows up into one total row per worker. A department code picks the table and column list:
' 记工_机加工 for machining, 生产_产品资料主表 for design, and 记工表 for any other department together with its
' sub-departments. The job-number overload of getSql takes a department name for machining and
' design instead. queryWorks calls getSql and keeps its latest result in detailTbl. gatherWorks
' calls queryWorks, collects distinct workers as basicInfo values, and sums 支数 and 记工合计 per worker
' with DataTable.Compute. It repeats the same department-code checks as getSql, so the codes used
' in both must stay in step.
Imports TELLEVAN.DataBase.DB
Imports TELLEVAN.DataBase.Tools
Imports System.Data.SqlClient
Imports TELLEVAN.DataBase

Public Class ClsWork
#Region "自定义结构"

    ''' <summary>
    ''' Identifies one worker as seen in a detail row. gatherWorks de-duplicates on whole structure
    ''' values, so every field takes part in equality, including the two Single fields it never sets
    ''' and which therefore stay 0.
    ''' </summary>
    Public Structure basicInfo
        Public theNum As String
        Public theName As String
        ''' <summary>
        ''' Holds the department name for most departments, but the process (工序) name for machining
        ''' rows. gatherWorks filters its Compute sums on this value.
        ''' </summary>
        Public theChejian As String
        Public theChejianNum As String
        Public theZhiwu As String
        Public companyJishu As Single
        Public employeeJishu As Single
    End Structure
#End Region

    Public Shared mulnum As Integer
    Public chejian As String
    ''' <summary>
    ''' Overwritten by each queryWorks call, so it holds only the table from whichever query ran
    ''' last.
    ''' </summary>
    Public detailTbl As System.Data.DataTable
    Public statTbl As System.Data.DataTable

#Region "字符常量"
    ''' <summary>
    ''' Column list for 记工_机加工. The two subqueries swap the 车间 and 工序 codes for names from
    ''' sb_Department, skipping fee type LB0005, while the raw codes come back again as 车间编号 and
    ''' 工序编号 so callers get both.
    ''' </summary>
    Private Const item1 As String = "版类, 材料, " &
                " 版号,(select cDeptName from dbo.sb_Department where cDeptCode=车间 and cFeeType <> 'LB0005') as 车间," &
                " 支数, 记工数, 定额, 工资, 版长, 周长, 返工标志,记工数,记工支数," &
                "折算支数, 记工比例, 折合系数, 公司上浮, 车间上浮,特急上浮, 记工序号, " &
                "计划时间, 输入时间,误期原因, " &
                "(select cDeptName from dbo.sb_Department where cDeptCode=工序 and cFeeType <> 'LB0005') as  工序 , " &
                "姓名,员工编号, 记工合计, 备注, id, 车间 as 车间编号, 工序 as 工序编号"
    ''' <summary>
    ''' Column list for 记工表, with the same code-to-name swap as item1. 姓名 is looked up from
    ''' sb_Person by matching cPerFeature1 to 员工编号.
    ''' </summary>
    Private Const item2 As String = " 版号, 序号, (select cDeptName from dbo.sb_Department where cDeptCode=车间 and cFeeType <> 'LB0005') as 车间, " &
                        "(select cDeptName from dbo.sb_Department where cDeptCode=工序 and cFeeType <> 'LB0005') as  工序, " &
                        "小组, 员工编号, (select cPerFeature2 from sb_Person where cPerFeature1=员工编号) as 姓名, 支数, 票类型, 记工数,折算支数, " &
                        "折合系数,记工系数, 公司上浮, 车间上浮, 特急上浮,记工合计, 计划时间, 时间, " &
                        "误期原因, 备注, id, 返工,返工支数, 提档次数, 多品种, 车间 as 车间编号, 工序 as 工序编号"
    ''' <summary>
    ''' Column list for the design table. 支数 is aliased as 记工合计 so gatherWorks can sum the same
    ''' column name for design rows as for the others.
    ''' </summary>
    Private Const item3 As String = "版号, 版长, 周长,支数 as 记工合计, 折合支数, 客户名称, 版类, 接稿日期, 设计人"
#End Region

    ''' <summary>
    ''' Chooses the table, columns and WHERE clause from the department code. The dates are joined
    ''' into the text through VB's Date-to-String conversion, so the server has to parse that
    ''' format.
    ''' </summary>
    Public Function getSql(ByVal chejian As String, ByVal startDate As Date, ByVal endDate As Date) As String
        Dim theItem, theTbl, timeRange As String
        Dim bumenTbl As System.Data.DataTable = Nothing
        Dim rowNum As Integer
        Select Case chejian
            ' 011 selects all machining rows of that department. 0110 is treated as a process
            ' inside 011, so it gets: where 车间='011' and 工序='0110' and 输入时间 between the two dates.
            Case "011", "0110"
                theTbl = "记工_机加工"
                timeRange = " 输入时间 between '" & startDate & "' and '" & endDate & "' "
                theItem = item1
                getSql = "select " & theItem & " from " & theTbl & " where 车间='" & chejian &
                                "' and " & timeRange
                If chejian = "0110" Then
                    getSql = "select " & theItem & " from " & theTbl & " where 车间='011' and " &
                                "工序='0110' and " & timeRange
                End If
            ' Design rows are filtered only by 接稿日期 and a non-blank 设计人; the department code does
            ' not enter the query.
            Case "008"
                theTbl = "生产_产品资料主表"
                timeRange = "接稿日期 between '" & startDate & "' and '" & endDate &
                            "' and 设计人 is not null and rtrim(ltrim(设计人))<>''"
                theItem = item3
                getSql = "select " & theItem & " from " & theTbl & " where " & timeRange
            Case Else
                theTbl = "记工表"
                ' Starts from the department itself, with single quotes doubled, and then ORs in
                ' each sub-department code.
                Dim staff As String = "车间='" & Replace(chejian, "'", "''") & "'"
                ' When the lookup returns no rows, bumenTbl stays Nothing and only the
                ' department's own code is used. For example, 005 with sub-departments 0051 and
                ' 0052 yields (车间='005' or 车间='0051' or 车间='0052') and 时间 between the two dates.
                If ClsEmployee.getAllSubBumenByNum(chejian).Rows.Count <> 0 Then
                    bumenTbl = ClsEmployee.getAllSubBumenByNum(chejian)
                End If
                If bumenTbl IsNot Nothing Then
                    staff = staff + (" or 车间='" & bumenTbl.Rows(0).Item("cDeptCode") & "'")
                    For rowNum = 1 To bumenTbl.Rows.Count - 1
                        staff = staff + (" or 车间='" & bumenTbl.Rows(rowNum).Item("cDeptCode") & "'")
                    Next
                End If
                If staff = "" Then
                    timeRange = " 时间 between '" & startDate & "'and '" & endDate & "'"
                Else
                    ' The parentheses keep the OR chain from binding with the date condition.
                    timeRange = "(" & staff & ") and  时间 between '" & startDate & "'and '" & endDate & "'"
                End If
                theItem = item2
                getSql = "select " & theItem & " from " & theTbl & " where " & timeRange
        End Select
    End Function


    ''' <summary>
    ''' Uses the same table choices, keyed by job number 版号, but the department arrives as a name
    ''' for machining and design and as a code otherwise. The job number has its single quotes
    ''' doubled before it is embedded.
    ''' </summary>
    Public Function getSql(ByVal chejian As String, ByVal banhao As String) As String
        Dim theItem, theTbl, banhaoStaff, staffWhere As String
        Dim bumenTbl As System.Data.DataTable
        Dim rowNum As Integer
        Select Case chejian
            Case "机加工"
                theTbl = "记工_机加工"
                banhaoStaff = " 版号='" & Replace(banhao, "'", "''") & "'"
                theItem = item1
                ' Machining is fixed to department 011, whatever the process.
                getSql = "select " & theItem & " from " & theTbl & " where 车间='011'" &
                                " and " & banhaoStaff
            Case "设计部"
                theTbl = "生产_产品资料主表"
                banhaoStaff = " 版号='" & Replace(banhao, "'", "''") & "'"
                theItem = item3
                getSql = "select " & theItem & " from " & theTbl & " where " & banhaoStaff
            Case Else
                theTbl = "记工表"
                staffWhere = "车间='" & Replace(chejian, "'", "''") & "'"
                ' Uses getAllBumenByNum rather than the sub-department lookup of the date
                ' overload. Rows is read directly, so the call is expected to return a table, not
                ' Nothing.
                bumenTbl = ClsEmployee.getAllBumenByNum(chejian)
                If bumenTbl.Rows.Count > 0 Then
                    staffWhere = staffWhere + (" or 车间='" & bumenTbl.Rows(0).Item("cDeptCode") & "'")
                    For rowNum = 1 To bumenTbl.Rows.Count - 1
                        staffWhere = staffWhere + (" or 车间='" & bumenTbl.Rows(rowNum).Item("cDeptCode") & "'")
                    Next
                End If
                If staffWhere = "" Then
                    banhaoStaff = " 版号='" & Replace(banhao, "'", "''") & "'"
                Else
                    banhaoStaff = "(" & staffWhere & ") and  版号='" & Replace(banhao, "'", "''") & "'"
                End If
                theItem = item2
                getSql = "select " & theItem & " from " & theTbl & " where " & banhaoStaff
        End Select
    End Function

    ''' <summary>
    ''' Runs the date-range statement through g_Data, stores the table in detailTbl and returns it.
    ''' An empty statement returns Nothing and leaves detailTbl unchanged.
    ''' </summary>
    Public Function queryWorks(ByVal chejian As String, ByVal startDate As Date, ByVal endDate As Date) As System.Data.DataTable
        Dim sqlstr As String
        sqlstr = getSql(chejian, startDate, endDate)
        If sqlstr <> "" Then
            detailTbl = g_Data.GetDataTable(sqlstr)
            Return detailTbl
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Job-number counterpart of the method above. Both overloads share detailTbl.
    ''' </summary>
    Public Function queryWorks(ByVal chejian As String, ByVal banhao As String) As System.Data.DataTable
        Dim sqlstr As String
        sqlstr = getSql(chejian, banhao)
        If sqlstr <> "" Then
            detailTbl = g_Data.GetDataTable(sqlstr)
            Return detailTbl
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Returns one summary row per distinct worker in the date range. It returns Nothing when the
    ''' query yields Nothing or no rows. A non-empty theItem matches detail rows by 姓名; an empty one
    ''' matches them by 员工编号.
    ''' </summary>
    Public Function gatherWorks(ByVal chejian As String, ByVal startDate As Date, ByVal endDate As Date,
                                Optional theItem As String = "", Optional statItem As String = "") As System.Data.DataTable
        Dim workTable As System.Data.DataTable
        Dim rowNum As Integer
        Dim gatherRow As System.Data.DataRow
        Dim workerList As New ArrayList  '姓名+车间，理应是唯一的
        Dim tempWorkRow As System.Data.DataRow
        ' tempBasic is reused across rows, and each branch overwrites only the fields it uses. For
        ' design the 车间 fields are never assigned, so they stay Nothing.
        Dim tempBasic As basicInfo

        workTable = queryWorks(chejian, startDate, endDate)
        If workTable IsNot Nothing Then
            For rowNum = 0 To workTable.Rows.Count - 1
                tempWorkRow = workTable.Rows(rowNum)
                ' Machining rows identify workers by process, so the process name and code fill
                ' the 车间 slots of basicInfo.
                If chejian = "011" Or chejian = "0110" Then
                    tempBasic.theNum = GetTxt(tempWorkRow.Item("员工编号"))
                    tempBasic.theName = GetTxt(tempWorkRow.Item("姓名"))
                    tempBasic.theChejian = GetTxt(tempWorkRow.Item("工序"))
                    tempBasic.theChejianNum = GetTxt(tempWorkRow.Item("工序编号"))
                ElseIf chejian = "008" Then
                    tempBasic.theNum = ""
                    tempBasic.theName = GetTxt(tempWorkRow.Item("设计人"))
                Else
                    tempBasic.theNum = GetTxt(tempWorkRow.Item("员工编号"))
                    tempBasic.theName = GetTxt(tempWorkRow.Item("姓名"))
                    tempBasic.theChejian = GetTxt(tempWorkRow.Item("车间"))
                    tempBasic.theChejianNum = GetTxt(tempWorkRow.Item("车间编号"))
                End If
                ' Contains compares structure values, so a worker appearing in many rows is listed
                ' once. The same name with a different department or employee number counts as a
                ' separate worker.
                If Not workerList.Contains(tempBasic) Then
                    workerList.Add(tempBasic)
                End If
            Next

            If workerList.Count > 0 Then '将所有标识记工员工的基本信息加入表格
                ' A new table is built on each call. Its rows follow workerList order, which is
                ' the order of each worker's first appearance in the detail table.
                gatherWorks = New System.Data.DataTable
                gatherWorks.Columns.Add("车间编号", Type.GetType("System.String"))
                gatherWorks.Columns.Add("车间", Type.GetType("System.String"))
                gatherWorks.Columns.Add("工序编号", Type.GetType("System.String"))
                gatherWorks.Columns.Add("工序", Type.GetType("System.String"))
                gatherWorks.Columns.Add("员工编号", Type.GetType("System.String"))
                gatherWorks.Columns.Add("姓名", Type.GetType("System.String"))
                gatherWorks.Columns.Add("生产支数", Type.GetType("System.Double"))
                gatherWorks.Columns.Add("记工合计", Type.GetType("System.Double"))

                If theItem <> "" Then
                    For rowNum = 0 To workerList.Count - 1
                        gatherRow = gatherWorks.NewRow
                        ' workerList holds Object, so this field access is late-bound.
                        ' theChejiannum below resolves to theChejianNum because VB names are
                        ' case-insensitive.
                        gatherRow.Item("员工编号") = workerList(rowNum).theNum
                        gatherRow.Item("姓名") = workerList(rowNum).theName

                        ' Every row gets the name and code of the requested department, not of the
                        ' sub-department the worker was found in. The worker's own department or
                        ' process name goes into 工序.
                        gatherRow.Item("车间") = ClsEmployee.getBumenNameByNum(chejian, "cDeptName", Nothing)
                        gatherRow.Item("车间编号") = chejian
                        gatherRow.Item("工序") = workerList(rowNum).theChejian
                        gatherRow.Item("工序编号") = workerList(rowNum).theChejiannum
                        If chejian = "010" Or chejian = "01011" Or chejian = "01012" Then
                            ' Compute sums the detail rows whose name and department name match
                            ' this worker. With two rows of 3 and 5 支数 for the same pair, 生产支数
                            ' becomes 8.
                            gatherRow.Item("生产支数") = workTable.Compute("Sum(支数)",
                                                           "姓名= '" + GetTxt(workerList(rowNum).theName) + "' and 车间='" + GetTxt(workerList(rowNum).theChejian) + "'")
                            gatherRow.Item("记工合计") = workTable.Compute("Sum(记工合计)",
                                                           "姓名= '" + GetTxt(workerList(rowNum).theName) + "' and 车间='" + GetTxt(workerList(rowNum).theChejian) + "'")
                        ElseIf chejian = "011" Or chejian = "0110" Then
                            ' For machining the filter uses the 工序 column, since that is where
                            ' theChejian was read from.
                            gatherRow.Item("生产支数") = workTable.Compute("Sum(支数)",
                                                           "姓名= '" + GetTxt(workerList(rowNum).theName) + "' and 工序='" + GetTxt(workerList(rowNum).theChejian) + "'")
                            gatherRow.Item("记工合计") = workTable.Compute("Sum(记工合计)",
                                                           "姓名= '" + GetTxt(workerList(rowNum).theName) + "' and 工序='" + GetTxt(workerList(rowNum).theChejian) + "'")
                        ElseIf chejian = "008" Then
                            ' The design column list has no 支数, so both totals sum 记工合计 (the
                            ' aliased 支数) per 设计人.
                            gatherRow.Item("生产支数") = workTable.Compute("Sum(记工合计)",
                                                           "设计人='" + GetTxt(workerList(rowNum).theName) + "'")
                            gatherRow.Item("记工合计") = workTable.Compute("Sum(记工合计)",
                                                           "设计人='" + GetTxt(workerList(rowNum).theName) + "'")
                        Else
                            gatherRow.Item("生产支数") = workTable.Compute("Sum(支数)",
                                                           "姓名= '" + GetTxt(workerList(rowNum).theName) + "' and 车间='" + GetTxt(workerList(rowNum).theChejian) + "'")
                            gatherRow.Item("记工合计") = workTable.Compute("Sum(记工合计)",
                                                           "姓名= '" + GetTxt(workerList(rowNum).theName) + "' and 车间='" + GetTxt(workerList(rowNum).theChejian) + "'")
                        End If
                        gatherWorks.Rows.Add(gatherRow)
                    Next
                Else
                    ' Same layout as the branch above, but detail rows are matched by 员工编号, which
                    ' keeps apart two workers who share a name.
                    For rowNum = 0 To workerList.Count - 1
                        gatherRow = gatherWorks.NewRow
                        gatherRow.Item("员工编号") = workerList(rowNum).theNum
                        gatherRow.Item("姓名") = workerList(rowNum).theName

                        gatherRow.Item("车间") = ClsEmployee.getBumenNameByNum(chejian, "cDeptName", Nothing)
                        gatherRow.Item("车间编号") = chejian
                        gatherRow.Item("工序") = workerList(rowNum).theChejian
                        gatherRow.Item("工序编号") = workerList(rowNum).theChejiannum
                        If chejian = "010" Or chejian = "01011" Or chejian = "01012" Then
                            gatherRow.Item("生产支数") = workTable.Compute("Sum(支数)",
                                                           "员工编号= '" + GetTxt(workerList(rowNum).theNum) + "' and 车间='" + GetTxt(workerList(rowNum).theChejian) + "'")
                            gatherRow.Item("记工合计") = workTable.Compute("Sum(记工合计)",
                                                           "员工编号= '" + GetTxt(workerList(rowNum).theNum) + "' and 车间='" + GetTxt(workerList(rowNum).theChejian) + "'")
                        ElseIf chejian = "011" Or chejian = "0110" Then
                            gatherRow.Item("生产支数") = workTable.Compute("Sum(支数)",
                            "员工编号= '" + GetTxt(workerList(rowNum).theNum) + "' and 工序='" + GetTxt(workerList(rowNum).theChejian) + "'")
                            gatherRow.Item("记工合计") = workTable.Compute("Sum(记工合计)",
                                              "员工编号= '" + GetTxt(workerList(rowNum).theNum) + "' and 工序='" + GetTxt(workerList(rowNum).theChejian) + "'")
                        ElseIf chejian = "008" Then
                            gatherRow.Item("生产支数") = workTable.Compute("Sum(记工合计)",
                                                           "设计人= '" + GetTxt(workerList(rowNum).theName) + "'")
                            gatherRow.Item("记工合计") = workTable.Compute("Sum(记工合计)",
                             "设计人= '" + GetTxt(workerList(rowNum).theName) + "'")
                        Else
                            gatherRow.Item("生产支数") = workTable.Compute("Sum(支数)",
                                           "员工编号= '" + GetTxt(workerList(rowNum).theNum) + "' and 车间='" + GetTxt(workerList(rowNum).theChejian) + "'")
                            gatherRow.Item("记工合计") = workTable.Compute("Sum(记工合计)",
                                            "员工编号= '" + GetTxt(workerList(rowNum).theNum) + "' and 车间='" + GetTxt(workerList(rowNum).theChejian) + "'")
                        End If
                        gatherWorks.Rows.Add(gatherRow)
                    Next
                End If
                Return gatherWorks
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Scans rows in order and returns the first whose 姓名 equals the trimmed name, or Nothing. Only
    ''' the argument is trimmed, so a stored name with surrounding spaces will not match.
    ''' </summary>
    Private Function getRow(ByVal personName As String, ByVal dtable As System.Data.DataTable) As System.Data.DataRow
        Dim rowNum As Integer
        For rowNum = 0 To dtable.Rows.Count - 1
            If dtable.Rows(rowNum).Item("姓名") = Trim(personName) Then
                getRow = dtable.Rows(rowNum)
                Exit Function
            End If
        Next
        getRow = Nothing
    End Function


End Class
