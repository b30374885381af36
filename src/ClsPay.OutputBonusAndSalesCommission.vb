' Computes two kinds of pay figures: daily production bonuses per workshop from the workshop
' survival table, and sales staff amounts (plate fees, discounts, collected payments and
' commission) for a date range. On the sales side, getBanFee, getYouHui and getFunds each build a
' table with one row per person, and mergeTbl joins them by 业务员 into one row per person. getFunds
' hands the grouped payment table to getMoney. getMoney splits each person's payments into
' customer-specific and general parts and prices each part with executeRegular's band lookup.
' deleteGzBB clears one month's stored pay for one workshop, and the queries shown here go through
' g_Data.
Imports TELLEVAN.DataBase
Imports System.Data.SqlClient

Partial Public Class ClsPay
#Region "工资"
#Region "工资_过滤" 

    ''' <summary>
    ''' 执行商务工资_过滤
    ''' </summary>
    ''' <param name="startDate"></param>
    ''' <param name="endDate"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
  
    Function queryGZ_GLSC(ByVal startDate As String, ByVal endDate As String) As DataTable
        ' Reads every workshop row whose date lies in the range, with both ends included by
        ' BETWEEN, and derives 当日完成 in SQL as 目标 times 目标完成率. The loop then writes the bonus into
        ' each row of this same table, which is returned.
        Dim theTbl As DataTable = g_Data.GetDataTable("select 日期,车间,存活数 as 当日存活,目标*目标完成率 as 当日完成 from 生产_车间存活表 where 日期 between '" & Replace(startDate, "'", "''") & "' and '" & Replace(endDate, "'", "''") & "' ")
        theTbl.Columns.Add("当日生产工资", GetType(System.Double))
        Dim theRow As System.Data.DataRow
        ' Both arrays have indices 0 to 31, so each day of the month from 1 to 31 has a slot and
        ' index 0 is unused. In a range that spans two months the same day number is reused, and
        ' theArrDate records which date a slot currently holds.
        Dim theArr(31) As Integer
        Dim theArrDate(31) As Date
        For KK As Integer = 0 To theTbl.Rows.Count - 1
            theRow = theTbl.Rows(KK)
            ' Each row starts at 0, so a workshop with no rule below, or a 电镀 day with no
            ' comparison row, ends with 0.
            theTbl.Rows(KK)("当日生产工资") = 0
            ' 机加 is tiered by 当日存活: above 200 the threshold is 150, above 150 it is 140, above 100
            ' it is 130, and otherwise 120. Reaching the threshold pays 2 per unit over it plus
            ' 40. Example: 存活 180 and 完成 155 give (155-140)*2+40 = 70, while 完成 139 at the same 存活
            ' gives 0.
            If theRow("车间") = "机加" Then
                If theRow("当日存活") > 200 Then
                    If theRow("当日完成") >= 150 Then
                        theRow("当日生产工资") = (theRow("当日完成") - 150) * 2 + 40
                    Else
                        theRow("当日生产工资") = 0
                    End If
                ElseIf theRow("当日存活") > 150 Then
                    If theRow("当日完成") >= 140 Then
                        theRow("当日生产工资") = (theRow("当日完成") - 140) * 2 + 40
                    Else
                        theRow("当日生产工资") = 0
                    End If
                ElseIf theRow("当日存活") > 100 Then
                    If theRow("当日完成") >= 130 Then
                        theRow("当日生产工资") = (theRow("当日完成") - 130) * 2 + 40
                    Else
                        theRow("当日生产工资") = 0
                    End If
                Else
                    If theRow("当日完成") >= 120 Then
                        theRow("当日生产工资") = (theRow("当日完成") - 120) * 2 + 40
                    Else
                        theRow("当日生产工资") = 0
                    End If
                End If
            End If

            Dim theDate As Date = CDate(theRow("日期"))
            Dim theDay As Integer = theDate.Day
            ' This stores 当日完成 by day of month (index 1 to 31) for 电镀 rows only, with the date
            ' it was read for. The 电镀 branch below reads the previous day's entry.
            If theRow("车间") = "电镀" Then theArr(theDay) = theRow("当日完成") : theArrDate(theDay) = theDate.Date
            ' 电镀 is not tiered by 当日存活; its threshold is the previous day's 当日完成, and the rate is
            ' the same 2 per unit plus 40.
            If theRow("车间") = "电镀" Then

                ' When theArr holds no value for the previous day (the first date of the range, the
                ' 26th against the 25th, or a day not read yet or without a row), the comparison value
                ' comes from a separate query for that day; with no row for it there is no bonus.
                If theArrDate(theDate.AddDays(-1).Day) <> theDate.AddDays(-1).Date Then
                    '每月26日，与上月25日对比 
                    Dim sqlStr As String = "select 日期,车间,存活数 as 当日存活,目标*目标完成率 as 当日完成 from 生产_车间存活表  where 车间='电镀' and 日期='" & theDate.AddDays(-1) & "'"
                    Dim frTbl As DataTable = g_Data.GetDataTable(sqlStr)
                    If frTbl.Rows.Count > 0 Then
                        ' Example: a previous day of 120 and a current day of 130 give
                        ' (130-120)*2+40 = 60, while 115 gives 0.
                        If theRow("当日完成") >= frTbl.Rows(0)("当日完成") Then
                            theRow("当日生产工资") = (theRow("当日完成") - frTbl.Rows(0)("当日完成")) * 2 + 40
                        Else
                            theRow("当日生产工资") = 0
                        End If
                    End If
                Else
                    Dim lsDay As Integer
                    ' For day 1, AddDays(-1).Day is the last day of the previous month (28 to 31);
                    ' for other days it equals theDay-1. Either way this picks the slot of the day
                    ' before. That slot is known to hold that date, because of the check above.
                    If theDay = 1 Then
                        lsDay = theDate.AddDays(-1).Day
                    Else
                        lsDay = theDay - 1
                    End If
                    If theRow("当日完成") >= theArr(lsDay) Then
                        theRow("当日生产工资") = (theRow("当日完成") - theArr(lsDay)) * 2 + 40
                    Else
                        theRow("当日生产工资") = 0
                    End If
                End If


            End If
            ' 电雕 uses five tiers with 当日存活 cut-offs 400, 350, 300 and 200 and thresholds 150, 140,
            ' 130, 110 and 100, under the same 2-per-unit-plus-40 rule. Example: 存活 320 and 完成 140
            ' give (140-130)*2+40 = 60.
            If theRow("车间") = "电雕" Then
                If theRow("当日存活") > 400 Then
                    If theRow("当日完成") >= 150 Then
                        theRow("当日生产工资") = (theRow("当日完成") - 150) * 2 + 40
                    Else
                        theRow("当日生产工资") = 0
                    End If
                ElseIf theRow("当日存活") > 350 Then
                    If theRow("当日完成") >= 140 Then
                        theRow("当日生产工资") = (theRow("当日完成") - 140) * 2 + 40
                    Else
                        theRow("当日生产工资") = 0
                    End If
                ElseIf theRow("当日存活") > 300 Then
                    If theRow("当日完成") >= 130 Then
                        theRow("当日生产工资") = (theRow("当日完成") - 130) * 2 + 40
                    Else
                        theRow("当日生产工资") = 0
                    End If
                ElseIf theRow("当日存活") > 200 Then
                    If theRow("当日完成") >= 110 Then
                        theRow("当日生产工资") = (theRow("当日完成") - 110) * 2 + 40
                    Else
                        theRow("当日生产工资") = 0
                    End If
                Else
                    If theRow("当日完成") >= 100 Then
                        theRow("当日生产工资") = (theRow("当日完成") - 100) * 2 + 40
                    Else
                        theRow("当日生产工资") = 0
                    End If
                End If
            End If
            ' 片线 uses a base of 50 instead of 40, with cut-offs 300, 200 and 150 and thresholds
            ' 150, 130, 105 and 90. Example: 存活 160 and 完成 110 give (110-105)*2+50 = 60.
            If theRow("车间") = "片线" Then
                If theRow("当日存活") > 300 Then
                    If theRow("当日完成") >= 150 Then
                        theRow("当日生产工资") = (theRow("当日完成") - 150) * 2 + 50
                    Else
                        theRow("当日生产工资") = 0
                    End If
                ElseIf theRow("当日存活") > 200 Then
                    If theRow("当日完成") >= 130 Then
                        theRow("当日生产工资") = (theRow("当日完成") - 130) * 2 + 50
                    Else
                        theRow("当日生产工资") = 0
                    End If
                ElseIf theRow("当日存活") > 150 Then
                    If theRow("当日完成") >= 105 Then
                        theRow("当日生产工资") = (theRow("当日完成") - 105) * 2 + 50
                    Else
                        theRow("当日生产工资") = 0
                    End If
                Else
                    If theRow("当日完成") >= 90 Then
                        theRow("当日生产工资") = (theRow("当日完成") - 90) * 2 + 50
                    Else
                        theRow("当日生产工资") = 0
                    End If
                End If
            End If

            ' 生产 compares with a strict greater-than where the others use >=. For 存活 above 300 and
            ' at most 400, 完成 of exactly 110 gives 0, and 111 gives 42.
            If theRow("车间") = "生产" Then
                ' Above 400 there are two rates. 完成 over 140 earns 3 per unit over 140 plus 40, 完成
                ' from 120 to 140 earns 2 per unit over 120 plus 40, and below 120 earns 0.
                ' Example: 150 gives 10*3+40 = 70, and 130 gives 10*2+40 = 60.
                If theRow("当日存活") > 400 Then
                    If theRow("当日完成") > 140 Then
                        theRow("当日生产工资") = (theRow("当日完成") - 140) * 3 + 40
                    ElseIf theRow("当日完成") < 120 Then
                        theRow("当日生产工资") = 0
                    Else
                        theRow("当日生产工资") = (theRow("当日完成") - 120) * 2 + 40
                    End If
                ElseIf theRow("当日存活") > 300 Then
                    If theRow("当日完成") > 110 Then
                        theRow("当日生产工资") = (theRow("当日完成") - 110) * 2 + 40
                    Else
                        theRow("当日生产工资") = 0
                    End If
                Else
                    If theRow("当日完成") > 100 Then
                        theRow("当日生产工资") = (theRow("当日完成") - 100) * 2 + 40
                    Else
                        theRow("当日生产工资") = 0
                    End If
                End If
            End If
        Next
        ' Rows of workshops not named above keep the 0 set at the start of the loop.
        Return theTbl
    End Function
#End Region

    ''' <summary>
    ''' 按月，车间删除工资数据
    ''' </summary>
    ''' <param name="cmd"></param>
    ''' <param name="chejian"></param>
    ''' <param name="strDate"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function deleteGzBB(ByVal cmd As SqlCommand, ByVal chejian As String, ByVal strDate As String) As Boolean
        ' Both deletes filter by 月 and 车间 with single quotes doubled, and both run one after the
        ' other through the caller's SqlCommand.
        Dim sqlStr As String = "delete from 工资_辊线 where 月='" & Replace(strDate, "'", "''") & "' and 车间='" & Replace(chejian, "'", "''") & "' "
        g_Data.ExecuteNonQuery(cmd, sqlStr)
        sqlStr = "delete from 工资_绩效表 where 月='" & Replace(strDate, "'", "''") & "' and 车间='" & Replace(chejian, "'", "''") & "' "
        g_Data.ExecuteNonQuery(cmd, sqlStr)
        ' Returns True whenever both calls come back without throwing; an exception from either
        ' one reaches the caller.
        Return True
    End Function

#Region "商务工资"
    ''' <summary>
    ''' 汇总商务的业务提成
    ''' </summary>
    ''' <param name="personList"></param>
    ''' <param name="theTbl1"></param>
    ''' <param name="theTbl2"></param>
    ''' <param name="theTbl3"></param>
    ''' <param name="theTbl4"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function mergeTbl(ByVal personList As ArrayList, _
    ByVal theTbl1 As DataTable, ByVal theTbl2 As DataTable, _
    ByVal theTbl3 As DataTable, ByVal theTbl4 As DataTable) As DataTable
        ' The output schema gathers the four per-person tables: 版费 from the first, 优惠 from the
        ' second, 回款金额 and 回款提成 from the third, and 欠款 from the fourth.
        Dim theTbl As New DataTable
        theTbl.Columns.Add("人员编号", GetType(System.String))
        theTbl.Columns.Add("业务员", GetType(System.String))
        theTbl.Columns.Add("版费", GetType(System.Double))
        theTbl.Columns.Add("优惠", GetType(System.Double))
        theTbl.Columns.Add("回款金额", GetType(System.Double))
        theTbl.Columns.Add("回款提成", GetType(System.Double))
        theTbl.Columns.Add("欠款", GetType(System.Double))

        ' An empty personList yields Nothing rather than an empty table, so callers must check for
        ' Nothing.
        If personList.Count > 0 Then
            Dim theRow As DataRow
            Dim subRows1(), subRows2(), subRows3(), subRows4() As DataRow
            For KK As Integer = 0 To personList.Count - 1
                theRow = theTbl.NewRow
                theRow("人员编号") = ""
                theRow("业务员") = personList(KK)
                ' Each source table is filtered by 业务员 with quotes doubled for the filter
                ' expression. Only the first matching row is read, so later duplicates are
                ' ignored, and a person missing from a table leaves that column DBNull.
                subRows1 = theTbl1.Select("业务员='" & Replace(CStr(personList(KK)), "'", "''") & "'")
                subRows2 = theTbl2.Select("业务员='" & Replace(CStr(personList(KK)), "'", "''") & "'")
                subRows3 = theTbl3.Select("业务员='" & Replace(CStr(personList(KK)), "'", "''") & "'")
                subRows4 = theTbl4.Select("业务员='" & Replace(CStr(personList(KK)), "'", "''") & "'")

                If subRows1.Length > 0 Then
                    theRow("版费") = Tools.GetNum(subRows1(0)("版费"))
                End If

                If subRows2.Length > 0 Then
                    theRow("优惠") = Tools.GetNum(subRows2(0)("优惠"))
                End If

                If subRows3.Length > 0 Then
                    theRow("回款金额") = Tools.GetNum(subRows3(0)("回款金额"))
                    theRow("回款提成") = Tools.GetNum(subRows3(0)("回款提成"))
                End If

                If subRows4.Length > 0 Then
                    theRow("欠款") = Tools.GetNum(subRows4(0)("欠款"))
                End If
                theTbl.Rows.Add(theRow)
            Next
            Return theTbl
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' 查询所有业务员的版费
    ''' </summary>
    ''' <param name="personList"></param>
    ''' <param name="startDate"></param>
    ''' <param name="endDate"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getBanFee(ByVal personList As ArrayList, _
                              ByVal startDate As Date, ByVal endDate As Date) As DataTable
        '建立表
        Dim theTbl As New DataTable
        ' Builds one row per person in list order, including people with no fees, and leaves 人员编号
        ' blank.
        theTbl.Columns.Add("人员编号", GetType(System.String))
        theTbl.Columns.Add("业务员", GetType(System.String))
        theTbl.Columns.Add("版费", GetType(System.Double))
        Dim theRow As DataRow
        '查询
        For KK As Integer = 0 To personList.Count - 1
            theRow = theTbl.NewRow
            theRow("人员编号") = ""
            theRow("业务员") = personList(KK)
            ' This runs one database query per person.
            theRow("版费") = searchBanFee(startDate, endDate, CStr(personList(KK)))
            theTbl.Rows.Add(theRow)
        Next
        Return theTbl
    End Function
    ''' <summary>
    ''' 查询具体，一个业务员的所有客户的版费
    ''' </summary>
    ''' <param name="startDate"></param>
    ''' <param name="endDate"></param>
    ''' <param name="thePerson"></param>
    ''' <returns>返回具体的版费</returns>
    ''' <remarks></remarks>
    Public Function searchBanFee(ByVal startDate As Date, ByVal endDate As Date, ByVal thePerson As String) As Double
        Dim sqlStr As String
        ' An aggregate without GROUP BY returns exactly one row even when nothing matches, so
        ' Rows(0) exists; in that case the sum is NULL and Tools.GetNum receives DBNull. BETWEEN
        ' includes both dates, and the Date values are appended by their default string
        ' conversion.
        sqlStr = "SELECT  SUM(总价) AS 本月版费 " _
            & "FROM 财务表 " _
            & "WHERE (输入日期 BETWEEN '" & startDate & "' AND '" & endDate & "' and 业务员='" & Replace(thePerson, "'", "''") & "')"
        Dim banTbl As DataTable = g_Data.GetDataTable(sqlStr)
        Return Tools.GetNum(banTbl.Rows(0)("本月版费"))
    End Function

    ''' <summary>
    ''' 查询所有员工的优惠额
    ''' </summary>
    ''' <param name="personList"></param>
    ''' <param name="startDate"></param>
    ''' <param name="endDate"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function getYouHui(ByVal personList As ArrayList, _
                              ByVal startDate As Date, ByVal endDate As Date) As DataTable
        '建立表
        Dim theTbl As New DataTable
        theTbl.Columns.Add("人员编号", GetType(System.String))
        theTbl.Columns.Add("业务员", GetType(System.String))
        theTbl.Columns.Add("优惠", GetType(System.Double))
        Dim theRow As DataRow
        '查询
        For KK As Integer = 0 To personList.Count - 1
            theRow = theTbl.NewRow
            theRow("人员编号") = ""
            theRow("业务员") = personList(KK)
            theRow("优惠") = searchYouHui(startDate, endDate, CStr(personList(KK)))
            theTbl.Rows.Add(theRow)
        Next
        Return theTbl
    End Function

    ''' <summary>
    ''' 查询具体，一个员工的所有客户的优惠
    ''' </summary>
    ''' <param name="startDate"></param>
    ''' <param name="endDate"></param>
    ''' <param name="thePerson"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function searchYouHui(ByVal startDate As Date, ByVal endDate As Date, ByVal thePerson As String) As Double

        Dim sqlStr As String
        ' Only discount rows whose State is 0 or NULL are counted. Dates are written as yyyyMMdd
        ' HH:mm:ss in the invariant culture, an unseparated form that SQL Server reads the same
        ' way under any language setting. As with the fee query, the aggregate always returns one
        ' row.
        sqlStr = "SELECT  SUM(优惠金额) as 优惠金额 " _
            & "FROM 优惠表 " _
            & "WHERE (dbo.[优惠表].[State] =0 or dbo.[优惠表].[State] is null) and  (优惠日期 BETWEEN '" & startDate.ToString("yyyyMMdd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "' AND '" & endDate.ToString("yyyyMMdd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "' and 业务员='" & Replace(thePerson, "'", "''") & "') "
        Dim theRows As DataTable = g_Data.GetDataTable(sqlStr)
        Return Tools.GetNum(theRows.Rows(0)("优惠金额"))
    End Function
    ''' <summary>
    ''' Unlike the 版费 and 优惠 builders, this fetches payments once for the whole range and filters
    ''' them in memory per person, so the payment query count does not grow with personList.
    ''' getMoney still queries rules per person and per customer.
    ''' </summary>
    Public Function getFunds(ByVal personList As ArrayList, _
    ByVal startDate As Date, ByVal endDate As Date) As DataTable
        Dim theTbl As New DataTable
        theTbl.Columns.Add("人员编号", GetType(System.String))
        theTbl.Columns.Add("业务员", GetType(System.String))
        theTbl.Columns.Add("回款金额", GetType(System.Double))
        theTbl.Columns.Add("回款提成", GetType(System.Double))
        Dim theRow As DataRow
        '获取这段时间回款
        Dim tbl As DataTable = SearchReturnFunds(startDate, endDate)
        For KK As Integer = 0 To personList.Count - 1
            theRow = theTbl.NewRow
            theRow("人员编号") = ""
            theRow("业务员") = personList(KK)
            ' Compute over a filter with no matching rows yields DBNull, which is passed to
            ' Tools.GetNum.
            theRow("回款金额") = Tools.GetNum(tbl.Compute("Sum(回款金额)", "业务员='" & Replace(CStr(personList(KK)), "'", "''") & "'"))
            ' The commission is taken from the same grouped table, so 回款金额 and 回款提成 rest on
            ' identical data.
            theRow("回款提成") = getMoney(tbl, CStr(personList(KK)))
            theTbl.Rows.Add(theRow)
        Next
        Return theTbl
    End Function

    ''' <summary>
    ''' 查询所有回款，按业务员，客户汇总
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SearchReturnFunds(ByVal startDate As Date, ByVal endDate As Date) As DataTable
        Dim sqlStr As String
        ' The start is exclusive and the end inclusive (> start, <= end). Back-to-back periods
        ' that share a boundary therefore count a payment dated exactly on it only once, in the
        ' earlier period. Grouping by 业务员 and 客户名称 gives one summed row per person and customer.
        sqlStr = "select 业务员,客户名称,sum(回款金额) as 回款金额 from 回款表 where (回款日期 > '" & startDate.ToString("yyyyMMdd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "' AND 回款日期 <= '" & endDate.ToString("yyyyMMdd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "') group by 业务员,客户名称"
        Return g_Data.GetDataTable(sqlStr)
    End Function

    ''' <summary>
    ''' 根据(业务员，客户名称)，回款金额，查询员工工资提成
    ''' </summary>
    ''' <param name="theTbl">数据源</param> 
    ''' <param name="theName">业务员名称</param>
    ''' <returns>工资提成金额</returns>
    ''' <remarks></remarks>
    Public Function getMoney(ByVal theTbl As DataTable, ByVal theName As String) As Double
        Dim theMoney As Double
        Dim theArray As ArrayList
        ' getCustomers(theName, 0) supplies the customers that get their own rules; when it
        ' returns Nothing, every payment falls under the general rules.
        theArray = getCustomers(theName, 0)
        Dim subArr() As DataRow = theTbl.Select("业务员='" & Replace(theName, "'", "''") & "'")
        ' A person with no payments in the table gets 0 without any rule lookup.
        If subArr.Length = 0 Then Return 0
        Dim theAllMoney As Double = Tools.GetNum(theTbl.Compute("Sum(回款金额)", "业务员='" & Replace(theName, "'", "''") & "'"))
        Dim customerMoney As Double
        '客户优先
        If Not theArray Is Nothing Then
            ' Each listed customer is priced by a band lookup on that customer's own sum and is
            ' then subtracted from the total, so it is not counted again below. Example: a total
            ' of 10000 with customer A at 3000 and 5 percent gives 150. The remaining 7000 at a
            ' general 3 percent gives 210, so 360 in all.
            For KK As Integer = 0 To theArray.Count - 1
                customerMoney = Tools.GetNum(theTbl.Compute("Sum(回款金额)", "业务员='" & Replace(theName, "'", "''") & "' and 客户名称='" & Replace(CStr(theArray(KK)), "'", "''") & "'"))
                theMoney += customerMoney * executeRegular(theName, CStr(theArray(KK)), CSng(customerMoney), 0)
                theAllMoney -= customerMoney
            Next
        End If
        '其他的
        theMoney += theAllMoney * executeRegular(theName, CSng(theAllMoney), 0)
        Return theMoney
    End Function

    ''' <summary>
    ''' 回款明细，查询工资提成百分比
    ''' </summary>
    ''' <param name="theName">员工编号</param>
    ''' <param name="theValue">回款金额</param>
    ''' <returns>工资提成百分比</returns>
    ''' <remarks></remarks>
    Public Shared Function executeRegular(ByVal theName As String, ByVal theValue As Single, _
                                          Optional ByVal theState As Integer = 0) As Single
        Dim sqlStr As String
        ' theState 0 reads 工资业务提成规则表, and any other value reads 工资业务欠款罚款规则表. Both queries select
        ' the same columns, with subqueries turning 人员编号 into a name from sb_Person and 客户编号 into
        ' a 客户名称. This overload keeps only rows whose 客户名称 is empty or NULL, which are the general
        ' rules.
        If theState = 0 Then
            sqlStr = "select [ID],(select cPerFeature2 from sb_Person where cPerFeature1=人员编号) as 业务员, " _
                & "(select 客户名称 from 权限_客户管理表 where [id]=客户编号) as 客户名称,下限,上限,百分比 from 工资业务提成规则表" _
                & " where 业务员='" & Replace(theName, "'", "''") & "' and (客户名称='' or  客户名称 is null)"
        Else
            sqlStr = "select [ID],(select cPerFeature2 from sb_Person where cPerFeature1=人员编号) as 业务员," _
                & "(select 客户名称 from 权限_客户管理表 where [id]=客户编号) as 客户名称,下限,上限,百分比 from 工资业务欠款罚款规则表" _
                & " where 业务员='" & Replace(theName, "'", "''") & "' and (客户名称='' or  客户名称 is null)"
        End If
     
        Dim theTbl As DataTable = g_Data.GetDataTable(sqlStr)
        If theTbl.Rows.Count > 0 Then
            Dim KK As Integer
            For KK = 0 To theTbl.Rows.Count - 1
                ' A value must be at least 下限 and below 上限, so a value exactly on 上限 falls
                ' in the band that starts there. Bands are tried in the order the rows come back, and the
                ' first match wins.
                If (theValue >= Tools.GetNum(theTbl.Rows(KK)("下限")) And theValue < Tools.GetNum(theTbl.Rows(KK)("上限"))) Then
                    ' 百分比 is a percentage, so 3 becomes 0.03. Example: with bands [0,5000) at 2
                    ' and [5000,10000) at 3, a value of 5000 returns 0.03, and 12000 matches
                    ' neither band.
                    Return Tools.GetNum(theTbl.Rows(KK)("百分比")) / 100
                End If
            Next
            ' When the loop ends without a match, KK equals Rows.Count, so this returns 1. With no
            ' rule rows at all, the Else branch also returns 1, and the caller then multiplies by
            ' 1.
            If KK > theTbl.Rows.Count - 1 Then Return 1 '最高的档次
        Else
            Return 1
        End If
    End Function
    ''' <summary>
    ''' This customer-specific overload picks its table by theState in the same way and uses the
    ''' same band rule, but only rows whose 客户名称 equals theCustomer. No rule for the customer, or no
    ''' matching band, gives 1.
    ''' </summary>
    Public Shared Function executeRegular(ByVal theName As String, ByVal theCustomer As String, ByVal theValue As Single, _
Optional ByVal theState As Integer = 0) As Single
        Dim sqlStr As String
        If theState = 0 Then
            sqlStr = "select [ID],(select cPerFeature2 from sb_Person where cPerFeature1=人员编号) as 业务员," _
                & "(select 客户名称 from 权限_客户管理表 where [id]=客户编号) as 客户名称,下限,上限,百分比 from 工资业务提成规则表" _
                & " where 业务员='" & Replace(theName, "'", "''") & "' and 客户名称='" & Replace(theCustomer, "'", "''") & "'"
        Else
            sqlStr = "select [ID],(select cPerFeature2 from sb_Person where cPerFeature1=人员编号) as 业务员," _
                & "(select 客户名称 from 权限_客户管理表 where [id]=客户编号) as 客户名称,下限,上限,百分比 from 工资业务欠款罚款规则表" _
                & " where 业务员='" & Replace(theName, "'", "''") & "' and 客户名称='" & Replace(theCustomer, "'", "''") & "'"
        End If

        Dim theTbl As DataTable = g_Data.GetDataTable(sqlStr)
        If theTbl.Rows.Count > 0 Then
            Dim KK As Integer
            For KK = 0 To theTbl.Rows.Count - 1
                If (theValue >= Tools.GetNum(theTbl.Rows(KK)("下限")) And theValue < Tools.GetNum(theTbl.Rows(KK)("上限"))) Then
                    Return Tools.GetNum(theTbl.Rows(KK)("百分比")) / 100
                End If
            Next
            If KK > theTbl.Rows.Count - 1 Then Return 1 '最高的档次
        Else
            Return 1
        End If
    End Function

#End Region
#End Region

End Class
