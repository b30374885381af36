' Saves a plate record and builds file names for it from the database. isImage reads a flag from
' 生产_产品资料主表. save writes the record inside the caller's SqlCommand in one of two modes, chosen by
' ban.lb: "修改" updates the two product tables and the per-position sizes, and "创建" inserts them
' and seeds 版号表, 生产_生产进度表, the roller positions and their thicknesses. Both modes clear 版号临时表 at
' the end. computeConvert supplies the conversion factor that save multiplies into 折合支数.
' GetBanFile and GetUnitFile only read data; they build names from a stored procedure and from
' PRDIFL rows.
Imports TELLEVAN.DataBase

Partial Public Class ClsBan

    Public Function isImage(ByVal bh As String) As Boolean
        Dim dt As DataTable
        Dim Str As String

        ' The result is False when no product row exists; ISNULL turns a null flag into 0, so
        ' CBool never sees DBNull.
        isImage = False
        Str = "SELECT isnull(是否有图像,0) FROM 生产_产品资料主表 WHERE (版号 = '" & Replace(bh, "'", "''") & "')"
        dt = g_Data.GetDataTable(Str)
        If dt.Rows.Count > 0 Then
            isImage = CBool(dt.Rows(0).Item(0))
        End If
    End Function
    Public Sub save(ByVal cmd As Data.SqlClient.SqlCommand, ByVal ban As struBan)
        Dim i As Integer
        Dim llccArr(), chccArr() As String
        Dim xh2 As String, xhArr() As String
        Dim dtb As DataTable, dt2 As DataTable
        Dim DianDuCha As Double '铜厚
        Dim CrJH As Double '铬厚
        Dim tmpSp() As String, tmpSp2() As String
        Dim strXH As String, ii As Integer, jj As Integer

        ' The column builder in Tools is shared state, so it is reset here and again before each
        ' later table; values left over from an earlier statement would otherwise leak into the
        ' next one.
        Call Tools.InitcomposeStr()
        Call Tools.SetTxtValue("版号", ban.banhao)
        ' Full-width commas and semicolons become ASCII, because the later code splits xh on ","
        ' and ";" both for the size updates and for the 序号 filter.
        ban.xh = ban.xh.Replace("，", ",")
        ban.xh = ban.xh.Replace("；", ";")

        ban.yanse = ban.yanse.Replace("，", ",")
        ban.yanse = ban.yanse.Replace("；", ";")
        Call Tools.SetTxtValue("系列活版号", ban.xiliehuo)
        If Not (ban.banlei Is Nothing) Then
            ' Only the text before the first "-" is kept, for example "A-B" becomes "A". This
            ' trimmed value is also what 版号表 receives and what the thickness lookup matches on.
            ban.banlei = ban.banlei.Split("-"c)(0)
        End If
        Call Tools.SetTxtValue("版类", ban.banlei)
        Call Tools.SetTxtValue("分类", ban.fenlei)
        Call Tools.SetNumValue("支数", ban.zhshu)
        ' The Double factor is rounded by CInt, which uses banker's rounding, before it is
        ' multiplied by the count. For example, factor 1.5 and zhshu 4 give 2 × 4 = 8, while
        ' factor 2.5 also rounds to 2.
        Call Tools.SetNumValue("折合支数", CInt(Me.computeConvert(cmd, ban)) * ban.zhshu)
        Call Tools.SetTxtValue("序号", ban.xh)
        Call Tools.SetTxtValue("颜色", ban.yanse)
        Call Tools.SetTxtValue("起始颜色", ban.qsys)
        Call Tools.SetTxtValue("工艺", ban.gongyi)
        Call Tools.SetTxtValue("雕刻工艺", ban.diaokegongyi)
        Call Tools.SetTxtValue("品名", ban.pming)
        Call Tools.SetTxtValue("客户名称", ban.khming)
        Call Tools.SetTxtValue("归类", ban.guilei)
        Call Tools.SetTxtValue("市场部", ban.scb)
        Call Tools.SetTxtValue("办事处", ban.bsc)
        Call Tools.SetTxtValue("业务员编号", ban.ywybh)
        Call Tools.SetTxtValue("业务员", ban.ywy)
        Call Tools.SetTxtValue("合同编号", ban.hetongbh)

        ' Date fields are added only when non-empty, so a blank value never reaches the statement
        ' for these columns.
        If ban.jgrqi <> "" Then Call Tools.SetTxtValue("接稿日期", ban.jgrqi)
        If ban.yfrqi <> "" Then Call Tools.SetTxtValue("预付日期", ban.yfrqi)
        If ban.rukurqi <> "" Then Call Tools.SetTxtValue("入库时间", ban.rukurqi)

        Call Tools.SetTxtValue("交货方式", ban.jiaohuofs)
        Call Tools.SetTxtValue("印版类别", ban.yinshualb)
        Call Tools.SetTxtValue("层次线条支数", ban.ccxtzs)
        Call Tools.SetTxtValue("制袋类型", ban.daixing)
        Call Tools.SetTxtValue("印刷方式", ban.yinshufs)
        Call Tools.SetTxtValue("承印物", ban.chengyinwu)
        Call Tools.SetTxtValue("油墨", ban.youme)
        Call Tools.SetTxtValue("设计类型", ban.shejilx)
        Call Tools.SetTxtValue("设计人", ban.shejiren)
        Call Tools.SetTxtValue("条码编号", ban.tiaomabh)
        Call Tools.SetTxtValue("单元尺寸", ban.danyuancc)
        Call Tools.SetTxtValue("透明边尺寸", ban.toumingbian)
        Call Tools.SetTxtValue("马克线", ban.makexian)
        Call Tools.SetTxtValue("制版资料", ban.zhibanziliao)
        Call Tools.SetNumValue("版长", ban.bchang)
        Call Tools.SetNumValue("周长", ban.zhchang)
        Call Tools.SetNumValue("递增", ban.dizeng)
        Call Tools.SetNumValue("直径", ban.zhjing)
        Call Tools.SetTxtValue("版辊来源", ban.bangunly)
        Call Tools.SetTxtValue("自带料支数", ban.zidailiaozs)
        Call Tools.SetTxtValue("自带料序号", ban.zidailiaoxh)
        Call Tools.SetTxtValue("自带料位置", ban.zidailiaowz)
        Call Tools.SetTxtValue("堵头", ban.dutou)
        Call Tools.SetTxtValue("键槽", ban.jiancao)
        Call Tools.SetTxtValue("壁厚要求", ban.bihouyq)
        Call Tools.SetTxtValue("动平衡要求", ban.dongpinghengqy)
        Call Tools.SetTxtValue("版辊结构", ban.banleibie)
        Call Tools.SetTxtValue("接稿人", ban.shejiren)
        Call Tools.SetTxtValue("审稿人", ban.shgr)
        Call Tools.SetTxtValue("签收人", ban.jshr)
        Call Tools.SetTxtValue("图纸号", ban.tuzhihao)
        Call Tools.SetTxtValue("做稿要求", ban.zuogaoqy)
        Call Tools.SetTxtValue("雕刻要求", ban.diaokeyq)
        Call Tools.SetTxtValue("机加要求", ban.jijiayq)
        Call Tools.SetTxtValue("镀铜要求", ban.dutongqy)
        Call Tools.SetTxtValue("镀铬要求", ban.dugeyq)
        Call Tools.SetTxtValue("打样要求", ban.dayangyq)
        Call Tools.SetTxtValue("发版要求", ban.fabanyq)
        Call Tools.SetNumValue("横排", ban.hengpai)
        Call Tools.SetNumValue("竖排", ban.shupai)
        Call Tools.SetNumValue("排版出血", ban.paibancx)
        Call Tools.SetTxtValue("排版出血2", ban.paibancx1)
        Call Tools.SetTxtValue("出血颜色", ban.chuxueyanse)
        Call Tools.SetTxtValue("检测线", ban.jiancexian)
        Call Tools.SetTxtValue("光点出血2", ban.guangdian1)
        Call Tools.SetTxtValue("检测线位置", ban.jiancexianwz)
        Call Tools.SetTxtValue("检测线宽度", ban.jcxkuandu1)
        Call Tools.SetTxtValue("马克线距离", ban.makexianjl)
        Call Tools.SetTxtValue("光点", ban.guangdian)
        Call Tools.SetTxtValue("试雕块", ban.shidiaokuai)
        Call Tools.SetTxtValue("四面无缝说明", ban.wufengsm)
        Call Tools.SetNumValue("排版内出血", ban.paibanneicx)
        Call Tools.SetTxtValue("烟包类别", ban.yblb)
        Call Tools.SetValue("配版", ban.pb)
        Call Tools.SetValue("菜种版", ban.czb)
        Call Tools.SetValue("重制", ban.chongzhi)

        Call Tools.SetNumValue("多品种", ban.duopinzhong)
        Call Tools.SetTxtValue("系列类别", Tools.GetTxt(ban.xilieLb))
        Call Tools.SetValue("接轴", ban.jiezhou)
        Call Tools.SetTxtValue("登记部门", ban.djbm)
        Call Tools.SetTxtValue("退镀原因", ban.tdyy)
        Call Tools.SetTxtValue("返工原因", ban.fgyy)
        Call Tools.SetTxtValue("排版图", ban.paibantu)

        Call Tools.SetTxtValue("联系人", ban.lianxiren)
        Call Tools.SetTxtValue("电话", ban.dianhua)
        ' A null depth is turned into "" because the same value is later passed to creatGw.
        If ban.diaokeshendu Is Nothing Then ban.diaokeshendu = ""
        Call Tools.SetTxtValue("雕刻深度", ban.diaokeshendu)
        Call Tools.SetTxtValue("雕刻宽度", ban.diaokekuandu)
        Call Tools.SetTxtValue("注册证号", ban.zhenghao)
        Call Tools.SetNumValue("涨力", ban.zhangli)
        Call Tools.SetNumValue("离边", ban.libian)
        ' The ordering value depends on the first character of 版号: "512" gives 1, "3A" gives 3,
        ' and "A12" gives 2. The bracket list also contains ",", so a leading comma matches the
        ' first case as well.
        If ban.banhao Like "[1,2,3]*" Then
            Call Tools.SetNumValue("版类顺序", 3)
        ElseIf ban.banhao Like "[4,5,8]*" Then
            Call Tools.SetNumValue("版类顺序", 1)
        Else
            Call Tools.SetNumValue("版类顺序", 2)
        End If

        ' On creation the process columns start as copies of the matching requirement texts.
        If ban.lb = "创建" Then
            Call Tools.SetTxtValue("画稿工艺", ban.zuogaoqy)
            Call Tools.SetTxtValue("电雕工艺", ban.diaokeyq)
            Call Tools.SetTxtValue("机加工艺", ban.jijiayq)
            Call Tools.SetTxtValue("镀铜工艺", ban.dutongqy)
            Call Tools.SetTxtValue("镀铬工艺", ban.dugeyq)
            Call Tools.SetTxtValue("凹样工艺", ban.dayangyq)
            Call Tools.SetTxtValue("总检工艺", ban.fabanyq)
        End If


        If ban.lb = "创建" Then
            ' ComposetoStr turns the values set since InitcomposeStr into an insert, or into an
            ' update filtered by the given condition; the same values go to both product tables.
            strSql = Tools.ComposetoStr("insert", "生产_产品资料表", "")
        End If
        If ban.lb = "修改" Then
            strSql = Tools.ComposetoStr("update", "生产_产品资料表", "版号='" & Replace(ban.banhao, "'", "''") & "'")
        End If
        g_Data.ExecuteNonQuery(cmd, strSql)

        If ban.lb = "创建" Then
            strSql = Tools.ComposetoStr("insert", "生产_产品资料主表", "")
        End If
        If ban.lb = "修改" Then
            strSql = Tools.ComposetoStr("update", "生产_产品资料主表", "版号='" & Replace(ban.banhao, "'", "''") & "'")
        End If
        g_Data.ExecuteNonQuery(cmd, strSql)

        ' Sizes are written per position only in modify mode and only when both lists are
        ' non-empty. The three lists are matched by index, so chcc and xh need at least as many
        ' entries as llcc. For example, llcc "100,200", chcc "98,198" and xh "1;2" set 序号 '1' to
        ' 100/98 and 序号 '2' to 198.
        If ban.lb = "修改" AndAlso (Tools.GetTxt(ban.llcc) <> "" And Tools.GetTxt(ban.chcc) <> "") Then
            llccArr = ban.llcc.Split(","c)
            chccArr = ban.chcc.Split(","c)
            xh2 = ban.xh
            xh2 = xh2.Replace(";", ",")
            xhArr = xh2.Split(","c)
            For i = 0 To llccArr.Length - 1
                strSql = "update 生产_辊位置表 set 理论尺寸='" & Tools.GetNum(llccArr(i)) & "',成活尺寸='" & Tools.GetNum(chccArr(i)) & "' where 版号='" & Replace(ban.banhao, "'", "''") & "' and 序号='" & Replace(xhArr(i), "'", "''") & "'  "
                g_Data.ExecuteNonQuery(cmd, strSql)
            Next
        End If

        If ban.lb = "创建" Then
            Call Tools.InitcomposeStr()
            Call Tools.SetTxtValue("版号", ban.banhao)
            Call Tools.SetNumValue("支数", ban.zhshu)
            Call Tools.SetTxtValue("版类", ban.banlei)
            Call Tools.SetTxtValue("办事处", ban.bsc)
            Call Tools.SetTxtValue("业务员", ban.ywy)
            Call Tools.SetTxtValue("客户名称", ban.khming)
            Call Tools.SetTxtValue("品名", ban.pming)
            Call Tools.SetTxtValue("接稿时间", ban.sysTime)
            Call Tools.SetNumValue("版长", ban.bchang)
            Call Tools.SetNumValue("周长", ban.zhchang)
            ' For "手机申请" the 版号表 row keyed by 版号 is updated; every other source inserts a new one.
            If ban.bhscfs = "手机申请" Then
                strSql = Tools.ComposetoStr("update", "版号表", "版号='" & Replace(ban.banhao, "'", "''") & "'")
            Else
                strSql = Tools.ComposetoStr("insert", "版号表", "")
            End If
            g_Data.ExecuteNonQuery(cmd, strSql)


            ' A progress row is started with all five flags at 0.
            Call Tools.InitcomposeStr()
            Call Tools.SetTxtValue("版号", ban.banhao)
            Call Tools.SetValue("画稿标志", 0)
            Call Tools.SetValue("图像标志", 0)
            Call Tools.SetValue("停制标志", 0)
            Call Tools.SetValue("返工标志", 0)
            Call Tools.SetValue("看样标志", 0)
            strSql = Tools.ComposetoStr("insert", "生产_生产进度表", "")
            g_Data.ExecuteNonQuery(cmd, strSql)

            ' CDate needs sysTime to be a parseable date. Without one, the exception stops save
            ' before the thickness update.
            procGw.creatGw(cmd, ban.banhao, ban.zhshu, ban.xh, ban.yanse, ban.ddgy, ban.llcc, ban.chcc, "", _
                            ban.diaokeshendu, CDate(ban.sysTime))


            ' Thicknesses come from the row for this 版类, falling back to the '基本流程' row. If
            ' neither row exists, both values stay 0 and 0 is written.
            strSql = "select * from 设置_铜厚度 where 版类='" & Replace(ban.banlei, "'", "''") & "'"
            dtb = g_Data.GetDataTable(cmd, strSql)
            If dtb.Rows.Count <= 0 Then
                strSql = "select * from 设置_铜厚度 where 版类='基本流程'"
                dt2 = g_Data.GetDataTable(cmd, strSql)
                If dt2.Rows.Count > 0 Then
                    DianDuCha = Tools.GetNum(dt2.Rows(0).Item("铜厚度"))
                    CrJH = Tools.GetNum(dt2.Rows(0).Item("铬厚度"))
                End If
            Else
                DianDuCha = Tools.GetNum(dtb.Rows(0).Item("铜厚度"))
                CrJH = Tools.GetNum(dtb.Rows(0).Item("铬厚度"))
            End If

            ' This builds an OR list over every 序号, whichever separator is used. For example,
            ' "1;2,3" gives ( 序号='1' or 序号='2' or 序号='3' ), so every new position of this plate
            ' gets the same thicknesses.
            tmpSp = Split(ban.xh, ",")
            strXH = " ( "
            For ii = 0 To tmpSp.Length - 1
                tmpSp2 = Split(tmpSp(ii), ";")
                For jj = 0 To tmpSp2.Length - 1
                    If jj = 0 And ii = 0 Then
                        strXH = strXH & " 序号='" & Replace(tmpSp2(jj), "'", "''") & "' "
                    Else
                        strXH = strXH & " or 序号='" & Replace(tmpSp2(jj), "'", "''") & "' "
                    End If

                Next jj
            Next ii
            ''''更新铜厚，铬厚
            strXH = strXH & " ) "
            strSql = "update 生产_辊位置表 set 铜厚度=" & (DianDuCha) & ",铬厚度=" & (CrJH) & " where 版号='" & Replace(ban.banhao, "'", "''") & "' and  " & strXH & " "
            g_Data.ExecuteNonQuery(cmd, strSql)
        End If

        ' The temporary row for this 版号 is removed in both modes, after all the other writes on
        ' the same command.
        strSql = "delete  dbo.[版号临时表] where [版号]='" & Replace(ban.banhao, "'", "''") & "'"
        g_Data.ExecuteNonQuery(cmd, strSql)
    End Sub

    ''' <summary>
    ''' 计算辊价折算支数
    ''' </summary>
    Public Function computeConvert(ByVal cmd As Data.SqlClient.SqlCommand, ByVal ban As struBan) As Double
        ' This overload unpacks the struct so the rule lookup can also be called with loose
        ' values.
        Return computeConvert(cmd, ban.fenlei, ban.banlei, ban.guilei, ban.bchang, ban.zhchang)
    End Function
    Public Function computeConvert(ByVal cmd As Data.SqlClient.SqlCommand, ByVal pinzhong As String, ByVal leibie As String, ByVal guilei As String, ByVal bchang As Single, ByVal zhchang As Single) As Double
        Dim rows As DataRow()
        Dim sql As String = "select * from 生产_折算规则表 where 是否启用=1"
        Dim dt As DataTable = g_Data.GetDataTable(cmd, sql)
        Dim s As New CSExpressionCalculatorClassLibrary.Calculator
        Dim strChangBanChang As String, strChangZhouChang As String, strBanChang As String

        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            ' An empty 产品品种, 版辊类别 or 归类 in a rule acts as a wildcard, so general rules and
            ' specific rules are both candidates. The first candidate that passes wins.
            rows = dt.Select("(产品品种='" & pinzhong & "' or 产品品种='') and (版辊类别='" & leibie & "' or 版辊类别='') and (归类='" & guilei & "' or 归类='')")
            If Not rows Is Nothing Then
                Dim i As Integer
                For i = 0 To rows.Length - 1
                    strChangBanChang = ""
                    strChangZhouChang = ""
                    strBanChang = ""
                    If Tools.GetTxt(rows(i)("版长范围")) <> "" Then
                        ' A range is turned into a two-sided test and then evaluated as text by
                        ' the calculator. For example, "800<版长<1200" becomes "800<版长 and 版长<1200",
                        ' and with bchang 900 it is evaluated as "800<900 and 900<1200".
                        strBanChang = Tools.GetTxt(rows(i)("版长范围")).Replace("版长", "版长 and 版长")
                        strChangBanChang = s.Calculate(strBanChang.Replace("版长", bchang))
                    End If

                    If Tools.GetTxt(rows(i)("周长范围")) <> "" Then
                        strBanChang = Tools.GetTxt(rows(i)("周长范围")).Replace("周长", "周长 and 周长")
                        strChangZhouChang = s.Calculate(strBanChang.Replace("周长", zhchang))
                    End If

                    ' A rule passes unless one of its evaluated ranges yields the text "False". An
                    ' empty range leaves "" and so does not reject the rule.
                    If (strChangBanChang <> "False") And (strChangZhouChang <> "False") Then
                        Exit For
                    End If
                Next
                ' When the loop finishes without Exit For, i equals rows.Length; no rule matched,
                ' so the neutral factor 1 is returned.
                If i > rows.Length - 1 Then
                    Return 1
                End If
                Return (Tools.GetNum(rows(i)("折算支数")))
            End If
        End If
        ' A factor of 1 is also returned when no enabled rule exists at all.
        Return 1
    End Function
    Public Shared Function GetBanFile(ByVal banhao As String) As String
        Dim dt As DataTable = New DataTable
        Dim fileName As String = ""
        Dim sql As String

        GetBanFile = ""
        ' The stored procedure is called with @p_MakeFile=2, and 版号 is quoted with its single
        ' quotes doubled.
        sql = "HD_sp_GetPBParameter @p_BanHao='" & Replace(banhao, "'", "''") & "',@p_MakeFile=2"

        Try
            dt = g_Data.GetDataTable(sql)
        Catch ex As Exception
            Return ""
        End Try

        If dt Is Nothing Or dt.Rows.Count = 0 Then
            Return fileName
        End If

        ' The first column of every returned row is appended in row order with no separator. For
        ' example, rows "A" and "B" give "AB".
        For i As Integer = 0 To dt.Rows.Count - 1
            If fileName = "" Then
                fileName = dt.Rows(i).Item(0).ToString
            Else
                fileName = fileName & dt.Rows(i).Item(0).ToString
            End If
        Next


        Return fileName
    End Function

    ''' <summary>
    ''' Same as the overload above, but the query runs on the caller's command.
    ''' </summary>
    Public Shared Function GetBanFile(ByVal cmd As Data.SqlClient.SqlCommand, ByVal banhao As String) As String
        Dim dt As DataTable = New DataTable
        Dim fileName As String = ""
        Dim sql As String

        GetBanFile = ""
        sql = "HD_sp_GetPBParameter @p_BanHao='" & Replace(banhao, "'", "''") & "',@p_MakeFile=2"

        Try
            dt = g_Data.GetDataTable(cmd, sql)
        Catch ex As Exception
            Return ""
        End Try

        If dt Is Nothing Or dt.Rows.Count = 0 Then
            Return fileName
        End If

        For i As Integer = 0 To dt.Rows.Count - 1
            If fileName = "" Then
                fileName = dt.Rows(i).Item(0).ToString
            Else
                fileName = fileName & dt.Rows(i).Item(0).ToString
            End If
        Next

        Return fileName

    End Function

    Public Shared Function GetUnitFile(ByVal banhao As String) As String
        Dim dtIFL, dtUnit, dtBH As DataTable
        Dim sql As String
        Dim rowsSK, rowsBH As DataRow()

        GetUnitFile = ""

        ' Only PRDIFL rows for this 版号 whose IFL18 is null or 0 are used. dtBH lists the distinct
        ' IFL09 values, dtIFL maps IFL07 1 to 'H', 2 to 'B' and anything else to '0', and dtUnit
        ' keeps the rows with IFL07 greater than 2.
        sql = "select distinct IFL09 from PRDIFL where IFL02= '" & Replace(banhao, "'", "''") & "' and isnull(IFL18,0)=0"
        dtBH = g_Data.GetDataTable(sql)

        sql = "select distinct IFL09,(case when IFL07=1 then 'H' when IFL07=2 then 'B' else '0' end) as IFL07,IFL07 as 顺序 from PRDIFL where IFL02= '" & Replace(banhao, "'", "''") & "' and isnull(IFL18,0)=0 order by IFL09,顺序"
        dtIFL = g_Data.GetDataTable(sql)

        sql = "select * from PRDIFL where IFL02= '" & Replace(banhao, "'", "''") & "' and isnull(IFL18,0)=0 and IFL07>2"
        dtUnit = g_Data.GetDataTable(sql)

        ' With no matching rows, the name is just the 版号.
        If dtIFL.Rows.Count = 0 Then
            GetUnitFile = banhao
        Else
            For i As Integer = 0 To dtBH.Rows.Count - 1
                Dim iflXH = dtBH.Rows(i).Item("IFL09").ToString
                ' For each IFL09 value, rowsSK holds its H/B rows in IFL07 order, and rowsBH holds
                ' its rows with IFL07 above 2.
                rowsSK = dtIFL.Select("IFL09 = '" & iflXH & "' and IFL07 <> '0'", "顺序")
                rowsBH = dtUnit.Select("IFL09 = '" & iflXH & "'")
                ' Each H/B row adds 版号+IFL09+letter to the comma-separated list. An empty IFL09
                ' drops out of the name.
                If rowsSK.Length <> 0 Then
                    For j As Integer = 0 To rowsSK.Length - 1
                        If GetUnitFile = "" Then
                            If iflXH = "" Then
                                GetUnitFile = banhao & rowsSK(j).Item("IFL07")
                            Else
                                GetUnitFile = banhao & iflXH & rowsSK(j).Item("IFL07")
                            End If
                        Else
                            If iflXH = "" Then
                                GetUnitFile = GetUnitFile & "," & banhao & rowsSK(j).Item("IFL07")
                            Else
                                GetUnitFile = GetUnitFile & "," & banhao & iflXH & rowsSK(j).Item("IFL07")
                            End If

                        End If
                    Next
                End If

                ' The plain 版号+IFL09 name is added when the value has no H/B rows, or when it also
                ' has rows with IFL07 above 2. For example, 版号 "X" with IFL09 "1" and IFL07 values
                ' 1 and 3 gives "X1H,X1".
                If rowsSK.Length = 0 OrElse rowsBH.Length <> 0 Then
                    If GetUnitFile = "" Then
                        If iflXH = "" Then
                            GetUnitFile = banhao
                        Else
                            GetUnitFile = banhao & iflXH
                        End If
                    Else
                        If iflXH = "" Then
                            GetUnitFile = GetUnitFile & "," & banhao
                        Else
                            GetUnitFile = GetUnitFile & "," & banhao & iflXH
                        End If

                    End If

                End If
            Next i
        End If


        ' A non-empty result from GetTSUnitFile adds one more entry, 版号+"BJ", at the end of the
        ' list.
        If GetTSUnitFile(banhao) <> "" Then
            If GetUnitFile = "" Then
                GetUnitFile = banhao & "BJ"
            Else
                GetUnitFile = GetUnitFile & "," & banhao & "BJ"
            End If

        End If
    End Function


End Class
