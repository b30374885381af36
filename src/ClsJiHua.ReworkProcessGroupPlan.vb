' Fills planned-time fields of a ClsBan.struBanJh that the caller passes ByRef, using department
' hours (fangongAge) looked up by department code through ClsEmployee.getBumenByNumI on the
' caller's SqlCommand. getGxJhfg works out a start time for one process group from the plan field
' of the group before it. It then walks that group's departments in order, adding each
' department's hours and writing the running time into the field that matches the department name.
' getPzJhfg2 runs the same forward walk from the current server time for departments 010C and 010,
' then derives three preparation dates backwards from zzbjh. In both methods, a later value
' already held in jhBase overrides the computed one, and results depend on jh fields set by
' earlier steps.
Imports System.Data.SqlClient
Imports TELLEVAN.DataBase.Tools

Partial Public Class ClsJiHua

    '工序计划发货
    Public Sub getGxJhfg(ByVal cmd As SqlCommand, ByVal banhao As String, ByVal glc As String, ByVal subglc As String, ByVal jhbase As ClsBan.struBanJh, ByRef jh As ClsBan.struBanJh, ByVal gx As String, ByVal gdFlag As Boolean, ByVal gdcj As String)
        Dim a(), Mypart, groupStr As String
        Dim glStr() As String
        Dim jic, i, tznum As Integer
        Dim tjsxs As Double
        Dim tpc() As ClsEmployee
        Dim djsj As Date
        Dim bumen As ClsEmployee
        Dim currJiHuaTime As String = ""

        groupStr = ""
        If glc Is Nothing Then
            glc = ""
        End If
        If subglc Is Nothing Then
            subglc = ""
        End If
        ' glc is the route as a comma list of group codes; only the position of each code matters
        ' below, because the predecessor of a group decides its start time.
        glStr = glc.Split(",")
        ' subglc is expected as "group:dept,dept,..."; without a colon groupStr stays "" and a
        ' holds the whole string, so the block below is skipped unless glc has an empty entry
        ' after its first element.
        a = subglc.Split(":")
        If a.Length > 1 Then
            groupStr = a(0)
            Mypart = a(1)
            ' From here a holds the department codes of the current group in processing order.
            a = Mypart.Split(",")
        End If
        ' The group must be in the route and not first; the first group has no predecessor, so jh
        ' is left unchanged.
        If Array.IndexOf(glStr, groupStr) > 0 Then
            'glStr(Array.IndexOf(glStr, groupStr) - 1)是当前工序组的上一个工序组，根据这上一个工序组号和当前工序组的前置工序计划
            Select Case glStr(Array.IndexOf(glStr, groupStr) - 1)
                ' Example: glc "0110,0121,015" and subglc "015:D1,D2" give groupStr "015",
                ' predecessor "0121" and a start from jh.dtjh. A predecessor code with no Case
                ' leaves currJiHuaTime empty.
                Case "0110"
                    currJiHuaTime = jh.lkjh
                Case "011"
                    currJiHuaTime = jh.jjjh
                Case "0121"
                    currJiHuaTime = jh.dtjh
                Case "013"
                    '用下列代码进行处理，那样计划发货并不能帮助计算凹印岗位工献的实际计划时间
                    If groupStr = "014" Then
                        '工序组013之前的工序组是连口机组
                        Dim prvGXZ As String = glStr(Array.IndexOf(glStr, "013") - 1)
                        ' This looks one step further back, past 013, so group 014 starts from the
                        ' plan of whatever came before 013.
                        Select Case prvGXZ
                            Case "0110"
                                currJiHuaTime = jh.lkjh
                            Case "011"
                                currJiHuaTime = jh.jjjh
                            Case "0121"
                                currJiHuaTime = jh.dtjh
                        End Select
                    Else
                        currJiHuaTime = jh.ddjh
                        ' Both values are checked first because CDate on an empty string throws;
                        ' the later of the two dates is kept.
                        If GetTxt(jh.ddjh) <> "" And GetTxt(jh.gdjh) <> "" Then
                            '根据显示结果分析，可发现如果对订单计划和工单计划的取值必须是大于，而不能说只要出现时间值就取工单计划时间。
                            If CDate(jh.gdjh) > CDate(jh.ddjh) Then
                                currJiHuaTime = jh.gdjh
                            End If
                        End If
                    End If
                '当前工序组+计算改工序组计划开始时间
                Case "014"
                    ' This mirrors the 013 branch with the roles swapped, so the start is again
                    ' the later of gdjh and ddjh.
                    currJiHuaTime = jh.gdjh
                    If GetTxt(jh.ddjh) <> "" And GetTxt(jh.gdjh) <> "" Then
                        If CDate(jh.ddjh) > CDate(jh.gdjh) Then
                            currJiHuaTime = jh.ddjh
                        End If
                    End If
                Case "0122"
                    currJiHuaTime = jh.dljh
                Case "015"
                    currJiHuaTime = jh.wyjh
                Case "016"
                    currJiHuaTime = jh.zjjh
            End Select
            ' The order and work-order override below only applies to groups that are not 013 or
            ' 014 themselves.
            If groupStr <> "014" And groupStr <> "013" Then

                If Array.IndexOf(glStr, groupStr) > 0 Then
                    '如果上个工序组是从订单/工单开始布置的，订单工单只能用于控制切断及凹印岗位的工单计划开工时间，不适用于其他岗位
                    Dim prvGxz As String = glStr(Array.IndexOf(glStr, groupStr) - 1)
                    If prvGxz = "014" Or prvGxz = "013" Then
                        ' With gdFlag False, gdcj alone picks the field; any gdcj other than "014"
                        ' or "013" keeps the time chosen by the Select Case.
                        If gdFlag = False Then
                            '不是从订单开始布置的
                            '防止后续的岗位找不到计划开始时间的时间显示错误
                            If gdcj = "014" Then
                                currJiHuaTime = jh.gdjh
                            ElseIf gdcj = "013" Then
                                currJiHuaTime = jh.ddjh
                            End If
                        End If
                    End If
                End If

            End If
            ' jic is the index of the first department to schedule; by default every department of
            ' the group is walked.
            jic = 0
            If gx <> "" Then
                jic = Array.IndexOf(a, gx)
                ' If gx is one of the group's departments, scheduling restarts from now and
                ' departments before gx are skipped; if gx is absent the walk starts at 0 from the
                ' time chosen above.
                If jic >= 0 Then currJiHuaTime = ClsCommon.GetServerTime()
                If jic < 0 Then jic = 0
            End If
            bumen = New ClsEmployee
            ' tpc runs parallel to a; entries for codes the lookup cannot resolve are Nothing and
            ' are skipped in the walk.
            ReDim tpc(a.Length - 1)
            For i = 0 To a.Length - 1
                tpc(i) = bumen.getBumenByNumI(cmd, a(i))
            Next
            ' With no start time no field of jh is written.
            If currJiHuaTime <> "" Then
                djsj = CDate(currJiHuaTime)
                tznum = 1
                ' The While makes one pass only, ending at the Exit While after the For. tznum
                ' counts Nothing entries and leaves early once it reaches tpc.Length; for example,
                ' with two entries that are both Nothing, the first raises tznum to 2 and the
                ' second exits.
                While (True)
                    For i = jic To tpc.Length - 1
                        If tpc(i) Is Nothing Then
                            If tznum = tpc.Length Then
                                Exit While
                            Else
                                tznum = tznum + 1
                                Continue For
                            End If
                        End If
                        ' Each department's hours are added to the running time djsj, so later
                        ' departments start where earlier ones finish.
                        tjsxs = GetNum(tpc(i).fangongAge)
                        ' The name checks are not exclusive. A name that matches several patterns
                        ' adds its hours once per match and writes each matching field.
                        If tpc(i).departmentName Like "*下料*" Then
                            djsj = djsj.AddHours(tjsxs)
                            ' Example: djsj 08:00 plus 4 hours gives 12:00; if jhbase.JjxlJh is
                            ' 14:00, 14:00 is stored and the next department starts from 14:00,
                            ' not 12:00.
                            If jhbase.JjxlJh <> "" Then
                                If CDate(jhbase.JjxlJh) > djsj Then djsj = CDate(jhbase.JjxlJh)
                            End If
                            jh.JjxlJh = djsj
                        End If
                        If tpc(i).departmentName Like "*卷版*" Then
                            djsj = djsj.AddHours(tjsxs)
                            If jhbase.JjjbJh <> "" Then
                                If CDate(jhbase.JjjbJh) > djsj Then djsj = CDate(jhbase.JjjbJh)
                            End If
                            jh.JjjbJh = djsj
                        End If
                        If tpc(i).departmentName Like "*配堵*" Then
                            djsj = djsj.AddHours(tjsxs)
                            If jhbase.JjpdJh <> "" Then
                                If CDate(jhbase.JjpdJh) > djsj Then djsj = CDate(jhbase.JjpdJh)
                            End If
                            jh.JjpdJh = djsj
                        End If
                        If tpc(i).departmentName Like "*精车*" Then
                            djsj = djsj.AddHours(tjsxs)
                            If jhbase.JjjcJh <> "" Then
                                If CDate(jhbase.JjjcJh) > djsj Then djsj = CDate(jhbase.JjjcJh)
                            End If
                            jh.JjjcJh = djsj
                        End If
                        If tpc(i).departmentName Like "*磨床*" Then
                            djsj = djsj.AddHours(tjsxs)
                            If jhbase.JjmcJh <> "" Then
                                If CDate(jhbase.JjmcJh) > djsj Then djsj = CDate(jhbase.JjmcJh)
                            End If
                            jh.JjmcJh = djsj
                        End If
                        If tpc(i).departmentName Like "*辊检*" Then
                            djsj = djsj.AddHours(tjsxs)
                            If jhbase.JjgjJh <> "" Then
                                If CDate(jhbase.JjgjJh) > djsj Then djsj = CDate(jhbase.JjgjJh)
                            End If
                            jh.JjgjJh = djsj
                        End If
                        If tpc(i).departmentName Like "*镀铜*" Then
                            djsj = djsj.AddHours(tjsxs)
                            If jhbase.dtgxjh <> "" Then
                                If CDate(jhbase.dtgxjh) > djsj Then djsj = CDate(jhbase.dtgxjh)
                            End If
                            jh.dtgxjh = djsj
                        End If
                        If tpc(i).departmentName Like "*研磨*" Then
                            djsj = djsj.AddHours(tjsxs)
                            If jhbase.ymjh <> "" Then
                                If CDate(jhbase.ymjh) > djsj Then djsj = CDate(jhbase.ymjh)
                            End If
                            jh.ymjh = djsj
                        End If
                        If tpc(i).departmentName Like "*铜抛*" Then
                            djsj = djsj.AddHours(tjsxs)
                            If jhbase.tpjh <> "" Then
                                If CDate(jhbase.tpjh) > djsj Then djsj = CDate(jhbase.tpjh)
                            End If
                            jh.tpjh = djsj
                        End If
                        If tpc(i).departmentName Like "*挂胶*" Then
                            djsj = djsj.AddHours(tjsxs)
                            If jhbase.guajjh <> "" Then
                                If CDate(jhbase.guajjh) > djsj Then djsj = CDate(jhbase.guajjh)
                            End If
                            jh.guajjh = djsj
                        End If
                        ' Both 雕刻 and 光刻 read and write gkjh, so a route with both departments
                        ' keeps only the later result there.
                        If tpc(i).departmentName Like "*雕刻*" Then
                            djsj = djsj.AddHours(tjsxs)
                            If jhbase.gkjh <> "" Then
                                If CDate(jhbase.gkjh) > djsj Then djsj = CDate(jhbase.gkjh)
                            End If
                            jh.gkjh = djsj
                        End If
                        If tpc(i).departmentName Like "*光刻*" Then
                            djsj = djsj.AddHours(tjsxs)
                            If jhbase.gkjh <> "" Then
                                If CDate(jhbase.gkjh) > djsj Then djsj = CDate(jhbase.gkjh)
                            End If
                            jh.gkjh = djsj
                        End If
                        If tpc(i).departmentName Like "*腐蚀*" Then
                            djsj = djsj.AddHours(tjsxs)
                            If jhbase.fsjh <> "" Then
                                If CDate(jhbase.fsjh) > djsj Then djsj = CDate(jhbase.fsjh)
                            End If
                            jh.fsjh = djsj
                        End If
                        If tpc(i).departmentName Like "*镀铬*" Then
                            djsj = djsj.AddHours(tjsxs)
                            If jhbase.dlgxjh <> "" Then
                                If CDate(jhbase.dlgxjh) > djsj Then djsj = CDate(jhbase.dlgxjh)
                            End If
                            jh.dlgxjh = djsj
                        End If
                        ' The single-character patterns 退 and 修 match any department name that
                        ' contains those characters anywhere.
                        If tpc(i).departmentName Like "*退*" Then
                            djsj = djsj.AddHours(tjsxs)
                            If jhbase.tjh <> "" Then
                                If CDate(jhbase.tjh) > djsj Then djsj = CDate(jhbase.tjh)
                            End If
                            jh.tjh = djsj
                        End If
                        If tpc(i).departmentName Like "*修*" Then
                            djsj = djsj.AddHours(tjsxs)
                            If jhbase.xjh <> "" Then
                                If CDate(jhbase.xjh) > djsj Then djsj = CDate(jhbase.xjh)
                            End If
                            jh.xjh = djsj
                        End If
                        If tpc(i).departmentName Like "*铬抛*" Then
                            djsj = djsj.AddHours(tjsxs)
                            If jhbase.lpjh <> "" Then
                                If CDate(jhbase.lpjh) > djsj Then djsj = CDate(jhbase.lpjh)
                            End If
                            jh.lpjh = djsj
                        End If
                        If tpc(i).departmentName Like "*包装*" Then
                            djsj = djsj.AddHours(tjsxs)
                            If jhbase.bzjh <> "" Then
                                If CDate(jhbase.bzjh) > djsj Then djsj = CDate(jhbase.bzjh)
                            End If
                            jh.bzjh = djsj
                        End If
                        If tpc(i).departmentName Like "*发版*" Then
                            djsj = djsj.AddHours(tjsxs)
                            If jhbase.fbjh <> "" Then
                                If CDate(jhbase.fbjh) > djsj Then djsj = CDate(jhbase.fbjh)
                            End If
                            jh.fbjh = djsj
                        End If
                    Next
                    ' This exit is what ends the While after its single pass through the For.
                    Exit While
                End While
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs the forward walk for departments 010C and 010 along plc, starting at pwz, then sets
    ''' hgjh, txjh and dfjh backwards from zzbjh.
    ''' </summary>
    Public Sub getPzJhfg2(ByVal cmd As SqlCommand, ByVal banhao As String, ByVal plc As String, ByVal jhBase As ClsBan.struBanJh, ByRef jh As ClsBan.struBanJh, ByVal pwz As String)
        Dim a(), b As String
        Dim tpc() As ClsEmployee
        Dim pjHours As Double
        Dim hgHours As Double
        Dim i As Integer
        Dim bumen As New ClsEmployee
        Dim txHours As Double
        Dim zzbrsj As Date
        Dim today, djsj2 As Date
        Dim gzjsj As Double = 0
        Dim u() As String
        ' The walk always starts from the server clock, not from an existing jh field.
        today = ClsCommon.GetServerTime()
        ' Full-width commas are normalized so that either separator splits the list.
        plc = plc.Replace("，", ",")
        a = plc.Split(",")
        Dim pwzindex As Integer = 0
        ' Departments before pwz are skipped; if pwz is not in the list the whole list is walked.
        pwzindex = Array.IndexOf(a, pwz)
        If pwzindex < 0 Then
            pwzindex = 0
        End If
        ReDim tpc(a.Length - 1)
        djsj2 = today
        ' Only codes 010C and 010 are acted on, and their order in plc decides the accumulation.
        ' For example, "010C,010" at 08:00 with 2 and 5 hours gives pbjh 10:00 and zzbjh 15:00
        ' when jhBase holds nothing later.
        For i = pwzindex To a.Length - 1
            If a(i) = "010C" Then
                tpc(i) = bumen.getBumenByNumI(cmd, "010C")
                If Not (tpc(i) Is Nothing) Then
                    djsj2 = djsj2.AddHours(GetNum(tpc(i).fangongAge))
                    If jhBase.pbjh <> "" Then
                        If CDate(jhBase.pbjh) > djsj2 Then djsj2 = jhBase.pbjh
                    End If
                    jh.pbjh = djsj2
                End If
            End If
            If a(i) = "010" Then
                tpc(i) = bumen.getBumenByNumI(cmd, "010")
                If Not (tpc(i) Is Nothing) Then
                    djsj2 = djsj2.AddHours(GetNum(tpc(i).fangongAge))
                    If jhBase.zzbjh <> "" Then
                        If CDate(jhBase.zzbjh) > djsj2 Then djsj2 = CDate(jhBase.zzbjh)
                    End If
                    jh.zzbjh = djsj2
                    ' pjjh is given the same value as zzbjh.
                    jh.pjjh = jh.zzbjh
                End If
            End If
        Next

        ' tpc is reused for the three fixed preparation departments looked up below.
        ReDim tpc(2)
        ReDim u(2)
        u(0) = "01011"
        u(1) = "01012"
        u(2) = "010B"
        ' zzbjh may come from the loop above or from an earlier value in jh; if it is empty, none
        ' of the preparation dates are touched.
        If jh.zzbjh <> "" Then
            For i = 0 To u.Length - 1
                tpc(i) = bumen.getBumenByNumI(cmd, u(i))
                If Not (tpc(i) Is Nothing) Then
                    gzjsj = GetNum(tpc(i).fangongAge)
                    ' Hours are assigned by department name; a department that is not found, or
                    ' whose name matches none of the patterns, leaves its hours at 0.
                    If tpc(i).departmentName Like "*画稿*" Then hgHours = gzjsj
                    If tpc(i).departmentName Like "*图像*" Then txHours = gzjsj
                    ' The film-check time counts only when department 010B is in use and the
                    ' parameter 是否过片检 is exactly "yes". Otherwise pjHours stays 0 and hgjh
                    ' equals zzbjh.
                    If tpc(i).departmentName Like "*片检*" Then
                        pjHours = 0
                        '要根据实际情况从指定的数据库库表中动态取得是否过片检
                        strSql = "select cDeptCode from sb_Department where cDeptCode='010B' and bUse=1"
                        b = g_Data.GetOneResult(cmd, strSql)
                        If b <> "" Then
                            strSql = "select 参数 from 参数表 where 参数名称='是否过片检'"
                            b = g_Data.GetOneResult(cmd, strSql)
                            If b = "yes" Then
                                pjHours = gzjsj
                            End If
                        End If
                    End If
                End If
            Next
            ' All three preparation dates are offsets from this one parsed zzbjh value.
            zzbrsj = CDate(jh.zzbjh)
            jh.hgjh = zzbrsj.AddHours(-pjHours)
            ' Preparation dates run backwards from the plate-making date zzbjh, and only half
            ' of hgHours is subtracted. Example: zzbjh 18:00, film check 2, hgHours 8 and
            ' txHours 3 give hgjh 16:00, txjh 12:00 and dfjh 09:00.
            jh.txjh = zzbrsj.AddHours(-pjHours - hgHours / 2)
            jh.dfjh = zzbrsj.AddHours(-pjHours - hgHours / 2 - txHours)
            ' Each of the three dates is clamped to its jhBase value on its own; raising one does
            ' not shift the other two, unlike the forward walk.
            If jhBase.hgjh <> "" Then
                If CDate(jhBase.hgjh) > CDate(jh.hgjh) Then jh.hgjh = jhBase.hgjh
            End If
            If jhBase.txjh <> "" Then
                If CDate(jhBase.txjh) > CDate(jh.txjh) Then jh.txjh = jhBase.txjh
            End If
            If jhBase.dfjh <> "" Then
                If CDate(jhBase.dfjh) > CDate(jh.dfjh) Then jh.dfjh = jhBase.dfjh
            End If
        End If
    End Sub
End Class
