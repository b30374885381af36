' Builds one struBan record for a plate number (版号) by reading up to three tables in a fixed
' order. First it reads the product master table in the plate's history database, then the
' production progress table, then, only when the master row's layout flag is set, the pre-layout
' file table. Later reads overwrite fields that earlier reads filled: hg, tx and df come first
' from the master row and then from the progress row, and dgPbt is read first from the master row
' and then from the pre-layout row. strSql, dt, drow and g_Data are not declared in the method, so
' each query replaces whatever those variables held before.
Option Strict Off
Option Explicit On

Imports TELLEVAN.DataBase

Partial Public Class ClsBan
    ''' <summary>
    ''' Returns the plate's combined master, progress and pre-layout data. banhao is put into each
    ''' SQL string with single quotes doubled, so a value such as A'1 is matched literally as A'1.
    ''' If no active master row exists, the result has an empty banhao, but the progress and
    ''' pre-layout steps still run.
    ''' </summary>
    Public Function queryBanQc(ByVal banhao As String) As struBan

        Dim strHistoryDBName As String
        Dim dbTemp As String
        Dim str As String
        ' Every field starts at its type's default, so any column skipped below leaves that
        ' default: Nothing, 0 or False.
        Dim banTemp As New struBan

        ' The history database name is derived from the plate number itself. Both the master query
        ' and the progress-table lookup depend on it.
        strHistoryDBName = ClsCommon.getHistoryDBName(banhao)

        ' lb is set before any lookup, so even a not-found result carries "修改".
        banTemp.lb = "修改"

        '从产品资料主表中取出版号信息
        strSql = "select  * from " & strHistoryDBName & ".dbo.生产_产品资料主表 where 版号='" & Replace(banhao, "'", "''") & "' And (" & "[State] =0 or [State] is null" & ")"
        ' The query keeps only rows whose State is 0 or NULL, so rows with any other State are
        ' ignored.
        dt = g_Data.GetDataTable(strSql)
        ' Only the first returned row is used. The query has no ORDER BY, so if several active
        ' rows share a plate number, which one is used depends on the database.
        If dt.Rows.Count > 0 Then
            drow = dt.Rows(0)
            banTemp.banhao = Tools.GetTxt(drow.Item("版号"))
            ' CInt rounds a fractional stored count, with halves going to the nearest even number:
            ' 2.5 becomes 2 and 3.5 becomes 4.
            banTemp.zhshu = CInt(Tools.GetNum(drow.Item("支数")))
            banTemp.xh = Tools.GetTxt(drow.Item("序号"))
            banTemp.yanse = Tools.GetTxt(drow.Item("颜色"))
            banTemp.qsys = Tools.GetTxt(drow.Item("起始颜色"))

            banTemp.banlei = Tools.GetTxt(drow.Item("版类"))
            banTemp.guilei = Tools.GetTxt(drow.Item("归类"))
            banTemp.fenlei = Tools.GetTxt(drow.Item("分类"))
            banTemp.pming = Tools.GetTxt(drow.Item("品名"))
            banTemp.khming = Tools.GetTxt(drow.Item("客户名称"))

            ' shejiren is assigned again from 设计人 further down, so the 接稿人 value does not survive
            ' in the returned record.
            banTemp.shejiren = Tools.GetTxt(drow.Item("接稿人"))
            banTemp.shgr = Tools.GetTxt(drow.Item("审稿人"))
            banTemp.jshr = Tools.GetTxt(drow.Item("签收人"))

            banTemp.hetongbh = Tools.GetTxt(drow.Item("合同编号"))
            banTemp.lianxiren = Tools.GetTxt(drow.Item("联系人"))
            banTemp.dianhua = Tools.GetTxt(drow.Item("电话"))
            banTemp.zhuangtai = Tools.GetTxt(drow.Item("状态"))
            banTemp.diaokekuandu = Tools.GetTxt(drow.Item("雕刻宽度"))
            banTemp.scb = Tools.GetTxt(drow.Item("市场部"))
            banTemp.bsc = Tools.GetTxt(drow.Item("办事处"))
            banTemp.ywybh = Tools.GetTxt(drow.Item("业务员编号"))
            banTemp.ywy = Tools.GetTxt(drow.Item("业务员"))

            ' Date-like columns are read as text through GetTxt, so callers receive strings, not
            ' dates.
            banTemp.jgrqi = Tools.GetTxt(drow.Item("接稿日期"))
            banTemp.yfrqi = Tools.GetTxt(drow.Item("预付日期"))
            banTemp.rukurqi = Tools.GetTxt(drow.Item("入库时间"))
            banTemp.fbrqi = Tools.GetTxt(drow.Item("发版时间"))
            banTemp.ywtjrqi = Tools.GetTxt(drow.Item("业务提交时间"))

            banTemp.jiaohuofs = Tools.GetTxt(drow.Item("交货方式"))
            banTemp.yinshualb = Tools.GetTxt(drow.Item("印版类别"))
            banTemp.ccxtzs = Tools.GetTxt(drow.Item("层次线条支数"))
            banTemp.daixing = Tools.GetTxt(drow.Item("制袋类型"))
            banTemp.yinshufs = Tools.GetTxt(drow.Item("印刷方式"))
            banTemp.chengyinwu = Tools.GetTxt(drow.Item("承印物"))
            banTemp.youme = Tools.GetTxt(drow.Item("油墨"))

            banTemp.shejilx = Tools.GetTxt(drow.Item("设计类型"))
            banTemp.shejiren = Tools.GetTxt(drow.Item("设计人"))
            banTemp.tiaomabh = Tools.GetTxt(drow.Item("条码编号"))

            banTemp.danyuancc = Tools.GetTxt(drow.Item("单元尺寸"))
            banTemp.toumingbian = Tools.GetTxt(drow.Item("透明边尺寸"))
            banTemp.makexian = Tools.GetTxt(drow.Item("马克线"))
            banTemp.zhibanziliao = Tools.GetTxt(drow.Item("制版资料"))
            banTemp.diaokeshendu = Tools.GetTxt(drow.Item("雕刻深度"))
            ' zhangli, like the size fields below, is read as a number through GetNum, not as
            ' text.
            banTemp.zhangli = Tools.GetNum(drow.Item("涨力"))
            banTemp.libian = Tools.GetTxt(drow.Item("离边"))

            banTemp.shidiaokuaiwz = Tools.GetTxt(drow.Item("试雕块位置"))
            banTemp.beizhu = Tools.GetTxt(drow.Item("备注"))
            banTemp.zhenghao = Tools.GetTxt(drow.Item("注册证号"))

            ' Any nonzero flag value means True. The binary layout image is only read when the
            ' flag is set, so dgPbt stays Nothing when the flag is 0 or missing.
            banTemp.ptbtz = (Tools.GetNum(drow.Item("是否东莞排版图")) <> 0)
            If banTemp.ptbtz Then
                banTemp.dgPbt = CType(drow.Item("东莞排版图"), Byte())
            End If

            ' Length, circumference, increment and diameter are numeric; the roll-source and
            ' self-supplied-material fields after them are text.
            banTemp.bchang = Tools.GetNum(drow.Item("版长"))
            banTemp.zhchang = Tools.GetNum(drow.Item("周长"))
            banTemp.dizeng = Tools.GetNum(drow.Item("递增"))
            banTemp.zhjing = Tools.GetNum(drow.Item("直径"))
            banTemp.bangunly = Tools.GetTxt(drow.Item("版辊来源"))
            banTemp.zidailiaozs = Tools.GetTxt(drow.Item("自带料支数"))
            banTemp.zidailiaoxh = Tools.GetTxt(drow.Item("自带料序号"))
            banTemp.zidailiaowz = Tools.GetTxt(drow.Item("自带料位置"))
            banTemp.dutou = Tools.GetTxt(drow.Item("堵头"))
            banTemp.jiancao = Tools.GetTxt(drow.Item("键槽"))

            banTemp.bihouyq = Tools.GetTxt(drow.Item("壁厚要求"))
            banTemp.dongpinghengqy = Tools.GetTxt(drow.Item("动平衡要求"))
            banTemp.banleibie = Tools.GetTxt(drow.Item("版辊结构"))
            banTemp.tuzhihao = Tools.GetTxt(drow.Item("图纸号"))
            banTemp.zuogaoqy = Tools.GetTxt(drow.Item("做稿要求"))
            banTemp.diaokeyq = Tools.GetTxt(drow.Item("雕刻要求"))
            banTemp.jijiayq = Tools.GetTxt(drow.Item("机加要求"))
            banTemp.dutongqy = Tools.GetTxt(drow.Item("镀铜要求"))
            banTemp.dugeyq = Tools.GetTxt(drow.Item("镀铬要求"))
            banTemp.dayangyq = Tools.GetTxt(drow.Item("打样要求"))
            banTemp.fabanyq = Tools.GetTxt(drow.Item("发版要求"))
            ' hengpai and shupai use the same CInt rounding as the count field, for example 3.5
            ' becomes 4.
            banTemp.hengpai = CInt(Tools.GetNum(drow.Item("横排")))
            banTemp.shupai = CInt(Tools.GetNum(drow.Item("竖排")))
            banTemp.paibancx = Tools.GetNum(drow.Item("排版出血"))
            banTemp.paibancx1 = Tools.GetTxt(drow.Item("排版出血2"))
            banTemp.guangdian1 = Tools.GetTxt(drow.Item("光点出血2"))
            banTemp.jcxkuandu1 = Tools.GetTxt(drow.Item("检测线宽度"))
            banTemp.chuxueyanse = Tools.GetTxt(drow.Item("出血颜色"))
            banTemp.jiancexian = Tools.GetTxt(drow.Item("检测线"))
            banTemp.jiancexianwz = Tools.GetTxt(drow.Item("检测线位置"))
            banTemp.makexianjl = Tools.GetTxt(drow.Item("马克线距离"))
            banTemp.guangdian = Tools.GetTxt(drow.Item("光点"))
            banTemp.shidiaokuai = Tools.GetTxt(drow.Item("试雕块"))
            banTemp.wufengsm = Tools.GetTxt(drow.Item("四面无缝说明"))
            banTemp.paibanneicx = Tools.GetNum(drow.Item("排版内出血"))
            banTemp.yblb = Tools.GetTxt(drow.Item("烟包类别"))
            banTemp.ddgy = Tools.GetTxt(drow.Item("电雕工艺2"))
            ' hg, tx and df take the master table's operation columns here. If a progress row
            ' exists, its 画稿, 图像 and 电分 columns replace them.
            banTemp.hg = Tools.GetTxt(drow.Item("做稿操作"))
            banTemp.tx = Tools.GetTxt(drow.Item("图像操作"))
            banTemp.df = Tools.GetTxt(drow.Item("电分操作"))
            banTemp.zgfs = Tools.GetTxt(drow.Item("做稿方式"))
            banTemp.ztfs = Tools.GetTxt(drow.Item("做图方式"))

            ' These six columns are assigned raw, and only when not NULL. With Option Strict Off
            ' the value is converted implicitly to the field's type. On NULL the field keeps its
            ' default.
            If Not IsDBNull(drow("多品种")) Then banTemp.duopinzhong = drow("多品种")
            If Not IsDBNull(drow("系列类别")) Then banTemp.xilieLb = drow("系列类别")
            If Not IsDBNull(drow("重制")) Then banTemp.chongzhi = drow("重制")
            If Not IsDBNull(drow("配版")) Then banTemp.pb = drow("配版")
            If Not IsDBNull(drow("菜种版")) Then banTemp.czb = drow("菜种版")
            If Not IsDBNull(drow("接轴")) Then banTemp.jiezhou = drow("接轴")

            banTemp.djbm = Tools.GetTxt(drow.Item("登记部门"))
            banTemp.tdyy = Tools.GetTxt(drow.Item("退镀原因"))
            banTemp.fgyy = Tools.GetTxt(drow.Item("返工原因"))
            banTemp.paibantu = Tools.GetTxt(drow.Item("排版图"))

            ' bangongyi holds one process-route text per production step, copied directly from the
            ' matching master columns.
            banTemp.bangongyi.tx = Tools.GetTxt(drow.Item("图像工艺"))
            banTemp.bangongyi.hg = Tools.GetTxt(drow.Item("画稿工艺"))

            banTemp.bangongyi.pb = Tools.GetTxt(drow.Item("拼版工艺"))
            banTemp.bangongyi.jj = Tools.GetTxt(drow.Item("机加工艺"))
            banTemp.bangongyi.dt = Tools.GetTxt(drow.Item("镀铜工艺"))
            banTemp.bangongyi.ym = Tools.GetTxt(drow.Item("研磨工艺"))
            banTemp.bangongyi.dd = Tools.GetTxt(drow.Item("电雕工艺"))
            banTemp.bangongyi.tp = Tools.GetTxt(drow.Item("铜抛工艺"))
            banTemp.bangongyi.dl = Tools.GetTxt(drow.Item("镀铬工艺"))
            banTemp.bangongyi.lp = Tools.GetTxt(drow.Item("铬抛工艺"))
            banTemp.bangongyi.wy = Tools.GetTxt(drow.Item("凹样工艺"))
            banTemp.bangongyi.zj = Tools.GetTxt(drow.Item("总检工艺"))
            banTemp.xiliehuo = Tools.GetTxt(drow.Item("系列活版号"))
        Else
            ' An empty banhao is how callers can tell that no active master row matched.
            banTemp.banhao = ""
        End If

        '从生产进度表中取出版号信息
        dbTemp = ClsCommon.HasDBTable(strHistoryDBName, "生产_生产进度表")
        ' HasDBTable picks the database that holds the progress table, given the history database
        ' name. The same State filter and quote doubling apply as in the master query.
        strSql = "select  * from " & dbTemp & ".dbo.生产_生产进度表 " & "where (" & "[State] =0 or [State] is null" & ") and  版号='" & Replace(banhao, "'", "''") & "' "
        dt = g_Data.GetDataTable(strSql)

        ' This block runs whether or not the master lookup succeeded, so a plate with only a
        ' progress row still gets its schedule data.
        If dt.Rows.Count > 0 Then
            drow = dt.Rows(0)

            banTemp.hg = Tools.GetTxt(drow.Item("画稿"))
            banTemp.tx = Tools.GetTxt(drow.Item("图像"))
            banTemp.df = Tools.GetTxt(drow.Item("电分"))

            ' The coefficient fields are numeric. The team fields after them are text.
            banTemp.hgxs = Tools.GetNum(drow.Item("画稿系数"))
            banTemp.txxs = Tools.GetNum(drow.Item("图像系数"))
            banTemp.dfxs = Tools.GetNum(drow.Item("电分系数"))

            banTemp.hgxz = Tools.GetTxt(drow.Item("画稿小组"))
            banTemp.txxz = Tools.GetTxt(drow.Item("图像小组"))
            banTemp.dfxz = Tools.GetTxt(drow.Item("电分小组"))

            ' zt holds the plate's position data: the film slot, the roll slot and a second roll
            ' slot, plus their numeric order values.
            banTemp.zt.pwzhi = Tools.GetTxt(drow.Item("片位置"))
            banTemp.zt.gwzhi = Tools.GetTxt(drow.Item("辊位置"))
            banTemp.zt.subgwzhi = Tools.GetTxt(drow.Item("辊位置2"))
            ' The order values are rounded by CInt, with halves going to the nearest even number:
            ' 1.5 becomes 2 and 2.5 becomes 2.
            banTemp.zt.pwsx = CInt(Tools.GetNum(drow.Item("片位顺序")))
            banTemp.zt.gwsx = CInt(Tools.GetNum(drow.Item("辊位顺序")))

            ' Any nonzero value sets these Booleans, and 0 or NULL gives False.
            banTemp.zt.reprint = (Tools.GetNum(drow.Item("重打样标志")) <> 0)
            banTemp.zt.allowFaban = (Tools.GetNum(drow.Item("允许发版")) <> 0)
            banTemp.DayangReason = Tools.GetTxt(drow.Item("重打样原因"))
            banTemp.DDBz = Tools.GetTxt(drow.Item("电雕备注"))

            ' The stop, sample and rework flags are copied raw only when not NULL, and are
            ' converted implicitly to the zt field types.
            If Not IsDBNull(drow("停制标志")) Then
                banTemp.zt.ktbzhi = drow("停制标志")
            End If

            If Not IsDBNull(drow("看样标志")) Then
                banTemp.zt.kybzhi = drow("看样标志")
            End If
            If Not IsDBNull(drow("返工标志")) Then
                banTemp.zt.fgbzhi = drow("返工标志")
            End If

            ' For each stage up to 拼版, three columns map into three parallel groups: jincj holds
            ' the entry time, jh the plan and wancheng the completion time. Each is copied only
            ' when not NULL, so a stage not yet reached leaves its fields at their defaults.
            If Not IsDBNull(drow("进料库时间")) Then
                banTemp.jincj.lk = drow("进料库时间")
            End If
            If Not IsDBNull(drow("料库计划")) Then
                banTemp.jh.lkjh = drow("料库计划")
            End If
            If Not IsDBNull(drow("料库完成时间")) Then
                banTemp.wancheng.lkwc = drow("料库完成时间")
            End If

            If Not IsDBNull(drow("进卷版时间")) Then
                banTemp.jincj.jb = drow("进卷版时间")
            End If
            If Not IsDBNull(drow("卷版计划")) Then
                banTemp.jh.jbjh = drow("卷版计划")
            End If
            If Not IsDBNull(drow("卷版完成时间")) Then
                banTemp.wancheng.jbwc = drow("卷版完成时间")
            End If

            If Not IsDBNull(drow("进车床时间")) Then
                banTemp.jincj.chch = drow("进车床时间")
            End If
            If Not IsDBNull(drow("车床计划")) Then
                banTemp.jh.chchjh = drow("车床计划")
            End If
            If Not IsDBNull(drow("车床完成时间")) Then
                banTemp.wancheng.chchwc = drow("车床完成时间")
            End If

            If Not IsDBNull(drow("进磨床时间")) Then
                banTemp.jincj.mch = drow("进磨床时间")
            End If
            If Not IsDBNull(drow("磨床计划")) Then
                banTemp.jh.mchjh = drow("磨床计划")
            End If
            If Not IsDBNull(drow("磨床完成时间")) Then
                banTemp.wancheng.mchwc = drow("磨床完成时间")
            End If

            If Not IsDBNull(drow("进机加工时间")) Then
                banTemp.jincj.jj = drow("进机加工时间")
            End If
            If Not IsDBNull(drow("机加工计划")) Then
                banTemp.jh.jjjh = drow("机加工计划")
            End If
            If Not IsDBNull(drow("机加工完成时间")) Then
                banTemp.wancheng.jjwc = drow("机加工完成时间")
            End If

            If Not IsDBNull(drow("进镀铜时间")) Then
                banTemp.jincj.dt = drow("进镀铜时间")
            End If
            If Not IsDBNull(drow("镀铜计划")) Then
                banTemp.jh.dtjh = drow("镀铜计划")
            End If
            If Not IsDBNull(drow("镀铜完成时间")) Then
                banTemp.wancheng.dtwc = drow("镀铜完成时间")
            End If

            If Not IsDBNull(drow("进镀铜工序时间")) Then
                banTemp.jincj.dtgx = drow("进镀铜工序时间")
            End If
            If Not IsDBNull(drow("镀铜工序计划")) Then
                banTemp.jh.dtgxjh = drow("镀铜工序计划")
            End If
            If Not IsDBNull(drow("镀铜工序完成时间")) Then
                banTemp.wancheng.dtgxwc = drow("镀铜工序完成时间")
            End If

            If Not IsDBNull(drow("进研磨时间")) Then
                banTemp.jincj.ym = drow("进研磨时间")
            End If
            If Not IsDBNull(drow("研磨计划")) Then
                banTemp.jh.ymjh = drow("研磨计划")
            End If
            If Not IsDBNull(drow("研磨完成时间")) Then
                banTemp.wancheng.ymwc = drow("研磨完成时间")
            End If

            If Not IsDBNull(drow("进电雕时间")) Then
                ' CStr converts these values explicitly. Most other stages rely on Option Strict
                ' Off to convert to the field type implicitly.
                banTemp.jincj.dd = CStr(drow("进电雕时间"))
            End If
            If Not IsDBNull(drow("电雕计划")) Then
                banTemp.jh.ddjh = CStr(drow("电雕计划"))
            End If
            If Not IsDBNull(drow("电雕完成时间")) Then
                ' The completion time here is assigned without CStr, unlike the entry and plan
                ' values just above it.
                banTemp.wancheng.ddwc = drow("电雕完成时间")
            End If

            If Not IsDBNull(drow("进光雕时间")) Then
                banTemp.jincj.gd = CStr(drow("进光雕时间"))
            End If
            If Not IsDBNull(drow("光雕计划")) Then
                banTemp.jh.gdjh = CStr(drow("光雕计划"))
            End If
            If Not IsDBNull(drow("光雕完成时间")) Then
                banTemp.wancheng.gdwc = CStr(drow("光雕完成时间"))
            End If

            If Not IsDBNull(drow("进镀铬时间")) Then
                banTemp.jincj.dl = CStr(drow("进镀铬时间"))
            End If
            If Not IsDBNull(drow("镀铬计划")) Then
                banTemp.jh.dljh = CStr(drow("镀铬计划"))
            End If
            If Not IsDBNull(drow("镀铬完成时间")) Then
                banTemp.wancheng.dlwc = drow("镀铬完成时间")
            End If

            If Not IsDBNull(drow("进镀铬工序时间")) Then
                banTemp.jincj.dlgx = drow("进镀铬工序时间")
            End If
            If Not IsDBNull(drow("镀铬工序计划")) Then
                banTemp.jh.dlgxjh = drow("镀铬工序计划")
            End If
            If Not IsDBNull(drow("镀铬工序完成时间")) Then
                banTemp.wancheng.dlgxwc = drow("镀铬工序完成时间")
            End If

            If Not IsDBNull(drow("进凹样时间")) Then
                banTemp.jincj.wy = drow("进凹样时间")
            End If
            If Not IsDBNull(drow("凹样计划")) Then
                banTemp.jh.wyjh = drow("凹样计划")
            End If
            If Not IsDBNull(drow("凹样完成时间")) Then
                banTemp.wancheng.wywc = drow("凹样完成时间")
            End If

            If Not IsDBNull(drow("进总检时间")) Then
                banTemp.jincj.zj = drow("进总检时间")
            End If
            If Not IsDBNull(drow("总检计划")) Then
                banTemp.jh.zjjh = drow("总检计划")
            End If
            If Not IsDBNull(drow("总检完成时间")) Then
                banTemp.wancheng.zjwc = drow("总检完成时间")
            End If

            '检包装时间
            If Not IsDBNull(drow("进包装时间")) Then
                ' Packing, release and the combined packing-release stages follow the same entry,
                ' plan and completion pattern as the earlier stages.
                banTemp.jincj.bz = drow("进包装时间")
            End If
            If Not IsDBNull(drow("包装计划")) Then
                banTemp.jh.bzjh = drow("包装计划")
            End If
            If Not IsDBNull(drow("包装完成时间")) Then
                banTemp.wancheng.bzwc = drow("包装完成时间")
            End If

            '检发版时间
            If Not IsDBNull(drow("进发版时间")) Then
                banTemp.jincj.fb = CStr(drow("进发版时间"))
            End If
            If Not IsDBNull(drow("发版计划")) Then
                banTemp.jh.fbjh = CStr(drow("发版计划"))
            End If
            If Not IsDBNull(drow("发版完成时间")) Then
                banTemp.wancheng.fbwc = drow("发版完成时间")
            End If

            '检包装发版时间
            If Not IsDBNull(drow("进包装发版时间")) Then
                banTemp.jincj.bzfb = drow("进包装发版时间")
            End If
            If Not IsDBNull(drow("包装发版计划")) Then
                banTemp.jh.bzfbjh = drow("包装发版计划")
            End If
            If Not IsDBNull(drow("包装发版完成时间")) Then
                banTemp.wancheng.bzfbwc = drow("包装发版完成时间")
            End If


            '检生产工艺部时间
            If Not IsDBNull(drow("进生产工艺部时间")) Then
                ' The process department and production department stages use gj and zzb names in
                ' all three groups.
                banTemp.jincj.gj = drow("进生产工艺部时间")
            End If
            If Not IsDBNull(drow("生产工艺部计划")) Then
                banTemp.jh.gjjh = drow("生产工艺部计划")
            End If
            If Not IsDBNull(drow("生产工艺部完成时间")) Then
                banTemp.wancheng.gjwc = drow("生产工艺部完成时间")
            End If

            '检制作部时间
            If Not IsDBNull(drow("进制作部时间")) Then
                banTemp.jincj.zzb = drow("进制作部时间")
            End If
            If Not IsDBNull(drow("制作部计划")) Then
                banTemp.jh.zzbjh = drow("制作部计划")
            End If
            If Not IsDBNull(drow("制作部完成时间")) Then
                banTemp.wancheng.zzbwc = drow("制作部完成时间")
            End If

            '检画稿时间
            If Not IsDBNull(drow("进画稿时间")) Then
                ' The drafting, imaging and colour-separation stage times are separate from the
                ' hg, tx and df operation texts set above.
                banTemp.jincj.hg = drow("进画稿时间")
            End If
            If Not IsDBNull(drow("画稿计划")) Then
                banTemp.jh.hgjh = drow("画稿计划")
            End If
            If Not IsDBNull(drow("画稿完成时间")) Then
                banTemp.wancheng.hgwc = drow("画稿完成时间")
            End If

            '检图像时间
            If Not IsDBNull(drow("进图像时间")) Then
                banTemp.jincj.tx = drow("进图像时间")
            End If
            If Not IsDBNull(drow("图像计划")) Then
                banTemp.jh.txjh = drow("图像计划")
            End If
            If Not IsDBNull(drow("图像完成时间")) Then
                banTemp.wancheng.txwc = drow("图像完成时间")
            End If

            '检电分时间
            If Not IsDBNull(drow("进电分时间")) Then
                banTemp.jincj.df = drow("进电分时间")
            End If
            If Not IsDBNull(drow("电分计划")) Then
                banTemp.jh.dfjh = drow("电分计划")
            End If
            If Not IsDBNull(drow("电分完成时间")) Then
                banTemp.wancheng.dfwc = drow("电分完成时间")
            End If

            '检拼版时间
            If Not IsDBNull(drow("进拼版时间")) Then
                banTemp.jincj.pb = drow("进拼版时间")
            End If
            If Not IsDBNull(drow("拼版计划")) Then
                banTemp.jh.pbjh = drow("拼版计划")
            End If
            If Not IsDBNull(drow("拼版完成时间")) Then
                banTemp.wancheng.pbwc = drow("拼版完成时间")
            End If


            '检料库计划
            If Not IsDBNull(drow("料库计划")) Then
                ' This reads 料库计划 a second time. It assigns the same value as the earlier read, so
                ' the result is unchanged.
                banTemp.jh.lkjh = drow("料库计划")
            End If

            '检机加下料计划
            If Not IsDBNull(drow("机加下料计划")) Then
                ' The machining sub-step plans (下料, 卷版, 配堵, 精车, 磨床, 辊检) have only plan times; no
                ' entry or completion columns are read for them.
                banTemp.jh.JjxlJh = drow("机加下料计划")
            End If

            '检机加卷版计划
            If Not IsDBNull(drow("机加卷版计划")) Then
                banTemp.jh.JjjbJh = drow("机加卷版计划")
            End If

            '检机加配堵计划
            If Not IsDBNull(drow("机加配堵计划")) Then
                banTemp.jh.JjpdJh = drow("机加配堵计划")
            End If

            '检机加精车计划
            If Not IsDBNull(drow("机加精车计划")) Then
                banTemp.jh.JjjcJh = drow("机加精车计划")
            End If

            '检机加磨床计划
            If Not IsDBNull(drow("机加磨床计划")) Then
                banTemp.jh.JjmcJh = drow("机加磨床计划")
            End If

            '检机加辊检计划
            If Not IsDBNull(drow("机加辊检计划")) Then
                banTemp.jh.JjgjJh = drow("机加辊检计划")
            End If

            '凸印工艺增加 光刻
            If Not IsDBNull(drow("进光刻时间")) Then
                ' The relief-printing steps (光刻, 腐蚀, 挂胶) and the two steps after them record only
                ' an entry time.
                banTemp.jincj.gdgk = drow("进光刻时间")
            End If
            '凸印工艺增加 腐蚀
            If Not IsDBNull(drow("进腐蚀时间")) Then
                banTemp.jincj.gdfs = drow("进腐蚀时间")
            End If
            '凸印工艺增加 挂胶
            If Not IsDBNull(drow("进挂胶时间")) Then
                banTemp.jincj.gdgj = drow("进挂胶时间")
            End If

            If Not IsDBNull(drow("进修版时间")) Then
                banTemp.jincj.dlxb = drow("进修版时间")
            End If
            If Not IsDBNull(drow("进片检时间")) Then
                banTemp.jincj.pj = drow("进片检时间")
            End If

        End If

        ' These three fields are reset to empty strings, so callers get "" rather than Nothing
        ' when the flag is off or no pre-layout row exists.
        banTemp.CarveWidth = ""
        banTemp.EngraveRemark = ""
        banTemp.ColorInfo = ""
        ' ptbtz comes from the master row. If the master lookup failed, it stays at its default
        ' False and this query is skipped.
        If banTemp.ptbtz Then
            ' The query runs without a database prefix and without a State filter, unlike the two
            ' queries above, so it reads the connection's default database.
            str = "select * from 预排版文件 where 版号='" & Replace(banhao, "'", "''") & "' "
            dt = g_Data.GetDataTable(str)
            If dt.Rows.Count > 0 Then
                banTemp.CarveWidth = Tools.GetTxt(dt.Rows(0).Item("雕宽"))
                banTemp.EngraveRemark = Tools.GetTxt(dt.Rows(0).Item("拼版备注"))
                banTemp.ColorInfo = Tools.GetTxt(dt.Rows(0).Item("颜色信息"))
                ' The four binary columns are cast directly to byte arrays. Only the first
                ' matching row is used.
                banTemp.dgCdm = CType(dt.Rows(0).Item("cdm"), Byte())
                banTemp.dgHtm = CType(dt.Rows(0).Item("htm"), Byte())
                ' The jpg column replaces the 东莞排版图 image read from the master row, so the
                ' pre-layout file's image wins when both exist.
                banTemp.dgPbt = CType(dt.Rows(0).Item("jpg"), Byte())
                banTemp.dgPdf = CType(dt.Rows(0).Item("pdf"), Byte())
            End If
        End If

        ' The result is returned by assigning it to the function name, which returns the filled
        ' record when the function ends.
        queryBanQc = banTemp
    End Function


End Class
