' Builds planned finish times for each production stage of a plate from its route and its start
' and due dates. It also records a rework on a plate's progress and roller rows, and totals the
' pieces due per production day. Both getJh overloads split the route into departments and weight
' each one by its jiagongAge. They move a running time through the stages in route order and write
' each stage time into the ByRef struBanJh. The String overload also passes every stage time
' through getDayCjjh and AutoCjjh before it becomes the start of the next stage. queryGsjh uses
' NowToStandard to put each due date into a production day that starts at ModCommon.MachiningTime.
Imports TELLEVAN.DataBase
Imports TELLEVAN.CommonClass.ClsBan
Partial Public Class ClsJiHua
    ''' <summary>
    ''' Maps a department code to its name; any code not listed, Nothing included, gives "".
    ''' </summary>
    Private Function getcj(ByVal cj As String) As String
        Select Case cj
            Case "009"
                Return "生产工艺部"
            Case "0116"
                Return "料库"
            Case "011"
                Return "机加工"
            Case "0121"
                Return "镀铜"
            Case "013"
                Return "电雕"
            Case "014"
                Return "光雕"
            Case "0122"
                Return "镀铬"
            Case "015"
                Return "凹样"
            Case "016"
                Return "总检"
            Case "010"
                Return "制作部"
            Case "01012"
                Return "图像"
            Case "01013"
                Return "电分"
            Case "01011"
                Return "画稿"
            Case "0111"
                Return "机加下料"
            Case "0112"
                Return "机加卷版"
            Case "0113"
                Return "机加配堵"
            Case "0114"
                Return "机加精车"
            Case "0115"
                Return "机加磨床"
            Case "0117"
                Return "机加辊检"
            Case "0171"
                Return "包装"
            Case "0172"
                Return "发版"
            Case Else : Return ""
        End Select
    End Function
    ''' <summary>
    ''' Date overload: the cumulative stage times share the whole-hour span from jgrqi to yfrqi.
    ''' Lookups go through cmd when one is passed.
    ''' </summary>
    Public Sub getJh(ByVal banhao As String, ByVal glc As String, ByVal plc As String, ByVal jgrqi As Date, ByVal yfrqi As Date, ByRef jh As ClsBan.struBanJh, Optional ByVal cmd As SqlClient.SqlCommand = Nothing)
        Dim dep() As ClsEmployee
        Dim dp() As String
        Dim rq As Date = jgrqi
        Dim jiagongShiChang As Double
        Dim GYS As ClsEmployee
        If glc Is Nothing Then
            glc = ""
        End If
        If plc Is Nothing Then
            plc = ""
        End If
        ' Full-width commas are turned into ASCII commas so either separator splits the route; an
        ' empty route gives one empty item.
        glc = glc.Replace("，", ",")
        dp = glc.Split(",")
        ReDim dep(dp.Length - 1)

        For i As Integer = 0 To dp.Length - 1
            If dp(i) = "机加" Then
                dp(i) = "机加工"
            End If
            If cmd Is Nothing Then
                dep(i) = ClsEmployee.getBumenByNumI(dp(i))
            Else
                dep(i) = ClsEmployee.getBumenByNumI(cmd, dp(i))
            End If

            ' Only found departments add to the total weight, so an unknown item gets no stage
            ' time and does not shrink the others' shares.
            If dep(i) IsNot Nothing Then jiagongShiChang += dep(i).jiagongAge
        Next

        For i As Integer = 0 To dep.Length - 1
            If dep(i) Is Nothing Then Continue For
            ' Each stage gets the span × its weight ÷ total weight. Machining starts again from
            ' jgrqi, while later stages add onto rq, so route order matters. Example: span 48 h,
            ' weights 机加 8, 镀铜 16, 电雕 24 gives jjjh = jgrqi+8h, dtjh = +24h, ddjh = +48h, which
            ' equals yfrqi.
            If dep(i).departmentName Like "*机加*" Then
                rq = jgrqi.AddHours(DateDiff(DateInterval.Hour, jgrqi, yfrqi) / jiagongShiChang * dep(i).jiagongAge)
                jh.jjjh = rq
            End If
            If dep(i).departmentName Like "*镀铜*" Then
                rq = rq.AddHours(DateDiff(DateInterval.Hour, jgrqi, yfrqi) / jiagongShiChang * dep(i).jiagongAge)
                jh.dtjh = rq
            End If
            If dep(i).departmentName Like "*电雕*" Then
                rq = rq.AddHours(DateDiff(DateInterval.Hour, jgrqi, yfrqi) / jiagongShiChang * dep(i).jiagongAge)
                jh.ddjh = rq
            End If
            If dep(i).departmentName Like "*光雕*" Then
                rq = rq.AddHours(DateDiff(DateInterval.Hour, jgrqi, yfrqi) / jiagongShiChang * dep(i).jiagongAge)
                jh.gdjh = rq
            End If
            If dep(i).departmentName Like "*镀铬*" Then
                rq = rq.AddHours(DateDiff(DateInterval.Hour, jgrqi, yfrqi) / jiagongShiChang * dep(i).jiagongAge)
                jh.dljh = rq
            End If
            If dep(i).departmentName Like "*凹样*" Then
                rq = rq.AddHours(DateDiff(DateInterval.Hour, jgrqi, yfrqi) / jiagongShiChang * dep(i).jiagongAge)
                jh.wyjh = rq
            End If
            If dep(i).departmentName Like "*总检*" Then
                rq = rq.AddHours(DateDiff(DateInterval.Hour, jgrqi, yfrqi) / jiagongShiChang * dep(i).jiagongAge)
                jh.zjjh = rq
            End If
        Next
        If plc Like "*制作部*" Then
            ' When copper plating is on the route, the 制作部 and hgjh plans both end with the copper
            ' stage.
            If glc Like "*镀铜*" Then
                jh.hgjh = jh.dtjh
                jh.zzbjh = jh.dtjh
            Else
                If cmd Is Nothing Then
                    GYS = ClsEmployee.getBumenByNumI("制作部")
                Else
                    GYS = ClsEmployee.getBumenByNumI(cmd, "制作部")
                End If
                ' GYS is read without a Nothing check, so the 制作部 department must exist.
                jh.hgjh = (jgrqi.AddHours(GYS.jiagongAge))
                jh.zzbjh = (jgrqi.AddHours(GYS.jiagongAge))
            End If

            ' Splits jgrqi..zzbjh among 电分, 图像 and 画稿 by weight, each measured from jgrqi, not
            ' chained. 画稿 adds weight but gets no field. Example: 30 h span, weights 10/10/10
            ' gives dfjh = txjh = jgrqi+10h.
            ReDim dep(2)
            ReDim dp(2)
            dp(0) = "电分"
            dp(1) = "图像"
            dp(2) = "画稿"
            jiagongShiChang = 0
            For i As Integer = 0 To dp.Length - 1
                If cmd Is Nothing Then
                    dep(i) = ClsEmployee.getBumenByNumI(dp(i))
                Else
                    dep(i) = ClsEmployee.getBumenByNumI(cmd, dp(i))
                End If
                ' All three departments must be found, because their weight is read without a
                ' check.
                jiagongShiChang += dep(i).jiagongAge
            Next

            For i As Integer = 0 To dep.Length - 1
                If dep(i).departmentName Like "*电分*" Then
                    rq = jgrqi.AddHours(DateDiff(DateInterval.Hour, jgrqi, CDate(jh.zzbjh)) / jiagongShiChang * dep(i).jiagongAge)
                    jh.dfjh = rq
                End If
                If dep(i).departmentName Like "*图像*" Then
                    rq = jgrqi.AddHours(DateDiff(DateInterval.Hour, jgrqi, CDate(jh.zzbjh)) / jiagongShiChang * dep(i).jiagongAge)
                    jh.txjh = rq
                End If
            Next

        End If
        ' A non-empty plc without 制作部 clears both plans; an empty plc leaves what the struct
        ' already held.
        If Not plc Like "*制作部*" And Not plc = "" Then
            jh.hgjh = ""
            jh.zzbjh = ""
        End If
    End Sub
    ''' <summary>
    ''' String overload without cmd: CDate must be able to parse jgrqi. An empty yfrqi switches to
    ''' absolute hours, and the total weight is kept as an Integer.
    ''' </summary>
    Public Sub getJh(ByVal banhao As String, ByVal glc As String, ByVal plc As String, ByVal jgrqi As String, ByVal yfrqi As String, ByRef jh As ClsBan.struBanJh)
        Dim dep() As ClsEmployee
        Dim dp() As String
        Dim rqi() As DateTime
        Dim partHour As Double
        Dim GYS As ClsEmployee
        Dim jiaogongShichang As Integer = 0
        Dim w As Integer
        Dim jh1 As Date, jh2 As Date
        If glc Is Nothing Then
            glc = ""
        End If
        If plc Is Nothing Then
            plc = ""
        End If
        glc = glc.Replace("，", ",")
        dp = glc.Split(",")
        ReDim dep(dp.Length - 1)
        For w = 0 To dp.Length - 1
            If dp(w) = "机加" Then
                dp(w) = "机加工"
            End If
            dep(w) = ClsEmployee.getBumenByNumI(dp(w))
            If dep(w) IsNot Nothing Then
                jiaogongShichang += Tools.GetNum(dep(w).jiagongAge)
            End If
        Next
        jh1 = CDate(jgrqi)


        For f As Integer = 0 To dep.Length - 1

            ' With no due date, each stage takes its own jiagongAge in hours. Otherwise it takes
            ' its share of the span, e.g. a 40 h span, total 20, weight 5 gives 10 h.
            If yfrqi = "" Then
                If dep(f) IsNot Nothing Then
                    partHour = Tools.GetNum(dep(f).jiagongAge)
                End If
            Else
                If dep(f) IsNot Nothing Then
                    partHour = DateDiff(DateInterval.Hour, CDate(jgrqi), CDate(yfrqi)) / jiaogongShichang * Tools.GetNum(dep(f).jiagongAge)
                Else
                    partHour = 0
                End If
            End If

            ' For each matched stage, jh2 = running time + partHour, then AutoCjjh's result
            ' becomes both the stage field and jh1. Any shift it makes therefore carries into
            ' every later stage.
            If dep(f) IsNot Nothing Then
                If dep(f).departmentName Like "*生产工艺部*" Then

                    jh2 = jh1.AddHours(partHour)

                    rqi = getDayCjjh(jh2, "生产工艺部", Nothing)
                    jh1 = AutoCjjh(rqi, 0, jh2)
                    jh.gjjh = jh1
                End If

                If dep(f).departmentName Like "*料库*" Then

                    jh2 = jh1.AddHours(partHour)

                    rqi = getDayCjjh(jh2, "料库", Nothing)
                    jh1 = AutoCjjh(rqi, 0, jh2)
                    jh.lkjh = jh1
                End If

                If dep(f).departmentName Like "*机加*" Then

                    jh2 = jh1.AddHours(partHour)

                    rqi = getDayCjjh(jh2, "机加工", Nothing)
                    jh1 = AutoCjjh(rqi, 0, jh2)
                    jh.jjjh = jh1
                End If
                If dep(f).departmentName Like "*镀铜*" Then

                    jh2 = jh1.AddHours(partHour)

                    rqi = getDayCjjh(jh2, "镀铜", Nothing)
                    jh1 = AutoCjjh(rqi, 0, jh2)
                    jh.dtjh = jh1
                    ' The code matches only when commas surround it on both sides, so a plc like
                    ' "010,0121" with no leading comma does not match.
                    If plc.IndexOf(",010,") >= 0 Then
                        jh.hgjh = jh.dtjh
                        jh.zzbjh = jh.dtjh
                    End If
                    If (Not plc.IndexOf(",010,") >= 0) And Not plc = "" Then
                        jh.hgjh = ""
                        jh.zzbjh = ""
                    End If
                End If

                If dep(f).departmentName Like "*电雕*" Then

                    jh2 = jh1.AddHours(partHour)

                    rqi = getDayCjjh(jh2, "电雕", Nothing)
                    jh1 = AutoCjjh(rqi, 0, jh2)
                    jh.ddjh = jh1
                End If
                If dep(f).departmentName Like "*光雕*" Then

                    jh2 = jh1.AddHours(partHour)

                    rqi = getDayCjjh(jh2, "光雕", Nothing)
                    jh1 = AutoCjjh(rqi, 0, jh2)
                    jh.gdjh = jh1
                End If
                If dep(f).departmentName Like "*镀铬*" Then

                    jh2 = jh1.AddHours(partHour)

                    rqi = getDayCjjh(jh2, "镀铬", Nothing)
                    jh1 = AutoCjjh(rqi, 0, jh2)
                    jh.dljh = jh1
                End If
                If dep(f).departmentName Like "*凹样*" Then

                    jh2 = jh1.AddHours(partHour)

                    rqi = getDayCjjh(jh2, "凹样", Nothing)
                    jh1 = AutoCjjh(rqi, 0, jh2)
                    jh.wyjh = jh1
                End If
                If dep(f).departmentName Like "*总检*" Then

                    jh2 = jh1.AddHours(partHour)

                    rqi = getDayCjjh(jh2, "总检", Nothing)
                    jh1 = AutoCjjh(rqi, 0, jh2)
                    jh.zjjh = jh1
                End If

            End If

        Next
        ' Runs after the loop and overrides the values set at the copper stage. The base time is
        ' gjjh when that is set, otherwise jgrqi.
        If plc.IndexOf(",010,") >= 0 Then
            Dim jiaoji As String
            If Not jh.gjjh = "" Then
                jiaoji = jh.gjjh
            Else
                jiaoji = jgrqi
            End If
            ' Copper code ",0121," on the route copies dtjh. Otherwise the "010" department, which
            ' must exist, adds its jiagongAge to the base.
            If glc.IndexOf(",0121,") >= 0 Then
                jh.hgjh = jh.dtjh
                jh.zzbjh = jh.dtjh
            Else
                GYS = ClsEmployee.getBumenByNumI("010")
                jh.hgjh = CDate(jiaoji).AddHours(GYS.jiagongAge)
                jh.zzbjh = CDate(jiaoji).AddHours(GYS.jiagongAge)
            End If
        End If
        ' Same clearing rule as the Date overload, but here plc is tested for the ",010," code
        ' instead of the name.
        If (Not plc.IndexOf(",010,") >= 0) And Not plc = "" Then
            jh.hgjh = ""
            jh.zzbjh = ""
        End If
    End Sub
    ''' <summary>
    ''' Records a rework. It updates the plate's progress row and, when a roller position is given,
    ''' the roller row matched by 版号 and 序号, then refreshes roller info. Every write goes through
    ''' the caller's cmd.
    ''' </summary>
    Public Sub fangong(ByVal cmd As SqlClient.SqlCommand, ByVal banhao As String, ByVal zs As Integer, ByVal xh As String, ByVal pw As String, ByVal pwsx As Integer, ByVal gw As String, ByVal gwsx As Integer, ByVal subgw As String, ByVal fgyy As String)
        Dim ban As ClsBan

        Tools.InitcomposeStr()
        ' Plate position "010" sets 画稿系数 and 图像系数 to zero.
        If pw = "010" Then
            Tools.SetNumValue("画稿系数", 0)
            Tools.SetNumValue("图像系数", 0)
        End If
        If Trim(pw) <> "" Then
            Tools.SetTxtValue("片位置", pw)
        End If
        Tools.SetValue("返工标志", 1)
        If Trim(gw) <> "" Then
            Tools.SetTxtValue("辊位置", gw)
            Tools.SetTxtValue("辊位顺序", CStr(gwsx))
        End If
        If Trim(subgw) <> "" Then
            Tools.SetTxtValue("辊位置2", subgw)
        End If

        ' Single quotes in 版号 are doubled so the SQL literal stays intact.
        strSql = Tools.ComposetoStr("update", "生产_生产进度表", "版号='" & Replace(banhao, "'", "''") & "'")
        g_Data.ExecuteNonQuery(cmd, strSql)
        ' Starts a fresh set of values so the roller update carries only roller fields. 辊位置2 is
        ' written even when subgw is blank.
        Tools.InitcomposeStr()
        If Trim(gw) <> "" Then
            Tools.SetTxtValue("辊位置", gw)
            Tools.SetTxtValue("辊位置2", subgw)
            Tools.SetTxtValue("辊位顺序", CStr(gwsx))
            Tools.SetValue("返工标志", 1)
            strSql = Tools.ComposetoStr("update", "生产_辊位置表", "版号='" & Replace(banhao, "'", "''") & "' and 序号='" & Replace(xh, "'", "''") & "'")
            g_Data.ExecuteNonQuery(cmd, strSql)
        End If

        ban = New ClsBan
        Call ban.procGw.updateGunInfo(cmd, banhao)


    End Sub
    ''' <summary>
    ''' The caller must size day and zs for the whole-day count from strq to edrq plus one. day(j)
    ''' gets the day of the month and zs(j) the pieces due that production day.
    ''' </summary>
    Public Sub queryGsjh(ByVal strq As DateTime, ByVal edrq As DateTime, ByRef day() As String, ByRef zs() As Double)
        Dim i As Integer, j As Integer
        Dim num As Double
        Dim dat As Date
        Dim total As Double
        ' Dates go in through default string conversion. Only in-progress rows whose State is 0 or
        ' null are counted.
        strSql = "select 版类,支数,预付日期 from 生产_产品资料主表 where 预付日期 between '" & strq & "' and " & _
            "'" & edrq & "'" + " And (dbo.[生产_产品资料主表].[State] =0 or dbo.[生产_产品资料主表].[State] is null) " + " and 状态='在制' order by 预付日期 "
        dt = g_Data.GetDataTable(strSql)
        ' Every day rescans all rows. A row counts only when its NowToStandard value equals strq
        ' as text, so strq must carry MachiningTime as its time of day. Rows falling before strq's
        ' production start match no day.
        For j = 0 To DateDiff(DateInterval.Day, strq, edrq)
            For i = 0 To dt.Rows.Count - 1
                dat = dt.Rows(i)("预付日期")
                If CStr(strq) = CStr(NowToStandard(dat)) Then
                    ' Plate type BZ00001 counts half, so 支数 6 adds 3.
                    If dt.Rows(i)("版类") = "BZ00001" Then
                        num = Tools.GetNum(dt.Rows(i)("支数")) / 2
                    Else
                        num = Tools.GetNum(dt.Rows(i)("支数"))
                    End If
                    total += num
                End If
            Next
            day(j) = strq.Day
            zs(j) = total
            total = 0
            strq = strq.AddDays(1)
        Next
    End Sub

    ''' <summary>
    ''' Returns the start of the production day that rq falls in, and writes it back into rq.
    ''' Example with MachiningTime 08:00: the 5th at 07:30 gives the 4th at 08:00, and the 5th at
    ''' 09:00 gives the 5th at 08:00.
    ''' </summary>
    Public Function NowToStandard(ByRef rq As DateTime) As DateTime
        Dim dd As String
        Dim d0 As DateTime
        Dim d1, d3 As DateTime
        d0 = rq.AddHours(0 - rq.Hour)
        d1 = d0.AddMinutes(0 - rq.Minute)
        d3 = d1.AddSeconds(0 - rq.Second)
        ' Only year, month and day of the stripped value are used, so leftover milliseconds drop
        ' out. CDate must accept the MachiningTime text.
        dd = d3.Year & "-" & d3.Month & "-" & d3.Day & " " + ModCommon.MachiningTime
        NowToStandard = CDate(dd)
        If rq < NowToStandard Then
            NowToStandard = NowToStandard.AddDays(-1)
        End If
        rq = NowToStandard
    End Function
End Class
