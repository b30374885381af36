' Builds an in-memory table of work recording for one plate number, organised by process and
' serial, and fills it. initJigongData must run first: it sizes the 工序 array from the given
' process names and gives every process the same serial list, parsed from the plate's basic info.
' queryJigongData then reads the roll positions, the process routes and two database tables. From
' these it marks which serials each process may record, how many pieces are allowed and how many
' are already recorded. getJigongRenyuan and setJigongRenyuan find one process/serial entry by
' linear search; the query step uses them to copy an entry out and write it back.
Imports TELLEVAN.CommonClass.ClsBan
Imports TELLEVAN.CommonClass.ClsBan.GongXu
Imports TELLEVAN.CommonClass.ClsBan.GunWei
Imports TELLEVAN.CommonClass.ClsBan.ChuDanTongJi
Imports TELLEVAN.CommonClass.ClsBan.ZhiliangQingkuang
Imports TELLEVAN.CommonClass.ClsJuTi
Imports TELLEVAN.DataBase.Tools

Public Class ClsJiJiaJiGong
    ''' <summary>
    ''' Class-level instance used only by queryCliaoGx; the public methods create their own local
    ''' ClsBan.
    ''' </summary>
    Private bans As New ClsBan
    ''' <summary>
    ''' strSql and dt are shared fields that each query in queryJigongData overwrites, so a value
    ''' only holds until the next query.
    ''' </summary>
    Private strSql As String
    Private dt As DataTable

    Public Structure 人员信息
        Dim 员工编号 As String
        Dim 姓名 As String
        Dim 折算支数 As Double
        Dim 记工数 As Double
        Dim 记工比例 As Double
        Dim 公司上浮 As Double
        Dim 车间上浮 As Double
        Dim 特急上浮 As Double
        Dim 记工支数 As Double
        Dim 记工合计 As Double

        Dim ID1 As Integer
        Dim ID2 As Integer
        Dim 输入时间 As Date
        Dim 计划时间 As Date
    End Structure
    Public Structure 工序信息
        Dim 工序名称 As String
        Dim 序号() As 序号信息
    End Structure
    ''' <summary>
    ''' One serial within one process; queryJigongData compares the two counts to set 已记工.
    ''' </summary>
    Public Structure 序号信息
        Dim 序号 As String
        Dim 允许记工 As Boolean
        Dim 已记工 As Boolean
        Dim 允许记工支数 As Double
        Dim 已记工支数 As Double
        Dim 原记工人员() As 人员信息
        Dim 新记工人员() As 人员信息
    End Structure
    Public Structure 机加记工信息
        Dim 车间名称 As String
        Dim 工序() As 工序信息
    End Structure

    ''' <summary>
    ''' jigongData is ByRef because ReDim replaces its 工序 array; calling this again discards any
    ''' earlier results.
    ''' </summary>
    Public Sub initJigongData(banhao As String, chejian As String, subCj() As String, ByRef jigongData As 机加记工信息)
        ReDim jigongData.工序(subCj.Length - 1)
        jigongData.车间名称 = chejian
        '初始化“工序名称”
        For i = 0 To subCj.Length - 1
            jigongData.工序(i).工序名称 = subCj(i)
        Next

        Dim bans As New ClsBan, banInfo As struBan = bans.queryBanBasicInfo(banhao, Nothing)
        ' The full-width comma and semicolon are normalized so both separators split. Example:
        ' "1;2，3" becomes "1;2,3", splits into "1;2" and "3", and is rejoined as "1,2,3", giving
        ' three serials.
        banInfo.xh = banInfo.xh.Replace("，", ",")
        banInfo.xh = banInfo.xh.Replace("；", ";")
        Dim allxuhao As String = ""
        Dim oneCPxuhao() As String = Split(banInfo.xh, ",")
        For i = 0 To oneCPxuhao.Length - 1
            Dim subxuhao(oneCPxuhao(i).Length - 1) As String
            subxuhao = oneCPxuhao(i).Split(";"c)
            For j = 0 To subxuhao.Length - 1
                If allxuhao = "" Then
                    allxuhao = subxuhao(j)
                Else
                    allxuhao = allxuhao & "," & subxuhao(j)
                End If
            Next
        Next
        Dim xuhao() As String = allxuhao.Split(","c)
        '初始化“序号”信息
        For i = 0 To subCj.Length - 1
            ' Every process gets an identical serial list, so index i in one process refers to the
            ' same serial in all of them. queryJigongData relies on this when it scans 工序(0) and
            ' writes 序号(i) of every process.
            ReDim jigongData.工序(i).序号(xuhao.Length - 1)
            For j = 0 To xuhao.Length - 1
                jigongData.工序(i).序号(j).序号 = xuhao(j)
                jigongData.工序(i).序号(j).允许记工 = True
                jigongData.工序(i).序号(j).已记工 = False
                jigongData.工序(i).序号(j).已记工支数 = 0
                jigongData.工序(i).序号(j).允许记工支数 = 0
            Next
        Next
    End Sub
    ''' <summary>
    ''' jigongData is passed by value, but its arrays are references shared with the caller. Element
    ''' writes here, including those made through setJigongRenyuan, therefore reach the caller's
    ''' data. initJigongData must have run with at least one process.
    ''' </summary>
    Public Sub queryJigongData(cmd As SqlClient.SqlCommand, banhao As String, jigongData As 机加记工信息)
        Dim bans As New ClsBan, banInfo As struBan = bans.queryBanBasicInfo(banhao, Nothing)
        Try
            Dim gun As GunWei = bans.procGw.querygw(banhao, "", "", cmd, "0")
            Dim chejian As String
            '查找“序号”是否可记工
            For i = 0 To jigongData.工序(0).序号.Length - 1

                For j = 0 To gun.gwcolle.Length - 1

                    ' A serial with no matching roll record keeps the 允许记工 = True set at
                    ' initialization.
                    If jigongData.工序(0).序号(i).序号 = gun.gwcolle(j).xh Then
                        chejian = gun.gwcolle(j).cliao
                        For k = 0 To jigongData.工序.Length - 1
                            ' A process is allowed only if its name appears in the list returned
                            ' for the plate category and this roll record's cliao value. Process
                            ' 01134 is also blocked when jiancao contains 无键.
                            If 工序是否存在(queryCliaoGx(cmd, banInfo.banleibie, chejian), jigongData.工序(k).工序名称) Then
                                If jigongData.工序(k).工序名称 = "01134" Then
                                    If InStr(banInfo.jiancao, "无键") > 0 Then
                                        jigongData.工序(k).序号(i).允许记工 = False
                                    Else
                                        jigongData.工序(k).序号(i).允许记工 = True
                                    End If
                                Else
                                    jigongData.工序(k).序号(i).允许记工 = True
                                End If
                            Else
                                jigongData.工序(k).序号(i).允许记工 = False
                            End If
                        Next
                    End If
                Next
            Next
            '查找允许记工支数
            '		1、找出分厂车间
            Dim strChejian As String = ""
            For i = 0 To gun.gunLc.Length - 1
                ' If several route entries have code 011, the last one wins. strChejian takes the
                ' code of its last sub-step and is used as the workshop filter below; it stays
                ' empty if none match.
                If gun.gunLc(i).e = "011" Then
                    strChejian = gun.gunLc(i).subgongxu(gun.gunLc(i).subgongxu.Length - 1).e
                End If
            Next

            Dim xuhao As String, gongxuCode As String
            Dim 已记工支数 As Double
            Dim xhInfo As 序号信息

            Dim 累数 As Double, 额定累数 As Double
            For i = 0 To jigongData.工序(0).序号.Length - 1
                xuhao = jigongData.工序(0).序号(i).序号
                累数 = 0
                ' The LIKE pattern matches any stored 序号 text that contains this serial, so a
                ' completion row that lists several serials counts toward each of them.
                strSql = "select sum(支数) as 支数合计 from 生产_车间完成记录表  where (dbo.[生产_车间完成记录表].[State] =0 or dbo.[生产_车间完成记录表].[State] is null) and  版号='" & Replace(banhao, "'", "''") & "' and  车间='" & Replace(strChejian, "'", "''") & "'  and 序号 like '%" & Replace(xuhao, "'", "''") & "%'"
                dt = g_Data.GetDataTable(strSql)
                If dt.Rows.Count > 0 Then
                    额定累数 = GetNum(dt.Rows(0).Item("支数合计"))
                End If
                ' A serial currently located at workshop 011 adds one piece. Example: a completed
                ' sum of 3 plus current presence gives 允许记工支数 = 4, which is written to every
                ' process for that serial.
                If 序号是否在当前车间(xuhao, "011", gun) Then
                    累数 = 1
                End If
                For j = 0 To jigongData.工序.Length - 1
                    ' get returns a copy of the structure, so set must follow for the change to be
                    ' stored.
                    xhInfo = getJigongRenyuan(jigongData.工序(j).工序名称, xuhao, jigongData)

                    xhInfo.允许记工支数 = 额定累数 + 累数
                    setJigongRenyuan(jigongData.工序(j).工序名称, xuhao, xhInfo, jigongData)
                Next
            Next


            '查找已记工数
            gongxuCode = ""
            xuhao = ""
            ' Rows are ordered by serial, then process, so equal (serial, process) pairs are
            ' adjacent. The loop sums 记工比例 per pair and flushes the total whenever either key
            ' changes.
            strSql = "select * from 记工_机加工 where 版号='" & Replace(banhao, "'", "''") & "' order by 记工序号,工序"
            dt = g_Data.GetDataTable(cmd, strSql)
            ' Example: rows (1,A,0.5),(1,A,0.5),(1,B,1),(2,A,1) store 1 for 1/A and 1 for 1/B
            ' inside the loop. The final flush after the loop stores 1 for 2/A.
            For i = 0 To dt.Rows.Count - 1
                If xuhao = "" Then
                    xuhao = GetTxt(dt.Rows(i).Item("记工序号"))
                    gongxuCode = GetTxt(dt.Rows(i).Item("工序"))
                    已记工支数 = GetNum(dt.Rows(i).Item("记工比例")) + 已记工支数
                ElseIf xuhao <> GetTxt(dt.Rows(i).Item("记工序号")) Then
                    xhInfo = getJigongRenyuan(gongxuCode, xuhao, jigongData)
                    xhInfo.已记工支数 = 已记工支数
                    setJigongRenyuan(gongxuCode, xuhao, xhInfo, jigongData)

                    xuhao = GetTxt(dt.Rows(i).Item("记工序号"))
                    gongxuCode = GetTxt(dt.Rows(i).Item("工序"))
                    已记工支数 = GetNum(dt.Rows(i).Item("记工比例"))
                Else
                    If gongxuCode <> GetTxt(dt.Rows(i).Item("工序")) Then
                        xhInfo = getJigongRenyuan(gongxuCode, xuhao, jigongData)
                        xhInfo.已记工支数 = 已记工支数
                        setJigongRenyuan(gongxuCode, xuhao, xhInfo, jigongData)

                        gongxuCode = GetTxt(dt.Rows(i).Item("工序"))
                        已记工支数 = GetNum(dt.Rows(i).Item("记工比例"))
                    Else
                        已记工支数 = GetNum(dt.Rows(i).Item("记工比例")) + 已记工支数
                    End If
                End If
            Next

            ' Flushes the last group. With no rows the keys are empty, nothing matches and set
            ' does nothing.
            xhInfo = getJigongRenyuan(gongxuCode, xuhao, jigongData)
            xhInfo.已记工支数 = 已记工支数
            setJigongRenyuan(gongxuCode, xuhao, xhInfo, jigongData)

            '判断“序号”是否已记工
            For i = 0 To jigongData.工序.Length - 1
                For j = 0 To jigongData.工序(i).序号.Length - 1
                    ' 已记工 is true only when something is recorded but less than allowed. Example:
                    ' allowed 4 and recorded 1 gives True; recorded 4 or 0 gives False.
                    If jigongData.工序(i).序号(j).允许记工支数 > jigongData.工序(i).序号(j).已记工支数 And jigongData.工序(i).序号(j).已记工支数 > 0 Then
                        jigongData.工序(i).序号(j).已记工 = True
                    Else
                        jigongData.工序(i).序号(j).已记工 = False
                    End If
                Next
            Next
        Catch ex As Exception
            ' Rethrows with the original stack trace intact.
            Throw

        End Try


    End Sub
    Private Function 工序是否存在(gx() As String, gongxu As String) As Boolean
        Dim cx As Boolean = False
        If Array.IndexOf(gx, gongxu) > -1 Then
            cx = True
        End If
        Return cx
    End Function
    ''' <summary>
    ''' Returns only the strCliao output of JjLcQuery and discards the strGx output; 工序是否存在 searches
    ''' the returned list.
    ''' </summary>
    Private Function queryCliaoGx(cmd As SqlClient.SqlCommand, banleibie As String, cliao As String) As String()
        Dim strCliao As String() = Nothing, strGx As String() = Nothing
        bans.procLc.JjLcQuery(cmd, banleibie, cliao, "", strGx, strCliao)
        Return strCliao
    End Function
    Private Function 序号是否在当前车间(xh As String, chejian As String, ByRef gw As GunWei) As Boolean
        Dim result As Boolean = False

        ' Only the first roll record with this serial decides; later records with the same serial
        ' are ignored.
        For i = 0 To gw.gwcolle.Length - 1
            If gw.gwcolle(i).xh = xh Then
                If gw.gwcolle(i).d = chejian Then
                    result = True
                End If
                Exit For
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Linear search by process name and serial; when nothing matches, a default structure with
    ''' empty fields is returned.
    ''' </summary>
    Public Function getJigongRenyuan(gongxu As String, xuhao As String, ByRef jigongData As 机加记工信息) As 序号信息
        Dim result As New 序号信息
        For i = 0 To jigongData.工序.Length - 1
            For j = 0 To jigongData.工序(i).序号.Length - 1
                If gongxu = jigongData.工序(i).工序名称 And xuhao = jigongData.工序(i).序号(j).序号 Then
                    result = jigongData.工序(i).序号(j)
                    Return result

                End If
            Next
        Next
        Return result
    End Function
    ''' <summary>
    ''' Replaces the first matching entry in place; if no entry matches, the call has no effect.
    ''' </summary>
    Public Sub setJigongRenyuan(gongxu As String, xuhao As String, xhinfo As 序号信息, ByRef jigongData As 机加记工信息)

        For i = 0 To jigongData.工序.Length - 1
            For j = 0 To jigongData.工序(i).序号.Length - 1
                If gongxu = jigongData.工序(i).工序名称 And xuhao = jigongData.工序(i).序号(j).序号 Then
                    jigongData.工序(i).序号(j) = xhinfo
                    Exit Sub
                End If
            Next
        Next
    End Sub
End Class
