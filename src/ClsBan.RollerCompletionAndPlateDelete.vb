' Deletes a plate's (版号) records, checks whether a plate exists, validates roll numbers against
' colours, looks up copper and chrome thickness, and moves completed rolls on to their next
' workshop. CjgunWc, CjgunWc2 and PushCjgunWc share one path: they load the plate's roll positions
' through procGw.querygw, let getGunNextcj group the selected rolls by their next workshop and
' sub-step, and pass each group to a per-group routine over the caller's SqlCommand. Writes go
' through the passed cmd, while existence checks and lookups call g_Data without it. String values
' joined into SQL text here are first run through EscapeSqlLiteral.
Imports System.Data.SqlClient
Imports System.Math
Imports TELLEVAN.DataBase.Tools


Partial Public Class ClsBan
    ''' <summary>
    ''' Removes a plate across the production tables and the PRDIF* tables, all on the caller's cmd.
    ''' Finance and plate-fee rows are not deleted but renamed to a free "_del" plate number, so
    ''' they stay readable apart from any later plate reusing the same number.
    ''' </summary>
    Public Sub DeleteBan(ByVal cmd As SqlClient.SqlCommand, ByVal banhao As String)
        Dim get_delCb As String
        Dim get_delZb As String
        Dim get_delBhb As String
        Dim get_delJd As String
        Dim get_delGw As String
        Dim get_delJl As String
        Dim get_delLc As String
        Dim get_delKtz As String
        Dim get_delYpb As String
        Dim banhaoSql As String = EscapeSqlLiteral(banhao)
        ' Only product rows whose State is 0 or NULL are deleted; rows with any other State stay.
        get_delCb = "delete from 生产_产品资料表 where (dbo.[生产_产品资料表].[State] =0 or dbo.[生产_产品资料表].[State] is null) and  版号='" & banhaoSql & "' "
        get_delZb = "delete from 生产_产品资料主表 where 版号='" & banhaoSql & "' "
        get_delBhb = "delete from 版号表 where 版号='" & banhaoSql & "' "
        get_delJd = "delete from 生产_生产进度表 where 版号='" & banhaoSql & "' "
        get_delGw = "delete from 生产_辊位置表 where 版号='" & banhaoSql & "' "
        get_delJl = "delete from 生产_生产记录表 where 版号='" & banhaoSql & "' "
        get_delLc = "delete from 生产_流程 where 版号='" & banhaoSql & "'" '删除生产流程数据

        ' Finds the first unused rename target: banhao_del, then banhao_del1, banhao_del2 and so
        ' on. For example, if "A_del" and "A_del1" already exist in 财务表, the loop stops at
        ' "A_del2".
        Dim strBandel As String = ""
        Dim selectBan As String = ""
        'update财务表
        strBandel = banhao & "_del"
        selectBan = "select 1 from [财务表] where 版号='" & EscapeSqlLiteral(strBandel) & "'"
        Dim update_caiwu As String
        Dim update_bfylist As String
        ' The existence probe runs through g_Data rather than cmd, while the rename itself is
        ' executed on cmd.
        If g_Data.GetOneResult(selectBan) <> "1" Then
            update_caiwu = "update [财务表] set 版号='" & EscapeSqlLiteral(strBandel) & "' where 版号='" & banhaoSql & "' "
            g_Data.ExecuteNonQuery(cmd, update_caiwu)
        Else
            Dim i As Integer = 0
            Do
                i = i + 1
                strBandel = banhao & "_del" & CStr(i)
                selectBan = "select 1 from [财务表] where 版号='" & EscapeSqlLiteral(strBandel) & "'"
            Loop While g_Data.GetOneResult(selectBan) = "1"
            update_caiwu = "update [财务表] set 版号='" & EscapeSqlLiteral(strBandel) & "' where 版号='" & banhaoSql & "' "
            g_Data.ExecuteNonQuery(cmd, update_caiwu)
        End If

        ' Same free-suffix search as above, run separately for 版费明细表, so the two tables can end up
        ' with different suffixes for the same plate.
        strBandel = banhao & "_del"
        selectBan = "select 1 from [版费明细表] where 版号='" & EscapeSqlLiteral(strBandel) & "'"
        If g_Data.GetOneResult(selectBan) <> "1" Then
            update_bfylist = "update [版费明细表] set 版号='" & EscapeSqlLiteral(strBandel) & "' where 版号='" & banhaoSql & "' "
            g_Data.ExecuteNonQuery(cmd, update_bfylist)
        Else
            Dim i As Integer = 0
            Do
                i = i + 1
                strBandel = banhao & "_del" & CStr(i)
                selectBan = "select 1 from [版费明细表] where 版号='" & EscapeSqlLiteral(strBandel) & "'"
            Loop While g_Data.GetOneResult(selectBan) = "1"
            update_bfylist = "update [版费明细表] set 版号='" & EscapeSqlLiteral(strBandel) & "' where 版号='" & banhaoSql & "' "
            g_Data.ExecuteNonQuery(cmd, update_bfylist)
        End If


        get_delKtz = "delete from dbo.[生产_开停制] where 版号='" & banhaoSql & "' "
        get_delYpb = "delete from dbo.[预排版文件] where 版号='" & banhaoSql & "' "

        g_Data.ExecuteNonQuery(cmd, get_delCb)
        g_Data.ExecuteNonQuery(cmd, get_delZb)
        g_Data.ExecuteNonQuery(cmd, get_delBhb)

        g_Data.ExecuteNonQuery(cmd, get_delJd)

        g_Data.ExecuteNonQuery(cmd, get_delGw)
        g_Data.ExecuteNonQuery(cmd, get_delJl)
        g_Data.ExecuteNonQuery(cmd, get_delLc)

        g_Data.ExecuteNonQuery(cmd, get_delKtz)
        g_Data.ExecuteNonQuery(cmd, get_delYpb)


        Dim get_delPrd As String
        ' Each PRDIF* table keys the plate number in its own column named after the table letter,
        ' for example IFA02 for PRDIFA, so each table needs its own statement.
        get_delPrd = "delete from PRDIFA where IFA02 = '" & banhaoSql & "'"
        g_Data.ExecuteNonQuery(cmd, get_delPrd)

        get_delPrd = "delete from PRDIFB where IFB02 = '" & banhaoSql & "'"
        g_Data.ExecuteNonQuery(cmd, get_delPrd)

        get_delPrd = "delete from PRDIFC where IFC02 = '" & banhaoSql & "'"
        g_Data.ExecuteNonQuery(cmd, get_delPrd)

        get_delPrd = "delete from PRDIFD where IFD02 = '" & banhaoSql & "'"
        g_Data.ExecuteNonQuery(cmd, get_delPrd)

        get_delPrd = "delete from PRDIFE where IFE02 = '" & banhaoSql & "'"
        g_Data.ExecuteNonQuery(cmd, get_delPrd)

        get_delPrd = "delete from PRDIFF where IFF02 = '" & banhaoSql & "'"
        g_Data.ExecuteNonQuery(cmd, get_delPrd)

        get_delPrd = "delete from PRDIFG where IFG02 = '" & banhaoSql & "'"
        g_Data.ExecuteNonQuery(cmd, get_delPrd)

        get_delPrd = "delete from PRDIFH where IFH02 = '" & banhaoSql & "'"
        g_Data.ExecuteNonQuery(cmd, get_delPrd)

        get_delPrd = "delete from PRDIFI where IFI02 = '" & banhaoSql & "'"
        g_Data.ExecuteNonQuery(cmd, get_delPrd)

        get_delPrd = "delete from PRDIFJ where IFJ02 = '" & banhaoSql & "'"
        g_Data.ExecuteNonQuery(cmd, get_delPrd)

        get_delPrd = "delete from PRDIFK where IFK02 = '" & banhaoSql & "'"
        g_Data.ExecuteNonQuery(cmd, get_delPrd)

        get_delPrd = "delete from PRDIFL where IFL02 = '" & banhaoSql & "'"
        g_Data.ExecuteNonQuery(cmd, get_delPrd)

        get_delPrd = "delete from PRDIFM where IFM02 = '" & banhaoSql & "'"
        g_Data.ExecuteNonQuery(cmd, get_delPrd)

        get_delPrd = "delete from PRDIFO where IFO02 = '" & banhaoSql & "'"
        g_Data.ExecuteNonQuery(cmd, get_delPrd)


        get_delPrd = "delete from PRDIFR where IFR02 = '" & banhaoSql & "'"
        g_Data.ExecuteNonQuery(cmd, get_delPrd)

    End Sub
    ''' <summary>
    ''' Writes the class-level strSql and dt fields as a side effect. A row whose 类别 is NULL does
    ''' not count, because SQL treats NULL &lt;&gt; '手机申请' as not true.
    ''' </summary>
    Public Function BanhaoIsExist(ByVal banhao As String) As Boolean
        strSql = "select 版号 from 版号表 where 版号='" & EscapeSqlLiteral(banhao) & "' and 类别<>'手机申请'"
        dt = g_Data.GetDataTable(strSql)

        If dt.Rows.Count > 0 Then
            BanhaoIsExist = True
        Else
            BanhaoIsExist = False
        End If
    End Function
    ''' <summary>
    ''' Checks that xh holds exactly zs non-blank roll numbers and that yanse has one colour per
    ''' comma group of xh. Full-width commas and semicolons are first turned into ASCII ones. For
    ''' example, xh "1;2,3" gives groups "1;2" and "3", which is three numbers, so zs must be 3 and
    ''' yanse must have two comma parts.
    ''' </summary>
    Public Function validXhColor(ByVal xh As String, ByVal yanse As String, ByVal zs As Integer) As Boolean

        xh = xh.Replace("，", ",")
        xh = xh.Replace("；", ";")

        yanse = yanse.Replace("，", ",")
        yanse = yanse.Replace("；", ";")

        Dim xhsArr() As String = Split(xh, ",")
        Dim xhseachArr() As String
        Dim xhzs As Integer = 0
        Dim colorZs As Integer = xhsArr.Length

        '检查序号数
        Dim i, j As Integer
        ' Commas separate colour groups and semicolons separate rolls inside a group. Blank
        ' entries such as those from "1,,2" are not counted. An empty xh still yields one group,
        ' because Split returns one empty element.
        For i = 0 To xhsArr.Length - 1
            xhseachArr = Split(xhsArr(i), ";")
            For j = 0 To xhseachArr.Length - 1
                If Trim(xhseachArr(j)) <> "" Then
                    xhzs = xhzs + 1
                End If

            Next

        Next

        validXhColor = True
        If xhzs <> zs Then
            validXhColor = False
            Exit Function
        End If

        '检查颜色
        xhseachArr = Split(yanse, ",")
        ' Only the number of colour entries is compared, not their content.
        If xhseachArr.Length <> colorZs Then
            validXhColor = False
            Exit Function
        End If
        validXhColor = True
    End Function
    ''' <summary>
    ''' Lookup order: the row for the plate number, then the row for the plate class, then the
    ''' '基本流程' row. If banhao is empty, the first query already uses banlei. If no query finds a
    ''' row, thd and ghd keep the values the caller passed in.
    ''' </summary>
    Public Sub TongHouDu_Query(ByVal banhao As String, ByVal banlei As String, ByRef thd As Double, ByRef ghd As Double)
        Dim dt As DataTable
        Dim querySql = ""
        '按版号查询
        If banhao <> "" Then
            querySql = "select * from 设置_铜厚度 where 版号='" & EscapeSqlLiteral(banhao) & "'"
        Else
            querySql = "select * from 设置_铜厚度 where 版类='" & EscapeSqlLiteral(banlei) & "'"
        End If
        dt = g_Data.GetDataTable(querySql)
        If dt.Rows.Count > 0 Then
            thd = GetNum(dt.Rows(0)("铜厚度"))
            ghd = GetNum(dt.Rows(0)("铬厚度"))
        Else
            '再按版类
            If banlei <> "" Then
                querySql = "select * from 设置_铜厚度 where 版类='" & EscapeSqlLiteral(banlei) & "'"
                dt = g_Data.GetDataTable(querySql)
                If dt.Rows.Count > 0 Then
                    thd = GetNum(dt.Rows(0)("铜厚度"))
                    ghd = GetNum(dt.Rows(0)("铬厚度"))
                    Exit Sub
                End If
            End If

            querySql = "select * from 设置_铜厚度 where 版类='基本流程'"
            dt = g_Data.GetDataTable(querySql)
            If dt.Rows.Count > 0 Then
                thd = GetNum(dt.Rows(0)("铜厚度"))
                ghd = GetNum(dt.Rows(0)("铬厚度"))
            End If
        End If

    End Sub
    ''' <summary>
    ''' Returns two sets of values. thd2/ghd2 come from the plate-number row, or 0 if there is none.
    ''' thd/ghd come from the plate-class row, falling back to '基本流程'. If both keys are empty, it
    ''' returns at once and leaves all four outputs untouched.
    ''' </summary>
    Public Sub TongHouDu_Query(ByVal banhao As String, ByVal banlei As String, ByRef thd As Double, ByRef thd2 As Double, ByRef ghd As Double, ByRef ghd2 As Double)
        Dim dt As New DataTable
        Dim dt2 As New DataTable
        Dim dt3 As New DataTable
        Dim strsql1 As String = "select * from 设置_铜厚度 where 版号='" & EscapeSqlLiteral(banhao) & "'"
        Dim strsql2 As String = "select * from 设置_铜厚度 where 版类='" & EscapeSqlLiteral(banlei) & "'"


        If banhao = "" And banlei = "" Then Exit Sub
        dt = g_Data.GetDataTable(strsql1)
        dt2 = g_Data.GetDataTable(strsql2)

        '按版号查询
        If dt.Rows.Count > 0 Then
            thd2 = GetNum(dt.Rows(0)("铜厚度"))
            ghd2 = GetNum(dt.Rows(0)("铬厚度"))
        Else
            thd2 = 0
            ghd2 = 0
        End If


        '按版类
        If dt2.Rows.Count > 0 Then
            thd = GetNum(dt2.Rows(0)("铜厚度"))
            ghd = GetNum(dt2.Rows(0)("铬厚度"))
        Else
            ' The fallback row is read without a row-count check, so if no '基本流程' row exists,
            ' Rows(0) raises an exception.
            strsql2 = "select * from 设置_铜厚度 where 版类='基本流程'"
            dt3 = g_Data.GetDataTable(strsql2)
            thd = GetNum(dt3.Rows(0)("铜厚度"))
            ghd = GetNum(dt3.Rows(0)("铬厚度"))
        End If

    End Sub

    ''' <summary>
    ''' Empty workshop and sub-workshop mean getGunNextcj does not filter by position, so every
    ''' listed roll is considered.
    ''' </summary>
    Public Sub CjgunWc(ByVal banhao As String, ByVal xh As String, ByVal cmd As SqlCommand)
        CjgunWc(banhao, xh, "", "", cmd)
    End Sub
    ''' <summary>
    ''' Completes rolls xh at chejian/subcj. It moves each next-workshop group through gunwc and
    ''' writes a history record for it. Afterwards it refreshes the plate's current position and the
    ''' rework flags at roll and plate level, then calls procGw.updateGunInfo.
    ''' </summary>
    Public Sub CjgunWc(ByVal banhao As String, ByVal xh As String, ByVal chejian As String, ByVal subcj As String, ByVal cmd As SqlCommand, Optional ByVal bz As String = "")

        Dim nextCjs() As String = Nothing
        Dim zs As Integer
        Dim rollXhs() As String = Nothing
        Dim nextChejianSx() As Integer = Nothing
        Dim nextChejianBZ() As String = Nothing
        Dim xchejian As String
        Dim handcj As Boolean

        ' One server timestamp is shared by every history record written in this call.
        Dim serverTime As Date = ClsCommon.GetServerTime()



        Dim gw As GunWei = procGw.querygw(banhao, "", "", cmd, "0")

        getGunNextcj(gw, xh, chejian, subcj, rollXhs, nextCjs, nextChejianSx, nextChejianBZ)


        ' getGunNextcj fills its slots in order, so the first empty next workshop marks the end of
        ' the groups.
        For i As Integer = 0 To nextCjs.Length() - 1
            If nextCjs(i) = "" Then Exit For
            gunwc(cmd, banhao, rollXhs(i), chejian, subcj, nextCjs(i), nextChejianSx(i), nextChejianBZ(i))
            '履历
            zs = rollXhs(i).Split(",").Length
            xchejian = chejian
            If Not subcj = "" Then
                xchejian = xchejian & ":" & subcj
            End If

            Dim nchejian As String
            nchejian = nextCjs(i)

            If Not nextChejianBZ(i) = "" Then
                nchejian = nchejian & ":" & nextChejianBZ(i)
            End If

            '记录履历
            Addrecord(banhao, zs, rollXhs(i), xchejian, nchejian, serverTime, bz, cmd)
        Next

        ' Positions are reloaded after the moves. If any roll still sits at chejian/subcj, the
        ' progress table's position is set back to that workshop so the plate still shows where
        ' rolls remain.
        gw = procGw.querygw(banhao, "", "", cmd, "0")
        For i As Integer = 0 To gw.gwcolle.Length - 1
            If gw.gwcolle(i).d = chejian And gw.gwcolle(i).subgw = subcj Then
                handcj = True
                Exit For
            End If
        Next
        If handcj Then
            InitcomposeStr()
            SetTxtValue("辊位置", chejian)
            SetTxtValue("辊位置2", subcj)
            strSql = ComposetoStr("update", "生产_生产进度表", "版号='" & EscapeSqlLiteral(banhao) & "'")

            cmd.CommandText = strSql
            cmd.ExecuteNonQuery()
        End If
        Dim logchejian As String
        If subcj <> "" Then
            logchejian = subcj
        Else
            logchejian = chejian
        End If
        '更新返工标志,清空报返工序
        For i As Integer = 0 To rollXhs.Length - 1
            ' For each moved group, ",<workshop>" is removed from 报返工序, and 返工标志 is set to 1 only
            ' while some pending rework step is left. For example, ",010,030" completed at 030
            ' becomes ",010", so the flag stays 1; ",030" becomes empty, so the flag becomes 0.
            If nextCjs(i) = "" Then
                Continue For
            End If
            ' The escaped roll list "1,3" becomes the IN list ('1','3').
            strSql = "Update 生产_辊位置表 SET 报返工序 = replace(报返工序,','+ '" & EscapeSqlLiteral(logchejian) & "','') " & _
                    " WHERE (版号 = '" & EscapeSqlLiteral(banhao) & "') AND (序号 in ('" & EscapeSqlLiteral(rollXhs(i)).Replace(",", "','") & "'))"
            g_Data.ExecuteNonQuery(cmd, strSql)
            strSql = "Update 生产_辊位置表 SET 返工标志 = case when isnull(报返工序,'')='' then 0 else 1 end " & _
                    "  WHERE (版号 = '" & EscapeSqlLiteral(banhao) & "') AND (序号 in ('" & EscapeSqlLiteral(rollXhs(i)).Replace(",", "','") & "'))"
            g_Data.ExecuteNonQuery(cmd, strSql)
        Next
        ' The plate's rework flag is 1 only if at least one active roll (State 0 or NULL) is still
        ' flagged.
        strSql = "update 生产_生产进度表 set 返工标志=" & _
                 " case when (select count(*) from 生产_辊位置表 where (dbo.[生产_辊位置表].[State] =0 or dbo.[生产_辊位置表].[State] is null) and  版号 ='" & _
                        EscapeSqlLiteral(banhao) & "' and 返工标志=1)>0 then 1 else 0 end" & _
                " WHERE 版号 = '" & EscapeSqlLiteral(banhao) & "'"
        g_Data.ExecuteNonQuery(cmd, strSql)
        procGw.updateGunInfo(cmd, banhao)
    End Sub
    Public Sub CjgunWc2(ByVal banhao As String, ByVal xh As String, ByVal cmd As SqlCommand)
        CjgunWc2(banhao, xh, "", "", cmd)
    End Sub
    ''' <summary>
    ''' Same grouping as CjgunWc, but each group only goes through gunwc2. No history, position or
    ''' rework-flag updates are made here.
    ''' </summary>
    Public Sub CjgunWc2(ByVal banhao As String, ByVal xh As String, ByVal chejian As String, ByVal subcj As String, ByVal cmd As SqlCommand)
        Dim nextCjs() As String = Nothing
        Dim rollXhs() As String = Nothing
        Dim nextChejianSx() As Integer = Nothing
        Dim nextChejianBZ() As String = Nothing

        Dim gw As GunWei = procGw.querygw(banhao, "", "", cmd, "0")

        getGunNextcj(gw, xh, chejian, subcj, rollXhs, nextCjs, nextChejianSx, nextChejianBZ)

        For i As Integer = 0 To nextCjs.Length() - 1
            If nextCjs(i) = "" Then Exit For
            gunwc2(cmd, banhao, rollXhs(i), chejian, subcj, nextCjs(i), nextChejianSx(i), nextChejianBZ(i))
        Next

    End Sub

    ''' <summary>
    ''' Types 1 and 3 return an empty string without querying. Otherwise the stored procedure's last
    ''' result set supplies the name from its first row and first column, and an empty string is
    ''' returned when there is no table or no row.
    ''' </summary>
    Public Function PushBan(ByVal chejian As String, ByVal iType As Integer) As String
        If iType = 1 Or iType = 3 Then Return ""
        Dim versionName As String = ""
        Dim dset As DataSet
        Dim dtab As DataTable
        Dim sqlStr As String

        sqlStr = "HD_sp_Prod_PushBan @p_cj='" & EscapeSqlLiteral(chejian) & "',@p_iType=" & iType
        dset = g_Data.GetDataSet(sqlStr)
        If dset.Tables.Count = 0 Then Return ""
        dtab = dset.Tables(dset.Tables.Count - 1)
        If dtab.Rows.Count = 0 Then Return ""
        versionName = dtab.Rows(0).Item(0)
        Return versionName

    End Function
    Public Sub PushCjgunWc(ByVal banhao As String, ByVal xh As String, ByVal cmd As SqlCommand)
        PushCjgunWc(banhao, xh, "", "", cmd)
    End Sub
    ''' <summary>
    ''' Like CjgunWc, but each group goes through Pushgunwc. History records are written with an
    ''' empty target workshop, and no rework flags or position fields are touched.
    ''' </summary>
    Public Sub PushCjgunWc(ByVal banhao As String, ByVal xh As String, ByVal chejian As String, ByVal subcj As String, ByVal cmd As SqlCommand, Optional ByVal bz As String = "")
        Dim procXHs() As String = Nothing
        Dim nextChejian() As String = Nothing
        Dim nextChejianSx() As Integer = Nothing
        Dim nextChejianBz() As String = Nothing
        Dim xchejian As String
        Dim serverTime As Date = ClsCommon.GetServerTime()

        Dim gw As GunWei = procGw.querygw(banhao, "", "", cmd, "0")

        getGunNextcj(gw, xh, chejian, subcj, procXHs, nextChejian, nextChejianSx, nextChejianBz)


        For i As Integer = 0 To nextChejian.Length - 1
            If nextChejian(i) = "" Then Exit For
            Pushgunwc(cmd, banhao, procXHs(i), chejian, subcj, nextChejian(i), nextChejianSx(i), nextChejianBz(i))
            '履历
            Dim zs As Integer
            zs = procXHs(i).Split(",").Length
            xchejian = chejian
            If Not subcj = "" Then
                xchejian = xchejian & ":" & subcj
            End If

            '备自动返到前处理车间，暂时不记录流程履历
            If xchejian <> "020" Then
                '记录履历
                Addrecord(banhao, zs, procXHs(i), xchejian, "", serverTime, bz, cmd)
            End If

        Next

    End Sub


    ''' <summary>
    ''' Groups the rolls in xhs by the step that follows their current one. The outputs are four
    ''' parallel arrays with slots 0 to 50. Slot k holds comma-joined roll numbers, the next
    ''' workshop, its sequence value and the next sub-step.
    ''' </summary>
    Private Sub getGunNextcj(ByVal gw As GunWei, ByVal xhs As String, ByVal xchejian As String, ByVal xsubcj As String, ByRef xh() As String, ByRef nextChejian() As String, ByRef nextChejianSx() As Integer, ByRef nextsubChejian() As String)
        Dim chejian As String = ""
        Dim nextCj As String
        Dim subcj As String
        Dim sx As Integer
        Dim nextSx As Integer = 0
        Dim i As Integer
        Dim k As Integer
        Dim j As Integer
        Dim subLc() As gongxu = Nothing
        Dim lc() As gongxu = Nothing
        Dim nextSubCj As String
        Const maxXhs As Integer = 50
        ReDim nextChejian(maxXhs)
        ReDim nextsubChejian(maxXhs)

        ' Semicolons count as commas here, so a roll list may use either separator.
        xhs = xhs.Replace(";", ",")
        Dim xhArr() As String = Split(xhs, ",")
        Dim xhg As String

        ReDim xh(maxXhs)


        ReDim nextChejianSx(maxXhs)

        For i = 0 To gw.gwcolle.Length - 1
            xhg = gw.gwcolle(i).xh
            If Array.IndexOf(xhArr, xhg) < 0 Then Continue For
            chejian = gw.gwcolle(i).d
            subcj = gw.gwcolle(i).subgw
            sx = gw.gwcolle(i).gwsx
            ' An empty workshop or sub-workshop filter accepts every position.
            If xchejian <> "" Then
                If chejian <> xchejian Then
                    Continue For
                End If
            End If
            If xsubcj <> "" Then
                If Not xsubcj = subcj Then
                    Continue For
                End If
            End If

            lc = Nothing
            ' A roll's own route takes priority over the plate's route, and rolls with neither are
            ' skipped.
            If Not gw.gwcolle(i).gunLc Is Nothing Then
                lc = gw.gwcolle(i).gunLc
            ElseIf Not gw.gunLc Is Nothing Then
                lc = gw.gunLc
            End If
            If lc Is Nothing Then Continue For

            Dim gwsxCount As Integer = 0
            ' gwsx is the zero-based occurrence of the workshop in the route, for a workshop that
            ' appears more than once. For example, in route A,B,A,C a roll at A with gwsx 1 stops
            ' at j = 2, the second A, so its next step is C.
            For j = 0 To lc.Length - 1
                If lc(j).e = chejian Then
                    If gwsxCount = sx Then Exit For  '有拆版情况,一个车间只算一次
                    gwsxCount = gwsxCount + 1
                End If
            Next

            If j < lc.Length Then
                If lc(j).subgongxu IsNot Nothing Then
                    subLc = lc(j).subgongxu
                    For k = 0 To subLc.Length - 1
                        If subLc(k).e = subcj Then
                            Exit For
                        End If
                    Next

                    ' If the current sub-step is not the last one, the roll stays in the same
                    ' workshop and moves to the next sub-step. Otherwise it moves to the following
                    ' route step and enters that step's first sub-step, if it has any.
                    If k < subLc.Length - 1 Then
                        nextSubCj = subLc(k + 1).e
                        nextCj = chejian
                        nextSx = lc(j).sx
                    Else
                        nextSubCj = ""
                        If lc(j + 1).subgongxu IsNot Nothing Then
                            subLc = lc(j + 1).subgongxu
                        Else
                            subLc = Nothing
                        End If
                        nextCj = lc(j + 1).e
                        nextSx = lc(j + 1).sx
                        If Not subLc Is Nothing Then
                            nextSubCj = subLc(0).e
                        End If

                    End If
                Else
                    '下个车间是普通车间
                    nextSubCj = ""
                    nextSx = 0
                    If lc(j + 1).subgongxu IsNot Nothing Then
                        subLc = lc(j + 1).subgongxu
                    Else
                        subLc = Nothing
                    End If
                    nextCj = lc(j + 1).e
                    nextSx = lc(j + 1).sx
                    If Not subLc Is Nothing Then
                        nextSubCj = subLc(0).e
                    End If
                End If
            Else
                '找不到当前工序, 说明完成的是子工序，还没完成主车间
                nextSubCj = ""
                nextSx = 0
                ' When the workshop is not found, j equals lc.Length, so lc(j - 1) is the route's
                ' last step. That step and its first sub-step become the target.
                If lc(j - 1).subgongxu IsNot Nothing Then
                    subLc = lc(j - 1).subgongxu
                Else
                    subLc = Nothing
                End If
                nextCj = lc(j - 1).e
                nextSx = lc(j - 1).sx
                If Not subLc Is Nothing Then
                    nextSubCj = subLc(0).e
                End If
            End If

            ' Finds the first slot that already has the same next workshop and sub-step, or is
            ' still empty. And binds tighter than Or, and Nothing strings compare equal to "", so
            ' freshly ReDim'd slots count as empty.
            j = 0
            For k = 0 To nextChejian.Length - 1
                '检查工序是否已存在
                If nextChejian(k) = nextCj And nextsubChejian(k) = nextSubCj Or xh(k) = "" Then
                    j = k
                    Exit For
                End If
            Next
            ' The roll number is appended to the chosen slot. A new slot is filled in order, which
            ' lets callers stop at the first empty slot.
            If j < nextChejian.Length Then
                nextChejian(j) = nextCj
                nextsubChejian(j) = nextSubCj
                nextChejianSx(j) = nextSx
                If xh(j) = "" Then
                    xh(j) = gw.gwcolle(i).xh
                Else
                    xh(j) = xh(j) & "," & gw.gwcolle(i).xh
                End If
            End If

        Next

    End Sub

    ''' <summary>
    ''' Doubles single quotes so the value fits inside a quoted SQL literal, and turns Nothing into
    ''' an empty string.
    ''' </summary>
    Private Shared Function EscapeSqlLiteral(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function
End Class
