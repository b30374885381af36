' Builds per-person quality statistics for a workshop, and creates and submits monthly pay-sheet
' rows in 工资_辊线. gatherQuanlity takes rows from queryQuanlity and uses getallChejians to fold
' sub-department codes into the workshop code. It then collects the responsible people and record
' makers and sums errors, fines and rewards for each person with DataTable.Compute. creatGzBB
' turns the staff list from getRenYuan into new 工资_辊线 rows plus matching 工资_绩效表 rows and saves
' both. The referGzBB overloads mark pay-sheet rows as submitted with a single server timestamp,
' selected by month and duty, by row id, or by writing back the table for a list of workshops.
Imports TELLEVAN.DataBase
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.Services
Imports TELLEVAN
Imports TELLEVAN.DataBase.Tools
Imports System.Collections
Partial Public Class ClsPay






#Region "质量统计查询"
    ''' <summary>
    ''' Returns one row per person tied to the workshop, either as responsible person or as record
    ''' maker, or Nothing when no such person is found. Callers must check for Nothing rather than
    ''' an empty table.
    ''' </summary>
    Public Function gatherQuanlity(ByVal chejian As String, ByVal startDate As Date, ByVal endDate As Date, Optional ByVal name As String = "", Optional ByVal banhao As String = "") As DataTable
        Dim tmptbl As DataTable
        Dim result As DataTable
        Dim tmpPerson As personStruc
        Dim tmpRow As DataRow
        Dim persons As ArrayList
        Dim tmpStr As String
        Dim tmpNum1, tmpNum2 As Double
        Dim subDeptCodes() As String
        Dim tmpInt As Integer

        tmpPerson = New personStruc
        result = New DataTable
        result.Columns.Add("责任人编号", Type.GetType("System.String"))
        result.Columns.Add("责任人", Type.GetType("System.String"))
        result.Columns.Add("责任车间编号", Type.GetType("System.String"))
        result.Columns.Add("责任车间", Type.GetType("System.String"))
        result.Columns.Add("责任工序编号", Type.GetType("System.String"))
        result.Columns.Add("出错支数", Type.GetType("System.Double"))
        result.Columns.Add("罚款", Type.GetType("System.Double"))
        result.Columns.Add("制单人工序", Type.GetType("System.String"))
        result.Columns.Add("记条奖励", Type.GetType("System.Double"))


        tmptbl = queryQuanlity(chejian, startDate, endDate, name, banhao)
        persons = New ArrayList
        ' The list has the form "'A','B',...", so after Split each element still carries its
        ' single quotes.
        Dim allchejians As String = getallChejians(chejian)
        subDeptCodes = allchejians.Split(",")
        For tmpInt = 0 To tmptbl.Rows.Count - 1
            tmpRow = tmptbl.Rows(tmpInt)
            ' The codes in subDeptCodes keep their single quotes, so the code is wrapped in quotes
            ' before the lookup. A match from any sub-department is rewritten to chejian, so it
            ' counts as this workshop.
            tmpStr = "'" & GetTxt(tmpRow.Item("责任车间编号")) & "'"

            If Array.IndexOf(subDeptCodes, tmpStr) >= 0 Then
                tmpRow.Item("责任车间编号") = chejian
            End If
            tmpStr = "'" & GetTxt(tmpRow.Item("输入部门编号")) & "'"
            If Array.IndexOf(subDeptCodes, tmpStr) >= 0 Then
                tmpRow.Item("输入部门编号") = chejian
            End If

            ' A person is collected if their own department field now equals chejian after the
            ' rewrite above. Persons already in the list are skipped by the Contains check.
            If GetTxt(tmpRow.Item("责任车间编号")) = chejian Then
                If GetTxt(tmpRow.Item("责任人编号")) <> "" Then
                    tmpPerson.theId = GetTxt(tmpRow.Item("责任人编号"))
                    tmpPerson.theName = GetTxt(tmpRow.Item("责任人"))
                    If Not persons.Contains(tmpPerson) Then
                        persons.Add(tmpPerson)
                    End If
                End If
            End If
            If GetTxt(tmpRow.Item("输入部门编号")) = chejian Then
                If GetTxt(tmpRow.Item("制单人编号")) <> "" Then
                    tmpPerson.theId = GetTxt(tmpRow.Item("制单人编号"))
                    tmpPerson.theName = GetTxt(tmpRow.Item("制单人"))
                    If Not persons.Contains(tmpPerson) Then
                        persons.Add(tmpPerson)
                    End If
                End If
            End If
        Next
        ' The sums below filter only by person id, not by workshop, so they cover every row of
        ' tmptbl that names that person.
        If persons.Count > 0 Then
            For tmpInt = 0 To persons.Count - 1
                tmpRow = result.NewRow
                With tmpRow
                    .Item("出错支数") = 0
                    .Item("罚款") = 0
                    .Item("记条奖励") = 0

                End With
                tmpRow.Item("责任人编号") = CType(persons(tmpInt), personStruc).theId
                tmpRow.Item("责任人") = CType(persons(tmpInt), personStruc).theName
                tmpRow.Item("责任车间编号") = chejian
                ' The workshop name is looked up once per output row, and every row gets the same
                ' value.
                tmpRow.Item("责任车间") = ClsEmployee.getBumenNameByNum(chejian, "cDeptName", Nothing)
                tmpRow.Item("出错支数") = GetNum(tmptbl.Compute("Sum(出错支数)", "责任人编号='" & GetTxt(CType(persons(tmpInt), personStruc).theId) & "'"))
                ' Fines with 返工类别 '4' are left out here and counted in 记条奖励 instead.
                tmpRow.Item("罚款") = GetNum(tmptbl.Compute("Sum(罚款)", "责任人编号='" & GetTxt(CType(persons(tmpInt), personStruc).theId) & "' and 返工类别<>'4'"))
                ' 记条奖励 adds two amounts. The first is the 奖励 from category-4 rows where this
                ' person is the maker. The second is the 罚款 from category-4 rows where this person
                ' is responsible. For example, 10 in rewards as maker and 2 in fines as
                ' responsible give 12.
                tmpNum1 = GetNum(tmptbl.Compute("Sum(奖励)", "制单人编号='" & GetTxt(CType(persons(tmpInt), personStruc).theId) & "' and 返工类别='4'"))
                tmpNum2 = GetNum(tmptbl.Compute("Sum(罚款)", "责任人编号='" & GetTxt(CType(persons(tmpInt), personStruc).theId) & "' and 返工类别='4'"))
                tmpRow.Item("记条奖励") = tmpNum1 + tmpNum2

                result.Rows.Add(tmpRow)
            Next

            Return result
        Else
            Return Nothing
        End If

    End Function
#End Region

    ''' <summary>
    ''' Returns the workshop code and the codes of all its sub-departments, each quoted and
    ''' separated by commas. For example, "01" with sub-departments "0101" and "0102" gives
    ''' "'01','0101','0102'". When getAllSubBumenByNum returns Nothing, only "'01'" is returned.
    ''' </summary>
    Public Function getallChejians(ByVal chejian As String) As String
        Dim result As String = "'" & chejian & "'"
        Dim temptbl As DataTable
        temptbl = ClsEmployee.getAllSubBumenByNum(chejian)
        If Not temptbl Is Nothing Then
            For tmpInt As Integer = 0 To temptbl.Rows.Count - 1
                result += (",'" & temptbl.Rows(tmpInt).Item("cDeptCode") & "'")
            Next
        End If
        Return result
    End Function

    Public Function referGzBB(ByVal currentTbl As DataTable, ByVal riqi As String) As Boolean
        Dim tmpint As Integer
        Dim result As Boolean
        Dim sql1 As String
        Dim nowDate As Date = ClsCommon.GetServerTime
        Dim strlist As New ArrayList
        For tmpint = 0 To currentTbl.Rows.Count - 1
            ' The statement does not use the row's data. It marks all rows of the month whose 职务
            ' contains 3 or 9, and currentTbl only decides how many times the statement is added.
            sql1 = "update  工资_辊线 set[提交]=1,[提交时间]=' " & nowDate & "' where (职务 like '%3%' or 职务 like '%9%') and 月='" & Replace(riqi, "'", "''") & "'"
            strlist.Add(sql1)
        Next
        Try
            ' result keeps its default False when the batch throws. Otherwise it takes the value
            ' returned by ExecuteNonQueryMulti.
            result = g_Data.ExecuteNonQueryMulti(strlist)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Return result
    End Function
    Public Function referGzBB(ByVal currentTbl As DataTable, ByVal chejian As String, ByVal riqi As String) As Boolean
        ' AcceptChanges removes rows marked Deleted from the table, so reading "id" in the loop
        ' below cannot hit a deleted row.
        currentTbl.AcceptChanges()
        '设置提交时间为当前时间
        Dim tmpint As Integer
        Dim result As Boolean
        Dim sqlstr() As String
        ' Every update in the batch gets the same server timestamp.
        Dim nowTime As Date = ClsCommon.GetServerTime
        ReDim sqlstr(currentTbl.Rows.Count - 1)
        For tmpint = 0 To currentTbl.Rows.Count - 1
            sqlstr(tmpint) = "update 工资_辊线 set 提交 = '1',提交时间 ='" & nowTime & "' where [id]='" & currentTbl.Rows(tmpint).Item("id") & "'"
        Next
        Try
            ' The value returned by the batch is not used. result becomes True only when no
            ' exception is thrown.
            g_Data.ExecuteNonQueryMulti(sqlstr)
            currentTbl.AcceptChanges()
            result = True
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Return result
    End Function
    Public Function referGzBB(ByVal currentTbl As DataTable, ByVal chejian As ArrayList, ByVal riqi As String) As Boolean
        Dim tmpint As Integer
        Dim result As Boolean
        Dim sql As String
        Dim nowDate As Date = ClsCommon.GetServerTime
        Dim tmpRow As DataRow
        For tmpint = 0 To currentTbl.Rows.Count - 1
            tmpRow = currentTbl.Rows(tmpint)
            ' Items of a deleted row cannot be read or written, so such rows are skipped. They
            ' still go to the database as deletes through updateDataset.
            If tmpRow.RowState <> DataRowState.Deleted Then
                tmpRow.Item("提交") = 1
                tmpRow.Item("提交时间") = nowDate
            End If
        Next
        Try
            ' updateDataset runs once per workshop, each time with a select limited to that
            ' workshop and month, and writes the table's changes back through it.
            For tmpint = 0 To chejian.Count - 1
                sql = "select * from 工资_辊线 where 车间='" & chejian(tmpint) & "' and 月='" & Replace(riqi, "'", "''") & "'"
                g_Data.updateDataset(currentTbl, sql)
            Next
            result = True
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Return result
    End Function

    Public Function creatGzBB(ByVal chejian As String, ByVal strDate As String, Optional ByVal theStype As Boolean = False) As DataTable
        Dim tmpRow As DataRow
        Dim objBeginDate As DateTime
        Dim strsql As String
        Dim tmpTable, tmpTable1 As DataTable
        Dim tmpPod1 As DataColumn

        ' The list may hold basicInfo values of either ClsPayRenYuan or ClsPay. The casts below
        ' try the first type and fall back to the second.
        Dim tmpArr As ArrayList = getRenYuan(chejian, strDate)

        ' The condition 1<>1 returns no rows but the full schema, so new rows can be added and
        ' then saved with the same select.
        strsql = "select * from 工资_辊线 where 1<>1"
        tmpTable = g_Data.GetDataTable(strsql)

        For Each tmpPod1 In tmpTable.Columns
            '将数字类型字段默认值设置为零
            If tmpPod1.DataType.Equals(System.Type.GetType("System.Double")) Or tmpPod1.DataType.Equals(System.Type.GetType("System.Decimal")) Then
                tmpPod1.DefaultValue = 0
            End If
        Next
        Dim tmpint As Integer
        objBeginDate = ModCommon.ShouldShowFinanceBeginDate
        Dim tmpRenyuan1 As ClsPayRenYuan.basicInfo
        Dim tmpRenyuan3 As ClsPay.basicInfo
        If Not tmpArr Is Nothing Then
            Try
                ' An exception that escapes the fallback casts ends this loop early. The rows
                ' added before it are still saved below.
                For tmpint = 0 To tmpArr.Count - 1
                    tmpRow = tmpTable.NewRow
                    ' The month column gets "-1" appended to strDate, which gives day one when
                    ' strDate holds a year and a month.
                    tmpRow("月") = strDate & "-1"
                    tmpRow.Item("车间") = chejian
                    Try
                        tmpRenyuan1 = tmpArr(tmpint)
                        tmpRow.Item("工序") = tmpRenyuan1.theChejian
                    Catch
                        tmpRenyuan3 = tmpArr(tmpint)
                        tmpRow.Item("工序") = tmpRenyuan3.theChejian
                    End Try

                    Try
                        tmpRenyuan1 = tmpArr(tmpint)
                        tmpRow.Item("员工编号") = tmpRenyuan1.theNum
                    Catch
                        tmpRenyuan3 = tmpArr(tmpint)
                        tmpRow.Item("员工编号") = tmpRenyuan3.theNum
                    End Try
                    Try
                        tmpRenyuan1 = tmpArr(tmpint)
                        tmpRow.Item("职务") = tmpRenyuan1.theZhiwu
                    Catch
                        tmpRenyuan3 = tmpArr(tmpint)
                        tmpRow.Item("职务") = tmpRenyuan3.theZhiwu

                    End Try

                    Try
                        tmpRenyuan1 = tmpArr(tmpint)
                        tmpRow.Item("公司基数") = tmpRenyuan1.companyJishu
                    Catch
                        tmpRenyuan3 = tmpArr(tmpint)
                        tmpRow.Item("公司基数") = tmpRenyuan3.companyJishu
                    End Try

                    Try
                        tmpRenyuan1 = tmpArr(tmpint)
                        tmpRow.Item("个人基数") = tmpRenyuan1.employeeJishu
                    Catch
                        tmpRenyuan3 = tmpArr(tmpint)
                        tmpRow.Item("个人基数") = tmpRenyuan3.employeeJishu
                    End Try

                    ' Full attendance is the number of days in the month of
                    ' ShouldShowFinanceBeginDate, not of strDate. For example, a 30-day month
                    ' gives 30.
                    tmpRow.Item("满勤") = DateTime.DaysInMonth(objBeginDate.Year, objBeginDate.Month)
                    tmpTable.Rows.Add(tmpRow)
                Next
            Catch

            End Try
            '根据车间查找绩效考评，将员工的记录都生成下来
            g_Data.updateDataset(tmpTable, strsql)
            '-------------------------------------------------------------------------------------------------------------------
            strsql = "SELECT * FROM 工资_绩效表 where 1<>1"
            ' Empty schema of the performance table. Only its Double columns get the 0 default,
            ' while Decimal columns keep theirs.
            tmpTable1 = g_Data.GetDataTable(strsql)
            For Each tmpPod1 In tmpTable1.Columns
                If tmpPod1.DataType.Equals(System.Type.GetType("System.Double")) Then
                    tmpPod1.DefaultValue = 0
                End If
            Next
            For tmpint = 0 To tmpArr.Count - 1
                tmpRow = tmpTable1.NewRow
                tmpRow("月") = strDate & "-1"
                tmpRow.Item("车间") = chejian
                    Try
                        tmpRenyuan1 = tmpArr(tmpint)
                        tmpRow.Item("工序") = tmpRenyuan1.theChejian
                    Catch
                        tmpRenyuan3 = tmpArr(tmpint)
                        tmpRow.Item("工序") = tmpRenyuan3.theChejian
                    End Try

                    Try
                        tmpRenyuan1 = tmpArr(tmpint)
                        tmpRow.Item("员工编号") = tmpRenyuan1.theNum
                    Catch
                        tmpRenyuan3 = tmpArr(tmpint)
                        tmpRow.Item("员工编号") = tmpRenyuan3.theNum
                    End Try


                tmpTable1.Rows.Add(tmpRow)
            Next
            ' Saves one performance row per employee with the same month, workshop, process and
            ' employee number as the pay rows, then returns the new pay-sheet table.
            g_Data.updateDataset(tmpTable1, strsql)
            '-----------------------------------------------------------------------------------------------------------------
            Return tmpTable
        Else
            Return Nothing
        End If
    End Function


End Class
