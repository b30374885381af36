' Planned dates for the roller production plan are derived from a processing time. GetYFRQ snaps
' the processing date to the nearest configured time slot. It then adds a new-make or revision
' cycle read from the version-number rule table. getFhjh places a shipping plan three days after
' the processing date and steps it back minute by minute while isuseJh reports a clash with
' existing product dates. getfgGxJh walks a rework step list in order, pushing one running time
' forward by each department's hours and never earlier than the matching base plan date, and
' writes each step's date into jh.
Imports TELLEVAN.DataBase
Imports C1.Win.C1FlexGrid
Partial Public Class ClsJiHua
    ''' <summary>
    ''' The result is the processing date with its time replaced by the nearest slot, plus the
    ''' chosen cycle in hours, optionally shifted two hours earlier in time of day when lb is "0".
    ''' </summary>
    Public Function GetYFRQ(ByVal zbfsh As String, ByVal pinzhong As String, ByVal banlei As String, ByVal lb As String, ByVal jgrqi As String, ByVal ttime As String()) As Date
        Dim strSql As String
        Dim ttime1 As String
        Dim itime As String
        ' A missing slot array or an empty first slot keeps the processing date's own time of day.
        If (ttime Is Nothing) Then
            itime = CDate(jgrqi).Hour & ":" & CDate(jgrqi).Minute & ":" & CDate(jgrqi).Second
        ElseIf ttime(0) = "" Then
            itime = CDate(jgrqi).Hour & ":" & CDate(jgrqi).Minute & ":" & CDate(jgrqi).Second
        Else
            Dim hour1 As Integer
            ' Slots are compared by hour only, and a tie keeps the earlier slot because the test
            ' is strict. For example, hour 9 with slots "8:00" and "11:00" gives distances 1 and
            ' 2, so "8:00" wins.
            hour1 = getPlusNumber(CDate(jgrqi).Hour - CDate(ttime(0)).Hour)
            itime = ttime(0)

            For i As Integer = 1 To ttime.Length - 1
                If hour1 > getPlusNumber(CDate(jgrqi).Hour - CDate(ttime(i)).Hour) Then
                    hour1 = getPlusNumber(CDate(jgrqi).Hour - CDate(ttime(i)).Hour)
                    itime = ttime(i)
                End If
            Next
        End If
        Dim dtyfrq As Date
        Try
            ' Rebuilding the date from its parts with the slot text replaces only the time of day.
            ' If the slot text does not parse, the original date and time are kept.
            dtyfrq = CDate(CDate(jgrqi).Year & "-" & CDate(jgrqi).Month & "-" & CDate(jgrqi).Day & " " & itime)
        Catch
            dtyfrq = CDate(jgrqi)
        End Try
        ' Both cycles default to 72 hours when no rule row matches or a column is null.
        Dim dbJjzq As Decimal = 24 * 3
        Dim dbGbzq As Decimal = 24 * 3

        ' Quotes are doubled before concatenation. banlei must equal the roller category, an
        ' underscore and the first character, because the query joins those columns the same way.
        ' Only the first matching row is used.
        strSql = "select [新制周期],[改版周期] from [生产_版号规则] where [产品品种]='" & Replace(pinzhong, "'", "''") & "' and [版辊类别]+'_'+[首字符]='" & Replace(banlei, "'", "''") & "'"
        Dim ds2 As DataTable
        ds2 = g_Data.GetDataTable(strSql)
        If Not ds2 Is Nothing AndAlso ds2.Rows.Count > 0 Then
            If Not ds2.Rows(0)(0) Is DBNull.Value Then
                dbJjzq = ds2.Rows(0)(0)
            End If
            If Not ds2.Rows(0)(1) Is DBNull.Value Then
                dbGbzq = ds2.Rows(0)(1)
            End If
        End If
        ' zbfsh "1" takes the revision cycle from the second column. Any other value takes the
        ' new-make cycle from the first column.
        If zbfsh = "1" Then
            dtyfrq = dtyfrq.AddHours(dbGbzq)
        Else
            dtyfrq = dtyfrq.AddHours(dbJjzq)
        End If
        ttime1 = dtyfrq.Hour & ":" & dtyfrq.Minute & ":" & dtyfrq.Second
        ' Only the time of day moves and the date stays. Text sorting before "2:00:00" gains 22
        ' hours; otherwise two hours are taken off, so 10:30:00 becomes 8:30:00.
        If lb = "0" Then
            If ttime1 <> "" Then
                Dim m1 As Date = TimeValue(ttime1)
                If String.Compare(CStr(m1), "2:00:00") < 0 Then
                    m1 = m1.AddHours(22)
                Else
                    m1 = m1.AddHours(-2)
                End If
                ' Subtracting the current hour, minute and second and adding m1's sets the time of
                ' day to m1's while keeping the calendar date.
                dtyfrq = dtyfrq.AddHours(-dtyfrq.Hour + m1.Hour).AddMinutes(-dtyfrq.Minute + m1.Minute).AddSeconds(-dtyfrq.Second + m1.Second)
            Else
                Dim m1 As Date = TimeValue("6:00:00")
                dtyfrq = dtyfrq.AddHours(-dtyfrq.Hour + m1.Hour).AddMinutes(-dtyfrq.Minute + m1.Minute).AddSeconds(-dtyfrq.Second + m1.Second)
            End If
        End If

        Return dtyfrq
    End Function

    ''' <summary>
    ''' Returns the absolute value of num, used as the hour distance between the processing time and
    ''' a slot.
    ''' </summary>
    Public Function getPlusNumber(ByVal num As Integer) As Integer
        If num <= -1 Then
            num = num * (-1)
        End If
        Return num
    End Function
    ''' <summary>
    ''' The slot selection matches GetYFRQ. The base date is then always the processing date plus
    ''' three days, before any collision back-off.
    ''' </summary>
    Public Function getFhjh(ByVal lb As String, ByVal jgrqi As String, ByVal ttime As String()) As Date
        Dim fhjh As Date
        Dim itime As String
        If (ttime Is Nothing) Then
            itime = CDate(jgrqi).Hour & ":" & CDate(jgrqi).Minute & ":" & CDate(jgrqi).Second
        ElseIf ttime(0) = "" Then
            itime = CDate(jgrqi).Hour & ":" & CDate(jgrqi).Minute & ":" & CDate(jgrqi).Second
        Else
            Dim hour1 As Integer
            hour1 = getPlusNumber(CDate(jgrqi).Hour - CDate(ttime(0)).Hour)
            itime = ttime(0)

            For i As Integer = 1 To ttime.Length - 1
                If hour1 > getPlusNumber(CDate(jgrqi).Hour - CDate(ttime(i)).Hour) Then
                    hour1 = getPlusNumber(CDate(jgrqi).Hour - CDate(ttime(i)).Hour)
                    itime = ttime(i)
                End If
            Next
        End If
        ' For "发货", the three-day date takes the selected slot's time shifted like GetYFRQ:
        ' 10:30:00 becomes 8:30:00. For "送货", "自提" or empty, the processing time of day is kept.
        ' Any other lb leaves fhjh at the default Date value.
        If lb = "发货" Then
            If itime <> "" Then
                Dim m1 As Date = TimeValue(itime)
                If String.Compare(CStr(m1), "2:00:00") < 0 Then
                    m1 = m1.AddHours(22)
                Else
                    m1 = m1.AddHours(-2)
                End If
                fhjh = CDate(jgrqi).AddDays(3)
                fhjh = fhjh.AddHours(-fhjh.Hour + m1.Hour).AddMinutes(-fhjh.Minute + m1.Minute).AddSeconds(-fhjh.Second + m1.Second)
            Else
                Dim m1 As Date = TimeValue("6:00:00")
                fhjh = CDate(jgrqi).AddDays(3)
                fhjh = fhjh.AddHours(-fhjh.Hour + m1.Hour).AddMinutes(-fhjh.Minute + m1.Minute).AddSeconds(-fhjh.Second + m1.Second)
            End If
        ElseIf lb = "送货" Or lb = "自提" Or lb = "" Then
            fhjh = CDate(jgrqi).AddDays(3)
        End If

        ' dt is a class field, so this call overwrites whatever it held. Rows are limited to those
        ' with State 0 or null whose 预付日期 lies between the start of fhjh's day and the start of
        ' the next day.
        dt = g_Data.GetDataTable("select * from 生产_产品资料表 where (dbo.[生产_产品资料表].[State] =0 or dbo.[生产_产品资料表].[State] is null) and  预付日期 between '" & fhjh.Date & "' and '" & fhjh.Date.AddDays(1) & "' order by 预付日期   ")

        ' With zero rows the upper bound is -1, giving an empty array.
        Dim tt((dt.Rows.Count - 1)) As Date
        For i As Integer = 0 To dt.Rows.Count - 1
            tt(i) = dt.Rows(i)("预付日期")
        Next
        ' Each pass moves one minute earlier, so the result is the latest minute at or before the
        ' computed date for which isuseJh returns False.
        While (isuseJh(tt, fhjh))
            fhjh = fhjh.AddMinutes(-1)
        End While
        Return fhjh
    End Function
    ''' <summary>
    ''' jhBase supplies lower bounds and jh receives results. Only the fields of departments that
    ''' match a step are written; the others are left as they were.
    ''' </summary>
    Public Sub getfgGxJh(ByVal cmd As SqlClient.SqlCommand, ByVal banhao As String, ByVal subglc As String, ByVal jhBase As ClsBan.struBanJh, ByRef jh As ClsBan.struBanJh, ByVal gx As String)
        If subglc Is Nothing Then
            subglc = ""
        End If
        ' Without a colon the whole string is treated as a single step code. An empty or Nothing
        ' subglc gives one empty code.
        Dim strtemp() As String = subglc.Split(":")
        Dim steps As String

        ' Only the steps after the colon are kept; the base part before it is dropped.
        If strtemp.Length > 1 Then
            steps = strtemp(1)
            strtemp = steps.Split(",")
        End If

        ' When gx is given, processing starts at that step's position in the list, so earlier
        ' steps are not planned.
        Dim index_xl As Integer = 0
        If gx <> "" Then
            index_xl = Array.IndexOf(strtemp, gx)
        End If

        Dim cd As Double
        Dim m As Date


        ' One department lookup per step code, in list order; a lookup may return Nothing.
        Dim emp(strtemp.Length - 1) As ClsEmployee
        For i As Integer = 0 To strtemp.Length - 1
            emp(i) = ClsEmployee.getBumenByNumI(cmd, strtemp(i))
        Next
        ' Planning starts from the server's current time, and m carries forward through every
        ' step, so later steps never fall before earlier ones.
        m = ClsCommon.GetServerTime
        ' ss counts skipped entries. A Nothing entry is skipped with m and jh kept as they are.
        ' Once ss reaches emp.Length the sub ends.
        Dim ss As Integer = 1
        For i As Integer = index_xl To emp.Length - 1
            If emp(i) Is Nothing Then
                If ss = emp.Length Then
                    Exit Sub
                Else
                    ss += 1
                    Continue For
                End If
            End If
            ' fangongAge is read as the step's duration in hours.
            cd = Tools.GetNum(emp(i).fangongAge)
            ' The name tests are independent, so a name matching several patterns applies each
            ' match in turn and adds its hours each time.
            If emp(i).departmentName Like "*下料*" Then
                m = m.AddHours(cd)
                If jhBase.JjxlJh = "" Then
                Else
                    ' An empty base date leaves m alone. A later base date moves m forward to it,
                    ' so a step never finishes before its base plan.
                    If jhBase.JjxlJh > m Then

                        m = jhBase.JjxlJh
                    End If
                End If
                ' Each step writes its own field and also the group field, so the group holds the
                ' last matching step's date.
                jh.JjxlJh = m
                jh.jjjh = m

            End If
            If emp(i).departmentName Like "*卷版*" Then
                m = m.AddHours(cd)
                If jhBase.JjjbJh = "" Then
                Else
                    If jhBase.JjjbJh > m Then

                        m = jhBase.JjjbJh
                    End If
                End If
                jh.JjjbJh = m
                jh.jjjh = m
            End If
            If emp(i).departmentName Like "*配堵*" Then
                m = m.AddHours(cd)
                If jhBase.JjpdJh = "" Then
                Else
                    If jhBase.JjpdJh > m Then

                        m = jhBase.JjpdJh
                    End If
                End If
                jh.JjpdJh = m
                jh.jjjh = m
            End If
            If emp(i).departmentName Like "*精车*" Then
                m = m.AddHours(cd)
                If jhBase.JjjcJh = "" Then
                Else
                    If jhBase.JjjcJh > m Then

                        m = jhBase.JjjcJh
                    End If
                End If
                jh.JjjcJh = m
                jh.jjjh = m
            End If

            If emp(i).departmentName Like "*磨床*" Then
                m = m.AddHours(cd)
                If jhBase.JjmcJh = "" Then
                Else
                    If jhBase.JjmcJh > m Then

                        m = jhBase.JjmcJh
                    End If
                End If
                jh.JjmcJh = m
                jh.jjjh = m
            End If

            If emp(i).departmentName Like "*辊检*" Then
                m = m.AddHours(cd)
                If jhBase.JjgjJh = "" Then
                Else
                    If jhBase.JjgjJh > m Then

                        m = jhBase.JjgjJh
                    End If
                End If
                jh.JjgjJh = m
                jh.jjjh = m
            End If

            If emp(i).departmentName Like "*镀铜*" Then
                m = m.AddHours(cd)
                If jhBase.dtgxjh = "" Then
                Else
                    If jhBase.dtgxjh > m Then

                        m = jhBase.dtgxjh
                    End If
                End If
                jh.dtgxjh = m
                jh.dtjh = m
            End If

            If emp(i).departmentName Like "*研磨*" Then
                m = m.AddHours(cd)
                If jhBase.ymjh = "" Then
                Else
                    If jhBase.ymjh > m Then

                        m = jhBase.ymjh
                    End If
                End If
                jh.ymjh = m
                jh.dtjh = m
            End If

            If emp(i).departmentName Like "*铜抛*" Then
                m = m.AddHours(cd)
                If jhBase.tpjh = "" Then
                Else
                    If jhBase.tpjh > m Then

                        m = jhBase.tpjh
                    End If
                End If
                jh.tpjh = m
                jh.dtjh = m
            End If

            If emp(i).departmentName Like "*挂胶*" Then
                m = m.AddHours(cd)
                If jhBase.guajjh = "" Then
                Else
                    If jhBase.guajjh > m Then

                        m = jhBase.guajjh
                    End If
                End If
                jh.guajjh = m
                jh.gdjh = m
            End If
            If emp(i).departmentName Like "*雕刻*" Then
                m = m.AddHours(cd)
                If jhBase.gkjh = "" Then
                Else
                    If jhBase.gkjh > m Then

                        m = jhBase.gkjh
                    End If
                End If
                jh.gkjh = m
                jh.gdjh = m
            End If
            If emp(i).departmentName Like "*光刻*" Then
                m = m.AddHours(cd)
                If jhBase.gkjh = "" Then
                Else
                    If jhBase.gkjh > m Then

                        m = jhBase.gkjh
                    End If
                End If
                jh.gkjh = m
                jh.gdjh = m
            End If
            If emp(i).departmentName Like "*腐蚀*" Then
                m = m.AddHours(cd)
                If jhBase.fsjh = "" Then
                Else
                    If jhBase.fsjh > m Then

                        m = jhBase.fsjh
                    End If
                End If
                jh.fsjh = m
                jh.gdjh = m
            End If

            If emp(i).departmentName Like "*镀铬*" Then
                m = m.AddHours(cd)
                If jhBase.dlgxjh = "" Then
                Else
                    If jhBase.dlgxjh > m Then

                        m = jhBase.dlgxjh
                    End If
                End If
                jh.dlgxjh = m
                jh.dljh = m
            End If

            ' The "退" and "修" steps add no hours. They only adopt the base date when it is later
            ' and record the running time.
            If emp(i).departmentName Like "*退*" Then
                If jhBase.tjh = "" Then
                Else
                    If jhBase.tjh > m Then
                        m = jhBase.tjh
                    End If
                End If
                jh.tjh = m
                jh.dljh = m
            End If

            If emp(i).departmentName Like "*修*" Then
                If jhBase.xjh = "" Then
                Else
                    If jhBase.xjh > m Then
                        m = jhBase.xjh
                    End If
                End If
                jh.xjh = m
                jh.dljh = m
            End If

            If emp(i).departmentName Like "*铬抛*" Then
                m = m.AddHours(cd)
                If jhBase.lpjh = "" Then
                Else
                    If jhBase.lpjh > m Then
                        m = jhBase.lpjh
                    End If
                End If
                jh.lpjh = m
                jh.dljh = m
            End If

            ' Packing and plate dispatch both feed bzfbjh, so the one later in the list determines
            ' it.
            If emp(i).departmentName Like "*包装*" Then
                m = m.AddHours(cd)
                If jhBase.bzjh = "" Then
                Else
                    If jhBase.bzjh > m Then

                        m = jhBase.bzjh
                    End If
                End If
                jh.bzjh = m
                jh.bzfbjh = m
            End If

            If emp(i).departmentName Like "*发版*" Then
                m = m.AddHours(cd)

                If jhBase.fbjh = "" Then
                Else
                    If jhBase.fbjh > m Then

                        m = jhBase.fbjh
                    End If
                End If
                jh.fbjh = m
                jh.bzfbjh = m

            End If
        Next
    End Sub
End Class
