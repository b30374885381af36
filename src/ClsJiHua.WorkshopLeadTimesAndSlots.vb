' Works out scheduling times for plate jobs passing through workshops, identified by the workshop
' string `cj`. getJh adds a fixed lead time to the current server time. The lead time is picked
' from the workshop and the plate's `banlei`, `guilei`, `zt.fgbzhi` and `zt.teji` fields.
' getDayCjjh reads one workshop's plan times for one calendar day from 生产_生产进度表, newest first.
' AutoCjjh adds a duration to a previous plan time and uses isuseJh to move the result forward
' until it matches none of a given set of existing plan times.
Imports System.Data.SqlClient
Partial Public Class ClsJiHua


    ''' <summary>
    ''' Returns server time plus a lead time in hours chosen by workshop and plate. Within each
    ''' branch the assignments run top to bottom, so the last true test wins and `zt.fgbzhi`
    ''' overrides `guilei`. An unmatched workshop, or a `banlei` with no case and no preset value,
    ''' leaves `cjtime` at 0, so the server time comes back unchanged.
    ''' </summary>
    Private Function getJh(ByVal cj As String, ByVal b As struBan) As DateTime

        Dim jh As DateTime
        ' The server clock is the base rather than the local clock, so every client computes the
        ' same deadline.
        jh = ClsCommon.GetServerTime()
        Dim cjtime As Double
        Select Case cj
            Case "片子线"
                cjtime = 20
                Select Case b.banlei
                    Case "包装版"
                        cjtime = 20
                        If b.guilei = "改版" Then cjtime = 10
                        If b.guilei = "外返版" Then cjtime = 5
                        ' For example, "包装版" with `guilei` "改版" first drops from 20 to 10, then to
                        ' 5 if `fgbzhi` is set.
                        If b.zt.fgbzhi Then cjtime = 5
                End Select

            Case "生产工艺部"
                If b.banlei = "包装版" Then
                    cjtime = 4
                    If b.guilei = "改版" Then cjtime = 1
                Else
                    cjtime = 2
                    If b.guilei = "改版" Then cjtime = 1
                End If

            Case "镀铜"
                ' Preset so that a `banlei` falling into the empty Case Else still gets 4 hours.
                cjtime = 4
                Select Case b.banlei
                    Case "包装版"
                        cjtime = 6
                        If b.guilei = "改版" Then cjtime = 5
                        If b.guilei = "外返版" Then cjtime = 4
                        If b.zt.fgbzhi Then cjtime = 4
                    Case "台布版", "木纹版", "皮革版"
                        cjtime = 10
                        If b.guilei = "改版" Then cjtime = 6
                        If b.guilei = "外返版" Then cjtime = 5
                        If b.zt.fgbzhi Then cjtime = 5
                    Case "烫金版", "水松纸版", "烟版"
                        cjtime = 8
                        If b.guilei = "改版" Then cjtime = 6
                        If b.guilei = "外返版" Then cjtime = 4
                        If b.zt.fgbzhi Then cjtime = 4
                    Case Else
                End Select


            Case "研磨"
                Select Case b.banlei
                    Case "包装版"
                        cjtime = 4
                        If b.guilei = "改版" Then cjtime = 3
                        If b.guilei = "外返版" Then cjtime = 2
                        If b.zt.fgbzhi Then cjtime = 2
                        ' The "特急版" test comes last, so an urgent "包装版" gets 6 hours here even
                        ' when it is "改版", "外返版" or `fgbzhi`.
                        If b.zt.teji = "特急版" Then cjtime = 6
                    Case "台布版", "木纹版", "皮革版"
                        cjtime = 5
                        If b.guilei = "改版" Then cjtime = 4
                        If b.guilei = "外返版" Then cjtime = 2
                        If b.zt.fgbzhi Then cjtime = 2
                    Case "烫金版", "水松纸版", "烟版"
                        cjtime = 8
                        If b.guilei = "改版" Then cjtime = 4
                        If b.guilei = "外返版" Then cjtime = 2
                        If b.zt.fgbzhi Then cjtime = 2
                    Case Else
                        cjtime = 4
                End Select


            Case "电雕"
                Select Case b.banlei
                    Case "台布版", "木纹版", "皮革版", "水松纸版", "烟版"
                        cjtime = 8
                        If b.guilei = "改版" Then cjtime = 6
                        If b.guilei = "外返版" Then cjtime = 4
                        If b.zt.fgbzhi Then cjtime = 4
                    Case "包装版"
                        cjtime = 6
                        If b.guilei = "改版" Then cjtime = 4
                        If b.guilei = "外返版" Then cjtime = 3
                        If b.zt.fgbzhi Then cjtime = 3
                    Case Else
                        cjtime = 4
                End Select


            Case "镀铬"
                Select Case b.banlei
                    Case "包装版"
                        cjtime = 4
                        If b.guilei = "改版" Then cjtime = 3
                        ' Fractional hours are allowed. For "包装版" with "外返版", 1.5 passed to
                        ' AddHours gives a deadline 90 minutes after server time.
                        If b.guilei = "外返版" Then cjtime = 1.5
                        If b.zt.fgbzhi Then cjtime = 1.5
                    Case "台布版", "木纹版", "皮革版"
                        cjtime = 5
                        If b.guilei = "改版" Then cjtime = 3
                        If b.guilei = "外返版" Then cjtime = 2
                        If b.zt.fgbzhi Then cjtime = 2
                    Case "烫金版", "水松纸版", "烟版"
                        cjtime = 5
                        If b.guilei = "改版" Then cjtime = 3
                        If b.guilei = "外返版" Then cjtime = 2
                        If b.zt.fgbzhi Then cjtime = 2
                    Case Else
                        cjtime = 4

                End Select

            Case "凹样"
                Select Case b.banlei
                    Case "包装版"
                        cjtime = 3
                        If b.guilei = "改版" Then cjtime = 1.5
                        If b.guilei = "外返版" Then cjtime = 1.5
                        If b.zt.fgbzhi Then cjtime = 1.5
                    Case "台布版", "木纹版", "皮革版", "烫金版", "水松纸版", "烟版"
                        cjtime = 4
                        If b.guilei = "改版" Then cjtime = 2
                        If b.guilei = "外返版" Then cjtime = 2
                        If b.zt.fgbzhi Then cjtime = 2
                    Case Else
                        cjtime = 3
                End Select

            Case "总检"
                ' Only the listed `banlei` values have cases here. Any other plate leaves `cjtime`
                ' at 0 for "总检".
                Select Case b.banlei
                    Case "包装版"
                        cjtime = 3
                        If b.guilei = "改版" Then cjtime = 1
                        If b.guilei = "外返版" Then cjtime = 1
                        If b.zt.fgbzhi Then cjtime = 1
                    Case "台布版", "木纹版", "皮革版", "烫金版", "水松纸版", "烟版"
                        cjtime = 3
                        If b.guilei = "改版" Then cjtime = 1
                        If b.guilei = "外返版" Then cjtime = 1
                        If b.zt.fgbzhi Then cjtime = 1

                End Select
            Case "光雕"
                Select Case b.banlei
                    Case "烫金版", "水松纸版", "烟版"
                        cjtime = 6
                        If b.guilei = "改版" Then cjtime = 6
                        If b.guilei = "外返版" Then cjtime = 6
                        If b.zt.fgbzhi Then cjtime = 6
                    Case "包装版"
                        cjtime = 3
                        If b.guilei = "改版" Then cjtime = 3
                        If b.guilei = "外返版" Then cjtime = 3
                        If b.zt.fgbzhi Then cjtime = 3
                    ' "皮革版" has a single fixed value, unaffected by `guilei` or `fgbzhi`.
                    Case "皮革版"
                        cjtime = 8
                    Case Else
                        cjtime = 6
                End Select

            Case "特版片子线"
                Select Case b.banlei
                    Case "皮革版", "台布版"
                        cjtime = 36
                        If b.guilei = "改版" Then cjtime = 24
                        If b.guilei = "外返版" Then cjtime = 24
                        If b.zt.fgbzhi Then cjtime = 24
                    Case "木纹版"
                        ' "木纹版" always takes 96 hours in this workshop, whatever its `guilei`.
                        cjtime = 96
                    Case Else
                        cjtime = 36
                End Select

            Case "片子线"
                Select Case b.banlei
                    Case "包装版"
                        cjtime = 20
                        If b.guilei = "改版" Then cjtime = 10
                        If b.guilei = "外返版" Then cjtime = 5
                        If b.zt.fgbzhi Then cjtime = 5
                    Case Else
                        cjtime = 20
                End Select


            Case "生产工艺部"
                cjtime = 4
            Case "拼版"
                cjtime = 2
            Case "料库"
                cjtime = 0.5
            Case "卷版"
                cjtime = 6
                Select Case b.banlei
                    Case "包装版"
                        cjtime = 5
                        ' The three conditions are combined with `Or`, which evaluates every
                        ' operand. Any one of them being true cuts the time to 2.
                        If b.guilei = "改版" Or b.guilei = "外返版" Or b.zt.fgbzhi Then cjtime = 2
                    Case "皮革版", "台布版", "木纹版"
                        cjtime = 24
                        If b.guilei = "改版" Or b.guilei = "外返版" Or b.zt.fgbzhi Then cjtime = 3
                    Case Else
                        cjtime = 6
                End Select
            Case "车床"
                cjtime = 5
                Select Case b.banlei
                    Case "包装版"
                        cjtime = 8
                        If b.guilei = "改版" Or b.guilei = "外返版" Or b.zt.fgbzhi Then cjtime = 2
                    Case "台布版", "木纹版"
                        cjtime = 36
                        If b.guilei = "改版" Or b.guilei = "外返版" Or b.zt.fgbzhi Then cjtime = 3
                    Case "皮革版"
                        cjtime = 24
                        If b.guilei = "改版" Or b.guilei = "外返版" Or b.zt.fgbzhi Then cjtime = 3
                    Case Else
                        cjtime = 14
                        If b.guilei = "改版" Or b.guilei = "外返版" Or b.zt.fgbzhi Then cjtime = 2
                End Select
            ' One branch serves both "磨床" and "机加".
            Case "磨床", "机加"
                cjtime = 5
                Select Case b.banlei
                    Case "包装版"
                        cjtime = 5
                        ' The urgency value is applied before the rework test. For example, an
                        ' urgent "改版" "包装版" ends at 2 hours, not 3.
                        If b.zt.teji = "特急版" Then cjtime = 3
                        If b.guilei = "改版" Or b.guilei = "外返版" Or b.zt.fgbzhi Then cjtime = 2
                    Case "台布版", "木纹版"
                        cjtime = 10
                        If b.zt.teji = "特急版" Then cjtime = 3
                        If b.guilei = "改版" Or b.guilei = "外返版" Or b.zt.fgbzhi Then cjtime = 3
                    Case "皮革版"
                        cjtime = 12
                        If b.zt.teji = "特急版" Then cjtime = 3
                        If b.guilei = "改版" Or b.guilei = "外返版" Or b.zt.fgbzhi Then cjtime = 3
                    Case Else
                        cjtime = 10
                        If b.zt.teji = "特急版" Then cjtime = 3
                        If b.guilei = "改版" Or b.guilei = "外返版" Or b.zt.fgbzhi Then cjtime = 3
                End Select
        End Select

        ' AddHours accepts fractional values, so 0.5 for "料库" adds 30 minutes.
        jh = jh.AddHours(cjtime)
        Return jh
    End Function


    '函数说明:获取当前d车间xday这一天或xday的几个点的计划
    Private Function getDayCjjh(ByVal xday As DateTime, ByVal cj As String, Optional ByVal cmd As SqlClient.SqlCommand = Nothing) As DateTime()
        ' Stays Nothing when `cj` is empty or no rows match, so callers must handle a Nothing
        ' result rather than an empty array.
        Dim planTimes() As DateTime = Nothing
        Dim dayStart As DateTime = xday
        ' Subtracting the hour, minute and second moves `xday` back to midnight of its own day.
        ' For example, 14:25:10 becomes 00:00:00, and milliseconds are not touched.
        dayStart = dayStart.AddHours(-dayStart.Hour)
        dayStart = dayStart.AddMinutes(-dayStart.Minute)
        dayStart = dayStart.AddSeconds(-dayStart.Second)

        Select Case cj
            Case ""
                Exit Function
        End Select


        Dim dt1 As DataTable

        Dim sql As String
        ' The column name is the workshop name plus "计划" inside square brackets. Any "]" in `cj`
        ' is doubled so the bracketed identifier stays intact.
        Dim col As String = "[" & cj.Replace("]", "]]") & "计划]"
        If cmd Is Nothing Then
            ' BETWEEN includes both ends, so a plan at exactly dayStart plus one day is also returned.
            ' Rows with a null plan time fail the test, so the CDate below never sees DBNull.
            sql = "select " & col & " from 生产_生产进度表 where (dbo.[生产_生产进度表].[State] =0 or dbo.[生产_生产进度表].[State] is null) and  " & col & " between '" & dayStart & "' and '" & dayStart.AddDays(1) & "' order by " & col & " desc "
            dt1 = g_Data.GetDataTable(sql)
        Else
            sql = "select " & col & " from 生产_生产进度表 where (dbo.[生产_生产进度表].[State] =0 or dbo.[生产_生产进度表].[State] is null) and  " & col & " between '" & dayStart & "' and '" & dayStart.AddDays(1) & "' order by " & col & " desc "
            ' When a command is given, the query is run through it instead of the default path.
            dt1 = g_Data.GetDataTable(cmd, sql)
        End If

        If dt1.Rows.Count > 0 Then
            ReDim planTimes(dt1.Rows.Count - 1)
        End If

        Dim n As Integer
        For n = 0 To dt1.Rows.Count - 1
            ' The row value is read by the column name without brackets, so it must match the name
            ' built for the query.
            planTimes(n) = CDate(dt1.Rows(n).Item(cj & "计划"))
        Next
        Return planTimes
    End Function

    '函数说明:获取某台设备几点可用的 
    '相关参数：已有计划、时间长度、上一计划时间
    Private Function AutoCjjh(ByVal cjjh() As Date, ByVal cjTimeLength As Double, ByVal percjJh As DateTime) As DateTime
        ' For example, a previous plan at 08:00 with a length of 2 gives a candidate of 10:00.
        percjJh = percjJh.AddHours(cjTimeLength)

        ' A Nothing array, which getDayCjjh returns when a day has no plans, means there is
        ' nothing to clash with.
        If cjjh Is Nothing Then
            Return percjJh
        End If
        ' Only exact equality counts as a clash. If 10:00:00.000 and 10:00:00.010 are both taken,
        ' the result is 10:00:00.020, while an existing 10:00:00.005 would not block 10:00.
        Do Until Not isuseJh(cjjh, percjJh)
            percjJh = percjJh.AddMilliseconds(10)
        Loop
        Return percjJh
    End Function

    ''' <summary>
    ''' Linear scan that returns True on the first element exactly equal to `tempjh`. An empty array
    ''' returns False.
    ''' </summary>
    Private Function isuseJh(ByVal jh() As DateTime, ByVal tempjh As DateTime) As Boolean
        Dim m As Integer
        isuseJh = False
        For m = 0 To jh.Length - 1
            If jh(m) = tempjh Then
                isuseJh = True
                Exit Function
            End If

        Next
    End Function
End Class
