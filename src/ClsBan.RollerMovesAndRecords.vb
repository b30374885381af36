' Moves rolls of a plate between workshop stations and writes the matching production records,
' sending the statements through the SqlCommand passed in so they share the caller's connection
' and any transaction on it. gunwc, gunwc2 and Pushgunwc turn a comma-separated list of 序号 values
' into an OR filter and update the matching rows of one 版号 in 生产_辊位置表. gunwc and Pushgunwc then
' stamp times in 生产_生产进度表 through the class-level builder: InitcomposeStr starts it, SetTxtValue
' calls fill it and ComposetoStr renders the SQL, so those calls must stay in that order.
' PreNotCompleteBan runs lookups and a stored procedure and returns a string, while Addrecord,
' Cjscrecord and Cjscrecord_PD insert history rows. Strings spliced straight into SQL here have
' their single quotes doubled first.
Imports TELLEVAN.DataBase
Imports System.Data.SqlClient
Partial Public Class ClsBan

    ''' <summary>
    ''' Moves the selected rolls from chejian/subcj to nextcj/nextsubcj, clears both
    ''' dispatched-device columns, then records entry and completion times. The 辊位置 and 辊位置2
    ''' conditions are added only when those arguments are non-empty, so an empty chejian matches
    ''' rolls at any station. The server time is read once at the start, so the entry and completion
    ''' stamps are identical.
    ''' </summary>
    Public Sub gunwc(ByVal cmd As SqlCommand, ByVal banhao As String, ByVal xh As String, ByVal chejian As String, ByVal subcj As String, ByVal nextcj As String, ByVal nextcjsx As Integer, ByVal nextsubcj As String)
        Dim sysTime As Date = ClsCommon.GetServerTime()
        Dim xhArr() As String
        Dim strxh As String = ""
        ' Splitting an empty xh gives one empty element, so the filter becomes 序号='' rather than
        ' being dropped; "1,3" gives (序号='1' or 序号='3').
        xhArr = Split(xh, ",")
        Dim i As Integer
        For i = 0 To xhArr.Length - 1
            If strxh = "" Then
                strxh = "序号='" & Replace(xhArr(i), "'", "''") & "'"
            Else
                strxh = strxh & " or 序号='" & Replace(xhArr(i), "'", "''") & "'"
            End If
        Next
        ' The outer parentheses keep the ORs grouped once addTj appends further conditions, and
        ' the where clause wraps the whole filter again.
        strxh = "(" & strxh & ")"
        If chejian <> "" Then
            addTj(strxh, " 辊位置='" & Replace(chejian, "'", "''") & "'")
        End If
        If subcj <> "" Then
            addTj(strxh, " 辊位置2='" & Replace(subcj, "'", "''") & "'")
        End If

        ' 版号 limits the update to one plate; the new position and order come from nextcj and
        ' nextcjsx.
        strSql = "update 生产_辊位置表 set 辊位置='" & Replace(nextcj, "'", "''") & "',辊位顺序=" & nextcjsx & ",辊位置2='" & Replace(nextsubcj, "'", "''") & "',理论下发设备='',实际下发设备='' where 版号='" & Replace(banhao, "'", "''") & "' "
        If strxh <> "" Then
            strSql &= " and (" & strxh & ") "
        End If
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        '计算完成时间
        InitcomposeStr()
        '进下辊工序时间
        If nextcj <> "" Then
            ' The entry field name is chosen from nextsubcj when it is set, otherwise from nextcj.
            ' For example, nextsubcj "0112" writes "进机加" & getDepCNName("0112") & "时间", and an
            ' empty nextsubcj with nextcj "012" writes "进" & getDepCNName("012") & "时间".
            Select Case nextsubcj
                Case "0130"
                    SetTxtValue("进光刻时间", sysTime)
                Case "0111", "0112", "0113", "0114", "0115", "0117"
                    SetTxtValue("进机加" & getDepCNName(nextsubcj) & "时间", sysTime)
                Case "01221", "01211"
                    SetTxtValue("进" & getDepCNName(nextsubcj) & "工序时间", sysTime)
                Case Else
                    If nextsubcj = "" Then
                        SetTxtValue("进" & getDepCNName(nextcj) & "时间", sysTime)
                    Else
                        SetTxtValue("进" & getDepCNName(nextsubcj) & "时间", sysTime)
                    End If
            End Select
        End If
        '完成时间
        If chejian <> "" Then
            ' Completion mirrors the entry logic but is keyed on the station being left. The
            ' 01221/01211 branch exists only for entry, so those codes fall to Case Else here and
            ' write getDepCNName(subcj) & "完成时间".
            Select Case subcj
                Case "0130"
                    SetTxtValue("光刻完成时间", sysTime)
                Case "0111", "0112", "0113", "0114", "0115", "0117"
                    SetTxtValue("机加" & getDepCNName(subcj) & "完成时间", sysTime)
                Case Else
                    If subcj = "" Then
                        SetTxtValue(getDepCNName(chejian) & "完成时间", sysTime)
                    Else
                        SetTxtValue(getDepCNName(subcj) & "完成时间", sysTime)
                    End If
            End Select
        End If
        ' The progress row also stores the new position, so it agrees with the 生产_辊位置表 rows
        ' updated above.
        SetTxtValue("辊位置", nextcj)
        SetTxtValue("辊位置2", nextsubcj)
        SetTxtValue("辊位顺序", CStr(nextcjsx))
        ' Runs once per call for the whole plate, however many 序号 values were moved.
        strSql = ComposetoStr("update", "生产_生产进度表", "版号='" & Replace(banhao, "'", "''") & "' ")
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        '将019->020方工单空了 增加完成此工序清空020方工单号功能
        If nextcj = "020" Then
            strSql = "update PRDIFO set IFO44=null,IFO45=null,IFO46=null,IFO47=null,IFO48=null,IFO49=null where IFO02='" & Replace(banhao, "'", "''") & "' "
            cmd.CommandText = strSql
            cmd.ExecuteNonQuery()
        End If
    End Sub
    ''' <summary>
    ''' Acts only when chejian is "020". It sets 辊下工序 for the listed rolls still at 020, using
    ''' nextsubcj in preference to nextcj, and clears the dispatched devices. 辊位置 and all times are
    ''' left unchanged.
    ''' </summary>
    Public Sub gunwc2(ByVal cmd As SqlCommand, ByVal banhao As String, ByVal xh As String, ByVal chejian As String, ByVal subcj As String, ByVal nextcj As String, ByVal nextcjsx As Integer, ByVal nextsubcj As String)
        If chejian <> "020" Then
            Exit Sub
        End If
        Dim xhArr() As String
        Dim strxh As String = ""
        xhArr = Split(xh, ",")
        Dim i As Integer
        For i = 0 To xhArr.Length - 1
            If strxh = "" Then
                strxh = "序号='" & Replace(xhArr(i), "'", "''") & "'"
            Else
                strxh = strxh & " or 序号='" & Replace(xhArr(i), "'", "''") & "'"
            End If
        Next
        strxh = "(" & strxh & ")"
        If nextsubcj <> "" Then
            nextcj = nextsubcj
        End If
        strSql = "update 生产_辊位置表 set 辊下工序='" & Replace(nextcj, "'", "''") & "',理论下发设备='',实际下发设备='' where 版号='" & Replace(banhao, "'", "''") & "' and 辊位置='020' "
        If strxh <> "" Then
            strSql &= " and (" & strxh & ") "
        End If
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
    End Sub
    ''' <summary>
    ''' Works like gunwc, but it writes only the next step into 辊下工序 and clears 辊难干, leaving 辊位置 as
    ''' it is, so the rolls stay at their current station. The completion time, and so any write to
    ''' 生产_生产进度表, happens only when chejian is non-empty.
    ''' </summary>
    Public Sub Pushgunwc(ByVal cmd As SqlCommand, ByVal banhao As String, ByVal xh As String, ByVal chejian As String, ByVal subcj As String, ByVal nextcj As String, ByVal nextcjsx As Integer, ByVal nextsubcj As String)
        Dim sysTime As Date = ClsCommon.GetServerTime()
        Dim xhArr() As String
        Dim strxh As String = ""
        xhArr = Split(xh, ",")
        Dim i As Integer
        For i = 0 To xhArr.Length - 1
            If strxh = "" Then
                strxh = "序号='" & Replace(xhArr(i), "'", "''") & "'"
            Else
                strxh = strxh & " or 序号='" & Replace(xhArr(i), "'", "''") & "'"
            End If
        Next
        strxh = "(" & strxh & ")"
        If chejian <> "" Then
            addTj(strxh, " 辊位置='" & Replace(chejian, "'", "''") & "'")
        End If
        If subcj <> "" Then
            addTj(strxh, " 辊位置2='" & Replace(subcj, "'", "''") & "'")
        End If
        If nextsubcj <> "" Then
            nextcj = nextsubcj
        End If
        strSql = "update 生产_辊位置表 set 辊下工序='" & Replace(nextcj, "'", "''") & "',辊难干=null,理论下发设备='',实际下发设备='' where 版号='" & Replace(banhao, "'", "''") & "' "
        If strxh <> "" Then
            strSql &= " and (" & strxh & ") "
        End If
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        '计算完成时间
        InitcomposeStr()
        '机加完成时间
        If chejian <> "" Then
            Select Case subcj
                Case "0130"
                    SetTxtValue("光刻完成时间", sysTime)
                Case "0111", "0112", "0113", "0114", "0115", "0117"
                    SetTxtValue("机加" & getDepCNName(subcj) & "完成时间", sysTime)
                Case Else
                    If subcj = "" Then
                        SetTxtValue(getDepCNName(chejian) & "完成时间", sysTime)
                    Else
                        SetTxtValue(getDepCNName(subcj) & "完成时间", sysTime)
                    End If
            End Select
            strSql = ComposetoStr("update", "生产_生产进度表", "版号='" & Replace(banhao, "'", "''") & "' ")
            cmd.CommandText = strSql
            cmd.ExecuteNonQuery()
        End If
    End Sub
    ''' <summary>
    ''' Returns the first column of the first row from TELLEVAN_sp_GetChejianCunhuo for this plate.
    ''' It returns "" when the unit has no enabled CompeleteInOrder setting, the department lacks
    ''' IsFinishOrder, cDept matches no branch, or the procedure returns no rows.
    ''' </summary>
    Public Function PreNotCompleteBan(ByVal cUnit As String, ByVal cDept As String, ByVal banhao As String) As String
        strSql = "select 1 from sa_PRD_UnitSProSet where UnitID=" & Val(cUnit) & " and [Enabled]=1 and CompeleteInOrder=1"
        ' strSql is reused to hold the lookup result, and only an exact "1" lets the check go on.
        strSql = g_Data.GetOneResult(strSql)
        If strSql <> "1" Then
            Return ""
        End If
        strSql = "select 1 from sb_Department where cDeptCode='" & Replace(cDept, "'", "''") & "' and IsFinishOrder=1"
        strSql = g_Data.GetOneResult(strSql)
        If strSql <> "1" Then
            Return ""
        End If
        Dim sqlBanhao As String = Replace(banhao, "'", "''")
        Dim sqlDept As String = Replace(cDept, "'", "''")
        ' Branch order matters: exact codes are tested before the prefix tests. So "0110" gets
        ' @cj='0110' with @flage='1', rather than the "011" prefix branch with @cj='011' and
        ' @subcj='0110'.
        If cDept = "01011" Or cDept = "01012" Or cDept = "01013" Then
            strSql = "TELLEVAN_sp_GetChejianCunhuo @state='在制',@cj='010',@subcj='',@flage='0',@p_PartCols=1,@p_banhao='" + sqlBanhao + "'"

        ElseIf cDept = "010B" Or cDept = "010C" Then
            strSql = "TELLEVAN_sp_GetChejianCunhuo @state='在制',@cj='" + sqlDept + "',@subcj='',@flage='0',@p_PartCols=1,@p_banhao='" + sqlBanhao + "'"

        ElseIf cDept = "013" Or cDept = "015" Or cDept = "016" Then
            strSql = "TELLEVAN_sp_GetChejianCunhuo @state='在制',@cj='" + sqlDept + "',@subcj='',@flage='3',@p_PartCols=1,@p_banhao='" + sqlBanhao + "'"

        ElseIf cDept = "0110" Then
            strSql = "TELLEVAN_sp_GetChejianCunhuo @state='在制',@cj='" + sqlDept + "',@subcj='',@flage='1',@p_PartCols=1,@p_banhao='" + sqlBanhao + "'"
        ElseIf cDept.Substring(0, 3) = "011" Then
            strSql = "TELLEVAN_sp_GetChejianCunhuo @state='在制',@cj='011',@subcj='" + sqlDept + "',@flage='1',@p_PartCols=1,@p_banhao='" + sqlBanhao + "'"

        ElseIf cDept.Substring(0, 3) = "014" Then
            strSql = "TELLEVAN_sp_GetChejianCunhuo @state='在制',@cj='014',@subcj='" + sqlDept + "',@flage='5',@p_PartCols=1,@p_banhao='" + sqlBanhao + "'"

        ElseIf cDept.Substring(0, 3) = "017" Then
            strSql = "TELLEVAN_sp_GetChejianCunhuo @state='在制',@cj='017',@subcj='" + sqlDept + "',@flage='1',@p_PartCols=1,@p_banhao='" + sqlBanhao + "'"

        ElseIf cDept.StartsWith("0121", StringComparison.Ordinal) Then
            strSql = "TELLEVAN_sp_GetChejianCunhuo @state='在制',@cj='0121',@subcj='" + sqlDept + "',@flage='1',@p_PartCols=1,@p_banhao='" + sqlBanhao + "'"
        ElseIf cDept.StartsWith("0122", StringComparison.Ordinal) Then
            strSql = "TELLEVAN_sp_GetChejianCunhuo @state='在制',@cj='0122',@subcj='" + sqlDept + "',@flage='1',@p_PartCols=1,@p_banhao='" + sqlBanhao + "'"
        Else
            Return ""
        End If

        dt = g_Data.GetDataTable(strSql)
        Dim cResult As String = ""
        If dt.Rows.Count <> 0 Then
            cResult = dt.Rows(0).Item(0).ToString()
        End If
        Return cResult
    End Function
    '插入生产记录表
    Public Sub Addrecord(ByVal banhao As String, ByVal zhshu As Double, ByVal xh As String, ByVal cj As String, ByVal nextcj As String, ByVal rq As Date, ByVal bz As String, ByVal cmd As SqlCommand)
        InitcomposeStr()
        SetTxtValue("版号", banhao)
        SetTxtValue("序号", xh)
        SetNumValue("生产支数", zhshu)
        SetTxtValue("出活部门", cj)
        SetTxtValue("接活部门", nextcj)
        SetTxtValue("日期", CStr(rq))
        SetTxtValueN("备注", bz)
        strSql = ComposetoStr("insert", "生产_生产记录表", "")
        g_Data.ExecuteNonQuery(cmd, strSql)
    End Sub
    '插入车间完成记录表
    Public Sub Cjscrecord(ByVal cmd As SqlCommand, ByVal banhao As String, ByVal zhshu As Double, ByVal xh As String, ByVal cj As String, ByVal jincj As String, ByVal jihua As String, ByVal sysTime As String, ByVal caozuo As String, ByVal b As struBan, ByVal xiaozu As String, ByVal fgbz As Integer, ByVal dtTZHDTime As DataTable)
        InitcomposeStr()
        SetTxtValue("版号", banhao)

        SetNumValue("支数", zhshu)
        SetTxtValue("序号", GetTxt(xh))
        SetTxtValue("车间", cj)

        SetTxtValue("版类", b.banlei)
        SetTxtValue("分类", b.fenlei)
        SetTxtValue("类别", b.guilei)
        SetValue("返工标志", fgbz)
        SetNumValue("版长", b.bchang)
        SetNumValue("周长", b.zhchang)
        SetTxtValue("操作者", caozuo)
        SetTxtValueN("小组", xiaozu)

        SetTxtValue("看样标志", IIf(b.zt.kybzhi, 1, 0))
        If b.zt.teji <> "" Then
            SetTxtValue("特急", GetTxt(b.zt.teji))
        End If
        If b.zt.reprint = True Then
            SetValue("重打样", 1)
            SetTxtValueN("原因", b.DayangReason)
        End If
        Dim ts As TimeSpan
        If jincj <> "" Then
            SetTxtValue("进车间时间", jincj)
            ' Hours spent in the workshop, not rounded; entering at 08:00 and finishing at 14:30
            ' gives 6.5.
            ts = CDate(sysTime).Subtract(CDate(jincj))
            SetNumValue("累计时间", ts.TotalHours)
        End If
        SetTxtValue("完成时间", sysTime)
        If jihua <> "" Then
            SetTxtValue("计划时间", jihua)
            ts = CDate(sysTime).Subtract(CDate(jihua))
            ' Positive when work finishes after the planned time, rounded to two places; a plan of
            ' 12:00 and a finish at 13:20 give 1.33.
            SetNumValue("误时", Math.Round(ts.TotalHours, 2))
        End If

        strSql = ComposetoStr("insert", "生产_车间完成记录表", "")
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        If Not dtTZHDTime Is Nothing AndAlso dtTZHDTime.Rows.Count > 0 Then
            ' Read on the same command straight after the insert, so it returns the identity
            ' produced by that insert; putting another insert between them would change the id
            ' passed to InsertHPD.
            Dim cjId As Decimal = CDec(g_Data.GetOneResult(cmd, "select @@identity"))
            InsertHPD(cmd, cjId, banhao, xh, cj, jincj, sysTime, fgbz, dtTZHDTime)
        End If
    End Sub
    '插入车间完成记录表（含种类）
    Public Sub Cjscrecord_PD(ByVal cmd As SqlCommand, ByVal banhao As String, ByVal zhshu As Double, ByVal xh As String, ByVal PDxh As String, ByVal cj As String, ByVal jincj As String, ByVal jihua As String, ByVal sysTime As String, ByVal caozuo As String, ByVal b As struBan, ByVal xiaozu As String, ByVal fgbz As Integer, ByVal dtTZHDTime As DataTable)
        InitcomposeStr()
        SetTxtValue("版号", banhao)

        SetNumValue("支数", zhshu)
        SetTxtValue("序号", GetTxt(xh))
        SetTxtValue("种类", GetTxt(PDxh))
        SetTxtValue("车间", cj)

        SetTxtValue("版类", b.banlei)
        SetTxtValue("分类", b.fenlei)
        SetTxtValue("类别", b.guilei)
        SetValue("返工标志", fgbz)
        SetNumValue("版长", b.bchang)
        SetNumValue("周长", b.zhchang)
        SetTxtValue("操作者", caozuo)
        SetTxtValueN("小组", xiaozu)

        SetTxtValue("看样标志", IIf(b.zt.kybzhi, 1, 0))
        If b.zt.teji <> "" Then
            SetTxtValue("特急", GetTxt(b.zt.teji))
        End If
        If b.zt.reprint Then
            SetValue("重打样", 1)
            SetTxtValueN("原因", b.DayangReason)
        End If
        Dim ts As TimeSpan
        If jincj <> "" Then
            SetTxtValue("进车间时间", jincj)
            ts = CDate(sysTime).Subtract(CDate(jincj))
            SetNumValue("累计时间", ts.TotalHours)
        End If
        SetTxtValue("完成时间", sysTime)
        If jihua <> "" Then
            SetTxtValue("计划时间", jihua)
            ts = CDate(sysTime).Subtract(CDate(jihua))
            SetNumValue("误时", Math.Round(ts.TotalHours, 2))
        End If

        strSql = ComposetoStr("insert", "生产_车间完成记录表", "")
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        If Not dtTZHDTime Is Nothing AndAlso dtTZHDTime.Rows.Count > 0 Then
            Dim cjId As Decimal = CDec(g_Data.GetOneResult(cmd, "select @@identity"))
            InsertHPD(cmd, cjId, banhao, xh, cj, jincj, sysTime, fgbz, dtTZHDTime)
        End If
    End Sub

End Class
