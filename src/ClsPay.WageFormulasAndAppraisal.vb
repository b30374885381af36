' Computes payroll values on DataTables supplied by the caller. setDate turns a month into a
' pay-period window. computePerformance groups appraisal records from queryPerformance into
' per-person reward/penalty totals, and useSetting copies those totals into wage items through a
' stored mapping. useFormula fills the wage quota with an expression calculator, then evaluates a
' department's other wage formulas as temporary DataTable expression columns, ordered by
' setSequence and copied back with setValue. computeBaoxian fills insurance amounts from system
' parameters; SQL queries here go through g_Data.GetDataTable.
Imports TELLEVAN.DataBase.Tools
Imports CSExpressionCalculatorClassLibrary.Calculator
Partial Public Class ClsPay
    ''' <summary>
    ''' Builds a window that runs from day 26 of the previous month at 08:30:00 to day 26 of the
    ''' given month at 08:29:59. This holds when strDate falls on the 1st, because AddDays(25)
    ''' counts from the parsed day. strDate must be parseable by CDate, or an exception is thrown.
    ''' </summary>
    Private Sub setDate(ByVal strDate As String, ByRef startDate As Date, ByRef endDate As Date)
        Dim theDate As Date = CDate(strDate)
        startDate = theDate.AddMonths(-1)
        startDate = startDate.AddDays(25)
        startDate = startDate.AddHours(8)
        startDate = startDate.AddMinutes(30)
        endDate = theDate.AddDays(25)
        endDate = endDate.AddHours(8)
        endDate = endDate.AddMinutes(29)
        endDate = endDate.AddSeconds(59)
    End Sub
    ''' <summary>
    ''' Parameter 17 selects the mode and parameter 3 holds the rate. A missing row leaves either
    ''' one at 0. Mode 1 zeroes both insurance columns. Any other mode, including a missing one,
    ''' computes base times rate.
    ''' </summary>
    Private Sub computeBaoxian(ByVal currenttbl As DataTable)
        Dim ibaoxianse As Integer
        Dim baoXianYnegjilv As Double
        Dim sql As String = "select 参数值 from 系统参数 where id=17"
        Dim paras As DataTable = g_Data.GetDataTable(sql)
        If paras.Rows.Count > 0 Then
            ibaoxianse = GetNum(paras.Rows(0)("参数值"))
        End If
        '保险费率
        sql = "select 参数值 from 系统参数 where id=3"
        paras = g_Data.GetDataTable(sql)
        If paras.Rows.Count > 0 Then
            baoXianYnegjilv = GetNum(paras.Rows(0)("参数值"))
        End If
        Dim currentRow As DataRow
        Dim currentRow1 As DataRow
        '扣费方式，0为全部扣除，1为全部不扣，2为按基数和费率计算
        If ibaoxianse = 1 Then
            ' The columns are required before any write, so a table without them is left
            ' untouched.
            If currenttbl.Columns.Contains("公司保险") And currenttbl.Columns.Contains("个人保险") Then
                For Each currentRow In currenttbl.Rows
                    If currentRow.RowState <> DataRowState.Deleted Then
                        currentRow("公司保险") = 0
                        currentRow("个人保险") = 0
                    End If
                Next
            End If
        Else
            If currenttbl.Columns.Contains("公司保险") And currenttbl.Columns.Contains("个人保险") And currenttbl.Columns.Contains("公司基数") And currenttbl.Columns.Contains("个人基数") Then
                For Each currentRow1 In currenttbl.Rows
                    If currentRow1.RowState <> DataRowState.Deleted Then
                        ' Math.Round uses banker's rounding by default. For example, base 3000 at
                        ' rate 0.08 gives 240, and a result of exactly 2.5 rounds to 2.
                        currentRow1("公司保险") = Math.Round(GetNum(currentRow1("公司基数")) * baoXianYnegjilv)
                        currentRow1("个人保险") = Math.Round(GetNum(currentRow1("个人基数")) * baoXianYnegjilv)

                    End If
                Next
            End If
        End If
    End Sub
    '管理干部的工资为绩效工资，目前没有其他内容
    Public Sub useSetting(ByVal gongziTbl As DataTable, ByVal jixiaoTbl As DataTable)
        Dim record As String
        Dim counter1, counter2, counter3 As Integer
        record = "select 工资考核对应项 from 工资考核对应表 where 车间='管理干部'"
        Dim theRecord As DataTable = g_Data.GetDataTable(record)
        If theRecord.Rows.Count <= 0 Then
            Exit Sub
        End If
        Dim theSetting As String
        theSetting = GetTxt(theRecord.Rows(0)("工资考核对应项"))
        If theSetting = "" Then
            Exit Sub
        End If
        Dim item As String, tempStr() As String, typesText As String
        Dim sumSelect As String
        Dim types() As String
        tempStr = theSetting.Split(";")
        For counter1 = 0 To tempStr.Length - 1
            ' Each segment needs an "=", or Split(...)(1) throws an IndexOutOfRangeException. A
            ' trailing ";" produces an empty segment that fails in the same way.
            item = tempStr(counter1).Split("=")(0)
            typesText = tempStr(counter1).Split("=")(1)
            types = typesText.Split("+")
            sumSelect = ""
            For counter2 = 0 To types.Length - 1
                If sumSelect = "" Then
                    ' "绩效=月度+季度" produces the filter (考核类型='月度' or 考核类型='季度'). The closing
                    ' parenthesis is added after the loop, so the later "and" clauses apply to the
                    ' whole group.
                    sumSelect = "(考核类型='" & types(counter2) & "'"
                Else
                    sumSelect = sumSelect & " or " & "考核类型='" & types(counter2) & "'"
                End If
            Next
            sumSelect = sumSelect & ")"
            For counter3 = 0 To gongziTbl.Rows.Count - 1
                If gongziTbl.Rows(counter3).RowState <> DataRowState.Deleted Then
                    ' Quotes in the name are doubled so they fit the Compute filter syntax. The
                    ' employee number is inserted as it stands.
                    gongziTbl.Rows(counter3)(item) = GetNum(jixiaoTbl.Compute("Sum(奖罚汇总)", sumSelect & " and 被考核人='" & Replace(GetTxt(gongziTbl.Rows(counter3)("姓名")), "'", "''") & "' and 被考核人编号='" & GetTxt(gongziTbl.Rows(counter3)("员工编号")) & "'"))
                End If

            Next
        Next
    End Sub
    '使用计算公式
    Public Sub useFormula(ByRef currentTbl As DataTable, ByVal chejian As String)
        Dim fomular, subBumen As DataTable
        Dim theFomulars() As theFomular
        Dim theCounter As Integer
        Dim counter2 As Integer
        theCounter = 0
        Dim itemList, outPutList As ArrayList, sql As String
        itemList = New ArrayList
        outPutList = New ArrayList
        Dim fomularTbl As DataTable
        Dim calcultor As CSExpressionCalculatorClassLibrary.Calculator
        calcultor = New CSExpressionCalculatorClassLibrary.Calculator
        sql = "select 项目公式 from 工资项目公式表 where 车间='" & Replace(chejian, "'", "''") & "' and 工资项目='工资定额'"
        fomularTbl = g_Data.GetDataTable(sql)
        If fomularTbl.Rows.Count > 0 Then
            ' The same formula text is evaluated for every row, so every live row gets the same
            ' 工资定额.
            For counter As Integer = 0 To currentTbl.Rows.Count - 1
                If currentTbl.Rows(counter).RowState <> DataRowState.Deleted Then
                    currentTbl.Rows(counter).Item("工资定额") = calcultor.Calculate(GetTxt(fomularTbl.Rows(0)("项目公式")))
                End If
            Next
        End If
        '取包含本车间的所有部门
        subBumen = ClsEmployee.getAllSubBumenByNum(chejian)
        '先计算子一级部门的工资定额
        If subBumen IsNot Nothing Then
            ' Sub-departments run after the department's own formula. A row whose 工序编号 matches a
            ' sub-department code is overwritten with that sub-department's quota.
            For counter2 = 0 To subBumen.Rows.Count - 1
                sql = "select 项目公式 from 工资项目公式表 where 车间='" & subBumen.Rows(counter2)("cDeptCode") & "' and 工资项目='工资定额'"
                fomularTbl = g_Data.GetDataTable(sql)
                If fomularTbl.Rows.Count > 0 Then
                    For counter As Integer = 0 To currentTbl.Rows.Count - 1
                        If currentTbl.Rows(counter).RowState <> DataRowState.Deleted AndAlso GetTxt(currentTbl.Rows(counter).Item("工序编号")) = GetTxt(subBumen.Rows(counter2)("cDeptCode")) Then
                            currentTbl.Rows(counter).Item("工资定额") = calcultor.Calculate(GetTxt(fomularTbl.Rows(0)("项目公式")))
                        End If
                    Next
                End If
            Next
        End If

        ' The union always adds 应发工资 as 生产工资+非生产工资. Rows for 工资定额 and for a stored 应发工资 are
        ' excluded, so the built-in formula cannot be duplicated.
        sql = "select '应发工资' as 工资项目,'生产工资+非生产工资' as 项目公式 union select 工资项目,项目公式 from 工资项目公式表 where 车间='" & Replace(chejian, "'", "''") & "' and (not (项目公式 is null)) and  项目公式<>'' and 工资项目<>'工资定额' and 工资项目<>'应发工资'"
        fomular = g_Data.GetDataTable(sql)
        If fomular.Rows.Count > 0 Then
            ReDim theFomulars(0 To fomular.Rows.Count - 1)
            Dim theRow As DataRow
            For counter As Integer = 0 To fomular.Rows.Count - 1
                theRow = fomular.Rows(counter)
                theFomulars(counter).theItem = GetTxt(theRow("工资项目"))
                theFomulars(counter).theFumular = GetTxt(theRow("项目公式"))
            Next
            '排出来计算顺序
            setSequence(theFomulars, theCounter)
            If theFomulars.Length > 0 Then
                For counter As Integer = 0 To theFomulars.Length - 1
                    '创建一个临时列，用来存放计算结果
                    If currentTbl.Columns.Contains(theFomulars(counter).theItem) Then
                        itemList.Add(theFomulars(counter).theItem)
                        outPutList.Add(("临时") & theFomulars(counter).theItem)
                        If IsNumeric(theFomulars(counter).theFumular) Or theFomulars(counter).theFumular = "" Then
                            ' The formula becomes a DataColumn expression over the table's real
                            ' columns. ADO.NET recalculates it whenever a column it references
                            ' changes.
                            currentTbl.Columns.Add(("临时") & theFomulars(counter).theItem, System.Type.GetType("System.Double"), theFomulars(counter).theFumular)
                        Else
                            currentTbl.Columns.Add(("临时") & theFomulars(counter).theItem, System.Type.GetType("System.Double"), theFomulars(counter).theFumular)
                        End If
                    End If
                Next
            End If
            If itemList.Count = 0 Then
                Exit Sub
            End If
            For counter2 = 0 To itemList.Count - 1
                ' The copies run in setSequence order, so the real columns an item reads are
                ' already updated. The item's temporary expression therefore reflects the new
                ' inputs when it is copied.
                setValue(currentTbl, outPutList(counter2), itemList(counter2))
            Next
            For counter2 = 0 To outPutList.Count - 1
                ' The temporary columns are removed so currentTbl keeps its original schema.
                currentTbl.Columns.Remove(outPutList(counter2))
            Next
        End If
    End Sub
    ''' <summary>
    ''' Copies column1 into column2 for every live row. Nothing happens unless both columns exist.
    ''' </summary>
    Public Sub setValue(ByVal theTable As DataTable, ByVal column1 As String, ByVal column2 As String)
        If theTable.Columns.Contains(column1) And theTable.Columns.Contains(column2) Then
            Dim counter As Integer
            For counter = 0 To theTable.Rows.Count - 1
                If theTable.Rows(counter).RowState <> DataRowState.Deleted Then
                    theTable.Rows(counter).Item(column2) = theTable.Rows(counter).Item(column1)
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' If a formula's text contains the name of an item later in the list, the two are swapped and
    ''' the scan restarts from the beginning. This places referenced items first. InStr matches
    ''' substrings, so an item name inside a longer name also counts.
    ''' </summary>
    Private Sub setSequence(ByVal fomulars() As theFomular, ByRef thecounter As Integer)
        If fomulars.Length <= 0 Then
            Exit Sub
        End If
        Dim tempFomular As ClsPay.theFomular
        For counter As Integer = 0 To fomulars.Length - 2
            For counter2 As Integer = counter + 1 To fomulars.Length - 1
                If InStr(fomulars(counter).theFumular, fomulars(counter2).theItem) > 0 Then
                    thecounter = thecounter + 1
                    ' Restarts are capped at n×n swaps, counted across calls through the ByRef
                    ' counter. Reaching the cap is treated as a circular reference: a message is
                    ' shown and the list is left partly ordered.
                    If thecounter > fomulars.Length * fomulars.Length Then
                        MsgBox("公式设置中存在循环调用的项目！", MsgBoxStyle.Critical, "提示")
                        Exit Sub
                    Else
                        tempFomular = fomulars(counter2)
                        fomulars(counter2) = fomulars(counter)
                        fomulars(counter) = tempFomular
                        ' After Exit For, the outer Next increments counter from -1 to 0, so the
                        ' scan restarts at the first formula.
                        counter = -1
                        Exit For
                    End If

                End If
            Next
        Next

    End Sub
    '计算绩效工资
    Public Function computePerformance(ByVal startDate As Date, ByVal endDate As Date, Optional ByVal chejian As String = "", Optional ByVal name As String = "", Optional ByVal banhao As String = "") As DataTable
        Dim counter As Integer
        Dim performanceList As ArrayList = New ArrayList()
        '查询考核记录
        Dim recordTbl As DataTable = queryPerformance(startDate, endDate, chejian)
        Dim person As personStruc
        person = New personStruc
        For counter = 0 To recordTbl.Rows.Count - 1

            person.theType = GetTxt(recordTbl.Rows(counter)("考核类型"))
            person.theName = GetTxt(recordTbl.Rows(counter)("被考核人"))
            person.theId = GetTxt(recordTbl.Rows(counter)("被考核人编号"))
            ' Contains compares entries with Equals, so a repeated type, name and number triple is
            ' added only once.
            If Not performanceList.Contains(person) Then
                performanceList.Add(person)
            End If
        Next
        Dim ResultTbl As DataTable = New DataTable()
        Dim currentRow As DataRow
        ResultTbl.Columns.Add("考核类型", System.Type.GetType("System.String"))
        ResultTbl.Columns.Add("被考核人", System.Type.GetType("System.String"))
        ResultTbl.Columns.Add("被考核人编号", System.Type.GetType("System.String"))
        ResultTbl.Columns.Add("被考核人部门", System.Type.GetType("System.String"))
        ResultTbl.Columns.Add("奖罚汇总", System.Type.GetType("System.Double"))
        For counter = 0 To performanceList.Count - 1
            currentRow = ResultTbl.NewRow()
            currentRow("考核类型") = performanceList(counter).thetype
            currentRow("被考核人") = performanceList(counter).thename
            currentRow("被考核人编号") = performanceList(counter).theId
            ' Every row gets the department name looked up from chejian, not a per-record
            ' department.
            currentRow("被考核人部门") = ClsEmployee.getBumenNameByNum(chejian, "cDeptName", Nothing)
            ' Sums 奖罚 over the records that match the triple, with quotes doubled for the filter
            ' syntax.
            currentRow("奖罚汇总") = recordTbl.Compute("Sum(奖罚)", "考核类型='" & Replace(CStr(performanceList(counter).thetype), "'", "''") & "' and 被考核人='" & Replace(CStr(performanceList(counter).thename), "'", "''") & "' and 被考核人编号='" & Replace(CStr(performanceList(counter).theId), "'", "''") & "'")
            ResultTbl.Rows.Add(currentRow)
        Next
        Return ResultTbl
    End Function
    '查询绩效工资
    Public Function queryPerformance(ByVal startDate As String, ByVal endDate As String, Optional ByVal chejian As String = "") As DataTable
        '查询要计算子项目
        Dim sql As String
        If chejian = "" Then
            sql = "select " & detailItems & " from 考核 where 日期 between '" & Replace(startDate, "'", "''") & "'and '" & Replace(endDate, "'", "''") & "'"
        Else
            sql = "select " & detailItems & " from 考核 where 日期 between '" & Replace(startDate, "'", "''") & "'and '" & Replace(endDate, "'", "''") & "' and 被考核人部门='" & Replace(chejian, "'", "''") & "'"
        End If
        Return g_Data.GetDataTable(sql)
    End Function

End Class
