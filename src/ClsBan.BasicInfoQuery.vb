' Looks up one plate by its number and copies its columns into a struBan value. It reads the
' product record table first and the production progress table second, each filtered to rows whose
' State is 0 or null. Only the first matching row of each table is used, and the progress fields
' are added to the same structure after the product fields. The optional command is used only for
' the progress query; the product query always goes through the single-argument GetDataSet call.
' strSql, ds, dt and drow are not declared in this method, so each call overwrites their values.
Imports TELLEVAN.DataBase
Partial Public Class ClsBan

#Region "信息传递"
    ''' <summary>
    ''' The structure is returned even when neither table has a matching row. In that case it holds
    ''' only the label set below plus default field values.
    ''' </summary>
    Public Function queryBanBasicInfo(ByVal banhao As String, Optional ByVal cmd As SqlClient.SqlCommand = Nothing) As struBan
        Dim banstruct As New struBan
        ' This is set before any lookup, so every returned structure carries this label whether or
        ' not the plate was found.
        banstruct.lb = "修改"
        ' Single quotes in the plate number are doubled, so a value such as A'1 becomes A''1
        ' inside the SQL literal. The State test excludes rows whose State is any nonzero value.
        strSql = "select  * from 生产_产品资料表 where (dbo.[生产_产品资料表].[State] =0 or dbo.[生产_产品资料表].[State] is null) and  版号='" & Replace(banhao, "'", "''") & "' "
        ds = g_Data.GetDataSet(strSql)
        dt = ds.Tables(0)
        ' If several rows match, only the first row in the returned order is read, and the query
        ' has no ORDER BY to fix which row that is.
        If dt.Rows.Count > 0 Then
            drow = dt.Rows(0)
            banstruct.banhao = Tools.GetTxt(drow("版号"))
            ' The value from GetNum goes through CInt, which rounds halves to the nearest even
            ' integer: 2.5 becomes 2 and 3.5 becomes 4. A value outside the Integer range raises
            ' an overflow.
            banstruct.zhshu = CInt(Tools.GetNum(drow("支数")))
            banstruct.xh = Tools.GetTxt(drow("序号"))
            banstruct.yanse = Tools.GetTxt(drow("颜色"))
            banstruct.banlei = Tools.GetTxt(drow!版类)
            banstruct.guilei = Tools.GetTxt(drow!归类)
            banstruct.fenlei = Tools.GetTxt(drow!分类)
            banstruct.pming = Tools.GetTxt(drow!品名)
            banstruct.khming = Tools.GetTxt(drow!客户名称)
            banstruct.shejiren = Tools.GetTxt(drow!接稿人)
            banstruct.shgr = Tools.GetTxt(drow!审稿人)
            banstruct.jshr = Tools.GetTxt(drow!签收人)
            banstruct.hetongbh = Tools.GetTxt(drow!合同编号)
            banstruct.lianxiren = Tools.GetTxt(drow!联系人)
            banstruct.dianhua = Tools.GetTxt(drow!电话)
            banstruct.scb = Tools.GetTxt(drow!市场部)
            banstruct.bsc = Tools.GetTxt(drow!办事处)
            banstruct.ywybh = Tools.GetTxt(drow!业务员编号)
            banstruct.ywy = Tools.GetTxt(drow!业务员)
            banstruct.jgrqi = Tools.GetTxt(drow!接稿日期)
            banstruct.yfrqi = Tools.GetTxt(drow!预付日期)
            banstruct.rukurqi = Tools.GetTxt(drow!入库时间)
            banstruct.fbrqi = Tools.GetTxt(drow!发版时间)
            banstruct.ywtjrqi = Tools.GetTxt(drow!业务提交时间)
            banstruct.jiaohuofs = Tools.GetTxt(drow!交货方式)
            banstruct.yblb = Tools.GetTxt(drow!印版类别)
            banstruct.ccxtzs = Tools.GetTxt(drow!层次线条支数)
            banstruct.daixing = Tools.GetTxt(drow!制袋类型)
            banstruct.yinshufs = Tools.GetTxt(drow!印刷方式)
            banstruct.chengyinwu = Tools.GetTxt(drow!承印物)
            banstruct.youme = Tools.GetTxt(drow!油墨)
            banstruct.shejilx = Tools.GetTxt(drow!设计类型)
            banstruct.shejiren = Tools.GetTxt(drow!设计人)
            banstruct.tiaomabh = Tools.GetTxt(drow!条码编号)
            banstruct.danyuancc = Tools.GetTxt(drow!单元尺寸)
            banstruct.toumingbian = Tools.GetTxt(drow!透明边尺寸)
            banstruct.makexian = Tools.GetTxt(drow!马克线)
            banstruct.zhibanziliao = Tools.GetTxt(drow!制版资料)
            banstruct.diaokeshendu = Tools.GetTxt(drow!雕刻深度)
            ' Numeric columns such as this one are read with GetNum, while the date columns above
            ' are kept as text through GetTxt.
            banstruct.zhangli = Tools.GetNum(drow!涨力)
            banstruct.libian = Tools.GetTxt(drow!离边)
            banstruct.shidiaokuaiwz = Tools.GetTxt(drow!试雕块位置)
            banstruct.beizhu = Tools.GetTxt(drow!备注)
            banstruct.bchang = Tools.GetNum(drow!版长)
            banstruct.zhchang = Tools.GetNum(drow!周长)
            banstruct.dizeng = Tools.GetNum(drow!递增)
            banstruct.zhjing = Tools.GetNum(drow!直径)
            banstruct.bangunly = Tools.GetTxt(drow!版辊来源)
            banstruct.zidailiaozs = Tools.GetTxt(drow!自带料支数)
            banstruct.zidailiaoxh = Tools.GetTxt(drow!自带料序号)
            banstruct.zidailiaowz = Tools.GetTxt(drow!自带料位置)
            banstruct.dutou = Tools.GetTxt(drow!堵头)
            banstruct.jiancao = Tools.GetTxt(drow!键槽)
            banstruct.bihouyq = Tools.GetTxt(drow!壁厚要求)
            banstruct.dongpinghengqy = Tools.GetTxt(drow!动平衡要求)
            banstruct.banleibie = Tools.GetTxt(drow!版辊结构)
            banstruct.tuzhihao = Tools.GetTxt(drow!图纸号)
            banstruct.zuogaoqy = Tools.GetTxt(drow!做稿要求)
            banstruct.diaokeyq = Tools.GetTxt(drow!雕刻要求)
            banstruct.jijiayq = Tools.GetTxt(drow!机加要求)
            banstruct.dutongqy = Tools.GetTxt(drow!镀铜要求)
            banstruct.dugeyq = Tools.GetTxt(drow!镀铬要求)
            banstruct.dayangyq = Tools.GetTxt(drow!打样要求)
            banstruct.fabanyq = Tools.GetTxt(drow!发版要求)
            ' The row and column counts use the same CInt conversion as 支数, so a stored 2.5 is
            ' read as 2.
            banstruct.hengpai = CInt(Tools.GetNum(drow!横排))
            banstruct.shupai = CInt(Tools.GetNum(drow!竖排))
            banstruct.paibancx = Tools.GetNum(drow!排版出血)
            banstruct.chuxueyanse = Tools.GetTxt(drow!出血颜色)
            banstruct.jiancexian = Tools.GetTxt(drow!检测线)
            banstruct.jiancexianwz = Tools.GetTxt(drow!检测线位置)
            banstruct.makexianjl = Tools.GetTxt(drow!马克线距离)
            banstruct.guangdian = Tools.GetTxt(drow!光点)
            banstruct.shidiaokuai = Tools.GetTxt(drow!试雕块)
            banstruct.wufengsm = Tools.GetTxt(drow!四面无缝说明)
            banstruct.paibanneicx = Tools.GetNum(drow!排版内出血)
            banstruct.yblb = Tools.GetTxt(drow!烟包类别)
            ' These columns are converted directly rather than through Tools. A null leaves the
            ' structure's default value in place, while a non-null value that cannot be converted
            ' raises an exception.
            If Not IsDBNull(drow!多品种) Then banstruct.duopinzhong = CDbl(drow!多品种)
            If Not IsDBNull(drow!系列类别) Then banstruct.xilieLb = CStr(drow!系列类别)
            If Not IsDBNull(drow!重制) Then banstruct.chongzhi = CBool(drow!重制)
            If Not IsDBNull(drow!配版) Then banstruct.pb = CBool(drow!配版)
            If Not IsDBNull(drow!菜种版) Then banstruct.czb = CBool(drow!菜种版)
            If Not IsDBNull(drow!接轴) Then banstruct.jiezhou = CBool(drow!接轴)
            banstruct.djbm = Tools.GetTxt(drow!登记部门)

            banstruct.tdyy = Tools.GetTxt(drow!退镀原因)
            banstruct.fgyy = Tools.GetTxt(drow!返工原因)
            banstruct.paibantu = Tools.GetTxt(drow!排版图)
            banstruct.zgfs = Tools.GetTxt(drow!做稿方式)
            banstruct.ztfs = Tools.GetTxt(drow!做图方式)
        End If
        '前道信息显示
        strSql = "select  * from 生产_生产进度表 where (dbo.[生产_生产进度表].[State] =0 or dbo.[生产_生产进度表].[State] is null) and  版号='" & Replace(banhao, "'", "''") & "' "
        ' When a command is supplied, the overload that takes the caller's command runs the
        ' progress query; otherwise the single-argument overload is used, as for the product
        ' query.
        If Not cmd Is Nothing Then
            ds = g_Data.GetDataSet(cmd, strSql)
        Else
            ds = g_Data.GetDataSet(strSql)
        End If

        dt = ds.Tables(0)
        ' This block only adds fields, so the product fields filled above stay intact whether or
        ' not a progress row exists.
        If dt.Rows.Count > 0 Then
            drow = dt.Rows(0)
            banstruct.hg = Tools.GetTxt(drow!画稿)
            banstruct.tx = Tools.GetTxt(drow!图像)
            banstruct.df = Tools.GetTxt(drow!电分)
            banstruct.hgbh = Tools.GetTxt(drow!画稿编号)
            banstruct.txbh = Tools.GetTxt(drow!图像编号)
            banstruct.dfbh = Tools.GetTxt(drow!电分编号)
            banstruct.hgxz = Tools.GetTxt(drow!画稿小组)
            banstruct.txxz = Tools.GetTxt(drow!图像小组)
            banstruct.dfxz = Tools.GetTxt(drow!电分小组)
            banstruct.hgxs = Tools.GetNum(drow!画稿系数)
            banstruct.txxs = Tools.GetNum(drow!图像系数)
            banstruct.dfxs = Tools.GetNum(drow!电分系数)
            banstruct.wjlj = Tools.GetTxt(drow!文件路径)
            '停制
            If Not IsDBNull(drow!停制标志) Then
                banstruct.zt.ktbzhi = CBool(drow!停制标志)
            End If
            ' Each flag is assigned only when its column is non-null, so a null leaves the zt
            ' member's default False.
            If Not IsDBNull(drow!看样标志) Then
                banstruct.zt.kybzhi = CBool(drow!看样标志)
            End If
            If Not IsDBNull(drow!返工标志) Then
                banstruct.zt.fgbzhi = CBool(drow!返工标志)
            End If

            ' The position text is also assigned only for non-null columns, so a null keeps
            ' whatever zt already held rather than GetTxt's result.
            If Not IsDBNull(drow!片位置) Then
                banstruct.zt.pwzhi = Tools.GetTxt(drow!片位置)
            End If
            If Not IsDBNull(drow!辊位置) Then
                banstruct.zt.gwzhi = Tools.GetTxt(drow!辊位置)
            End If
        End If
        ' The returned structure combines fields from whichever of the two queries found a row, or
        ' holds only the label and defaults if neither did.
        Return banstruct
    End Function
#End Region

End Class
