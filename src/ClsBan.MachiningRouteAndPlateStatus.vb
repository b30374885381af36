' Moves a plate (版号) through the machining route and records its status: saving process settings,
' looking up machining flows and the departments behind their step codes, stamping entry times as
' the sheet or roll changes position, finishing steps, warehousing, releasing and deleting. Most
' writers follow one order: Tools.InitcomposeStr clears the pending column/value pairs,
' SetTxtValue/SetTxtValueN add pairs, and Tools.ComposetoStr turns them into an insert or update.
' Several methods share the class-level strSql, dt and ds fields, so each overwrites the others'
' values. Methods taking a SqlCommand run their statements through it, so the caller controls the
' transaction.
Imports TELLEVAN.DataBase
Imports System.Data.SqlClient

Partial Public Class ClsBan

    Public Sub saveGongyi(ByVal cmd As SqlCommand, ByVal banhao As String, ByVal gy As struBanGongxi)
        ' The pairs set below are composed twice without being cleared, so both product tables get
        ' the same twelve process values.
        Call Tools.InitcomposeStr()
        Call Tools.SetTxtValueN("图像工艺", gy.tx)
        Call Tools.SetTxtValueN("画稿工艺", gy.hg)
        Call Tools.SetTxtValueN("拼版工艺", gy.pb)
        Call Tools.SetTxtValueN("机加工艺", gy.jj)
        Call Tools.SetTxtValueN("镀铜工艺", gy.dt)
        Call Tools.SetTxtValueN("研磨工艺", gy.ym)
        Call Tools.SetTxtValueN("铜抛工艺", gy.tp)
        Call Tools.SetTxtValueN("电雕工艺", gy.dd)
        Call Tools.SetTxtValueN("镀铬工艺", gy.dl)
        Call Tools.SetTxtValueN("铬抛工艺", gy.lp)
        Call Tools.SetTxtValueN("凹样工艺", gy.wy)
        Call Tools.SetTxtValueN("总检工艺", gy.zj)
        strSql = Tools.ComposetoStr("update", "生产_产品资料表", "版号='" & Replace(banhao, "'", "''") & "'")
        ' A Nothing command runs the update through the overload that takes no command, outside
        ' any caller transaction.
        If cmd IsNot Nothing Then
            g_Data.ExecuteNonQuery(cmd, strSql)
        Else
            g_Data.ExecuteNonQuery(strSql)
        End If
        strSql = Tools.ComposetoStr("update", "生产_产品资料主表", "版号='" & Replace(banhao, "'", "''") & "'")
        If cmd IsNot Nothing Then
            g_Data.ExecuteNonQuery(cmd, strSql)
        Else
            g_Data.ExecuteNonQuery(strSql)
        End If
    End Sub

    ''' <summary>
    ''' 机加流程
    ''' </summary>
    ''' <param name="Lc">流程</param>
    ''' <param name="gx">工序列表</param>
    ''' <param name="gy">部门名称列表</param>
    Public Sub JjLcQuery(ByVal banleibie As String, ByVal cliao As String, ByVal Liucheng As String, ByRef Lc() As String, ByRef gx() As String, ByRef gy() As String)
        Dim sqlstr As String
        Dim dt As DataTable
        ' An empty flow name returns every flow for this plate type and material except '基本流程';
        ' otherwise any flow whose name contains the text matches.
        If Liucheng = "" Then
            sqlstr = "select * from 生产_机加流程 where 版类别='" & Replace(banleibie, "'", "''") & "' and 材料='" & Replace(cliao, "'", "''") & "'" & "and 流程 <> '基本流程'"
        Else
            sqlstr = "select * from 生产_机加流程 where 版类别='" & Replace(banleibie, "'", "''") & "' and 材料='" & Replace(cliao, "'", "''") & "'" & "and 流程 like '%" & Replace(Liucheng, "'", "''") & "%'"
        End If

        dt = g_Data.GetDataTable(sqlstr)

        Dim gxList As String = ""
        Dim depNames As String = ""
        ' With no rows, Lc keeps whatever the caller passed in.
        If dt.Rows.Count > 0 Then
            ReDim Lc(dt.Rows.Count - 1)
            For i As Integer = 0 To dt.Rows.Count - 1
                Lc(i) = dt.Rows(i)("流程")
                ' Rows with an empty 工序 still add their flow name to Lc but add nothing to the
                ' step or department lists.
                If dt.Rows(i)("工序") <> "" Then
                    If gxList = "" And depNames = "" Then
                        gxList = dt.Rows(i)("工序")
                        ' Department names are found per code by getDepName, which skips codes
                        ' with no department row, so gy matches gx position by position only when
                        ' every code is found.
                        depNames = getDepName(dt.Rows(i)("工序"))
                    Else
                        gxList = gxList & "," & dt.Rows(i)("工序")
                        depNames = depNames & "," & getDepName(dt.Rows(i)("工序"))
                    End If
                End If
            Next
        End If
        ' Rows with 工序 "A,B" and "C" give gx = {A,B,C}; with no steps at all, Split of "" gives a
        ' single empty element, not an empty array.
        gx = gxList.Split(",")
        gy = depNames.Split(",")

    End Sub

    Public Function getDepName(ByVal num As String) As String
        Dim strSql As String
        Dim i As Integer
        Dim cName As String
        ' Under zh-CN the Chinese name column is read directly; other cultures read a column named
        ' after the culture and fall back to cDeptName when it is null, aliased so the reader
        ' below finds cdeptname either way.
        If g_CurrentCultureName = "zh-CN" Then
            cName = "cDeptName"
        Else
            cName = "isnull([" & g_CurrentCultureName & "],cDeptName)" & " as cDeptName"
        End If
        ' Codes come in comma-separated, and names go out in the same order.
        Dim codes() As String = num.Split(",")
        Dim depNames As String = ""

        For i = 0 To codes.Length - 1
            strSql = "select cDeptCode, " & cName & " from sb_department where cdeptcode='" & Replace(codes(i), "'", "''") & "'"
            If depNames = "" Then
                ' An unknown code adds nothing; if the first code is unknown the next name starts
                ' the list without a leading comma.
                If g_Data.GetDataTable(strSql).Rows.Count > 0 Then
                    depNames = g_Data.GetDataTable(strSql).Rows(0)("cdeptname")
                End If
            Else
                If g_Data.GetDataTable(strSql).Rows.Count > 0 Then
                    depNames = depNames & "," & g_Data.GetDataTable(strSql).Rows(0)("cdeptname")
                End If
            End If
        Next
        Return depNames
    End Function


    ''' <summary>
    ''' Always returns the Chinese department names whatever the current culture, because
    ''' changePianGun builds column names such as 进&lt;name&gt;时间 from them.
    ''' </summary>
    Public Function getDepCNName(ByVal num As String) As String
        Dim strSql As String
        Dim i As Integer
        Dim codes() As String = num.Split(",")
        Dim depNames As String = ""

        For i = 0 To codes.Length - 1
            strSql = "select cDeptCode,cDeptName from sb_department where cdeptcode='" & Replace(codes(i), "'", "''") & "'"
            If depNames = "" Then
                depNames = g_Data.GetDataTable(strSql).Rows(0)("cdeptname")
            Else
                depNames = depNames & "," & g_Data.GetDataTable(strSql).Rows(0)("cdeptname")
            End If
        Next
        Return depNames
    End Function

    Public Sub JjLcQuery(ByVal banleibie As String, ByVal cliao As String, ByVal Liucheng As String, ByRef Lc As String, ByRef gx As String, ByRef gy As String)
        Dim sqlstr As String
        Dim dt As DataTable
        ' Same lookup as the array overload but always a substring match on the flow name. Lc ends
        ' as the last row's flow, and steps and names are appended to whatever gx and gy already
        ' hold.
        sqlstr = "select * from 生产_机加流程 where 版类别='" & Replace(banleibie, "'", "''") & "' and 材料='" & Replace(cliao, "'", "''") & "'" & "and 流程 like '%" & Replace(Liucheng, "'", "''") & "%'"
        dt = g_Data.GetDataTable(sqlstr)
        If dt.Rows.Count > 0 Then
            For i As Integer = 0 To dt.Rows.Count - 1
                Lc = dt.Rows(i)("流程")
                ' The first value is assigned without a comma only when both incoming strings are
                ' empty.
                If gx = "" And gy = "" Then
                    gx = dt.Rows(i)("工序")
                    gy = getDepName(dt.Rows(i)("工序"))
                Else
                    gx = gx & "," & dt.Rows(i)("工序")
                    gy = gy & "," & getDepName(dt.Rows(i)("工序"))
                End If
            Next
        End If
    End Sub
    Public Sub JjLcSave(ByVal cmd As SqlCommand, ByVal banleibie As String, ByVal cliao As String, ByVal lc As String, ByVal gx As String)
        Dim str As String
        Call Tools.InitcomposeStr()
        Call Tools.SetTxtValue("版类别", banleibie)
        Call Tools.SetTxtValue("材料", cliao)
        Call Tools.SetTxtValue("流程", lc)
        Call Tools.SetTxtValue("工序", gx)
        ' Flows are keyed by plate type, material and flow name, so this acts as an upsert on that
        ' triple.
        Dim sqlstr As String = "select * from 生产_机加流程 where 版类别='" & Replace(banleibie, "'", "''") & "' and 材料='" & Replace(cliao, "'", "''") & "' and 流程 = '" & Replace(lc, "'", "''") & "'"
        ' The check runs through the same command, so it sees rows written earlier in the caller's
        ' transaction.
        If g_Data.GetDataTable(cmd, sqlstr).Rows.Count <= 0 Then
            str = Tools.ComposetoStr("insert", "生产_机加流程", "")
            g_Data.ExecuteNonQuery(cmd, str)
        Else
            str = Tools.ComposetoStr("update", "生产_机加流程", " 版类别='" & Replace(banleibie, "'", "''") & "' and 材料='" & Replace(cliao, "'", "''") & "' and 流程 = '" & Replace(lc, "'", "''") & "'")
            g_Data.ExecuteNonQuery(cmd, str)
        End If
    End Sub

    Public Sub changePianGun(ByVal cmd As SqlCommand, ByVal banhao As String, ByVal pianwei As String, ByVal gunwei As String, ByVal subGunwei As String)
        Dim st As String
        ' One server time is used for every entry-time column set in this call.
        Dim sysTime As DateTime = ClsCommon.GetServerTime()

        Call Tools.InitcomposeStr()
        If pianwei <> "" Then
            ' Sheet codes 010, 007 and 0091 map to fixed columns; 010 stamps both the drafting and
            ' production-department entry times.
            Select Case pianwei
                Case "010"
                    Call Tools.SetTxtValue("进画稿时间", sysTime)
                    Call Tools.SetTxtValue("进制作部时间", sysTime)
                Case "007"
                    Call Tools.SetTxtValue("进总检时间", sysTime)
                Case "0091"
                    Call Tools.SetTxtValue("进档案室时间", sysTime)
                ' Code 019 records no entry time, but the sheet position below is still updated.
                Case "019"
                    '半成品发货要记录到库的压编程
                Case Else
                    ' Any other sheet code stamps the column 进<Chinese department name>时间.
                    Call Tools.SetTxtValue("进" & getDepCNName(pianwei) & "时间", sysTime)
            End Select
            Call Tools.SetTxtValue("片位置", pianwei)
            Call Tools.SetTxtValue("片下工序", "")
            Call Tools.SetTxtValue("片难干", "0")
        End If
        If gunwei <> "" Then
            ' The roll's sub-position picks the time column: the listed machining codes produce
            ' 进机加<name>时间, and 01221/01211 produce 进<name>工序时间.
            Select Case subGunwei
                Case "0130"
                    Call Tools.SetTxtValue("进光刻时间", sysTime)
                Case "0111", "0112", "0113", "0114", "0115", "0117"
                    Call Tools.SetTxtValue("进机加" & getDepCNName(subGunwei) & "时间", sysTime)
                Case "01221", "01211"
                    Call Tools.SetTxtValue("进" & getDepCNName(subGunwei) & "工序时间", sysTime)
                Case ""
                    ' When the sheet and roll go to the same code, the sheet branch has already
                    ' stamped that department's column.
                    If gunwei = pianwei Then
                        '什么都没做，否则一个车间会设置两次一样的时间
                    Else
                        Call Tools.SetTxtValue("进" & getDepCNName(gunwei) & "时间", sysTime)
                    End If
                Case Else
                    If subGunwei = pianwei Then
                        '什么都没做，否则一个车间会设置两次一样的时间
                    Else
                        Call Tools.SetTxtValue("进" & getDepCNName(subGunwei) & "时间", sysTime)
                    End If
            End Select
            Call Tools.SetTxtValue("辊位置", gunwei)
            Call Tools.SetTxtValue("辊位置2", subGunwei)
        End If
        ' The update covers whichever of the sheet and roll blocks ran, in one statement on the
        ' progress table.
        st = Tools.ComposetoStr("update", "生产_生产进度表", "版号='" & Replace(banhao, "'", "''") & "'")
        g_Data.ExecuteNonQuery(cmd, st)
    End Sub

    Public Function IsAllowComplete(ByVal banhao As String) As Boolean
        ' Completion is blocked only when the master row has State 0 or null, status '停制', and its
        ' progress row has 停制标志 = 1. Because of the left join, a missing progress row counts as
        ' flag 0 and completion is allowed.
        Dim strSql As String = "select 1 from 生产_产品资料主表 A" & _
                               " left join 生产_生产进度表 B on A.版号=B.版号" & _
                               " where A.版号='" & Replace(banhao, "'", "''") & "'" & _
                               " And (A.[State] =0 or A.[State] is null)" & _
                               " and A.状态 ='停制' " & _
                               "and isnull(B.停制标志,0)=1"
        Try
            If g_Data.GetOneResult(strSql) = "1" Then
                Return False    '不允许办理
            Else
                Return True     '允许办理
            End If
        Catch ex As Exception
            ' A query error is only shown to the user.
            MsgBox(ex.Message, MsgBoxStyle.Information)
        Finally

        End Try

    End Function

    '工序完成
    Public Sub gunwc(ByVal cmd As SqlCommand, ByVal banhao As String, ByVal zs As Integer, ByVal xh As String, ByVal gw As String)
        Call Tools.InitcomposeStr()
        ' The progress table gets the new roll position first, then each listed roll row gets the
        ' same value.
        Call Tools.SetTxtValue("辊位置", gw)
        strSql = Tools.ComposetoStr("update", "生产_生产进度表", "版号='" & Replace(banhao, "'", "''") & "' ")
        g_Data.ExecuteNonQuery(cmd, strSql)
        Dim tx() As String
        Dim ty() As String
        ' Full-width commas and semicolons are turned into ASCII ones, so "1，2；3" becomes "1,2;3"
        ' and updates rolls 1, 2 and 3.
        Dim xh0 As String = xh.Replace("，", ",")
        xh0 = xh0.Replace("；", ";")
        tx = xh0.Split(",")
        For i = 0 To tx.Length - 1
            ty = tx(i).Split(";")
            For j = 0 To ty.Length - 1
                Call Tools.InitcomposeStr()
                Call Tools.SetTxtValue("辊位置", gw)
                strSql = Tools.ComposetoStr("update", "生产_辊位置表", "版号='" & Replace(banhao, "'", "''") & "' and 序号='" & Replace(ty(j), "'", "''") & "' ")
                g_Data.ExecuteNonQuery(cmd, strSql)
            Next
        Next
    End Sub


    ''' <summary>
    ''' Sets the roll position, clears the second roll position and stamps the entry time for the
    ''' target workshop from b.sysTime.
    ''' </summary>
    Public Sub gunwc(ByVal cmd As SqlCommand, ByVal banhao As String, ByVal gw As String, ByRef b As struBan)
        Call Tools.InitcomposeStr()
        Call Tools.SetTxtValue("辊位置", gw)
        Call Tools.SetTxtValue("辊位置2", "")

        Select Case gw
            Case "01212" '镀铜
                Call Tools.SetTxtValue("进镀铜时间", b.sysTime)
            Case "01313" '研磨
                Call Tools.SetTxtValue("进研磨时间", b.sysTime)
            Case "01215" '铜抛
                Call Tools.SetTxtValue("进铜抛时间", b.sysTime)
            Case "013" '电雕
                Call Tools.SetTxtValue("进电雕时间", b.sysTime)
            Case "014" '光雕
                Call Tools.SetTxtValue("进光雕时间", b.sysTime)
            Case "0122" '镀铬
                Call Tools.SetTxtValue("进镀铬时间", b.sysTime)
            Case "01223" '铬抛
                Call Tools.SetTxtValue("进铬抛时间", b.sysTime)
            Case "0116" '料库
                Call Tools.SetTxtValue("进料库时间", b.sysTime)
            Case "0112" '卷版
                Call Tools.SetTxtValue("进卷版时间", b.sysTime)
            Case "0115" '磨床
                Call Tools.SetTxtValue("进磨床时间", b.sysTime)
            Case "015" '凹样
                Call Tools.SetTxtValue("进凹样时间", b.sysTime)
            Case "016", "007" '总检
                Call Tools.SetTxtValue("进总检时间", b.sysTime)
            ' Codes not listed return before any update, so the roll position is not written for
            ' them either.
            Case Else '其他工序
                Exit Sub
        End Select
        strSql = Tools.ComposetoStr("update", "生产_生产进度表", "版号='" & Replace(banhao, "'", "''") & "' ")
        g_Data.ExecuteNonQuery(cmd, strSql)
    End Sub

    Public Function queryScjl(ByVal banhao As String) As DataTable
        ' Under zh-CN the procedure receives the bare tokens cDeptName and cText; other cultures
        ' pass the culture name as a quoted string for both language and text.
        If g_CurrentCultureName = "zh-CN" Then
            strSql = "TELLEVAN_sp_Search " _
                & "@language= cDeptName ," _
                & "@banhao='" & Replace(banhao, "'", "''") & "'," _
                & "@cText=cText"
        Else
            strSql = "TELLEVAN_sp_Search " _
                & "@language='" & g_CurrentCultureName & _
                "',@banhao='" & Replace(banhao, "'", "''") & _
                "',@ctext='" & g_CurrentCultureName & "'"
        End If

        ' Only the first result table is returned, and it is also left in the shared ds and dt
        ' fields.
        ds = g_Data.GetDataSet(strSql)
        dt = ds.Tables(0)
        Return dt
    End Function

    Public Function clxx(ByVal cj As String, ByVal cl As String) As Double
        Dim mystr As String = "select 材料名称,值,单位,方式 from 成本_材料定额 where 车间工序='" & Replace(cj, "'", "''") & "' and 材料名称='" & Replace(cl, "'", "''") & "'"
        dt = g_Data.GetDataTable(mystr)
        ' Returns the quota value of the first matching material through Tools.GetNum, or 0 when
        ' the workshop and material have no quota row.
        If dt.Rows.Count > 0 Then
            Return Tools.GetNum(dt.Rows(0)("值"))
        Else
            Return 0
        End If
    End Function

    Public Function clxx(ByVal cj As String) As String()
        Dim mystr As String = "select 材料名称,值,单位,方式 from 成本_材料定额 where 车间工序='" & Replace(cj, "'", "''") & "' "
        dt = g_Data.GetDataTable(mystr)
        ' With no rows this declares a zero-length array, so an empty workshop gives an empty
        ' list.
        Dim cljg(dt.Rows.Count - 1) As String
        If dt.Rows.Count > 0 Then
            ReDim cljg(dt.Rows.Count - 1)
            For i As Integer = 0 To dt.Rows.Count - 1
                cljg(i) = dt.Rows(i)("材料名称")
            Next
        End If
        Return cljg
    End Function

    Public Sub ruku(ByVal cmd As SqlCommand, ByVal banhao As String)
        ' The same server time goes to both product tables.
        Dim sTime As String = ClsCommon.GetServerTime()

        Call Tools.InitcomposeStr()
        Call Tools.SetTxtValue("状态", "入库")
        Call Tools.SetTxtValue("入库时间", sTime)
        strSql = Tools.ComposetoStr("update", "生产_产品资料表", "版号='" & Replace(banhao, "'", "''") & "'")
        g_Data.ExecuteNonQuery(cmd, strSql)
        Call Tools.InitcomposeStr()
        Call Tools.SetTxtValue("状态", "入库")
        Call Tools.SetTxtValue("入库时间", sTime)
        strSql = Tools.ComposetoStr("update", "生产_产品资料主表", "版号='" & Replace(banhao, "'", "''") & "'")
        g_Data.ExecuteNonQuery(cmd, strSql)
    End Sub

    Public Function GetInfoByKH(ByVal cmd As SqlCommand, ByVal KHMing As String) As DataTable
        ' The N prefix makes the customer name a Unicode literal.
        strSql = "select * from 权限_客户管理表 where 客户名称=N'" & Replace(KHMing, "'", "''") & "'"
        Return g_Data.GetDataTable(cmd, strSql)
    End Function

    Public Sub faban(ByVal cmd As SqlCommand, ByVal banhao As String)
        Dim sTime As String = ClsCommon.GetServerTime()
        Call Tools.InitcomposeStr()
        Call Tools.SetTxtValue("片位置", "发版")
        Call Tools.SetTxtValue("辊位置", "发版")
        ' Releasing marks both sheet and roll positions as 发版, then every roll row of the plate,
        ' then the status and release time in both product tables.
        strSql = Tools.ComposetoStr("update", "生产_生产进度表", "版号='" & Replace(banhao, "'", "''") & "'")
        g_Data.ExecuteNonQuery(cmd, strSql)
        '更新辊位置
        Call Tools.InitcomposeStr()
        Call Tools.SetTxtValue("辊位置", "发版")
        strSql = Tools.ComposetoStr("update", "生产_辊位置表", "版号='" & Replace(banhao, "'", "''") & "'")
        g_Data.ExecuteNonQuery(cmd, strSql)
        Call Tools.InitcomposeStr()
        Call Tools.SetTxtValue("状态", "发版")
        Call Tools.SetTxtValue("发版时间", sTime)
        strSql = Tools.ComposetoStr("update", "生产_产品资料表", "版号='" & Replace(banhao, "'", "''") & "'")
        g_Data.ExecuteNonQuery(cmd, strSql)
        Call Tools.InitcomposeStr()
        Call Tools.SetTxtValue("状态", "发版")
        Call Tools.SetTxtValue("发版时间", sTime)
        strSql = Tools.ComposetoStr("update", "生产_产品资料主表", "版号='" & Replace(banhao, "'", "''") & "'")
        g_Data.ExecuteNonQuery(cmd, strSql)
    End Sub

    Public Sub del(ByVal cmd As SqlCommand, ByVal banhao As String)
        ' The plate's product and progress rows are deleted; the master row is kept and gets the
        ' engraving summary below.
        strSql = "delete from 生产_产品资料表 where 版号='" & Replace(banhao, "'", "''") & "'"
        g_Data.ExecuteNonQuery(cmd, strSql)

        strSql = "delete from 生产_生产进度表 where 版号='" & Replace(banhao, "'", "''") & "'"
        g_Data.ExecuteNonQuery(cmd, strSql)

        '更新产品资料主表电雕工艺2
        Dim ddgyAll As String = ""
        ' The master's 序号 list uses the same "," and ";" format as gunwc; each 序号 is matched to
        ' its roll row to collect the engraving process.
        strSql = "select 序号 from 生产_产品资料主表 where 版号='" & Replace(banhao, "'", "''") & "'"
        Dim xhList As String = g_Data.GetOneResult(cmd, strSql)
        Dim tx() As String = xhList.Split(",")
        For i = 0 To tx.Length - 1
            Dim ty() As String = tx(i).Split(";")
            For j = 0 To ty.Length - 1
                strSql = "select 电雕工艺 from 生产_辊位置表 where 版号='" & Replace(banhao, "'", "''") & "' and 序号='" & Replace(ty(j), "'", "''") & "'"
                Dim ddgy As String = g_Data.GetOneResult(cmd, strSql)
                ' The separators are rebuilt in the same shape: 序号 "1;2,3" with processes a, b, c
                ' gives "a;b,c".
                If i = 0 And j = 0 Then
                    ddgyAll = ddgy
                ElseIf i <> 0 And j = 0 Then
                    ddgyAll = ddgyAll & "," & ddgy
                Else
                    ddgyAll = ddgyAll & ";" & ddgy
                End If
            Next
        Next
        strSql = "update 生产_产品资料主表 set 电雕工艺2='" & Replace(ddgyAll, "'", "''") & "' where 版号='" & Replace(banhao, "'", "''") & "'"
        g_Data.ExecuteNonQuery(cmd, strSql)

        ' Roll rows are deleted only after the engraving summary has been read from them.
        strSql = "delete from 生产_辊位置表 where 版号='" & Replace(banhao, "'", "''") & "'"
        g_Data.ExecuteNonQuery(cmd, strSql)

        ' Flow rows are copied into 生产_流程2 before being deleted from 生产_流程, so the route stays on
        ' record after the plate is removed.
        strSql = "insert into 生产_流程2 (版号,类别,序号,车间,流程,创建时间,state) " & "select 版号,类别,序号,车间,流程,创建时间,state from 生产_流程 where 版号='" & Replace(banhao, "'", "''") & "'"
        g_Data.ExecuteNonQuery(cmd, strSql)

        strSql = "delete from 生产_流程 where 版号='" & Replace(banhao, "'", "''") & "'"
        g_Data.ExecuteNonQuery(cmd, strSql)
    End Sub
End Class
