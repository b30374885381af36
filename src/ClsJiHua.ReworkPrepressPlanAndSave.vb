' Back-schedules the prepress plan dates of one plate, writes a full plan record to the production
' progress table, and totals planned roller counts for a day. getPzJhfg starts from the plan date
' of the last roller step recorded for the plate. It derives the plate-making,
' production-department, artwork, imaging and separation dates by subtracting department hour
' figures, and never lets a result fall before the matching date in the base plan. saveJhfg
' persists every plan field of a struBanJh, updating the row for the plate and sequence number or
' inserting it when the update call returns False. The two queryCjjh overloads read plans back and
' add quantities dated within one day of a start date, counting type BZ00001 at half; all methods
' overwrite the class-level strSql, dt and drow fields.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports TELLEVAN.DataBase.Tools

Partial Public Class ClsJiHua
    ''' <summary>
    ''' Fills jh's prepress dates in place; jhBase is both a fallback source for the anchor date and
    ''' a floor for every date written. plc is the plate's step list and pwz the step scheduling
    ''' starts from, so steps listed before pwz are ignored by the 010C and 010 checks. Dates live
    ''' as strings in the structure and are converted implicitly because Option Strict is off.
    ''' </summary>
    Public Sub getPzJhfg(cmd As SqlCommand, ByVal banhao As String, ByVal plc As String, ByVal jhBase As ClsBan.struBanJh, ByRef jh As ClsBan.struBanJh, ByVal pwz As String)
        Dim utlb() As ClsEmployee
        Dim tstr() As String
        Dim rdxbmTmp As ClsEmployee
        Dim pjHours As Double
        Dim hgHours As Double
        Dim txHours As Double
        Dim tmpstr As String
        Dim xs As Double
        Dim tmpjh As Date
        Dim i As Integer
        Dim pwzxh As Integer
        Dim tmpjh_jK As Date
        Dim dtServer As Date
        xs = 0
        dtServer = ClsCommon.GetServerTime()
        ' Full-width commas are normalized so a list like "010，010C" still splits into two steps.
        plc = plc.Replace("，", ",")
        tstr = plc.Split(","c)
        pwzxh = 0
        ' A pwz not found in the list falls back to index 0, making every step eligible.
        pwzxh = Array.IndexOf(tstr, pwz)
        If pwzxh < 0 Then
            pwzxh = 0
        End If
        ' Reads the roller process for the plate in workshop 0121 with an empty sequence number;
        ' its last step decides which downstream plan date anchors the back-scheduling.
        strSql = "select 流程 from 生产_流程 where 版号='" & Replace(banhao, "'", "''") & "' and 类别='辊流程' and 序号='' and 车间='0121'"
        tmpstr = ModCommonVariable.g_Data.GetOneResult(cmd, strSql)
        ' A result with no comma is taken whole as the last step.
        Dim tmpstrlc() As String = tmpstr.Split(","c)
        Dim tmpWz As String = tmpstrlc(tmpstrlc.Length - 1)
        ' Anchor choice: 01212 uses dtgxjh, 01213 ymjh, 01215 tpjh, anything else dtjh; each
        ' prefers jh, then jhBase, then the server time.
        If tmpWz = "01212" Then
            If jh.dtgxjh <> "" Then
                tmpjh_jK = jh.dtgxjh
            Else
                If jhBase.dtgxjh <> "" Then
                    tmpjh_jK = jhBase.dtgxjh
                Else
                    tmpjh_jK = dtServer
                End If
            End If
        ElseIf tmpWz = "01213" Then
            If jh.ymjh <> "" Then
                tmpjh_jK = jh.ymjh
            Else
                If jhBase.ymjh <> "" Then
                    tmpjh_jK = jhBase.ymjh
                Else
                    tmpjh_jK = dtServer
                End If
            End If
        ElseIf tmpWz = "01215" Then
            If jh.tpjh <> "" Then
                tmpjh_jK = jh.tpjh
            Else
                If jhBase.tpjh <> "" Then
                    tmpjh_jK = jhBase.tpjh
                Else
                    tmpjh_jK = dtServer
                End If
            End If
        Else
            If jh.dtjh <> "" Then
                tmpjh_jK = jh.dtjh
            Else
                If jhBase.dtjh <> "" Then
                    tmpjh_jK = jhBase.dtjh
                Else
                    tmpjh_jK = dtServer
                End If
            End If

        End If
        ReDim utlb(tstr.Length - 1)
        rdxbmTmp = New ClsEmployee
        ' Walks the steps from last to first, so a 010C listed after 010 sets pbjh before the 010
        ' branch reads it.
        For i = tstr.Length - 1 To 0 Step -1
            '计算配版计划
            If tstr(i) = "010C" And pwzxh <= i Then
                ' The plate-making date is the anchor unless the base plan is later; an anchor of
                ' 20:00 and jhBase.pbjh of 22:00 give 22:00. The anchor itself is not moved here.
                jh.pbjh = tmpjh_jK
                If jhBase.pbjh <> "" Then
                    If jhBase.pbjh > tmpjh_jK Then
                        jh.pbjh = jhBase.pbjh
                    End If
                End If
            End If
            If tstr(i) = "010" And pwzxh <= i Then
                ' The hours of department 010C are what separate the production-department date
                ' from the anchor.
                utlb(i) = rdxbmTmp.getBumenByNumI(cmd, "010C")
                If jh.pbjh <> "" Then
                    ' If 010C is not found, zzbjh keeps whatever it held before and pjjh copies
                    ' that value.
                    If Not (utlb(i) Is Nothing) Then
                        xs = GetNum(utlb(i).fangongAge)
                        ' Example: anchor 20:00 and a 010C figure of 6 give zzbjh 14:00, raised to
                        ' jhBase.zzbjh if that is later. tmpjh_jK itself moves, so each further
                        ' 010 entry in the list subtracts again.
                        tmpjh_jK = tmpjh_jK.AddHours(-xs)
                        jh.zzbjh = tmpjh_jK
                        If jhBase.zzbjh <> "" Then
                            If jhBase.zzbjh > tmpjh_jK Then
                                jh.zzbjh = jhBase.zzbjh
                            End If
                        End If
                    End If
                Else
                    ' With no plate-making date, no hours are subtracted and the anchor itself
                    ' becomes zzbjh.
                    jh.zzbjh = tmpjh_jK
                    If jhBase.zzbjh <> "" Then
                        If jhBase.zzbjh > tmpjh_jK Then
                            jh.zzbjh = jhBase.zzbjh
                        End If
                    End If
                End If
                ' The film inspection plan matches the production-department date whenever a 010
                ' step is processed.
                jh.pjjh = jh.zzbjh
            End If
        Next
        ' The arrays are reused for the three departments whose hours feed the artwork chain:
        ' 01011, 01012 and 010B.
        ReDim utlb(2)
        ReDim tstr(2)
        tstr(0) = "01011"
        tstr(1) = "01012"
        tstr(2) = "010B"
        ' Without a production-department date nothing further is computed, and hgjh, txjh and
        ' dfjh stay as passed in.
        If jh.zzbjh <> "" Then

            For i = 0 To tstr.Length - 1
                '画稿
                utlb(i) = rdxbmTmp.getBumenByNumI(cmd, tstr(i))
                If Not (utlb(i) Is Nothing) Then
                    xs = GetNum(utlb(i).fangongAge)
                    ' Hours are assigned by department name, not by code, so a department whose
                    ' name contains none of the three terms contributes nothing, and a later match
                    ' overwrites an earlier one.
                    If utlb(i).departmentName Like "*画稿*" Then
                        hgHours = xs
                    End If
                    If utlb(i).departmentName Like "*图像*" Then
                        txHours = xs
                    End If
                    '片检
                    If utlb(i).departmentName Like "*片检*" Then
                        ' Film inspection hours count only if 010B is an active department and the
                        ' 是否过片检 parameter is exactly "yes"; otherwise pjHours stays 0.
                        pjHours = 0
                        strSql = "select cDeptCode from sb_Department where cDeptCode='010B' and bUse=1"
                        tmpstr = ModCommonVariable.g_Data.GetOneResult(cmd, strSql)
                        If tmpstr <> "" Then
                            strSql = "select 参数 from 参数表 where 参数名称='是否过片检'"
                            tmpstr = ModCommonVariable.g_Data.GetOneResult(cmd, strSql)
                            If tmpstr = "yes" Then
                                pjHours = xs
                            End If
                        End If

                    End If
                End If
            Next
            tmpjh = jh.zzbjh

            ' Only half of the artwork hours come before imaging. Example: zzbjh 18:00, pjHours = 4,
            ' hgHours = 8, txHours = 6 gives hgjh 14:00, txjh 10:00, dfjh 04:00.
            jh.hgjh = tmpjh.AddHours(-pjHours)
            jh.txjh = tmpjh.AddHours(-pjHours - hgHours / 2)
            jh.dfjh = tmpjh.AddHours(-pjHours - hgHours / 2 - txHours)

            ' Each derived date is clamped to the base plan; CDate makes the comparison by date
            ' rather than by string order.
            If jhBase.hgjh <> "" Then
                If CDate(jhBase.hgjh) > CDate(jh.hgjh) Then
                    jh.hgjh = jhBase.hgjh
                End If
            End If
            If jhBase.txjh <> "" Then
                If CDate(jhBase.txjh) > CDate(jh.txjh) Then
                    jh.txjh = jhBase.txjh
                End If
            End If
            If jhBase.dfjh <> "" Then
                If CDate(jhBase.dfjh) > CDate(jh.dfjh) Then
                    jh.dfjh = jhBase.dfjh
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes every plan field of jh to 生产_生产进度表2 keyed by 版号 and 序号. Each field is set as text
    ''' when GetTxt of it trims to non-blank, otherwise as the literal null, so a blank field in jh
    ''' writes NULL to its column rather than an empty string.
    ''' </summary>
    Public Sub saveJhfg(cmd As SqlCommand, ByVal banhao As String, ByVal xh As String, ByVal jh As ClsBan.struBanJh)
        InitcomposeStr()
        If Trim(GetTxt(jh.hgjh)) <> "" Then
            SetTxtValue("画稿计划", jh.hgjh)
        Else
            SetValue("画稿计划", "null")
        End If

        If Trim(GetTxt(jh.txjh)) <> "" Then
            SetTxtValue("图像计划", jh.txjh)
        Else
            SetValue("图像计划", "null")
        End If


        If Trim(GetTxt(jh.dfjh)) <> "" Then
            SetTxtValue("电分计划", jh.dfjh)
        Else
            SetValue("电分计划", "null")
        End If

        If Trim(GetTxt(jh.pjjh)) <> "" Then
            SetTxtValue("片检计划", jh.pjjh)
        Else
            SetValue("片检计划", "null")
        End If

        If Trim(GetTxt(jh.zzbjh)) <> "" Then
            SetTxtValue("制作部计划", jh.zzbjh)
        Else
            SetValue("制作部计划", "null")
        End If

        If Trim(GetTxt(jh.pbjh)) <> "" Then
            SetTxtValue("拼版计划", jh.pbjh)
        Else
            SetValue("拼版计划", "null")
        End If

        If Trim(GetTxt(jh.dtjh)) <> "" Then
            SetTxtValue("镀铜计划", jh.dtjh)
        Else
            SetValue("镀铜计划", "null")
        End If

        If Trim(GetTxt(jh.dtgxjh)) <> "" Then
            SetTxtValue("镀铜工序计划", jh.dtgxjh)
        Else
            SetValue("镀铜工序计划", "null")
        End If

        If Trim(GetTxt(jh.ymjh)) <> "" Then
            SetTxtValue("研磨计划", jh.ymjh)
        Else
            SetValue("研磨计划", "null")
        End If

        If Trim(GetTxt(jh.tpjh)) <> "" Then
            SetTxtValue("铜抛计划", jh.tpjh)
        Else
            SetValue("铜抛计划", "null")
        End If

        If Trim(GetTxt(jh.dljh)) <> "" Then
            SetTxtValue("镀铬计划", jh.dljh)
        Else
            SetValue("镀铬计划", "null")
        End If

        If Trim(GetTxt(jh.dlgxjh)) <> "" Then
            SetTxtValue("镀铬工序计划", jh.dlgxjh)
        Else
            SetValue("镀铬工序计划", "null")
        End If

        If Trim(GetTxt(jh.tjh)) <> "" Then
            SetTxtValue("退计划", jh.tjh)
        Else
            SetValue("退计划", "null")
        End If

        If Trim(GetTxt(jh.xjh)) <> "" Then
            SetTxtValue("修计划", jh.xjh)
        Else
            SetValue("修计划", "null")
        End If

        If Trim(GetTxt(jh.lpjh)) <> "" Then
            SetTxtValue("铬抛计划", jh.lpjh)
        Else
            SetValue("铬抛计划", "null")
        End If

        If Trim(GetTxt(jh.ddjh)) <> "" Then
            SetTxtValue("电雕计划", jh.ddjh)
        Else
            SetValue("电雕计划", "null")
        End If

        If Trim(GetTxt(jh.gdjh)) <> "" Then
            SetTxtValue("光雕计划", jh.gdjh)
        Else
            SetValue("光雕计划", "null")
        End If

        If Trim(GetTxt(jh.guajjh)) <> "" Then
            SetTxtValue("挂胶计划", jh.guajjh)
        Else
            SetValue("挂胶计划", "null")
        End If

        If Trim(GetTxt(jh.gkjh)) <> "" Then
            SetTxtValue("光刻计划", jh.gkjh)
        Else
            SetValue("光刻计划", "null")
        End If

        If Trim(GetTxt(jh.fsjh)) <> "" Then
            SetTxtValue("腐蚀计划", jh.fsjh)
        Else
            SetValue("腐蚀计划", "null")
        End If

        If Trim(GetTxt(jh.wyjh)) <> "" Then
            SetTxtValue("凹样计划", jh.wyjh)
        Else
            SetValue("凹样计划", "null")
        End If

        If Trim(GetTxt(jh.zjjh)) <> "" Then
            SetTxtValue("总检计划", jh.zjjh)
        Else
            SetValue("总检计划", "null")
        End If

        If Trim(GetTxt(jh.jjjh)) <> "" Then
            SetTxtValue("机加计划", jh.jjjh)
        Else
            SetValue("机加计划", "null")
        End If

        If Trim(GetTxt(jh.lkjh)) <> "" Then
            SetTxtValue("料库计划", jh.lkjh)
        Else
            SetValue("料库计划", "null")
        End If


        If Trim(GetTxt(jh.JjxlJh)) <> "" Then
            SetTxtValue("机加下料计划", jh.JjxlJh)
        Else
            SetValue("机加下料计划", "null")
        End If

        If Trim(GetTxt(jh.JjjbJh)) <> "" Then
            SetTxtValue("机加卷版计划", jh.JjjbJh)
        Else
            SetValue("机加卷版计划", "null")
        End If

        If Trim(GetTxt(jh.JjpdJh)) <> "" Then
            SetTxtValue("机加配堵计划", jh.JjpdJh)
        Else
            SetValue("机加配堵计划", "null")
        End If

        If Trim(GetTxt(jh.JjjcJh)) <> "" Then
            SetTxtValue("机加精车计划", jh.JjjcJh)
        Else
            SetValue("机加精车计划", "null")
        End If

        If Trim(GetTxt(jh.JjmcJh)) <> "" Then
            SetTxtValue("机加磨床计划", jh.JjmcJh)
        Else
            SetValue("机加磨床计划", "null")
        End If

        If Trim(GetTxt(jh.JjgjJh)) <> "" Then
            SetTxtValue("机加辊检计划", jh.JjgjJh)
        Else
            SetValue("机加辊检计划", "null")
        End If

        If Trim(GetTxt(jh.bzfbjh)) <> "" Then
            SetTxtValue("包装发版计划", jh.bzfbjh)
        Else
            SetValue("包装发版计划", "null")
        End If

        If Trim(GetTxt(jh.bzjh)) <> "" Then
            SetTxtValue("包装计划", jh.bzjh)
        Else
            SetValue("包装计划", "null")
        End If

        If Trim(GetTxt(jh.fbjh)) <> "" Then
            SetTxtValue("发版计划", jh.fbjh)
        Else
            SetValue("发版计划", "null")
        End If

        ' Only the quote-escaped plate and sequence numbers enter the WHERE clause; the key
        ' columns are not in the update's value list.
        strSql = ComposetoStr("update", "生产_生产进度表2", "版号='" & Replace(banhao, "'", "''") & "' and 序号='" & Replace(xh, "'", "''") & "'")
        If ModCommonVariable.g_Data.ExecuteNonQueryByQty(cmd, strSql) = False Then
            ' When the update call returns False, the two keys are added to the values already set
            ' and the same field set is composed as an insert.
            SetTxtValue("序号", xh)
            SetTxtValue("版号", banhao)
            strSql = ComposetoStr("insert", "生产_生产进度表2", "")
            ModCommonVariable.g_Data.ExecuteNonQueryByQty(cmd, strSql)
        End If
    End Sub

    ''' <summary>
    ''' For each workshop code in cj, adds to zs at the same index the roller count of in-production
    ''' plates whose plan column for that workshop lies strictly after strq and strictly before strq
    ''' plus one day. zs must have at least as many elements as cj and is added to, not reset.
    ''' </summary>
    Public Sub queryCjjh(strq As Date, ByRef cj() As String, ByRef zs() As Double)
        Dim i As Integer
        Dim j As Integer

        strSql = "select a.版类,a.支数,a.折合支数,b.* from 生产_产品资料表 a inner join 生产_生产进度表 b on " & _
                 " a.版号=b.版号  where (b.[State] =0 or b.[State] is null) and  (a.[State] =0 or a.[State] is null) and  状态='在制'   "
        dt = ModCommonVariable.g_Data.GetDataTable(strSql)
        Try
            For i = 0 To cj.Length - 1
                For j = 0 To dt.Rows.Count - 1
                    drow = dt.Rows(j)
                    ' Plates without a plan date for this workshop are skipped.
                    If IsDBNull(drow(getcj(cj(i)) & "计划")) Then
                        Continue For
                    End If
                    ' A plan exactly at strq is excluded: with strq at midnight, 00:00 of that day
                    ' does not count but 00:01 does.
                    If drow(getcj(cj(i)) & "计划") > strq And drow(getcj(cj(i)) & "计划") < strq.AddDays(1) Then
                        ' Plates of type BZ00001 count at half, so 支数 4 adds 2.
                        If dt.Rows(j)("版类") = "BZ00001" Then
                            zs(i) = zs(i) + GetNum(dt.Rows(j)("支数")) / 2
                        Else
                            zs(i) = zs(i) + GetNum(dt.Rows(j)("支数"))
                        End If
                    End If
                Next
            Next

        Catch ex As Exception
            ' On any error the message is shown and the totals accumulated so far stay in zs.
            MsgBox(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Totals 支数 by plate type for plates whose 预付日期 lies between strq and strq plus one day, both
    ''' ends included by BETWEEN, and adds the result to fbjh. The dates are embedded with ToString,
    ''' so their text follows the current culture.
    ''' </summary>
    Public Sub queryCjjh(strq As Date, ByRef fbjh As Double)
        Dim j As Integer
        strSql = "select 版类,sum(支数) as 支数 from 生产_产品资料表  where" & _
       " (dbo.[生产_产品资料表].[State] =0 or dbo.[生产_产品资料表].[State] is null) and " & _
       " 预付日期 between '" & strq.ToString & "'  and '" & strq.AddDays(1).ToString & "'" & _
       "group by 版类"
        dt = ModCommonVariable.g_Data.GetDataTable(strSql)
        Try
            For j = 0 To dt.Rows.Count - 1
                ' Example: groups BZ00001 with 6 and another type with 5 add 3 + 5 = 8 to fbjh.
                If dt.Rows(j)("版类") = "BZ00001" Then
                    fbjh = fbjh + GetNum(dt.Rows(j)("支数")) / 2
                Else
                    fbjh = fbjh + GetNum(dt.Rows(j)("支数"))
                End If
            Next

        Catch ex As Exception
            MsgBox(ex.ToString)
        End Try
    End Sub

End Class
