' Builds one CBan2_0 print record for a roller number by running a fixed series of SQL queries
' through g_Data, each against a PRD table filtered on that number, and copying the results into
' fields of the returned object. Single-record sections read only the first row. List sections
' such as materials, colour order, mark lines, detection lines and print pieces turn every row
' into an array element. The culture string decides, for each code-table lookup, whether the base
' text column is used or the column named after the culture, which falls back to the base text
' when null. Later steps depend on earlier ones: the colour-order query feeds the registration
' colour list, and that list is built only when the light-spot flag from PRDIFE equals 1.
Partial Public Class TBan2_0
    ''' <summary>
    ''' 获取版辊的打印信息
    ''' </summary>
    ''' <param name="banhao">版号</param>
    Public Shared Function GetBanPrint(ByVal banhao As String, ByVal cul As String) As CBan2_0
        Dim p As CBan2_0
        Dim index As Integer
        Dim sqlCmd As String = ""
        ' Single quotes are doubled so the roller number can sit inside the '...' string literals
        ' that every query below builds around it.
        banhao = Replace(banhao, "'", "''")
        ' A closing bracket is doubled so the culture name can be placed inside [ ] as a column
        ' identifier in the non-Chinese query branches.
        cul = Replace(cul, "]", "]]")
        p = New CBan2_0
        ' Customer name and salesperson come from correlated subqueries on the company and person
        ' tables, so an unmatched ID gives a null column rather than dropping the row.
        sqlCmd = "select IFB09 as 合同编号,(select cCompName from sb_Company where sysCompID = IFB03) as 客户名称,IFB06 as 电话,(select cFeature3 from sb_Person2_0 where sysPerID = IFB07) as 业务员 from PRDIFB where IFB02='" & banhao & "'"
        Dim tdrp As DataTable = g_Data.GetDataTable(sqlCmd)
        ' Only the first matching row is read; if there are no rows, the contract, customer, phone
        ' and salesperson fields keep whatever CBan2_0 starts with.
        If tdrp IsNot Nothing AndAlso tdrp.Rows.Count <> 0 Then
            Dim rp As DataRow = tdrp.Rows(0)
            p.hetongbh = TELLEVAN.DataBase.Tools.GetTxt(rp.Item("合同编号"))
            p.khming = TELLEVAN.DataBase.Tools.GetTxt(rp.Item("客户名称"))
            p.dianhua = TELLEVAN.DataBase.Tools.GetTxt(rp.Item("电话"))
            p.ywy = TELLEVAN.DataBase.Tools.GetTxt(rp.Item("业务员"))
        End If
        ' The culture comparison ignores case through ToLower. Any culture other than zh-cn reads
        ' the sb_NormalType column named by cul, and isnull falls back to cText, so a culture
        ' column with no translation still shows the Chinese text.
        If cul.ToLower() = "zh-cn" Then
            sqlCmd = "select IFO04 as 接稿日期,IFO09 as 预付日期,(select cText from sb_NormalType where cType='JiaoHuoType' and cCode = IFO12) as 交货方式 from PRDIFO where IFO02='" & banhao & "'"
        Else
            sqlCmd = "select IFO04 as 接稿日期,IFO09 as 预付日期,(select isnull([" & cul & "],cText) from sb_NormalType where cType='JiaoHuoType' and cCode = IFO12) as 交货方式 from PRDIFO where IFO02='" & banhao & "'"
        End If
        Dim tdtFO As DataTable = g_Data.GetDataTable(sqlCmd)
        If tdtFO IsNot Nothing And tdtFO.Rows.Count <> 0 Then
            Dim rpFO As DataRow = tdtFO.Rows(0)
            p.jgrqi = TELLEVAN.DataBase.Tools.GetTxt(rpFO.Item("接稿日期"))
            p.yfrqi = TELLEVAN.DataBase.Tools.GetTxt(rpFO.Item("预付日期"))
            p.jiaohuofs = TELLEVAN.DataBase.Tools.GetTxt(rpFO.Item("交货方式"))
        End If
        ' The product query is assembled piece by piece so that only the five lookup subqueries
        ' differ between the two culture branches, while the product name, ink, barcode and
        ' registration columns stay shared.
        sqlCmd = "select IFA11 as 品名"
        If cul.ToLower() = "zh-cn" Then
            sqlCmd &= ",(select cText from sb_NormalType where cType='zhibanModeWeb' and cCode = IFA06) as 归类"
            sqlCmd &= ",(select cText from sb_NormalType where cType='YinShuaType' and cCode = IFA18) as 印刷类别"
            sqlCmd &= ",(select ZDT04 from dbo.sb_ZhiDai where ZDT01=IFA19) as 制袋类型"
            sqlCmd &= ",(select cText from sb_NormalType where cType='YinShuaMode' and cCode = IFA36) as 印刷方式"
            sqlCmd &= ",(select CYW04 from dbo.sb_ChengYinWu where CYW01=IFA14) as 承印物"
        Else
            sqlCmd &= ",(select isnull([" & cul & "],cText) from sb_NormalType where cType='zhibanModeWeb' and cCode = IFA06) as 归类"
            sqlCmd &= ",(select isnull([" & cul & "],cText) from sb_NormalType where cType='YinShuaType' and cCode = IFA18) as 印刷类别"
            ' The bag-type and substrate lookups fall back to their own text columns, ZDT04 and
            ' CYW04, rather than cText, because they read from separate tables.
            sqlCmd &= ",(select isnull([" & cul & "],ZDT04) from dbo.sb_ZhiDai where ZDT01=IFA19) as 制袋类型"
            sqlCmd &= ",(select isnull([" & cul & "],cText) from sb_NormalType where cType='YinShuaMode' and cCode = IFA36) as 印刷方式"
            sqlCmd &= ",(select isnull([" & cul & "],CYW04) from dbo.sb_ChengYinWu where CYW01=IFA14) as 承印物"
        End If
        sqlCmd &= ",IFA17 as 油墨"
        sqlCmd &= ",IFA32 as 条码编号"
        sqlCmd &= ",IFA33 as 注册证号"
        sqlCmd &= " from PRDIFA where IFA02='" & banhao & "'"
        Dim tdtFA As DataTable = g_Data.GetDataTable(sqlCmd)
        If tdtFA IsNot Nothing And tdtFA.Rows.Count <> 0 Then
            Dim rpFA As DataRow = tdtFA.Rows(0)
            p.pming = TELLEVAN.DataBase.Tools.GetTxt(rpFA.Item("品名"))
            p.guilei = TELLEVAN.DataBase.Tools.GetTxt(rpFA.Item("归类"))
            p.yinshualb = TELLEVAN.DataBase.Tools.GetTxt(rpFA.Item("印刷类别"))
            p.daixing = TELLEVAN.DataBase.Tools.GetTxt(rpFA.Item("制袋类型"))
            p.yinshufs = TELLEVAN.DataBase.Tools.GetTxt(rpFA.Item("印刷方式"))
            p.chengyinwu = TELLEVAN.DataBase.Tools.GetTxt(rpFA.Item("承印物"))
            p.youme = TELLEVAN.DataBase.Tools.GetTxt(rpFA.Item("油墨"))
            p.tiaomabh = TELLEVAN.DataBase.Tools.GetTxt(rpFA.Item("条码编号"))
            p.zhenghao = TELLEVAN.DataBase.Tools.GetTxt(rpFA.Item("注册证号"))
        End If
        sqlCmd = "select IFJ03 as 版长 "
        sqlCmd &= ",IFJ04 as 周长"
        sqlCmd &= ",IFJ07 as 递增"
        sqlCmd &= ",IFJ06 as 支数"
        sqlCmd &= ",IFJ05 as 直径"
        sqlCmd &= ",IFJ08 as 新料支数"
        sqlCmd &= ",IFJ11 as 原辊支数"
        sqlCmd &= ",IFJ14 as 自带料支数"
        sqlCmd &= ",IFJ12 as 原辊序号"
        sqlCmd &= ",IFJ13 as 原辊位置"
        sqlCmd &= ",IFJ15 as 自带料序号"
        sqlCmd &= ",IFJ16 as 自带料位置"
        sqlCmd &= ",IFJ17 as 堵头外径"
        sqlCmd &= ",IFJ18 as 堵头内径"
        sqlCmd &= ",IFJ19 as 堵头厚度"
        sqlCmd &= ",IFJ20 as 堵头斜度"
        sqlCmd &= ",IFJ21 as 是否有键槽"
        sqlCmd &= ",IFJ23 as 键槽宽度"
        sqlCmd &= ",IFJ22 as 键槽高度"
        sqlCmd &= ",IFJ09 as 壁厚要求"
        sqlCmd &= ",IFJ26 as 动平衡要求"
        sqlCmd &= ",IFJ24 as 键类型"
        sqlCmd &= ",IFJ25 as 是否直键"
        If cul.ToLower() = "zh-cn" Then
            ' IFJ27 is cast to varchar(50) so it is compared with cCode as text in the
            ' roller-structure lookup.
            sqlCmd &= ",(select cText from sb_NormalType where cType='BanGunType' and cCode = cast(IFJ27 as varchar(50))) as 版辊结构"
        Else
            sqlCmd &= ",(select isnull([" & cul & "],cText) from sb_NormalType where cType='BanGunType' and cCode = cast(IFJ27 as varchar(50))) as 版辊结构"
        End If
        sqlCmd &= " from PRDIFJ where IFJ02='" & banhao & "'"
        Dim tdtFJ As DataTable = g_Data.GetDataTable(sqlCmd)
        If tdtFJ IsNot Nothing And tdtFJ.Rows.Count <> 0 Then
            Dim rp As DataRow = tdtFJ.Rows(0)
            ' Dimensions and counts go through GetNum and positions and serials through GetTxt,
            ' which matches how the CBan2_0 fields are typed.
            p.bchang = TELLEVAN.DataBase.Tools.GetNum(rp.Item("版长"))
            p.zhchang = TELLEVAN.DataBase.Tools.GetNum(rp.Item("周长"))
            p.dizeng = TELLEVAN.DataBase.Tools.GetNum(rp.Item("递增"))
            p.zhshu = TELLEVAN.DataBase.Tools.GetNum(rp.Item("支数"))
            Dim nfi As New System.Globalization.NumberFormatInfo()
            ' Diameter precision is a configurable number of decimal places read from the
            ' parameter table; when the parameter is missing or blank, isnull and the next line
            ' make it 3.
            Dim sql = "select isnull(参数,'') from [参数表] where 参数名称 = '版辊直径精度'"
            Dim sJingDu As String = g_Data.GetOneResult(sql)
            If sJingDu = "" Then sJingDu = "3"
            nfi.NumberDecimalDigits = TELLEVAN.DataBase.Tools.GetNum(sJingDu)
            Dim fZhiJing As Double = TELLEVAN.DataBase.Tools.GetNum(rp.Item("直径"))
            ' The diameter is rounded by formatting it with "N" and the configured number of
            ' decimals, then parsed back to a number. For example, 123.45678 with precision 3
            ' becomes "123.457", so zhijing is 123.457.
            p.zhijing = TELLEVAN.DataBase.Tools.GetNum(fZhiJing.ToString("N", nfi))
            p.xinliao_zs = TELLEVAN.DataBase.Tools.GetNum(rp.Item("新料支数"))
            p.yuangun_zs = TELLEVAN.DataBase.Tools.GetNum(rp.Item("原辊支数"))
            p.zidailiao_zs = TELLEVAN.DataBase.Tools.GetNum(rp.Item("自带料支数"))
            p.yuangun_xh = TELLEVAN.DataBase.Tools.GetTxt(rp.Item("原辊序号"))
            p.yuangun_wz = TELLEVAN.DataBase.Tools.GetTxt(rp.Item("原辊位置"))
            p.zidailiao_bs = TELLEVAN.DataBase.Tools.GetTxt(rp.Item("自带料序号"))
            p.zidailiao_wz = TELLEVAN.DataBase.Tools.GetTxt(rp.Item("自带料位置"))
            p.dutou_waijing = TELLEVAN.DataBase.Tools.GetNum(rp.Item("堵头外径"))
            p.dutou_neijing = TELLEVAN.DataBase.Tools.GetNum(rp.Item("堵头内径"))
            p.dutou_xiedu = TELLEVAN.DataBase.Tools.GetNum(rp.Item("堵头斜度"))
            p.dutou_houdu = TELLEVAN.DataBase.Tools.GetNum(rp.Item("堵头厚度"))
            '键槽属性
            p.jc = TELLEVAN.DataBase.Tools.GetTxt(rp.Item("是否有键槽"))
            p.jcWidth = TELLEVAN.DataBase.Tools.GetNum(rp.Item("键槽宽度"))
            p.jcheight = TELLEVAN.DataBase.Tools.GetNum(rp.Item("键槽高度"))
            '基材属性
            p.xinliao_gbh = TELLEVAN.DataBase.Tools.GetNum(rp.Item("壁厚要求"))
            p.dongpinghengyq = TELLEVAN.DataBase.Tools.GetTxt(rp.Item("动平衡要求"))
            p.banleibie = TELLEVAN.DataBase.Tools.GetTxt(rp.Item("版辊结构"))
            p.jcsj = False
            p.jcdz = False
            p.jcdy = False
            ' The key type selects at most one of three flags: 1 sets jcsj, 2 sets jcdz and 3 sets
            ' jcdy. Any other value leaves all three False, because they are reset just above.
            If TELLEVAN.DataBase.Tools.GetNum(rp.Item("键类型")) = 1 Then
                p.jcsj = True
            Else
                If TELLEVAN.DataBase.Tools.GetNum(rp.Item("键类型")) = 2 Then
                    p.jcdz = True
                Else
                    If TELLEVAN.DataBase.Tools.GetNum(rp.Item("键类型")) = 3 Then
                        p.jcdy = True
                    End If
                End If
            End If
            ' Only the value 1 counts as having a straight keyway; 0, null or any other number
            ' gives False.
            If TELLEVAN.DataBase.Tools.GetNum(rp.Item("是否直键")) = 1 Then '有直键槽
                p.jczj = True
            Else
                p.jczj = False
            End If
        End If
        sqlCmd = "select IFE03 as 横向,IFE04 as 周向,IFE31 as 涨力,IFEA0 as 排版图,IFE17 as 光点宽度,IFE18 as 光点高度,IFE27 as 托白,IFE16 as 是否有光点,IFE13 as 是否有前马克线,IFE14 as 是否有检测线,IFE15 as 是否有后马克线,IFE38 as 是否有中马克线 from PRDIFE where IFE02='" & banhao & "'"
        Dim tdt As DataTable = g_Data.GetDataTable(sqlCmd)
        If tdt IsNot Nothing And tdt.Rows.Count <> 0 Then
            ' gdDetail is created only when a PRDIFE row exists, and p.gd is assigned only in this
            ' same block, so the light-spot colour handling further down relies on this row having
            ' been found.
            p.gdDetail = New gdDetail
            Dim rp As DataRow = tdt.Rows(0)
            p.dygg_hx = TELLEVAN.DataBase.Tools.GetNum(rp.Item("横向"))
            p.dygg_zx = TELLEVAN.DataBase.Tools.GetNum(rp.Item("周向"))
            p.zhangli = TELLEVAN.DataBase.Tools.GetNum(rp.Item("涨力"))
            p.PaiBanTu = TELLEVAN.DataBase.Tools.GetTxt(rp.Item("排版图"))
            p.gdDetail.width = TELLEVAN.DataBase.Tools.GetNum(rp.Item("光点宽度"))
            p.gdDetail.height = TELLEVAN.DataBase.Tools.GetNum(rp.Item("光点高度"))
            ' A 托白 value of 0 maps to False and every other number maps to True; the same rule is
            ' used for detection lines later.
            If TELLEVAN.DataBase.Tools.GetNum(rp.Item("托白")) = 0 Then
                p.gdDetail.tuobai = False
            Else
                p.gdDetail.tuobai = True
            End If
            ' The light-spot and mark-line flags are stored as numbers, not booleans; p.gd is
            ' later tested for exactly 1.
            p.gd = TELLEVAN.DataBase.Tools.GetNum(rp.Item("是否有光点"))
            p.qmkx = TELLEVAN.DataBase.Tools.GetNum(rp.Item("是否有前马克线"))
            p.jcx = TELLEVAN.DataBase.Tools.GetNum(rp.Item("是否有检测线"))
            p.hmkx = TELLEVAN.DataBase.Tools.GetNum(rp.Item("是否有后马克线"))
            p.zmkx = TELLEVAN.DataBase.Tools.GetNum(rp.Item("是否有中马克线"))
        End If
        '获取工艺
        sqlCmd = "select IFK03 as 做稿要求,IFK04 as 雕刻要求,IFK06 as 机加要求,IFK07 as 镀铜要求,IFK08 as 镀铬要求,IFK05 as 打样要求,IFK09 as 发版要求 from PRDIFK where IFK02='" & banhao & "'"
        tdt = g_Data.GetDataTable(sqlCmd)
        If tdt IsNot Nothing And tdt.Rows.Count <> 0 Then
            Dim rp As DataRow = tdt.Rows(0)
            p.zuogaoyq = TELLEVAN.DataBase.Tools.GetTxt(rp.Item("做稿要求"))
            p.diaokeyq = TELLEVAN.DataBase.Tools.GetTxt(rp.Item("雕刻要求"))
            p.jijiayq = TELLEVAN.DataBase.Tools.GetTxt(rp.Item("机加要求"))
            p.dutongyq = TELLEVAN.DataBase.Tools.GetTxt(rp.Item("镀铜要求"))
            p.dugeyq = TELLEVAN.DataBase.Tools.GetTxt(rp.Item("镀铬要求"))
            p.dayangyq = TELLEVAN.DataBase.Tools.GetTxt(rp.Item("打样要求"))
            p.fabanyq = TELLEVAN.DataBase.Tools.GetTxt(rp.Item("发版要求"))
        End If
        '版辊资料
        If cul.ToLower() = "zh-cn" Then
            sqlCmd = "select (select ZBI04 from sb_ZhiBan where ZBI01=IFC03) as 名称,(select cText from sb_NormalType where cType='ZbzlUnit' and cCode = IFC05) as 单位,IFC06 as 值 from PRDIFC where IFC02='" & banhao & "'"
        Else
            sqlCmd = "select (select isnull([" & cul & "],ZBI04) from sb_ZhiBan where ZBI01=IFC03) as 名称,(select isnull([" & cul & "],cText) from sb_NormalType where cType='ZbzlUnit' and cCode = IFC05) as 单位,IFC06 as 值 from PRDIFC where IFC02='" & banhao & "'"
        End If
        Dim dtC As DataTable = g_Data.GetDataTable(sqlCmd)
        If dtC IsNot Nothing And dtC.Rows.Count <> 0 Then
            ' The materials array is sized to the row count, so its upper bound is Rows.Count - 1.
            ' When there are no rows, the array is never assigned.
            ReDim p.zhibanziliao(dtC.Rows.Count - 1)
            For index = 0 To dtC.Rows.Count - 1
                Dim rp As DataRow = dtC.Rows(index)
                p.zhibanziliao(index) = New ziliao
                p.zhibanziliao(index).name = TELLEVAN.DataBase.Tools.GetTxt(rp.Item("名称"))
                p.zhibanziliao(index).unit = TELLEVAN.DataBase.Tools.GetTxt(rp.Item("单位"))
                p.zhibanziliao(index).num = TELLEVAN.DataBase.Tools.GetNum(rp.Item("值"))
            Next
        End If
        '版面信息
        If cul.ToLower() = "zh-cn" Then
            ' A numeric colour code is looked up in sb_color, and the raw code is kept if no
            ' colour matches. A non-numeric value is used as the colour text directly. Rows are
            ' ordered by IFD04 to fix the colour sequence.
            sqlCmd = "select IFD04,(case when isnumeric(IFD05)=1 then isnull((select COL04 from sb_color where COL01=IFD05),IFD05) else IFD05 end) as 印刷颜色,IFD03 as 序号,IFD07 as 雕刻深度,IFD09 as 共用版号,(select cText from sb_NormalType where cType='YinShuaModeZFWeb' and cCode=IFD08) as 印刷方式,IFD06 as 电雕工艺,IFD13 as 版数 from PRDIFD where IFD02='" & banhao & "' order by IFD04 "
        Else
            sqlCmd = "select IFD04,(case when isnumeric(IFD05)=1 then isnull((select isnull([" & cul & "],COL04) from sb_color where COL01=IFD05),IFD05) else IFD05 end) as 印刷颜色,IFD03 as 序号,IFD07 as 雕刻深度,IFD09 as 共用版号,(select isnull([" & cul & "],cText) from sb_NormalType where cType='YinShuaModeZFWeb' and cCode=IFD08) as 印刷方式,IFD06 as 电雕工艺,IFD13 as 版数 from PRDIFD where IFD02='" & banhao & "' order by IFD04 "
        End If
        Dim dtD As DataTable = g_Data.GetDataTable(sqlCmd)
        If cul.ToLower() = "zh-cn" Then
            ' This distinct query yields one row per IFD04 and colour pair in IFD04 order. Each
            ' such row becomes one SeXu entry, while the full query above supplies that entry's
            ' detail rows.
            sqlCmd = "select distinct IFD04,(case when isnumeric(IFD05)=1 then isnull((select COL04 from sb_color where COL01=IFD05),IFD05) else IFD05 end) as 印刷颜色 from PRDIFD where IFD02='" & banhao & "' order by IFD04 "
        Else
            sqlCmd = "select distinct IFD04,(case when isnumeric(IFD05)=1 then isnull((select isnull([" & cul & "],COL04) from sb_color where COL01=IFD05),IFD05) else IFD05 end) as 印刷颜色 from PRDIFD where IFD02='" & banhao & "' order by IFD04 "
        End If
        Dim dtD1 As DataTable = g_Data.GetDataTable(sqlCmd)
        ReDim p.SeXu(dtD1.Rows.Count - 1)
        Dim ubs As Integer = 0
        For i = 0 To dtD1.Rows.Count - 1
            ubs = 0
            Dim iType As String = dtD1.Rows(i).Item("IFD04").ToString()
            ' The detail rows for this colour are filtered in memory with DataTable.Select,
            ' comparing IFD04 as a quoted string with its quotes doubled.
            Dim dt1 As DataRow() = dtD.Select("IFD04 = '" & iType.Replace("'", "''") & "'")
            p.SeXu(i) = New SeXu()
            p.SeXu(i).yanse = TELLEVAN.DataBase.Tools.GetTxt(dtD1.Rows(i).Item("印刷颜色"))
            Dim xuhao As String = ""
            ' Serial numbers are joined with ";" and plate counts are summed. Engraving depth
            ' comes from the first row only, and the shared plate number, engraving process and
            ' print method are overwritten on each pass, so the last row wins. For example,
            ' serials A1 and A2 with counts 1 and 2 give xh "A1;A2" and bs "3".
            For j = 0 To dt1.Length - 1
                If xuhao = "" Then
                    xuhao = TELLEVAN.DataBase.Tools.GetTxt(dt1(j).Item("序号"))
                Else
                    xuhao &= ";" & TELLEVAN.DataBase.Tools.GetTxt(dt1(j).Item("序号"))
                End If
                If j = 0 Then
                    p.SeXu(i).dksd = TELLEVAN.DataBase.Tools.GetNum(dt1(j).Item("雕刻深度"))
                End If
                p.SeXu(i).gybh = TELLEVAN.DataBase.Tools.GetTxt(dt1(j).Item("共用版号"))
                p.SeXu(i).ddgy = TELLEVAN.DataBase.Tools.GetTxt(dt1(j).Item("电雕工艺"))
                p.SeXu(i).yinshuafsh = TELLEVAN.DataBase.Tools.GetTxt(dt1(j).Item("印刷方式"))
                ubs += TELLEVAN.DataBase.Tools.GetNum(dt1(j).Item("版数"))
            Next
            p.SeXu(i).xh = xuhao
            p.SeXu(i).bs = ubs.ToString
        Next
        '套印-全色处理
        If p.gd = 1 Then
            ' The colour array has one slot more than the colour-order rows. Slot 0 is reserved
            ' for the all-colour entry, and slots 1..n mirror the SeXu colours in the same order.
            ReDim p.gdDetail.color(dtD1.Rows.Count)
            p.gdDetail.color(0) = New cxcolor
            ' Slot 0 is temporarily named "0" during matching, so a PRDIFF row whose colour text
            ' resolves to "0" marks the all-colour slot.
            p.gdDetail.color(0).name = "0"
            For j = 0 To dtD1.Rows.Count - 1
                p.gdDetail.color(j + 1) = New cxcolor
                p.gdDetail.color(j + 1).name = TELLEVAN.DataBase.Tools.GetTxt(dtD1.Rows(j).Item("印刷颜色"))
            Next
            If cul.ToLower() = "zh-cn" Then
                ' Only PRDIFF rows with IFF03 = 4 are read, and their colour text is resolved the
                ' same way as the colour-order colours so the names can be compared directly.
                sqlCmd = "select (case when isnumeric(IFF05)=1 then isnull((select COL04 from sb_color where COL01=IFF05),IFF05) else IFF05 end) as 印刷颜色 from PRDIFF where IFF02 = '" & banhao & "' and IFF03 = 4"
            Else
                sqlCmd = "select (case when isnumeric(IFF05)=1 then isnull((select isnull([" & cul & "],COL04) from sb_color where COL01=IFF05),IFF05) else IFF05 end) as 印刷颜色 from PRDIFF where IFF02 = '" & banhao & "' and IFF03 = 4"
            End If
            Dim dtF001 As DataTable = g_Data.GetDataTable(sqlCmd)
            For i = 0 To dtF001.Rows.Count - 1
                ' Each selected PRDIFF colour sets status on every slot whose name equals it
                ' exactly. Colours that match no slot are ignored.
                For j = 0 To p.gdDetail.color.Length - 1
                    If p.gdDetail.color(j).name = TELLEVAN.DataBase.Tools.GetTxt(dtF001.Rows(i).Item("印刷颜色")) Then
                        p.gdDetail.color(j).status = True
                    End If
                Next
            Next
            ' The display label is applied only after matching, so it never takes part in the name
            ' comparison.
            p.gdDetail.color(0).name = "全色"
        End If
        '前马克
        sqlCmd = "select IFM08,IFM18 from PRDIFM where IFM02 = '" & banhao & "' and IFM03 = 1 order by IFM04"
        Dim dt20 As DataTable = g_Data.GetDataTable(sqlCmd)
        ' When a mark-line type has no rows, its array is never assigned.
        If dt20 IsNot Nothing And dt20.Rows.Count <> 0 Then
            ReDim p.qmkxDetail(dt20.Rows.Count - 1)
            For i = 0 To dt20.Rows.Count - 1
                p.qmkxDetail(i) = New mkxDetail
                p.qmkxDetail(i).posX = TELLEVAN.DataBase.Tools.GetNum(dt20.Rows(i).Item("IFM08"))
                p.qmkxDetail(i).MarkType = TELLEVAN.DataBase.Tools.GetNum(dt20.Rows(i).Item("IFM18"))
            Next
        End If
        '中马克
        sqlCmd = "select IFM08,IFM18 from PRDIFM where IFM02 = '" & banhao & "' and IFM03 = 2 order by IFM04"
        Dim dt30 As DataTable = g_Data.GetDataTable(sqlCmd)
        If dt30 IsNot Nothing And dt30.Rows.Count <> 0 Then
            ReDim p.zmkxDetail(dt30.Rows.Count - 1)
            For i = 0 To dt30.Rows.Count - 1
                p.zmkxDetail(i) = New mkxDetail
                p.zmkxDetail(i).posX = TELLEVAN.DataBase.Tools.GetNum(dt30.Rows(i).Item("IFM08"))
                p.zmkxDetail(i).MarkType = TELLEVAN.DataBase.Tools.GetNum(dt30.Rows(i).Item("IFM18"))
            Next
        End If
        '后马克线
        sqlCmd = "select IFM08,IFM18 from PRDIFM where IFM02 = '" & banhao & "' and IFM03 = 3 order by IFM04"
        Dim dt40 As DataTable = g_Data.GetDataTable(sqlCmd)
        If dt40 IsNot Nothing And dt40.Rows.Count <> 0 Then
            ReDim p.hmkxDetail(dt40.Rows.Count - 1)
            For i = 0 To dt40.Rows.Count - 1
                p.hmkxDetail(i) = New mkxDetail
                p.hmkxDetail(i).posX = TELLEVAN.DataBase.Tools.GetNum(dt40.Rows(i).Item("IFM08"))
                p.hmkxDetail(i).MarkType = TELLEVAN.DataBase.Tools.GetNum(dt40.Rows(i).Item("IFM18"))
            Next
        End If
        '检测线
        If cul.ToLower() = "zh-cn" Then
            ' For detection lines, the width, screen, 托白 flag, colour and position come from
            ' PRDIFR in IFR04 order, and the colour code is resolved through sb_color as in the
            ' colour-order query.
            sqlCmd = "select IFR05,IFR24,IFR27,(case when isnumeric(IFR11)=1 then isnull((select COL04 from sb_color where COL01=IFR11),IFR11) else IFR11 end) as IFR11,IFR06 from PRDIFR where IFR02 = '" & banhao & "' order by IFR04"
        Else
            sqlCmd = "select IFR05,IFR24,IFR27,(case when isnumeric(IFR11)=1 then isnull((select isnull([" & cul & "],COL04) from sb_color where COL01=IFR11),IFR11) else IFR11 end) as IFR11,IFR06 from PRDIFR where IFR02 = '" & banhao & "' order by IFR04"
        End If
        Dim dt102 As DataTable = g_Data.GetDataTable(sqlCmd)
        If dt102 IsNot Nothing And dt102.Rows.Count <> 0 Then
            ReDim p.jcxDetail(dt102.Rows.Count - 1)
            For i = 0 To dt102.Rows.Count - 1
                p.jcxDetail(i) = New jcxDetail
                p.jcxDetail(i).width = TELLEVAN.DataBase.Tools.GetNum(dt102.Rows(i).Item("IFR05"))
                p.jcxDetail(i).color = TELLEVAN.DataBase.Tools.GetTxt(dt102.Rows(i).Item("IFR11"))
                If TELLEVAN.DataBase.Tools.GetNum(dt102.Rows(i).Item("IFR27")) = 0 Then
                    p.jcxDetail(i).tuobai = False
                Else
                    p.jcxDetail(i).tuobai = True
                End If
                p.jcxDetail(i).wangc = TELLEVAN.DataBase.Tools.GetNum(dt102.Rows(i).Item("IFR24"))
                p.jcxDetail(i).posX = TELLEVAN.DataBase.Tools.GetNum(dt102.Rows(i).Item("IFR06"))
            Next
        End If
        '打印件
        sqlCmd = "select IFL04 from PRDIFL where IFL02 = '" & banhao & "' order by IFL03"
        Dim dt50 As DataTable = g_Data.GetDataTable(sqlCmd)
        If dt50 IsNot Nothing And dt50.Rows.Count <> 0 Then
            ReDim p.dy(dt50.Rows.Count - 1)
            For i = 0 To dt50.Rows.Count - 1
                p.dy(i) = New dy
                p.dy(i).unitX = TELLEVAN.DataBase.Tools.GetNum(dt50.Rows(i).Item("IFL04"))
            Next
        End If
        ' The object is always returned, even when no table matched, so callers get a CBan2_0
        ' whose unmatched sections are left at their initial values.
        Return p
    End Function
End Class
