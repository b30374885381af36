' Loads one printing-plate record by its plate number from three SQL tables and gathers it into a
' single struBan value. The product-data table supplies the descriptive, specification and
' process-route fields. The plate-number table supplies a version that becomes BanType. The
' production-progress table supplies operators, positions, flags and the entry, plan and
' completion time of each stage. The three reads run in that fixed order and write into the same
' struBan, so a field filled by a later read replaces the earlier value. Each query's text and
' results pass through strSql, ds, dt and drow, which are not declared here, so every call
' overwrites whatever they held.
Imports System.Data.SqlClient
Imports System.Math
Imports TELLEVAN.DataBase
Imports CSExpressionCalculatorClassLibrary
Partial Public Class ClsBan

#Region "查询版资料"
    ''' <summary>
    ''' Returns a struBan for the given plate number. When cmd is supplied, every query goes through
    ''' the g_Data overloads that take it; otherwise it goes through the overloads that take only
    ''' the SQL text. A plate with no product row still comes back with BanType and any progress
    ''' data filled in, but with banhao set to an empty string.
    ''' </summary>
    Function queryBan(ByVal banhao As String, Optional ByVal cmd As SqlCommand = Nothing) As struBan
        Dim SBan As New struBan
        ' Single quotes are doubled before the plate number is placed inside the quoted SQL
        ' literal, so AB'12 becomes AB''12 and the literal still ends at the closing quote. The
        ' same escaped text is reused in all three queries.
        Dim banhaoSql As String = Replace(banhao, "'", "''")
        ' lb is set to "修改" whether or not a product row is found, so it does not tell an existing
        ' plate from a missing one; banhao is the field that separates the two cases.
        SBan.lb = "修改"
        ' Only rows whose State is 0 or NULL match. A plate whose only product rows carry any
        ' other State is handled exactly like a plate with no product record.
        strSql = "select  * from 生产_产品资料表 where (dbo.[生产_产品资料表].[State] =0 or dbo.[生产_产品资料表].[State] is null) and  版号='" & banhaoSql & "' "
        If cmd Is Nothing Then
            ds = g_Data.GetDataSet(strSql)
        Else
            ds = g_Data.GetDataSet(cmd, strSql)
        End If
        ' Only the first table of the returned data set is read. When several rows match the plate
        ' number, only Rows(0) is used and the rest are ignored.
        dt = ds.Tables(0)
        ' The row-count test is the sole branch point for the product data; every field below
        ' depends on a row having been found.
        If dt.Rows.Count > 0 Then
            drow = dt.Rows(0)
            ' Columns read through GetTxt and GetNum are assigned without an IsDBNull check,
            ' unlike the columns converted directly with CDbl, CStr or CBool further down.
            SBan.banhao = DataBase.Tools.GetTxt(drow("版号"))
            SBan.zhshu = DataBase.Tools.GetNum(drow("支数"))
            SBan.xh = DataBase.Tools.GetTxt(drow("序号"))
            SBan.yanse = DataBase.Tools.GetTxt(drow("颜色"))
            SBan.qsys = DataBase.Tools.GetTxt(drow("起始颜色"))
            SBan.banlei = DataBase.Tools.GetTxt(drow("版类"))
            SBan.guilei = DataBase.Tools.GetTxt(drow("归类"))
            SBan.fenlei = DataBase.Tools.GetTxt(drow("分类"))
            SBan.pming = DataBase.Tools.GetTxt(drow("品名"))
            SBan.khming = DataBase.Tools.GetTxt(drow("客户名称"))
            SBan.shejiren = DataBase.Tools.GetTxt(drow("接稿人"))
            SBan.shgr = DataBase.Tools.GetTxt(drow("审稿人"))
            SBan.jshr = DataBase.Tools.GetTxt(drow("签收人"))
            SBan.hetongbh = DataBase.Tools.GetTxt(drow("合同编号"))
            SBan.lianxiren = DataBase.Tools.GetTxt(drow("联系人"))
            SBan.dianhua = DataBase.Tools.GetTxt(drow("电话"))
            SBan.diaokekuandu = DataBase.Tools.GetTxt(drow("雕刻宽度"))
            SBan.zhuangtai = DataBase.Tools.GetTxt(drow("状态"))
            SBan.scb = DataBase.Tools.GetTxt(drow("市场部"))
            SBan.bsc = DataBase.Tools.GetTxt(drow("办事处"))
            SBan.ywybh = DataBase.Tools.GetTxt(drow("业务员编号"))
            SBan.ywy = DataBase.Tools.GetTxt(drow("业务员"))
            SBan.jgrqi = DataBase.Tools.GetTxt(drow("接稿日期"))
            SBan.yfrqi = DataBase.Tools.GetTxt(drow("预付日期"))
            SBan.rukurqi = DataBase.Tools.GetTxt(drow("入库时间"))
            SBan.fbrqi = DataBase.Tools.GetTxt(drow("发版时间"))
            SBan.ywtjrqi = DataBase.Tools.GetTxt(drow("业务提交时间"))
            SBan.jiaohuofs = DataBase.Tools.GetTxt(drow("交货方式"))
            SBan.yinshualb = DataBase.Tools.GetTxt(drow("印版类别"))
            SBan.ccxtzs = DataBase.Tools.GetTxt(drow("层次线条支数"))
            SBan.daixing = DataBase.Tools.GetTxt(drow("制袋类型"))
            SBan.yinshufs = DataBase.Tools.GetTxt(drow("印刷方式"))
            SBan.chengyinwu = DataBase.Tools.GetTxt(drow("承印物"))
            SBan.youme = DataBase.Tools.GetTxt(drow("油墨"))
            SBan.shejilx = DataBase.Tools.GetTxt(drow("设计类型"))
            SBan.shejiren = DataBase.Tools.GetTxt(drow("设计人"))
            SBan.tiaomabh = DataBase.Tools.GetTxt(drow("条码编号"))
            SBan.danyuancc = DataBase.Tools.GetTxt(drow("单元尺寸"))
            SBan.toumingbian = DataBase.Tools.GetTxt(drow("透明边尺寸"))
            SBan.makexian = DataBase.Tools.GetTxt(drow("马克线"))
            SBan.zhibanziliao = DataBase.Tools.GetTxt(drow("制版资料"))
            SBan.diaokeshendu = DataBase.Tools.GetTxt(drow("雕刻深度"))
            SBan.hg = DataBase.Tools.GetTxt(drow("做稿操作"))
            SBan.tx = DataBase.Tools.GetTxt(drow("图像操作"))
            SBan.df = DataBase.Tools.GetTxt(drow("电分操作"))
            SBan.zhangli = DataBase.Tools.GetNum(drow("涨力"))
            SBan.libian = DataBase.Tools.GetTxt(drow("离边"))
            SBan.shidiaokuaiwz = DataBase.Tools.GetTxt(drow("试雕块位置"))
            SBan.beizhu = DataBase.Tools.GetTxt(drow("备注"))
            SBan.zhenghao = DataBase.Tools.GetTxt(drow("注册证号"))
            SBan.ptbtz = DataBase.Tools.GetNum(drow("是否东莞排版图"))
            SBan.bchang = DataBase.Tools.GetNum(drow("版长"))
            SBan.zhchang = DataBase.Tools.GetNum(drow("周长"))
            SBan.dizeng = DataBase.Tools.GetNum(drow("递增"))
            SBan.zhjing = DataBase.Tools.GetNum(drow("直径"))
            SBan.bangunly = DataBase.Tools.GetTxt(drow("版辊来源"))
            SBan.zidailiaozs = DataBase.Tools.GetTxt(drow("自带料支数"))
            SBan.zidailiaoxh = DataBase.Tools.GetTxt(drow("自带料序号"))
            SBan.zidailiaowz = DataBase.Tools.GetTxt(drow("自带料位置"))
            SBan.dutou = DataBase.Tools.GetTxt(drow("堵头"))
            SBan.jiancao = DataBase.Tools.GetTxt(drow("键槽"))
            SBan.bihouyq = DataBase.Tools.GetTxt(drow("壁厚要求"))
            SBan.dongpinghengqy = DataBase.Tools.GetTxt(drow("动平衡要求"))
            SBan.banleibie = DataBase.Tools.GetTxt(drow("版辊结构"))
            SBan.tuzhihao = DataBase.Tools.GetTxt(drow("图纸号"))
            SBan.zuogaoqy = DataBase.Tools.GetTxt(drow("做稿要求"))
            SBan.diaokeyq = DataBase.Tools.GetTxt(drow("雕刻要求"))
            SBan.jijiayq = DataBase.Tools.GetTxt(drow("机加要求"))
            SBan.dutongqy = DataBase.Tools.GetTxt(drow("镀铜要求"))
            SBan.dugeyq = DataBase.Tools.GetTxt(drow("镀铬要求"))
            SBan.dayangyq = DataBase.Tools.GetTxt(drow("打样要求"))
            SBan.fabanyq = DataBase.Tools.GetTxt(drow("发版要求"))
            SBan.hengpai = DataBase.Tools.GetNum(drow("横排"))
            SBan.shupai = DataBase.Tools.GetNum(drow("竖排"))
            SBan.paibancx = DataBase.Tools.GetNum(drow("排版出血"))
            SBan.chuxueyanse = DataBase.Tools.GetTxt(drow("出血颜色"))
            SBan.jiancexian = DataBase.Tools.GetTxt(drow("检测线"))
            SBan.jiancexianwz = DataBase.Tools.GetTxt(drow("检测线位置"))
            SBan.makexianjl = DataBase.Tools.GetTxt(drow("马克线距离"))
            SBan.guangdian = DataBase.Tools.GetTxt(drow("光点"))
            SBan.shidiaokuai = DataBase.Tools.GetTxt(drow("试雕块"))
            SBan.wufengsm = DataBase.Tools.GetTxt(drow("四面无缝说明"))
            SBan.paibanneicx = DataBase.Tools.GetNum(drow("排版内出血"))
            SBan.yblb = DataBase.Tools.GetTxt(drow("烟包类别"))
            SBan.ztfs = DataBase.Tools.GetNum(drow("做图方式"))
            SBan.zgfs = DataBase.Tools.GetTxt(drow("做稿方式"))
            ' CDbl, CStr and CBool raise InvalidCastException on DBNull, so each of these columns
            ' is guarded. When the column is NULL, the field keeps the default it had in the new
            ' struBan.
            If Not IsDBNull(drow("多品种")) Then
                SBan.duopinzhong = CDbl(drow("多品种"))
            End If
            If Not IsDBNull(drow("系列类别")) Then
                SBan.xilieLb = CStr(drow("系列类别"))
            End If
            ' CBool maps a stored numeric 0 to False and any nonzero value, such as 1, to True. A
            ' NULL column skips the assignment and leaves the field False.
            If Not IsDBNull(drow("重制")) Then
                SBan.chongzhi = CBool(drow("重制"))
            End If
            If Not IsDBNull(drow("配版")) Then
                SBan.pb = CBool(drow("配版"))
            End If
            If Not IsDBNull(drow("菜种版")) Then
                SBan.czb = CBool(drow("菜种版"))
            End If
            If Not IsDBNull(drow("接轴")) Then
                SBan.jiezhou = CBool(drow("接轴"))
            End If
            SBan.djbm = DataBase.Tools.GetTxt(drow("登记部门"))
            SBan.tdyy = DataBase.Tools.GetTxt(drow("退镀原因"))
            SBan.fgyy = DataBase.Tools.GetTxt(drow("返工原因"))
            SBan.paibantu = DataBase.Tools.GetTxt(drow("排版图"))
            ' The twelve process-route columns, one per production stage from image work through
            ' final inspection, are copied into the nested bangongyi member, separate from the
            ' flat operation fields above.
            SBan.bangongyi.tx = DataBase.Tools.GetTxt(drow("图像工艺"))
            SBan.bangongyi.hg = DataBase.Tools.GetTxt(drow("画稿工艺"))
            SBan.bangongyi.pb = DataBase.Tools.GetTxt(drow("拼版工艺"))
            SBan.bangongyi.jj = DataBase.Tools.GetTxt(drow("机加工艺"))
            SBan.bangongyi.dt = DataBase.Tools.GetTxt(drow("镀铜工艺"))
            SBan.bangongyi.ym = DataBase.Tools.GetTxt(drow("研磨工艺"))
            SBan.bangongyi.dd = DataBase.Tools.GetTxt(drow("电雕工艺"))
            SBan.bangongyi.tp = DataBase.Tools.GetTxt(drow("铜抛工艺"))
            SBan.bangongyi.dl = DataBase.Tools.GetTxt(drow("镀铬工艺"))
            SBan.bangongyi.lp = DataBase.Tools.GetTxt(drow("铬抛工艺"))
            SBan.bangongyi.wy = DataBase.Tools.GetTxt(drow("凹样工艺"))
            SBan.bangongyi.zj = DataBase.Tools.GetTxt(drow("总检工艺"))

        Else
            ' With no matching product row, banhao is the only product field written, cleared to
            ' an empty string. Every other field keeps its struBan default, and the version and
            ' progress queries below still run.
            SBan.banhao = ""
        End If
        ' isnull turns a NULL version into 0, so a plate-number row that has no version yields
        ' BanType 0.
        strSql = "select isnull(version,0) from 版号表 where 版号='" & banhaoSql & "' "
        If cmd Is Nothing Then
            ' The scalar result goes through GetNum, the same conversion used for the numeric
            ' product columns.
            SBan.BanType = DataBase.Tools.GetNum(g_Data.GetOneResult(strSql))
        Else
            SBan.BanType = DataBase.Tools.GetNum(g_Data.GetOneResult(cmd, strSql))
        End If
        ' This lookup uses the same State filter but does not depend on the product lookup, so
        ' progress data can be filled in even when banhao was cleared above.
        strSql = "select  * from 生产_生产进度表 where (dbo.[生产_生产进度表].[State] =0 or dbo.[生产_生产进度表].[State] is null) and  版号='" & banhaoSql & "' "
        If cmd Is Nothing Then
            ds = g_Data.GetDataSet(strSql)
        Else
            ds = g_Data.GetDataSet(cmd, strSql)
        End If
        ' dt and drow are reassigned here, so from this point on they refer to the progress row,
        ' not the product row.
        dt = ds.Tables(0)
        If dt.Rows.Count > 0 Then
            drow = dt.Rows(0)
            ' These assignments run after the product-table ones and replace the hg, tx and df
            ' values read from 做稿操作, 图像操作 and 电分操作. The product values therefore survive only for
            ' plates without a progress row.
            SBan.hg = DataBase.Tools.GetTxt(drow("画稿"))
            SBan.tx = DataBase.Tools.GetTxt(drow("图像"))
            SBan.df = DataBase.Tools.GetTxt(drow("电分"))
            SBan.hgbh = DataBase.Tools.GetTxt(drow("画稿编号"))
            SBan.txbh = DataBase.Tools.GetTxt(drow("图像编号"))
            SBan.dfbh = DataBase.Tools.GetTxt(drow("电分编号"))
            SBan.hgxs = DataBase.Tools.GetNum(drow("画稿系数"))
            SBan.txxs = DataBase.Tools.GetNum(drow("图像系数"))
            SBan.dfxs = DataBase.Tools.GetNum(drow("电分系数"))
            SBan.hgxz = DataBase.Tools.GetTxt(drow("画稿小组"))
            SBan.txxz = DataBase.Tools.GetTxt(drow("图像小组"))
            SBan.dfxz = DataBase.Tools.GetTxt(drow("电分小组"))
            ' Position data goes into the nested zt member: piece and roller positions, their
            ' secondary positions, and a numeric sequence for each.
            SBan.zt.pwzhi = DataBase.Tools.GetTxt(drow("片位置"))
            SBan.zt.subpwzhi = DataBase.Tools.GetTxt(drow("片位置2"))
            SBan.zt.gwzhi = DataBase.Tools.GetTxt(drow("辊位置"))
            SBan.zt.subgwzhi = DataBase.Tools.GetTxt(drow("辊位置2"))
            SBan.zt.pwsx = DataBase.Tools.GetNum(drow("片位顺序"))
            SBan.zt.gwsx = DataBase.Tools.GetNum(drow("辊位顺序"))
            ' reprint, allowFaban and JijiaPrint are stored as numbers read through GetNum. The
            ' stop, sample and rework flags just below are Booleans and need explicit NULL guards.
            SBan.zt.reprint = DataBase.Tools.GetNum(drow("重打样标志"))
            SBan.zt.allowFaban = DataBase.Tools.GetNum(drow("允许发版"))
            SBan.zt.JijiaPrint = DataBase.Tools.GetNum(drow("机加是否打印"))
            SBan.DayangReason = DataBase.Tools.GetTxt(drow("重打样原因"))
            SBan.DDBz = DataBase.Tools.GetTxt(drow("电雕备注"))
            ' CBool on DBNull would throw, so a NULL flag is skipped and its zt field stays at its
            ' default of False.
            If Not IsDBNull(drow("停制标志")) Then
                SBan.zt.ktbzhi = CBool(drow("停制标志"))
            End If
            If Not IsDBNull(drow("看样标志")) Then
                SBan.zt.kybzhi = CBool(drow("看样标志"))
            End If
            If Not IsDBNull(drow("返工标志")) Then
                SBan.zt.fgbzhi = CBool(drow("返工标志"))
            End If
            ' From here each workshop stage follows one pattern. Its entry time goes to jincj, its
            ' plan to jh and its completion time to wancheng, each copied with CStr only when the
            ' column is not NULL. A stage whose columns are NULL leaves those fields Nothing, so
            ' callers see stages not yet entered, planned or finished as unset strings rather than
            ' empty text.
            If Not IsDBNull(drow("进料库时间")) Then
                SBan.jincj.lk = CStr(drow("进料库时间"))
            End If
            If Not IsDBNull(drow("料库计划")) Then
                SBan.jh.lkjh = CStr(drow("料库计划"))
            End If
            If Not IsDBNull(drow("料库完成时间")) Then
                SBan.wancheng.lkwc = CStr(drow("料库完成时间"))
            End If
            If Not IsDBNull(drow("进机加工时间")) Then
                SBan.jincj.jj = CStr(drow("进机加工时间"))
            End If
            If Not IsDBNull(drow("机加工计划")) Then
                SBan.jh.jjjh = CStr(drow("机加工计划"))
            End If
            If Not IsDBNull(drow("机加工完成时间")) Then
                SBan.wancheng.jjwc = CStr(drow("机加工完成时间"))
            End If
            If Not IsDBNull(drow("进机加下料时间")) Then
                SBan.jincj.jjxl = CStr(drow("进机加下料时间"))
            End If
            If Not IsDBNull(drow("进机加卷版时间")) Then
                SBan.jincj.jjjb = CStr(drow("进机加卷版时间"))
            End If
            If Not IsDBNull(drow("进机加配堵时间")) Then
                SBan.jincj.jjpd = CStr(drow("进机加配堵时间"))
            End If
            If Not IsDBNull(drow("进机加精车时间")) Then
                SBan.jincj.jjjc = CStr(drow("进机加精车时间"))
            End If
            If Not IsDBNull(drow("进机加磨床时间")) Then
                SBan.jincj.jjmc = CStr(drow("进机加磨床时间"))
            End If
            If Not IsDBNull(drow("进机加辊检时间")) Then
                SBan.jincj.jjgj = CStr(drow("进机加辊检时间"))
            End If
            If Not IsDBNull(drow("进镀铜时间")) Then
                SBan.jincj.dt = CStr(drow("进镀铜时间"))
            End If
            If Not IsDBNull(drow("镀铜计划")) Then
                SBan.jh.dtjh = CStr(drow("镀铜计划"))
            End If
            If Not IsDBNull(drow("镀铜完成时间")) Then
                SBan.wancheng.dtwc = CStr(drow("镀铜完成时间"))
            End If
            If Not IsDBNull(drow("进镀铜工序时间")) Then
                SBan.jincj.dtgx = CStr(drow("进镀铜工序时间"))
            End If
            If Not IsDBNull(drow("镀铜工序计划")) Then
                SBan.jh.dtgxjh = CStr(drow("镀铜工序计划"))
            End If
            If Not IsDBNull(drow("镀铜工序完成时间")) Then
                SBan.wancheng.dtgxwc = CStr(drow("镀铜工序完成时间"))
            End If
            If Not IsDBNull(drow("进研磨时间")) Then
                SBan.jincj.ym = CStr(drow("进研磨时间"))
            End If
            If Not IsDBNull(drow("研磨计划")) Then
                SBan.jh.ymjh = CStr(drow("研磨计划"))
            End If
            If Not IsDBNull(drow("研磨完成时间")) Then
                SBan.wancheng.ymwc = CStr(drow("研磨完成时间"))
            End If
            If Not IsDBNull(drow("进铜抛时间")) Then
                SBan.jincj.tp = CStr(drow("进铜抛时间"))
            End If
            If Not IsDBNull(drow("铜抛计划")) Then
                SBan.jh.tpjh = CStr(drow("铜抛计划"))
            End If
            If Not IsDBNull(drow("铜抛完成时间")) Then
                SBan.wancheng.tpwc = CStr(drow("铜抛完成时间"))
            End If
            If Not IsDBNull(drow("进电雕时间")) Then
                SBan.jincj.dd = CStr(drow("进电雕时间"))
            End If
            If Not IsDBNull(drow("电雕计划")) Then
                SBan.jh.ddjh = CStr(drow("电雕计划"))
            End If
            If Not IsDBNull(drow("电雕完成时间")) Then
                SBan.wancheng.ddwc = CStr(drow("电雕完成时间"))
            End If
            If Not IsDBNull(drow("进光雕时间")) Then
                SBan.jincj.gd = CStr(drow("进光雕时间"))
            End If
            If Not IsDBNull(drow("光雕计划")) Then
                SBan.jh.gdjh = CStr(drow("光雕计划"))
            End If
            If Not IsDBNull(drow("光雕完成时间")) Then
                SBan.wancheng.gdwc = CStr(drow("光雕完成时间"))
            End If
            If Not IsDBNull(drow("进镀铬时间")) Then
                SBan.jincj.dl = CStr(drow("进镀铬时间"))
            End If
            If Not IsDBNull(drow("镀铬计划")) Then
                SBan.jh.dljh = CStr(drow("镀铬计划"))
            End If
            If Not IsDBNull(drow("镀铬完成时间")) Then
                SBan.wancheng.dlwc = CStr(drow("镀铬完成时间"))
            End If
            If Not IsDBNull(drow("进镀铬工序时间")) Then
                SBan.jincj.dlgx = CStr(drow("进镀铬工序时间"))
            End If
            If Not IsDBNull(drow("镀铬工序计划")) Then
                SBan.jh.dlgxjh = CStr(drow("镀铬工序计划"))
            End If
            If Not IsDBNull(drow("镀铬工序完成时间")) Then
                SBan.wancheng.dlgxwc = CStr(drow("镀铬工序完成时间"))
            End If
            If Not IsDBNull(drow("进退铬时间")) Then
                SBan.jincj.tl = CStr(drow("进退铬时间"))
            End If
            If Not IsDBNull(drow("退铬计划")) Then
                SBan.jh.tljh = CStr(drow("退铬计划"))
            End If
            If Not IsDBNull(drow("退铬完成时间")) Then
                SBan.wancheng.tlwc = CStr(drow("退铬完成时间"))
            End If
            If Not IsDBNull(drow("进铬抛时间")) Then
                SBan.jincj.lp = CStr(drow("进铬抛时间"))
            End If
            If Not IsDBNull(drow("铬抛计划")) Then
                SBan.jh.lpjh = CStr(drow("铬抛计划"))
            End If
            If Not IsDBNull(drow("铬抛完成时间")) Then
                SBan.wancheng.lpwc = CStr(drow("铬抛完成时间"))
            End If
            If Not IsDBNull(drow("进凹样时间")) Then
                SBan.jincj.wy = CStr(drow("进凹样时间"))
            End If
            If Not IsDBNull(drow("凹样计划")) Then
                SBan.jh.wyjh = CStr(drow("凹样计划"))
            End If
            If Not IsDBNull(drow("凹样完成时间")) Then
                SBan.wancheng.wywc = CStr(drow("凹样完成时间"))
            End If
            If Not IsDBNull(drow("进总检时间")) Then
                SBan.jincj.zj = CStr(drow("进总检时间"))
            End If
            If Not IsDBNull(drow("总检计划")) Then
                SBan.jh.zjjh = CStr(drow("总检计划"))
            End If
            If Not IsDBNull(drow("总检完成时间")) Then
                SBan.wancheng.zjwc = CStr(drow("总检完成时间"))
            End If
            If Not IsDBNull(drow("进包装时间")) Then
                SBan.jincj.bz = CStr(drow("进包装时间"))
            End If
            If Not IsDBNull(drow("包装计划")) Then
                SBan.jh.bzjh = CStr(drow("包装计划"))
            End If
            If Not IsDBNull(drow("包装完成时间")) Then
                SBan.wancheng.bzwc = CStr(drow("包装完成时间"))
            End If
            If Not IsDBNull(drow("进发版时间")) Then
                SBan.jincj.fb = CStr(drow("进发版时间"))
            End If
            If Not IsDBNull(drow("发版计划")) Then
                SBan.jh.fbjh = CStr(drow("发版计划"))
            End If
            If Not IsDBNull(drow("发版完成时间")) Then
                SBan.wancheng.fbwc = CStr(drow("发版完成时间"))
            End If
            If Not IsDBNull(drow("进包装发版时间")) Then
                SBan.jincj.bzfb = CStr(drow("进包装发版时间"))
            End If
            If Not IsDBNull(drow("包装发版计划")) Then
                SBan.jh.bzfbjh = CStr(drow("包装发版计划"))
            End If
            If Not IsDBNull(drow("包装发版完成时间")) Then
                SBan.wancheng.bzfbwc = CStr(drow("包装发版完成时间"))
            End If
            If Not IsDBNull(drow("进生产工艺部时间")) Then
                SBan.jincj.gj = CStr(drow("进生产工艺部时间"))
            End If
            If Not IsDBNull(drow("生产工艺部计划")) Then
                SBan.jh.gjjh = CStr(drow("生产工艺部计划"))
            End If
            If Not IsDBNull(drow("生产工艺部完成时间")) Then
                SBan.wancheng.gjwc = CStr(drow("生产工艺部完成时间"))
            End If
            If Not IsDBNull(drow("进制作部时间")) Then
                SBan.jincj.zzb = CStr(drow("进制作部时间"))
            End If
            If Not IsDBNull(drow("制作部计划")) Then
                SBan.jh.zzbjh = CStr(drow("制作部计划"))
            End If
            If Not IsDBNull(drow("制作部完成时间")) Then
                SBan.wancheng.zzbwc = CStr(drow("制作部完成时间"))
            End If
            If Not IsDBNull(drow("进画稿时间")) Then
                SBan.jincj.hg = CStr(drow("进画稿时间"))
            End If
            If Not IsDBNull(drow("画稿计划")) Then
                SBan.jh.hgjh = CStr(drow("画稿计划"))
            End If
            If Not IsDBNull(drow("画稿完成时间")) Then
                SBan.wancheng.hgwc = CStr(drow("画稿完成时间"))
            End If
            If Not IsDBNull(drow("进图像时间")) Then
                SBan.jincj.tx = CStr(drow("进图像时间"))
            End If
            If Not IsDBNull(drow("图像计划")) Then
                SBan.jh.txjh = CStr(drow("图像计划"))
            End If
            If Not IsDBNull(drow("图像完成时间")) Then
                SBan.wancheng.txwc = CStr(drow("图像完成时间"))
            End If
            If Not IsDBNull(drow("进电分时间")) Then
                SBan.jincj.df = CStr(drow("进电分时间"))
            End If
            If Not IsDBNull(drow("电分计划")) Then
                SBan.jh.dfjh = CStr(drow("电分计划"))
            End If
            If Not IsDBNull(drow("电分完成时间")) Then
                SBan.wancheng.dfwc = CStr(drow("电分完成时间"))
            End If
            If Not IsDBNull(drow("进拼版时间")) Then
                SBan.jincj.pb = CStr(drow("进拼版时间"))
            End If
            If Not IsDBNull(drow("拼版计划")) Then
                SBan.jh.pbjh = CStr(drow("拼版计划"))
            End If
            If Not IsDBNull(drow("拼版完成时间")) Then
                SBan.wancheng.pbwc = CStr(drow("拼版完成时间"))
            End If
            ' The glue, photo-etching and corrosion stages contribute only plan columns here.
            ' Their entry times are read further down into jincj as gdgj, gdgk and gdfs, and no
            ' completion time is read for any of them.
            If Not IsDBNull(drow("挂胶计划")) Then
                SBan.jh.guajjh = CStr(drow("挂胶计划"))
            End If
            If Not IsDBNull(drow("光刻计划")) Then
                SBan.jh.gkjh = CStr(drow("光刻计划"))
            End If
            If Not IsDBNull(drow("腐蚀计划")) Then
                SBan.jh.fsjh = CStr(drow("腐蚀计划"))
            End If

            If Not IsDBNull(drow("料库计划")) Then
                SBan.jh.lkjh = CStr(drow("料库计划"))
            End If
            ' The six machining sub-step plans go into the Jj…Jh members of jh. Their entry times
            ' were read earlier into the jj-prefixed members of jincj, and no completion columns
            ' are read for them.
            If Not IsDBNull(drow("机加下料计划")) Then
                SBan.jh.JjxlJh = CStr(drow("机加下料计划"))
            End If
            If Not IsDBNull(drow("机加卷版计划")) Then
                SBan.jh.JjjbJh = CStr(drow("机加卷版计划"))
            End If
            If Not IsDBNull(drow("机加配堵计划")) Then
                SBan.jh.JjpdJh = CStr(drow("机加配堵计划"))
            End If
            If Not IsDBNull(drow("机加精车计划")) Then
                SBan.jh.JjjcJh = CStr(drow("机加精车计划"))
            End If
            If Not IsDBNull(drow("机加磨床计划")) Then
                SBan.jh.JjmcJh = CStr(drow("机加磨床计划"))
            End If
            If Not IsDBNull(drow("机加辊检计划")) Then
                SBan.jh.JjgjJh = CStr(drow("机加辊检计划"))
            End If
            ' These entry times, for photo-etching, corrosion, glue, plate repair and piece
            ' inspection, have no matching completion column read in this method.
            If Not IsDBNull(drow("进光刻时间")) Then
                SBan.jincj.gdgk = CStr(drow("进光刻时间"))
            End If
            If Not IsDBNull(drow("进腐蚀时间")) Then
                SBan.jincj.gdfs = CStr(drow("进腐蚀时间"))
            End If
            If Not IsDBNull(drow("进挂胶时间")) Then
                SBan.jincj.gdgj = CStr(drow("进挂胶时间"))
            End If
            If Not IsDBNull(drow("进修版时间")) Then
                SBan.jincj.dlxb = CStr(drow("进修版时间"))
            End If
            If Not IsDBNull(drow("进片检时间")) Then
                SBan.jincj.pj = CStr(drow("进片检时间"))
            End If
        End If

        ' Assigning to the function name sets the return value. Callers receive whatever the three
        ' reads filled in, and a missing plate raises no error; it shows up only as an empty
        ' banhao and default fields.
        queryBan = SBan
    End Function
#End Region


End Class
