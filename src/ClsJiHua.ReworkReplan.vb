' Recalculates a job's planned completion time for each stage along a department route, writing
' the results into a plan structure. Times start from the server clock or from an already planned
' stage, and each department adds its lead time in hours. A stage never ends before the time
' already recorded for it in a base plan. Electro-engraving and light-engraving run in parallel
' from the same start, and later stages continue from whichever of the two ends later.
Imports TELLEVAN.DataBase

Partial Public Class ClsJiHua


    ''' <summary>
    ''' The route comes from glc. When chejian names a stage on that route, the stages up to and
    ''' including it are skipped, and replanning starts from that stage's time in jh. Results are
    ''' written back into jh. Any time computed earlier than the matching jhBase field is raised to
    ''' the jhBase value.
    ''' </summary>
    Public Sub getJhfg(ByVal cmd As System.Data.SqlClient.SqlCommand, ByVal banhao As String, ByVal glc As String, ByVal plc As String, ByVal jgrqi As String, ByVal yfrqi As String, ByVal jhBase As ClsBan.struBanJh, ByRef jh As ClsBan.struBanJh, ByVal chejian As String, ByVal gdFlag As Boolean) '更改计划 
        Dim gj As ClsEmployee
        Dim worklist() As ClsEmployee
        Dim worklist_gj() As String
        Dim ddg, ggg As Double
        Dim dateg As Date
        Dim bzfb As Double
        Dim ia As Integer
        Dim zjsj As Date
        Dim startIdx As Integer
        ddg = 0
        ggg = 0
        ' Null route text is treated as empty. Splitting an empty string gives one empty entry, so
        ' the loop still runs once.
        If glc Is Nothing Then glc = ""
        If plc Is Nothing Then plc = ""
        ' Full-width commas are normalised so that either comma style separates route entries.
        glc = glc.Replace("，", ",")
        worklist_gj = glc.Split(",")
        ' The passed-in jgrqi is always replaced by the server time. Because it is ByVal, the
        ' caller's value is not affected.
        jgrqi = ClsCommon.GetServerTime()
        zjsj = jgrqi
        startIdx = 0
        If chejian <> "" Then

            ' If chejian is not on the route, planning starts at the first entry.
            startIdx = Array.IndexOf(worklist_gj, chejian)
            If startIdx < 0 Then
                startIdx = 0
            Else
                Select Case chejian
                    ' Replanning resumes after this stage, taking its existing planned time in jh
                    ' as the new start.
                    Case "011", "0121", "014", "0122", "017"
                        startIdx = startIdx + 1
                        Select Case chejian
                            Case "011"
                                jgrqi = jh.jjjh
                            Case "0121"
                                jgrqi = jh.dtjh
                            Case "014"
                                jgrqi = jh.gdjh
                                ' With gdFlag set, the electro-engraving time is recomputed from
                                ' now, using department "013"'s hours. If that ends later than the
                                ' existing light-engraving plan, the next stage waits for it.
                                If gdFlag = True Then
                                    gj = ClsEmployee.getBumenByNumI(cmd, "013")
                                    bzfb = Tools.GetNum(gj.fangongAge)
                                    jh.ddjh = zjsj.AddHours(bzfb)
                                    If jhBase.ddjh <> "" Then
                                        If CDate(jhBase.ddjh) > CDate(jh.ddjh) Then
                                            jh.ddjh = jhBase.ddjh
                                        End If
                                    End If
                                    If Tools.GetTxt(jh.ddjh) <> "" And Tools.GetTxt(jh.gdjh) <> "" Then
                                        If CDate(jh.ddjh) > CDate(jh.gdjh) Then
                                            jgrqi = jh.ddjh
                                        End If
                                    End If
                                End If
                            Case "0122"
                                jgrqi = jh.dljh
                            Case "017"
                                jgrqi = jh.bzfbjh
                        End Select
                    ' For "013", planning only moves past it when gdFlag is set. Both engraving
                    ' times are then rebuilt from now, and the later one becomes the start.
                    Case "013"
                        If gdFlag = True Then
                            startIdx = startIdx + 1
                            gj = ClsEmployee.getBumenByNumI(cmd, "013")
                            bzfb = Tools.GetNum(gj.fangongAge)
                            jh.ddjh = zjsj.AddHours(bzfb)
                            If jhBase.ddjh <> "" Then
                                If CDate(jhBase.ddjh) > CDate(jh.ddjh) Then
                                    jh.ddjh = jhBase.ddjh
                                End If
                            End If
                            gj = ClsEmployee.getBumenByNumI(cmd, "014")
                            bzfb = Tools.GetNum(gj.fangongAge)
                            jh.gdjh = zjsj.AddHours(bzfb)
                            If jhBase.gdjh <> "" Then
                                If CDate(jhBase.gdjh) > CDate(jh.gdjh) Then
                                    jh.gdjh = jhBase.gdjh
                                End If
                            End If
                            If Tools.GetTxt(jh.ddjh) <> "" And Tools.GetTxt(jh.gdjh) <> "" Then
                                If CDate(jh.ddjh) > CDate(jh.gdjh) Then
                                    jgrqi = jh.ddjh
                                Else
                                    jgrqi = jh.gdjh
                                End If
                            End If
                        End If
                End Select
            End If

        End If

        ' Entries before startIdx stay Nothing and are never read.
        ReDim worklist(worklist_gj.Length - 1)
        ' Every stage in the loop chains from this start time.
        zjsj = jgrqi

        ' dateg holds the end of the last pre-engraving stage, so both engraving stages can start
        ' from the same moment.
        dateg = zjsj
        For ia = startIdx To worklist_gj.Length - 1
            ' The short name is mapped to the full department name before the lookup.
            If worklist_gj(ia) = "机加" Then worklist_gj(ia) = "机加工"
            worklist(ia) = ClsEmployee.getBumenByNumI(cmd, worklist_gj(ia))

            ' Route entries with no matching department are skipped and add no time.
            If worklist(ia) IsNot Nothing Then
                ' Lead time is read as hours and rounded to a whole number by CInt.
                bzfb = CInt(Tools.GetNum(worklist(ia).fangongAge))
                ' Each name test is independent. A department whose name matches several patterns
                ' advances zjsj once for each match.
                If worklist(ia).departmentName Like "*料库*" Then
                    zjsj = zjsj.AddHours(bzfb)
                    If jhBase.lkjh <> "" Then
                        If CDate(jhBase.lkjh) > zjsj Then zjsj = jhBase.lkjh
                    End If
                    dateg = zjsj
                    jh.lkjh = zjsj
                End If

                If worklist(ia).departmentName Like "*机加*" Then
                    zjsj = zjsj.AddHours(bzfb)
                    If jhBase.jjjh <> "" Then
                        If CDate(jhBase.jjjh) > zjsj Then zjsj = jhBase.jjjh
                    End If
                    dateg = zjsj
                    jh.jjjh = zjsj
                End If

                If worklist(ia).departmentName Like "*镀铜*" Then
                    zjsj = zjsj.AddHours(bzfb)
                    If jhBase.dtjh <> "" Then
                        If CDate(jhBase.dtjh) > zjsj Then zjsj = jhBase.dtjh
                    End If
                    dateg = zjsj
                    jh.dtjh = zjsj
                End If

                ' Example: dateg 14:00, electro-engraving takes 10 h and light-engraving takes 6
                ' h. ddjh becomes 00:00 and gdjh 20:00. Because 6 < 10, zjsj continues from ddjh
                ' at 00:00.
                If worklist(ia).departmentName Like "*电雕*" And gdFlag = False And chejian <> "光雕" Then
                    ddg = bzfb
                    zjsj = dateg.AddHours(bzfb)
                    If jhBase.ddjh <> "" Then
                        If CDate(jhBase.ddjh) > zjsj Then zjsj = jhBase.ddjh
                    End If
                    jh.ddjh = zjsj
                    ' This applies when light-engraving was processed first and takes longer. zjsj
                    ' then moves to its end.
                    If ggg > ddg And Not (gdFlag = False And (chejian = "光雕" Or chejian = "电雕")) Then
                        zjsj = jh.gdjh
                    End If
                End If

                ' Light-engraving starts from dateg, not zjsj, so it runs in parallel with
                ' electro-engraving.
                If worklist(ia).departmentName Like "*光雕*" And gdFlag = False And chejian <> "电雕" Then
                    ggg = bzfb
                    zjsj = dateg.AddHours(bzfb)
                    If jhBase.gdjh <> "" Then
                        If CDate(jhBase.gdjh) > zjsj Then zjsj = jhBase.gdjh
                    End If
                    jh.gdjh = zjsj
                    ' The mirror case, when electro-engraving came first and takes longer. If both
                    ' durations are equal, zjsj stays at this stage's own end.
                    If ggg < ddg And Not (gdFlag = False And (chejian = "光雕" Or chejian = "电雕")) Then
                        zjsj = jh.ddjh
                    End If
                End If

                ' From here on, stages are strictly sequential. Each adds its hours to zjsj, and
                ' none updates dateg.
                If worklist(ia).departmentName Like "*镀铬*" Then
                    zjsj = zjsj.AddHours(bzfb)
                    If jhBase.dljh <> "" Then
                        If CDate(jhBase.dljh) > zjsj Then zjsj = jhBase.dljh
                    End If
                    jh.dljh = zjsj
                End If


                If worklist(ia).departmentName Like "*凹样*" Then
                    zjsj = zjsj.AddHours(bzfb)
                    If jhBase.wyjh <> "" Then
                        If CDate(jhBase.wyjh) > zjsj Then zjsj = jhBase.wyjh
                    End If
                    jh.wyjh = zjsj
                End If

                If worklist(ia).departmentName Like "*总检*" Then
                    zjsj = zjsj.AddHours(bzfb)
                    If jhBase.zjjh <> "" Then
                        If CDate(jhBase.zjjh) > zjsj Then zjsj = jhBase.zjjh
                    End If
                    jh.zjjh = zjsj
                End If

                ' Packing and dispatch is normally the last stage, so its time is the job's final
                ' planned finish.
                If worklist(ia).departmentName Like "*包装发版*" Then
                    zjsj = zjsj.AddHours(bzfb)
                    If jhBase.bzfbjh <> "" Then
                        If CDate(jhBase.bzfbjh) > zjsj Then zjsj = jhBase.bzfbjh
                    End If
                    jh.bzfbjh = zjsj
                End If

            End If
        Next
    End Sub
End Class
