' Works out financial and machining settlement periods from two settings, each a day of month then
' a time such as "21 08:00", plus a threshold DayValue. ReadConfig loads them from 系统参数 and must
' run first, since the properties read the day from the first two characters and the time after
' the first space. Month and year properties pick a base month by comparing the day with DayValue,
' then GetBeginDate or GetEndDate build the date, clamping the day to the month's length.
' Machining properties return the financial results unchanged.
Imports System
Imports TELLEVAN.DataBase

Public Module ModCommon
    ''' <summary>
    ''' Raw settings kept as text; the begin and end strings stay empty until ReadConfig finds rows
    ''' 1 and 2, and an empty one makes Substring(0, 2) throw.
    ''' </summary>
    Public strFinanceBeginDate As String = ""
    Public strFinanceEndDate As String = ""
    Public strMachiningBeginDate As String = ""
    Public strMachiningEndDate As String = ""
    ''' <summary>
    ''' A begin day at or above this puts the period start in the previous month, and an end day
    ''' below it puts the period end in the next month; parameter 20 replaces it.
    ''' </summary>
    Public DayValue As Integer = 20

#Region "财务时间"
    ''' <summary>
    ''' 获取财务时间段，多少号至多少号，或多少日至多少日，不包含年月
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property FinanceTime() As String
        Get
            ' Turns full-width spaces into normal ones and takes the part after the first space,
            ' e.g. "21 08:00" gives "08:00"; a value with no space makes index 1 throw.
            Return strFinanceBeginDate.Trim.Replace("　", " ").Split(New Char() {" "})(1).Trim
        End Get
    End Property

    Public ReadOnly Property FinanceEndTime() As String
        Get
            ' Same split on the end setting; GetEndDate uses it only when it clamps the day.
            Return strFinanceEndDate.Trim.Replace("　", " ").Split(New Char() {" "})(1).Trim
        End Get
    End Property

    ''' <summary>
    ''' 当前类型设置下的开始日期，与当前的实际运行时间不一定相关
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property FinanceBeginDate() As Date
        Get
            ' The first two characters are taken as the day, e.g. "21 08:00" gives 21.
            Dim dayString As String = strFinanceBeginDate.Substring(0, 2)
            Dim intDay As Integer = CInt(dayString)
            Dim currentTime As Date
            currentTime = g_Data.GetDataTable("select getdate()").Rows(0)(0)
            Dim strReturnDate As String


            ' A begin day at or above DayValue starts the period in the previous month, and below
            ' it in the current month. The month comes from server time, not the client clock.
            If intDay >= DayValue Then
                ' E.g. begin "21 08:00", DayValue 20, server date 2024-3-10: 21 >= 20 gives
                ' "2024-2-1", and GetBeginDate returns 2024-2-21 08:00.
                strReturnDate = currentTime.AddMonths(-1).ToString("yyyy-M") & "-1"
            Else
                strReturnDate = currentTime.ToString("yyyy-M") & "-1"
            End If

            Return ModCommon.GetBeginDate(strReturnDate)
        End Get
    End Property

    ''' <summary>
    ''' 结算的结束时间
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property FinanceEndDate() As Date
        Get
            Dim dayString As String = strFinanceEndDate.Substring(0, 2)
            Dim intDay As Integer = CInt(dayString)
            Dim currentTime As Date
            currentTime = g_Data.GetDataTable("select getdate()").Rows(0)(0)

            Dim strReturnDate As String
            ' An end day at or above DayValue ends the period in the current month, below it in
            ' the next. E.g. end "20 18:00" on 2024-3-10 gives "2024-3-1", then 2024-3-20 18:00,
            ' so with the begin example the period runs from 2024-2-21 08:00 to 2024-3-20 18:00.
            If intDay >= DayValue Then
                strReturnDate = currentTime.ToString("yyyy-M") & "-1"
            Else
                strReturnDate = currentTime.AddMonths(1).ToString("yyyy-M") & "-1"
            End If

            Return ModCommon.GetEndDate(strReturnDate)
        End Get
    End Property

    ''' <summary>
    ''' 当前时间所在结算期的开始日期：按设置算出的结算期不含当前时间时，向当前时间移动一个月
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ShouldShowFinanceBeginDate() As Date
        Get
            Dim dateBegin As Date
            Dim dateEnd As Date

            ' Each of these reads queries getdate() again, so three server queries run per read.
            dateBegin = FinanceBeginDate
            dateEnd = FinanceEndDate

            Dim currentTime As Date
            currentTime = g_Data.GetDataTable("select getdate()").Rows(0)(0)

            ' Shifts one month at most: after the computed end shows the next period, before the
            ' begin the previous one. AddMonths clamps to the month's last day, e.g. Jan 31 plus
            ' one month gives Feb 28 or 29.
            If currentTime > dateEnd Then
                Return dateBegin.AddMonths(1)
            ElseIf currentTime < dateBegin Then
                Return dateBegin.AddMonths(-1)
            Else
                Return dateBegin
            End If


        End Get
    End Property

    Public ReadOnly Property ShouldShowFinanceEndDate() As Date
        Get
            Dim dateBegin As Date
            Dim dateEnd As Date

            dateBegin = FinanceBeginDate
            dateEnd = FinanceEndDate

            Dim currentTime As Date
            currentTime = g_Data.GetDataTable("select getdate()").Rows(0)(0)

            ' Same test as ShouldShowFinanceBeginDate applied to the end, so both bounds move
            ' together.
            If currentTime > dateEnd Then
                Return dateEnd.AddMonths(1)
            ElseIf currentTime < dateBegin Then
                Return dateEnd.AddMonths(-1)
            Else
                Return dateEnd
            End If

        End Get
    End Property

    ''' <summary>
    ''' 与像2008-6或2008-7这样的格式，表明是哪一年哪一月
    ''' 返回该年该月的财务计算开始时间，不受开始日期的限制，可以返回之前月的日期
    ''' </summary>
    ''' <param name="strYearAndMonth"></param>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property SingleMonthFinanceBeginDate(ByVal strYearAndMonth As String) As Date
        Get
            Dim currentTime As Date
            Dim dayString As String
            Dim intDay As Integer
            Dim strReturnDate As String


            ' Uses the given month instead of server time, e.g. "2024-3" parses to 2024-3-1; text
            ' Date.Parse rejects throws FormatException.
            currentTime = Date.Parse(strYearAndMonth & "-1")
            dayString = strFinanceBeginDate.Substring(0, 2)
            intDay = CInt(dayString)


            ' Same DayValue rule as FinanceBeginDate: "2024-3" with begin day 21 and DayValue 20
            ' gives 2024-2-21 plus the begin time.
            If intDay >= DayValue Then
                strReturnDate = currentTime.AddMonths(-1).ToString("yyyy-M") & "-1"
            Else
                strReturnDate = currentTime.ToString("yyyy-M") & "-1"
            End If

            Return ModCommon.GetBeginDate(strReturnDate)
        End Get
    End Property

    ''' <summary>
    ''' 与像2008-6或2008-7这样的格式，表明是哪一年哪一月
    ''' 返回该年该月的财务计算结束时间，不受结束日期的限制，可以返回后边月的日期
    ''' </summary>
    ''' <param name="strYearAndMonth"></param>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property SingleMonthFinanceEndDate(ByVal strYearAndMonth As String) As Date
        Get
            Dim currentTime As Date
            Dim dayString As String
            Dim intDay As Integer
            Dim strReturnDate As String


            currentTime = Date.Parse(strYearAndMonth & "-1")
            dayString = strFinanceEndDate.Substring(0, 2)
            intDay = CInt(dayString)

            ' An end day below DayValue moves to the next month: "2024-3" with end day 15 and
            ' DayValue 20 gives 2024-4-15 plus the time.
            If intDay >= DayValue Then
                strReturnDate = currentTime.ToString("yyyy-M") & "-1"
            Else
                strReturnDate = currentTime.AddMonths(1).ToString("yyyy-M") & "-1"
            End If

            Return ModCommon.GetEndDate(strReturnDate)
        End Get
    End Property

    ''' <summary>
    ''' 返回该年的财务计算开始时间，不受开始日期的限制，可以返回之前月的日期
    ''' </summary>
    ''' <param name="strYear"></param>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property SingleYearFinanceBeginDate(ByVal strYear As String) As Date
        Get
            Dim currentTime As Date
            Dim dayString As String
            Dim intDay As Integer
            Dim strReturnDate As String


            ' The year starts from January, or from December of the previous year when the begin
            ' day is at or above DayValue, e.g. "2024" with day 21 gives 2023-12-21.
            currentTime = Date.Parse(strYear & "-1-1")
            dayString = strFinanceBeginDate.Substring(0, 2)
            intDay = CInt(dayString)


            If intDay >= DayValue Then
                strReturnDate = currentTime.AddMonths(-1).ToString("yyyy-M") & "-1"
            Else
                strReturnDate = currentTime.ToString("yyyy-M") & "-1"
            End If


            Return ModCommon.GetBeginDate(strReturnDate)
        End Get
    End Property

    ''' <summary>
    ''' 返回该年的财务计算结束时间，不受结束日期的限制，可以返回后边月的日期
    ''' </summary>
    ''' <param name="strYear"></param>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property SingleYearFinanceEndDate(ByVal strYear As String) As Date
        Get
            Dim currentTime As Date
            Dim dayString As String
            Dim intDay As Integer
            Dim strReturnDate As String


            ' The year ends in December, or in January of the next year when the end day is below
            ' DayValue, e.g. "2024" with end day 15 gives 2025-1-15.
            currentTime = Date.Parse(strYear & "-12-1")
            dayString = strFinanceEndDate.Substring(0, 2)
            intDay = CInt(dayString)


            If intDay >= DayValue Then
                strReturnDate = currentTime.ToString("yyyy-M") & "-1"
            Else
                strReturnDate = currentTime.AddMonths(1).ToString("yyyy-M") & "-1"
            End If

            Return ModCommon.GetEndDate(strReturnDate)
        End Get
    End Property

    ''' <summary>
    ''' 如果指定时间段不基于自然月，那么有些时间就不在自然月内，需要归档到相应的自然月，
    ''' 这个时候筛选条件就不再是间的判断，而是写入这个月的相关时间判断
    ''' </summary>
    ''' <param name="strDateTime"></param>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ShouldInFinanceMonth(ByVal strDateTime As String) As String
        Get
            Dim dateVariable As Date
            dateVariable = Date.Parse(strDateTime)

            ' Compares the date with its own month's begin and end. E.g. with begin "21 08:00",
            ' end "20 18:00" and DayValue 20, 2024-3-25 is after 2024-3-20 18:00, giving "2024-4";
            ' 2024-3-10 stays "2024-3".
            If dateVariable < SingleMonthFinanceBeginDate(dateVariable.ToString("yyyy-M")) Then
                Return dateVariable.AddMonths(-1).ToString("yyyy-M")
            ElseIf dateVariable > SingleMonthFinanceEndDate(dateVariable.ToString("yyyy-M")) Then
                Return dateVariable.AddMonths(1).ToString("yyyy-M")
            Else
                Return dateVariable.ToString("yyyy-M")
            End If


        End Get
    End Property

    ''' <summary>
    ''' 如果指定时间段不基于自然年，那么有些时间就不在自然年内，需要归档到相应的自然年，
    ''' 这个时候筛选条件就不再是间的判断，而是写入这个年与下个年的相关时间判断
    ''' </summary>
    ''' <param name="strDateTime"></param>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ShouldInFinanceYear(ByVal strDateTime As String) As String
        Get
            Dim dateVariable As Date
            dateVariable = Date.Parse(strDateTime)

            ' With those settings, 2024-12-25 falls after 2024-12-20 18:00 and is returned as
            ' "2025".
            If dateVariable < SingleYearFinanceBeginDate(dateVariable.ToString("yyyy")) Then
                Return dateVariable.AddYears(-1).ToString("yyyy")
            ElseIf dateVariable > SingleYearFinanceEndDate(dateVariable.ToString("yyyy")) Then
                Return dateVariable.AddYears(1).ToString("yyyy")
            Else
                Return dateVariable.ToString("yyyy")
            End If


        End Get
    End Property

    ''' <summary>
    ''' 取得某年某月的财务的开始结算日期
    ''' </summary>
    ''' <param name="strYearMonthDay"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetBeginDate(ByVal strYearMonthDay As String) As Date

        Dim dateTemp As Date
        dateTemp = Date.Parse(strYearMonthDay)

        Dim dateNextMonthFirstDay As Date
        Dim dateMonthLastDay As Date
        Dim intYearMonthMaxDay As Integer

        dateNextMonthFirstDay = dateTemp.AddMonths(1)
        ' Expects a first-of-month string such as "2024-2-1"; with Day equal to 1 this steps back
        ' one day from the next month's first, giving the last day, e.g. 29 for 2024-2.
        dateMonthLastDay = dateNextMonthFirstDay.AddDays(-1 * dateTemp.Day)
        intYearMonthMaxDay = dateMonthLastDay.Day

        ' A configured day beyond the month's length is clamped to the last day with FinanceTime
        ' appended, e.g. day 31 in 2024-2 gives 2024-2-29 plus the time; otherwise the whole
        ' setting follows "yyyy-M-", e.g. "2024-2-21 08:00". The string is converted back to Date
        ' on return.
        If CDbl(strFinanceBeginDate.Trim.Substring(0, 2)) > intYearMonthMaxDay Then
            Return "" & Date.Parse("" & dateTemp.ToString("yyyy-M") & "-" & intYearMonthMaxDay) & " " & ModCommon.FinanceTime
        Else
            Return "" & Date.Parse("" & dateTemp.ToString("yyyy-M") & "-" & strFinanceBeginDate)
        End If

    End Function

    ''' <summary>
    ''' 取得某年某月的财务的结束结算日期
    ''' </summary>
    ''' <param name="strYearMonthDay"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetEndDate(ByVal strYearMonthDay As String) As Date

        Dim dateTemp As Date
        dateTemp = Date.Parse(strYearMonthDay)

        Dim dateNextMonthFirstDay As Date
        Dim dateMonthLastDay As Date
        Dim intYearMonthMaxDay As Integer

        dateNextMonthFirstDay = dateTemp.AddMonths(1)
        dateMonthLastDay = dateNextMonthFirstDay.AddDays(-1 * dateTemp.Day)
        intYearMonthMaxDay = dateMonthLastDay.Day

        ' Same clamping for the end setting using FinanceEndTime, e.g. day 31 in 2024-4 gives
        ' 2024-4-30.
        If CDbl(strFinanceEndDate.Trim.Substring(0, 2)) > intYearMonthMaxDay Then
            Return "" & Date.Parse("" & dateTemp.ToString("yyyy-M") & "-" & intYearMonthMaxDay) & " " & ModCommon.FinanceEndTime
        Else
            Return "" & Date.Parse("" & dateTemp.ToString("yyyy-M") & "-" & strFinanceEndDate)
        End If

    End Function

    ''' <summary>
    ''' 返回某天的财务计算开始时间，这个时间根据当前设置的财务时间段推算
    ''' 因此可能跨自然月的某2个日期，才包含这些日期
    ''' </summary>
    ''' <param name="strYearMonthDay"></param>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property SingleDayFinanceBeginDate(ByVal strYearMonthDay As String) As Date

        Get
            ' Combines the given day with the begin time, e.g. "2024-3-5" gives 2024-3-5 08:00.
            Return Date.Parse("" & strYearMonthDay & " " & ModCommon.FinanceTime)
        End Get

    End Property

    ''' <summary>
    ''' 返回某天的财务计算结束时间，这个时间根据当前设置的财务时间段推算
    ''' 因此可能跨自然月的某2个日期，才包含这些日期
    ''' </summary>
    ''' <param name="strYearMonthDay"></param>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property SingleDayFinanceEndDate(ByVal strYearMonthDay As String) As Date

        Get
            Dim dateTemp As Date
            dateTemp = Date.Parse(strYearMonthDay)

            ' Ends at the begin time on the following day, not at the end setting's time, so a
            ' single day spans 24 hours, e.g. 2024-3-5 08:00 to 2024-3-6 08:00; AddDays handles
            ' month and year ends.
            Return Date.Parse("" & dateTemp.AddDays(1).ToString("yyyy-M-d") & " " & ModCommon.FinanceTime)
        End Get
    End Property

#End Region

#Region "机加结算时间"
    ''' <summary>
    ''' Each machining property returns its financial counterpart, so a change to the financial
    ''' rules changes machining periods too.
    ''' </summary>
    Public ReadOnly Property MachiningTime() As String
        Get
            Return FinanceTime
        End Get
    End Property

    Public ReadOnly Property MachiningBeginDate() As Date
        Get
            Return FinanceBeginDate
        End Get
    End Property

    Public ReadOnly Property MachiningEndDate() As Date
        Get
            Return FinanceEndDate
        End Get
    End Property

    Public ReadOnly Property ShouldShowMachiningBeginDate() As Date
        Get
            Return ShouldShowFinanceBeginDate
        End Get
    End Property

    Public ReadOnly Property ShouldShowMachiningEndDate() As Date
        Get
            Return ShouldShowFinanceEndDate
        End Get
    End Property

    Public ReadOnly Property SingleMonthMachiningBeginDate(ByVal strYearAndMonth As String) As Date
        Get
            Return SingleMonthFinanceBeginDate((strYearAndMonth))
        End Get
    End Property

    Public ReadOnly Property SingleMonthMachiningEndDate(ByVal strYearAndMonth As String) As Date
        Get
            Return SingleMonthFinanceEndDate((strYearAndMonth))
        End Get
    End Property


    Public ReadOnly Property SingleYearMachiningBeginDate(ByVal strYear As String) As Date
        Get
            Return SingleYearFinanceBeginDate(strYear)
        End Get
    End Property

    Public ReadOnly Property SingleYearMachiningEndDate(ByVal strYear As String) As Date
        Get
            Return SingleYearFinanceEndDate(strYear)
        End Get
    End Property

    Public ReadOnly Property ShouldInMachiningMonth(ByVal strDateTime As String) As String
        Get
            Return ShouldInFinanceMonth(strDateTime)
        End Get
    End Property

#End Region

    Public Sub ReadConfig()
        Dim dataTableTemp As DataTable
        Dim sqlText As String = ""

        ' Loads ids 1 and 2 (financial begin and end), 8 and 9 (machining begin and end) and 20
        ' (DayValue) in one query.
        sqlText = "select [id],[参数值] from  [系统参数] where [id] in (1,2,8,9,20)"

        dataTableTemp = g_Data.GetDataTable(sqlText)

        ' Each setting is replaced only when its row exists, so a missing row keeps the previous
        ' value: empty text, or 20 for DayValue.
        If dataTableTemp.Select("id=1").Length > 0 Then
            strFinanceBeginDate = dataTableTemp.Select("id=1")(0)("参数值")
        End If

        If dataTableTemp.Select("id=2").Length > 0 Then
            strFinanceEndDate = dataTableTemp.Select("id=2")(0)("参数值")
        End If

        If dataTableTemp.Select("id=8").Length > 0 Then
            strMachiningBeginDate = dataTableTemp.Select("id=8")(0)("参数值")
        End If

        If dataTableTemp.Select("id=9").Length > 0 Then
            strMachiningEndDate = dataTableTemp.Select("id=9")(0)("参数值")
        End If

        '可显示的起始月份
        If dataTableTemp.Select("id=20").Length > 0 Then
            ' The value is converted to Integer implicitly, so non-numeric text throws
            ' InvalidCastException.
            DayValue = dataTableTemp.Select("id=20")(0)("参数值")
        End If

    End Sub


End Module
