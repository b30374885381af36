' Loads employee records from sb_Person into ClsRenInformation arrays, selected either by
' department code or by a comma-separated list of duty codes, and then keeps only certain
' employment states. The department path getAllEmployees gathers the employees of a department,
' asks getBuMenInfo for the departments listed under that code, and recurses into each one,
' growing a single array through addEmPloyees. The duty path runs getEmployeesByZhiwu →
' getEmployeeInforByZhiwu → getRenYuansByZhiwu, and ClsPay uses it to pick payroll employees. Both
' mapping methods read the same fixed cPerFeature columns into ClsRenInformation fields.
Imports TELLEVAN.DataBase
Public Class ClsPayRenYuan
    Public Structure basicInfo
        Dim theNum As String '员工编号
        Dim theName As String '员工名字
        Dim theChejian As String '员工车间名
        Dim theZhiwu As String '员工职务
        Dim companyJishu As Single '公司交纳基数
        Dim employeeJishu As Single '个人交纳基数
    End Structure

    Public Function getRenYuansNum(ByVal chejian As String) As String()
        Dim tmpArr As ClsRenInformation()
        Dim arrList As New ArrayList

        ' This list comes from ClsEmployee, not from this class's own sb_Person queries.
        tmpArr = ClsEmployee.getEmployeeInforBychejianName(chejian)

        If tmpArr.Length > 0 Then
            For i As Integer = 0 To tmpArr.Length - 1
                ' Only serving employees (state "1") are kept. The result is Nothing when
                ' none are kept.
                If tmpArr(i).employeeState = "1" Then
                    arrList.Add(tmpArr(i))
                End If
            Next
        End If

        If arrList.Count > 0 Then
            Dim tmpArr2(arrList.Count - 1) As String
            For i As Integer = 0 To arrList.Count - 1
                tmpArr2(i) = arrList(i).employeeNum
            Next
            Return tmpArr2
        End If

        Return Nothing
    End Function

    Public Function getRenYuansNumAndName(ByVal chejian As String) As ArrayList
        Dim strArr As ClsRenInformation()
        Dim tmpArr As New ArrayList
        ' A duty is excluded when it occurs inside this text. For example, "经理" is dropped, and so
        ' is any shorter substring such as "部".
        Dim columnZhi As String = "主任,部长,经理"
        strArr = getAllRenYuansByName(chejian)

        If strArr.Length > 0 Then
            For i As Integer = 0 To strArr.Length - 1

                ' Only states "1" and "0" are kept. Department "005" keeps every duty. An empty
                ' duty is kept too, since InStr returns 1 for an empty search string.
                If (strArr(i).employeeState = "1" Or _
                    strArr(i).employeeState = "0") And _
                    (strArr(i).employeeZhiWu = "" Or InStr(columnZhi, strArr(i).employeeZhiWu) <= 0 _
                    Or chejian = "005") Then
                    Dim basicInfo As basicInfo
                    basicInfo.theNum = strArr(i).employeeNum
                    basicInfo.theName = strArr(i).employeeName
                    basicInfo.theChejian = strArr(i).bumenNum
                    basicInfo.theZhiwu = strArr(i).employeeZhiWu
                    basicInfo.companyJishu = strArr(i).companyJishu
                    basicInfo.employeeJishu = strArr(i).employeeJishu

                    tmpArr.Add(basicInfo)
                End If
            Next
            Return tmpArr
        End If
        Return Nothing
    End Function

    Public Function getAllRenYuansByName(ByVal chejianName As String) As ClsRenInformation()
        Dim tmpAllEmployee As ClsRenInformation() = Nothing
        getAllEmployees(tmpAllEmployee, chejianName)

        Return tmpAllEmployee
    End Function

    ''' <summary>
    ''' Employees are appended depth-first: first those of chejianBH, then those of each department
    ''' returned for it, with each of those handled the same way. The recursion stops at a code for
    ''' which getBuMenInfo returns an empty array.
    ''' </summary>
    Private Sub getAllEmployees(ByRef renArray As ClsRenInformation(), Optional ByVal chejianBH As String = "")
        Dim clsPayOur As ClsPayRenYuan = Me
        Dim tmpEmployees As ClsRenInformation()
        Dim tmpBumens As ClsCheJianInfo()

        tmpEmployees = clsPayOur.getEmployeeInforByCheJianBianH(chejianBH)
        addEmPloyees(renArray, tmpEmployees)

        tmpBumens = clsPayOur.getBuMenInfo(chejianBH)
        ' Length is converted to Boolean here, so any non-zero count counts as True.
        If tmpBumens.Length Then
            For Each bumen As ClsCheJianInfo In tmpBumens
                getAllEmployees(renArray, bumen.departmentNum)
            Next
        End If

    End Sub

    Public Function getBuMenInfo(Optional ByVal bumenNum As String = "") As ClsCheJianInfo()
        Dim tmpTable As DataTable = ClsEmployee.getAllBumenByNum(bumenNum)
        Dim tmpList As New ArrayList

        If tmpTable IsNot Nothing Then
            For i As Integer = 0 To tmpTable.Rows.Count - 1
                Dim tmpRow As DataRow = tmpTable.Rows(i)
                Dim departmentInfor As New ClsCheJianInfo

                departmentInfor.departmentNum = tmpRow("cDeptCode")
                departmentInfor.departmentName = tmpRow("cDeptName")
                departmentInfor.feeType = tmpRow("cFeeType")

                tmpList.Add(departmentInfor)
            Next

            ' When the query returns no rows, the upper bound is -1, which gives an empty array
            ' rather than Nothing.
            Dim tmpArr(tmpList.Count - 1) As ClsCheJianInfo
            For i As Integer = 0 To tmpList.Count - 1
                tmpArr(i) = tmpList.Item(i)
            Next

            Return tmpArr
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' The first batch is taken as it is, without copying. Later batches are appended after a ReDim
    ''' Preserve. For example, 3 existing records plus 2 new ones resize the array to 5 and copy the
    ''' new records into index 3 and index 4.
    ''' </summary>
    Private Sub addEmPloyees(ByRef theArray As ClsRenInformation(), ByVal newArray As ClsRenInformation())
        If theArray Is Nothing Then
            theArray = newArray
        Else
            Dim lengthTh As Integer = theArray.Length
            Dim totalLength As Integer = theArray.Length + newArray.Length
            ReDim Preserve theArray(totalLength - 1)
            For i As Integer = lengthTh To totalLength - 1
                theArray(i) = newArray(i - lengthTh)
            Next
        End If
    End Sub

    ''' <summary>
    ''' The table's rows are mapped in query order. An empty table yields a zero-length array, and
    ''' Nothing is returned only when the table itself is Nothing.
    ''' </summary>
    Public Function getEmployeeInforByCheJianBianH(Optional ByVal chejianBH As String = "") As ClsRenInformation()
        Dim EmployeeTbl As DataTable = getEmployeeS(chejianBH)

        Dim arrList As New ArrayList
        If EmployeeTbl IsNot Nothing Then
            For i As Integer = 0 To EmployeeTbl.Rows.Count - 1
                Dim EmployeeRow As DataRow = EmployeeTbl.Rows(i)
                Dim rentemp As New ClsRenInformation


                rentemp.employeeNum = Tools.GetTxt(EmployeeRow("cPerFeature1"))
                rentemp.employeeName = Tools.GetTxt(EmployeeRow("cPerFeature2"))
                rentemp.employeeTelephone = Tools.GetTxt(EmployeeRow("cPerFeature13"))
                rentemp.bumenName = Tools.GetTxt(EmployeeRow("cPerFeature27"))
                rentemp.bumenNum = Tools.GetTxt(EmployeeRow("cPerFeature28"))
                rentemp.employeeZhiWu = Tools.GetTxt(EmployeeRow("cPerFeature29"))
                rentemp.companyJishu = Tools.GetNum(EmployeeRow("cPerFeature38"))
                rentemp.employeeJishu = Tools.GetNum(EmployeeRow("cPerFeature37"))
                ' Only this mapping fills basicSalary. The duty-based mapping leaves it unset.
                rentemp.basicSalary = Tools.GetNum(EmployeeRow("cPerFeature48"))
                rentemp.employeeState = Tools.GetTxt(EmployeeRow("cPerFeature26"))

                arrList.Add(rentemp)
            Next

            Dim rentempArr(arrList.Count - 1) As ClsRenInformation
            For i As Integer = 0 To arrList.Count - 1
                rentempArr(i) = arrList(i)
            Next

            Return rentempArr
        End If

        Return Nothing
    End Function

    Public Function getEmployeeS(Optional ByVal chejianBH As String = "") As DataTable
        ' Quotes are escaped before the commas are expanded. Otherwise the quotes that the
        ' expansion inserts would be doubled as well. For example, "A,B" becomes "A','B", which
        ' fits the in('…') list as in('A','B').
        chejianBH = EscapeSqlQuote(chejianBH).Replace(",", "','")

        Dim tmpStr As String

        If chejianBH = "" Then
            ' With no code given, every person is returned whose cPerFeature49 is 0 and whose
            ' state cPerFeature26 is 0 or 1.
            tmpStr = "select * from sb_person where cPerFeature49=0 and (cPerFeature26=0 or cPerFeature26=1)"
        Else
            tmpStr = "select * from sb_person where cPerFeature28 in( '" & chejianBH & "') and cPerFeature49=0 and (cPerFeature26=0 or cPerFeature26=1)"
        End If

        Return g_Data.GetDataTable(tmpStr)

    End Function


    Public Function getRenYuansByZhiwu(ByVal zhiwu As String) As ClsRenInformation()
        Dim arrList As New ArrayList
        Dim tmpArr As ClsRenInformation()
        Dim tmpArr2 As ClsRenInformation()

        tmpArr = getEmployeeInforByZhiwu(zhiwu)

        ' The query does not filter on state, so only state "1" is kept here. Nothing is returned
        ' when none remain.
        If tmpArr.Length > 0 Then
            For i As Integer = 0 To tmpArr.Length - 1
                If tmpArr(i).employeeState = "1" Then
                    arrList.Add(tmpArr(i))
                End If
            Next
        End If

        If arrList.Count > 0 Then
            ReDim tmpArr2(arrList.Count - 1)
            For i As Integer = 0 To arrList.Count - 1
                tmpArr2(i) = arrList(i)
            Next
            Return tmpArr2

        End If

        Return Nothing
    End Function

    Public Function getEmployeeInforByZhiwu(ByVal zhiwu As String) As ClsRenInformation()
        Dim EmployeeTbl As DataTable = getEmployeesByZhiwu(zhiwu)

        Dim arrList As New ArrayList
        If EmployeeTbl IsNot Nothing Then
            For i As Integer = 0 To EmployeeTbl.Rows.Count - 1
                Dim EmployeeRow As DataRow = EmployeeTbl.Rows(i)
                Dim rentemp As New ClsRenInformation


                rentemp.employeeNum = Tools.GetTxt(EmployeeRow("cPerFeature1"))
                rentemp.employeeName = Tools.GetTxt(EmployeeRow("cPerFeature2"))
                rentemp.employeeTelephone = Tools.GetTxt(EmployeeRow("cPerFeature13"))
                rentemp.bumenName = Tools.GetTxt(EmployeeRow("cPerFeature27"))
                rentemp.bumenNum = Tools.GetTxt(EmployeeRow("cPerFeature28"))
                rentemp.employeeZhiWu = Tools.GetTxt(EmployeeRow("cPerFeature29"))
                rentemp.companyJishu = Tools.GetNum(EmployeeRow("cPerFeature38"))
                rentemp.employeeJishu = Tools.GetNum(EmployeeRow("cPerFeature37"))
                rentemp.employeeState = Tools.GetTxt(EmployeeRow("cPerFeature26"))

                arrList.Add(rentemp)
            Next

            Dim rentempArr(arrList.Count - 1) As ClsRenInformation
            For i As Integer = 0 To arrList.Count - 1
                rentempArr(i) = arrList(i)
            Next

            Return rentempArr
        End If

        Return Nothing
    End Function

    Public Function getEmployeesByZhiwu(ByVal zhiwu As String) As DataTable
        ' Each comma-separated code becomes a charIndex substring test on cPerFeature29. The tests
        ' are ORed together and combined with cPerFeature49 = 0. Because Split always returns at
        ' least one element, the where clause is always added.
        Dim tmpArr As String() = zhiwu.Split(",")
        Dim tmpStr As String = "select * from sb_Person"
        Dim addString As String

        If tmpArr.Length > 0 Then
            addString = ""
            For i As Integer = 0 To tmpArr.Length - 1
                If addString = "" Then
                    addString = " charIndex('" & EscapeSqlQuote(tmpArr(i)) & "',cPerFeature29)>0"
                Else
                    addString = addString & " or charIndex('" & EscapeSqlQuote(tmpArr(i)) & "',cPerFeature29)>0"
                End If
            Next


            tmpStr = tmpStr & " where cPerFeature49 = 0 and (" & addString & ")"
        End If

        Return g_Data.GetDataTable(tmpStr)
    End Function

    Private Shared Function EscapeSqlQuote(ByVal value As String) As String
        If value Is Nothing Then
            Return value
        End If
        Return value.Replace("'", "''")
    End Function
End Class
