Imports TELLEVAN.DataBase
Imports System.Data.SqlClient

''' <summary>
''' Holds rules read from 工资折算规则表, a subset of them sharing one 首字符, and a cursor row: the
''' constructor loads theRegularTbl, getChildArray fills subRegularArray, the navigation methods
''' move theRow over a list the caller passes, the edit methods validate a row before saving it
''' through g_Data, and executeSql returns the value of the first rule that matches a struBan.
''' </summary>
Public Class ClsRegular
    ''' <summary>
    ''' Filter on 车间 used by setValue and by getSql on every save; an empty string means no filter.
    ''' </summary>
    Public chejian As String
    Public theRegularTbl As DataTable
    ''' <summary>
    ''' Rows of theRegularTbl that share one 首字符, rebuilt as a new list by each getChildArray call.
    ''' </summary>
    Public subRegularArray As ArrayList
    ''' <summary>
    ''' Cursor row set by the navigation methods and cleared by the constructor and getChildArray;
    ''' executeSql declares its own local of the same name, so it never moves this cursor.
    ''' </summary>
    Public theRow As DataRow
    ''' <summary>
    ''' Loads the table at once, so theRegularTbl can be used as soon as the object exists.
    ''' </summary>
    Public Sub New(Optional ByVal chejian As String = "", Optional ByVal firstStr As String = "")
        Me.chejian = chejian
        theRow = Nothing
        setValue(chejian, firstStr)
    End Sub
    ''' <summary>
    ''' Picks one of four queries: no filter, 首字符 only, 车间 only, or both; each value has its single
    ''' quotes doubled, so a 车间 of A'B becomes where 车间='A''B'.
    ''' </summary>
    Private Sub setValue(Optional ByVal chejian As String = "", Optional ByVal firstStr As String = "")
        Dim sql As String
        If chejian = "" Then
            If firstStr = "" Then
                sql = "select * from 工资折算规则表"
            Else
                sql = "select * from 工资折算规则表 where 首字符='" + Replace(firstStr, "'", "''") + "'"
            End If
        Else
            If firstStr = "" Then
                sql = "select * from 工资折算规则表 where 车间='" + Replace(chejian, "'", "''") + "'"
            Else
                sql = "select * from 工资折算规则表 where 车间='" + Replace(chejian, "'", "''") + "' and 首字符='" + Replace(firstStr, "'", "''") + "'"
            End If
        End If
        ' Replaces the table object, so rows and lists taken from the previous table no longer
        ' belong to theRegularTbl.
        theRegularTbl = g_Data.GetDataTable(sql)
    End Sub
    ''' <summary>
    ''' A row passes only if 首字符 is not blank, every bound whose value and matching 比较 operator are
    ''' both filled in is numeric, and 折算表达式 is a non-blank number; for example 周长下限 abc fails when
    ''' 比较1 is &lt; but is ignored when 比较1 is empty.
    ''' </summary>
    Public Function checkValidity(ByVal theRegular As DataRow) As Boolean
        Dim isValid As Boolean = True
        Dim strvalid As Boolean = False
        checkValidity = False
        isValid = (Not Trim(Tools.GetTxt(theRegular("首字符"))) = "")
        If Not isValid Then Return False
        If Trim(Tools.GetTxt(theRegular("周长下限"))) <> "" AndAlso Tools.GetTxt(theRegular("比较1")) <> "" Then
            isValid = isValid And IsNumeric(Trim(Tools.GetTxt(theRegular("周长下限"))))
            If Not isValid Then Return False
        End If
        If Trim(Tools.GetTxt(theRegular("周长上限"))) <> "" AndAlso Tools.GetTxt(theRegular("比较2")) <> "" Then
            isValid = isValid And IsNumeric(Trim(Tools.GetTxt(theRegular("周长上限"))))
            If Not isValid Then Return False
        End If
        If Trim(Tools.GetTxt(theRegular("版长下限"))) <> "" AndAlso Tools.GetTxt(theRegular("比较3")) <> "" Then
            isValid = isValid And IsNumeric(Trim(Tools.GetTxt(theRegular("版长下限"))))
            If Not isValid Then Return False
        End If
        If Trim(Tools.GetTxt(theRegular("版长上限"))) <> "" AndAlso Tools.GetTxt(theRegular("比较4")) <> "" Then
            isValid = isValid And IsNumeric(Trim(Tools.GetTxt(theRegular("版长上限"))))
            If Not isValid Then Return False
        End If
        If Trim(Tools.GetTxt(theRegular("多品种下限"))) <> "" AndAlso Tools.GetTxt(theRegular("比较5")) <> "" Then
            isValid = isValid And IsNumeric(Trim(Tools.GetTxt(theRegular("多品种下限"))))
            If Not isValid Then Return False
        End If
        If Trim(Tools.GetTxt(theRegular("多品种上限"))) <> "" AndAlso Tools.GetTxt(theRegular("比较6")) <> "" Then
            isValid = isValid And IsNumeric(Trim(Tools.GetTxt(theRegular("多品种上限"))))
            If Not isValid Then Return False
        End If
        If Trim(Tools.GetTxt(theRegular("支数下限"))) <> "" AndAlso Tools.GetTxt(theRegular("比较7")) <> "" Then
            isValid = isValid And IsNumeric(Trim(Tools.GetTxt(theRegular("支数下限"))))
            If Not isValid Then Return False
        End If
        If Trim(Tools.GetTxt(theRegular("支数上限"))) <> "" AndAlso Tools.GetTxt(theRegular("比较8")) <> "" Then
            isValid = isValid And IsNumeric(Trim(Tools.GetTxt(theRegular("支数上限"))))
            If Not isValid Then Return False
        End If
        ' strvalid is never set to True, so a blank or non-numeric 折算表达式 always makes the row
        ' invalid.
        If Trim(Tools.GetTxt(theRegular("折算表达式"))) <> "" Then
            If IsNumeric(Trim(Tools.GetTxt(theRegular("折算表达式")))) Then
                isValid = isValid And True
            Else
                isValid = isValid And strvalid
            End If
        Else
            isValid = isValid And strvalid
        End If
        checkValidity = isValid
    End Function
    ''' <summary>
    ''' Returns Nothing, read as False, when no table is loaded; otherwise it validates, adds the
    ''' row to the caller's table, saves it, reloads theRegularTbl and rebuilds subRegularArray for
    ''' the new row's 首字符.
    ''' </summary>
    Public Function addRegular(ByRef theRow As DataRow, ByRef theTbl As DataTable) As Boolean
        If theRegularTbl Is Nothing Then Return Nothing
        addRegular = False
        If Not checkValidity(theRow) Then Return False
        theTbl.Rows.Add(theRow)
        g_Data.updateDataset(theTbl, getSql)
        ' Reloads with only the 车间 filter, so any 首字符 filter given to the constructor is dropped
        ' from here on.
        setValue(chejian)
        getChildArray(Tools.GetTxt(theRow("首字符")))
        Return True
    End Function
    ''' <summary>
    ''' Expects the row to be already changed inside theRegular; it only validates and saves, and
    ''' reloads neither theRegularTbl nor subRegularArray.
    ''' </summary>
    Public Function editRegular(ByRef theRow As DataRow, ByRef theRegular As DataTable) As Boolean
        editRegular = False
        If Not checkValidity(theRow) Then Return False
        g_Data.updateDataset(theRegular, getSql)
        Return True
    End Function
    ''' <summary>
    ''' Returns Nothing, read as False, when there is no row; 首字符 is read before Delete because a
    ''' deleted row's fields can no longer be read, and clearing the ByRef theRow also clears the
    ''' caller's variable.
    ''' </summary>
    Public Function deleteRegular(ByRef theRow As DataRow, ByRef theTblArray As ArrayList, ByRef theRegular As DataTable) As Boolean
        deleteRegular = Nothing
        If theRow Is Nothing Then Return deleteRegular
        Dim strFirst As String = Tools.GetTxt(theRow("首字符"))
        theRow.Delete()
        g_Data.updateDataset(theRegular, getSql)
        getChildArray(strFirst)
        theRow = Nothing
        Return True
    End Function

    ''' <summary>
    ''' Query passed with each save; it matches setValue's 车间 filter but never adds a 首字符 condition.
    ''' </summary>
    Private Function getSql() As String
        If chejian = "" Then
            Return "select * from 工资折算规则表"
        Else
            Return "select * from 工资折算规则表 where 车间='" + Replace(chejian, "'", "''") + "'"
        End If
    End Function


    ''' <summary>
    ''' Returns how many rows have 首字符 equal to firstStr, or 0 with subRegularArray left as it was
    ''' when no table is loaded; quotes are doubled for the DataTable filter expression, and theRow
    ''' is cleared so navigation starts over.
    ''' </summary>
    Public Function getChildArray(ByVal firstStr As String) As Integer
        getChildArray = Nothing
        If theRegularTbl Is Nothing Then
            Return getChildArray
        End If
        subRegularArray = New ArrayList
        Dim i As Integer
        Dim filter As String = ("首字符='" & Replace(firstStr, "'", "''") & "'")
        Dim theRows() As DataRow = theRegularTbl.Select(filter)
        For i = 0 To theRows.Length - 1
            subRegularArray.Add(theRows(i))
        Next
        theRow = Nothing
        Return theRows.Length
    End Function

    ''' <summary>
    ''' A Nothing current row, or one not in the list (IndexOf gives -1), yields the first item; at
    ''' the last item it returns Nothing and leaves theRow unchanged, so with three items and the
    ''' current at index 2 the result is Nothing.
    ''' </summary>
    Public Function nextRow(ByRef currentRow As DataRow, ByRef theTblArray As ArrayList) As DataRow
        If currentRow Is Nothing Then
            If theTblArray.Count = 0 Then
                Return Nothing
            Else
                theRow = theTblArray.Item(0)
                Return theTblArray.Item(0)
            End If
        End If
        If theTblArray.Count = 0 Then
            Return Nothing
        End If
        Dim intCurrentIndex As Integer = theTblArray.IndexOf(currentRow)
        If intCurrentIndex < theTblArray.Count - 1 Then
            theRow = theTblArray.Item(intCurrentIndex + 1)
            Return theTblArray.Item(intCurrentIndex + 1)
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns Nothing when the current row is first, Nothing or not in the list, since IndexOf
    ''' then gives 0 or -1; otherwise theRow moves back one item.
    ''' </summary>
    Public Function beforeRow(ByRef currentRow As DataRow, ByRef theTblArray As ArrayList) As DataRow
        If theTblArray.Count = 0 Then
            Return Nothing
        End If
        Dim intCurrentIndex As Integer = theTblArray.IndexOf(currentRow)
        If intCurrentIndex > 0 Then

            theRow = theTblArray.Item(intCurrentIndex - 1)
            Return theTblArray.Item(intCurrentIndex - 1)
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Both move methods set theRow to an end item of the list, and return Nothing with theRow
    ''' unchanged when the list is empty.
    ''' </summary>
    Public Function moveFirst(ByRef theTblArray As ArrayList) As DataRow
        If theTblArray.Count = 0 Then
            Return Nothing
        End If
        theRow = theTblArray.Item(0)
        Return theRow
    End Function
    Public Function moveLast(ByRef theTblArray As ArrayList) As DataRow
        If theTblArray.Count = 0 Then
            Return Nothing
        End If
        theRow = theTblArray.Item(theTblArray.Count - 1)
        Return theRow
    End Function
    ''' <summary>
    ''' Scans the rules in table order and returns the result of the first one that matches; returns
    ''' 0 when theBan is Nothing and 1 when no table is loaded.
    ''' </summary>
    Public Function executeSql(ByVal theBan As struBan, Optional ByVal cliao As String = "") As Single
        If theBan Is Nothing Then Return 0
        If theRegularTbl Is Nothing Then Return 1
        Dim i As Integer
        For i = 0 To theRegularTbl.Rows.Count - 1
            Dim theRow As DataRow = theRegularTbl.Rows(i)
            Dim intFirstLen As Integer = Tools.GetTxt(theRow("首字符")).Length
            ' An empty banhao leaves the function at once with the Single default 0.
            If theBan.banhao <> "" Then
                ' Prefix match: a 首字符 of AB matches banhao AB123 because Left takes as many
                ' characters as 首字符 has.
                If Left(theBan.banhao, intFirstLen) = theRow("首字符") Then
                    Dim isValid As Boolean = True
                    Dim b1, b2, b3, b4, b5, b6, b7, b8, b9 As Boolean
                    Dim b11, b12, b13 As Boolean
                    Dim b14 As Boolean
                    ' 包含字符 and 客户名 have spaces removed first; an empty 包含字符 is found at position
                    ' 1, so it never rules the row out, and an empty khming passes the customer
                    ' check.
                    isValid = InStr(theBan.banhao, Tools.GetTxt(theRow("包含字符")).Replace(" ", "")) > 0 _
                    And (theBan.khming = "" Or InStr(ClsEmployee.getKehuNameByNum(theBan.khming, Nothing), Tools.GetTxt(theRow("客户名")).Replace(" ", "")) > 0)
                    If isValid Then
                        b1 = isValid
                        ' Each bound is tested as lower op value or value op upper, so 周长下限 100
                        ' with 比较1 <= and zhchang 120 gives 100 <= 120, True; a blank operator
                        ' makes logicCompare return True and turns that bound off.
                        b2 = logicCompare(Tools.GetNum(theRow("周长下限")), Tools.GetTxt(theRow("比较1")), theBan.zhchang)
                        b3 = logicCompare(theBan.zhchang, Tools.GetTxt(theRow("比较2")), Tools.GetNum(theRow("周长上限")))
                        b4 = logicCompare(Tools.GetNum(theRow("版长下限")), Tools.GetTxt(theRow("比较3")), theBan.bchang)
                        b5 = logicCompare(theBan.bchang, Tools.GetTxt(theRow("比较4")), Tools.GetNum(theRow("版长上限")))
                        b6 = logicCompare(Tools.GetNum(theRow("多品种下限")), Tools.GetTxt(theRow("比较5")), theBan.duopinzhong)
                        b7 = logicCompare(theBan.duopinzhong, Tools.GetTxt(theRow("比较6")), Tools.GetNum(theRow("多品种上限")))
                        b8 = logicCompare(Tools.GetNum(theRow("支数下限")), Tools.GetTxt(theRow("比较7")), theBan.zhshu)
                        b9 = logicCompare(theBan.zhshu, Tools.GetTxt(theRow("比较8")), Tools.GetNum(theRow("支数上限")))
                        ' 版辊来源 is checked only when both it and cliao are filled in; 版辊结构, 配版 and
                        ' 菜种版 below are likewise checked only when filled in.
                        If (Tools.GetTxt(theRow("版辊来源")) <> "" And cliao <> "") Then
                            If Tools.GetTxt(theRow("版辊来源")) = cliao Then
                                b14 = True
                            Else
                                b14 = False
                            End If
                        Else
                            b14 = True
                        End If
                        If Tools.GetTxt(theRow("版辊结构")) <> "" Then
                            If Tools.GetTxt(theRow("版辊结构")) = Tools.GetTxt(theBan.banleibie) Then
                                b11 = True
                            Else
                                b11 = False
                            End If
                        Else
                            b11 = True
                        End If
                        If Tools.GetTxt(theRow("配版")) <> "" Then
                            If theRow("配版") = theBan.pb Then
                                b12 = True
                            Else
                                b12 = False
                            End If
                        Else
                            b12 = True
                        End If
                        If Tools.GetTxt(theRow("菜种版")) <> "" Then
                            If theRow("菜种版") = theBan.czb Then
                                b13 = True
                            Else
                                b13 = False
                            End If
                        Else
                            b13 = True
                        End If
                        isValid = b1 And b2 And b3 And b4 And b5 And b6 And b7 And b8 And b9 And b11 And b12 And b13 And b14
                        If isValid Then
                            ' 折算方式 0 or blank returns 折算表达式 as is; 1 gives
                            ' bchang*zhchang*折算表达式/100, so 80, 50 and 3 give 120; 2 divides by
                            ' 1000000 instead, so 80, 50 and 5 give 0.02; results are rounded to
                            ' two places.
                            If Tools.GetTxt(theRow("折算方式")) = "0" Or Tools.GetTxt(theRow("折算方式")) = "" Then
                                Return Tools.GetNum(theRow("折算表达式"))
                            ElseIf Tools.GetTxt(theRow("折算方式")) = "1" Then
                                Return Math.Round(theBan.bchang * theBan.zhchang * Tools.GetNum(theRow("折算表达式")) / 100, 2)
                            ElseIf Tools.GetTxt(theRow("折算方式")) = "2" Then
                                Return Math.Round(theBan.bchang * theBan.zhchang * Tools.GetNum(theRow("折算表达式")) / 1000000, 2)
                            Else
                                ' Any other 折算方式 stops the scan, and since i still points at this
                                ' row the function then ends with 0.
                                Exit For
                            End If
                        End If
                    End If
                End If
            Else
                Exit Function
            End If
        Next
        ' When the loop runs out, i equals Rows.Count, so no matching rule, or an empty table,
        ' returns 1.
        If i > theRegularTbl.Rows.Count - 1 Then
            Return 1
        End If
    End Function
    ''' <summary>
    ''' Evaluates beforeValue op behindValue for the six operators; any other text, including empty,
    ''' returns True.
    ''' </summary>
    Private Function logicCompare(ByVal beforeValue As Double, ByVal theCompare As String, ByVal behindValue As Double) As Boolean
        Dim compare As String = Tools.GetTxt(theCompare)
        If compare = "<" Then
            If beforeValue < behindValue Then Return True
            Return False
        ElseIf compare = "<=" Then
            If beforeValue <= behindValue Then Return True
            Return False
        ElseIf compare = ">" Then
            If beforeValue > behindValue Then Return True
            Return False
        ElseIf compare = ">=" Then
            If beforeValue >= behindValue Then Return True
            Return False
        ElseIf compare = "<>" Then
            If beforeValue <> behindValue Then Return True
            Return False
        ElseIf compare = "=" Then
            If beforeValue = behindValue Then Return True
            Return False
        Else
            Return True
        End If
    End Function


End Class
