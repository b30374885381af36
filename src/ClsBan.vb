' Keeps the plate-number rules in 生产_版号规则 and saves plates. The shared functions read, insert,
' update and delete rule rows by building SQL text, escaping strings through SqlText and numbers
' through SqlNum, and run it on ModCommonVariable.g_Data. On the instance side, SetPriority
' recomputes the priority of each roll of a plate on the caller's command and writes the highest
' value to PRDIFO. compStr packs a struBan into a positional argument list for
' TELLEVAN_sp_SaveBan. GetOneResultByProcedure binds that list to the procedure's parameter names,
' read from syscolumns, and returns the procedure's return value.
Imports System.Data.SqlClient
Imports System.Globalization
Partial Public Class ClsBan
    ''' <summary>
    ''' Shared instance handed out by getDefInstance. It is created on the first call and reused on
    ''' every later call.
    ''' </summary>
    Private Shared DefInstance As ClsBan
    ''' <summary>
    ''' strSql and dt are scratch fields that SetPriority overwrites on each call.
    ''' GetOneResultByProcedure declares locals with the same names, which hide these fields.
    ''' </summary>
    Dim strSql As String
    Dim ds As DataSet
    Dim dt As DataTable
    Dim drow As DataRow
    Public banhao As String
    Public procLc As New ClsLiuCheng
    Public procJh As New ClsJiHua
    Public procGw As New ClsBanGunWei
    ''' <summary>
    ''' Unlike the other proc fields, procKtzhi has no New, so it stays Nothing until some code
    ''' assigns it.
    ''' </summary>
    Public procKtzhi As ClsKaiTinZhi
    Public proczt As New ClsZt
    Public Shared Function getDefInstance() As ClsBan
        If DefInstance Is Nothing Then
            DefInstance = New ClsBan()
        End If
        getDefInstance = DefInstance
    End Function
    ''' <summary>
    ''' Doubles every single quote so the value can sit inside a '...' SQL literal, for example a'b
    ''' becomes a''b. Callers still supply the surrounding quotes.
    ''' </summary>
    Private Shared Function SqlText(ByVal s As String) As String
        SqlText = Replace(s, "'", "''")
    End Function
    ''' <summary>
    ''' Trims the text and parses it with the invariant culture, then returns either the invariant
    ''' decimal text or the bare word NULL, with no quotes. For example, "1,234.50" gives 1234.50,
    ''' while "" or "abc" gives NULL, so the column is stored as null.
    ''' </summary>
    Private Shared Function SqlNum(ByVal s As String) As String
        Dim d As Decimal
        If Decimal.TryParse(Trim(s), NumberStyles.Number, CultureInfo.InvariantCulture, d) Then
            SqlNum = d.ToString(CultureInfo.InvariantCulture)
        Else
            SqlNum = "NULL"
        End If
    End Function
    '获取版辊类型列表。如果传进来的版辊类别为空，则获取所有的版辊类型列表。如果传进来一个具体的版辊，则获取和它归同一类的这个类所对应的版号列表
    Shared Function getBanlei(ByVal fl As String) As String()
        Dim i As Integer
        Dim banleiList As New ArrayList
        Dim sql As String
        If (fl = "") Then
            sql = "select * from 生产_版号规则"
        Else
            sql = "select * from 生产_版号规则 where 产品品种='" & SqlText(fl) & "'"
        End If
        Dim drobj As SqlDataReader = ModCommonVariable.g_Data.GetDataReader(sql)
        Do While drobj.Read
            banleiList.Add(DataBase.Tools.GetTxt(drobj("版辊类别")))
        Loop
        drobj.Close()
        ' When no rows match, banleiList.Count - 1 is -1, which declares a zero-length array, so
        ' callers get an empty array rather than Nothing.
        Dim banlei(banleiList.Count - 1) As String
        For i = 0 To banleiList.Count - 1
            banlei(i) = banleiList(i)
        Next
        getBanlei = banlei
    End Function
    ''' <summary>
    ''' With an empty fl, returns the top-level categories (上级类别编号 = '') with columns 类别编号 and 类别名称.
    ''' Otherwise, returns the child categories of fl that have a rule row, as 版辊编号 and a label 版辊类别
    ''' built as name_首字符. For example, category name X with 首字符 A gives X_A. The column names
    ''' differ between the two branches, so callers must know which case they asked for.
    ''' </summary>
    Shared Function getBanlei2(ByVal fl As String) As DataTable
        Dim sql As String
        If (fl = "") Then
            sql = "select distinct 类别编号,类别名称  from 生产_品种版类 where 上级类别编号 = ''"
        Else
            sql = "select a.类别编号 as 版辊编号,a.类别名称 + '_'+ b.首字符 as 版辊类别 from 生产_品种版类 a,生产_版号规则 b " & _
                 " where a.类别编号=b.版辊类别 and a.上级类别编号='" & SqlText(fl) & "'"
        End If
        getBanlei2 = ModCommonVariable.g_Data.GetDataTable(sql)
    End Function
    ''' <summary>
    ''' Returns every rule row with the product and plate-type codes resolved to display names
    ''' through 生产_品种版类. Both branches default 计算方式 to 1 and 是否隐藏 to 0.
    ''' </summary>
    Shared Function regularTbl() As DataTable
        Dim sql As String = ""
        ' For any culture other than zh-CN, the name is read from the column named after the
        ' culture (such as [en-US]) and falls back to 类别名称 when that column is null. This branch
        ' defaults 生成方式 to 0 but not 生产能力, while the zh-CN branch does the reverse.
        If (ModCommonVariable.g_CurrentCultureName <> "zh-CN") Then
            sql = " SELECT a.产品品种 as 品种编号, (select top 1 isnull([" & ModCommonVariable.g_CurrentCultureName & "],[类别名称]) from 生产_品种版类 where 类别编号 = a.产品品种) as 产品品种 " & _
                  ", a.版辊类别 as 版辊编号, (select top 1 isnull([" & ModCommonVariable.g_CurrentCultureName & "],[类别名称]) from 生产_品种版类 where 类别编号 = a.版辊类别) as 版辊类别 " & _
                  ", a.首字符, a.版号长度, a.备注, " & _
                  "  isnull(a.生成方式,0) as 生成方式, a.新制周期, a.改版周期,a.重制周期,a.配版周期,a.外返周期,a.退镀周期, a.分摊比例, a.生产能力, a.运输时间, isnull(a.计算方式,1) as 计算方式, a.id,isnull(a.是否隐藏,0) as 是否隐藏," & _
                  "cPCode_SAP SAP品种编号,cPName_SAP SAP品种名称,cBCode_SAP SAP版类编号,cBName_SAP SAP版类名称 " & _
                  "FROM 生产_版号规则 a "
        Else
            sql = " SELECT a.产品品种 as 品种编号, (select 类别名称 from 生产_品种版类 where 类别编号 = a.产品品种) as 产品品种 " & _
                 ", a.版辊类别 as 版辊编号, (select 类别名称 from 生产_品种版类 where 类别编号 = a.版辊类别) as 版辊类别 " & _
                  ", a.首字符, a.版号长度, a.备注, " & _
                  "  a.生成方式, a.新制周期, a.改版周期,a.重制周期,a.配版周期,a.外返周期,a.退镀周期,a.分摊比例,isnull(a.生产能力,0) as 生产能力,a.运输时间,isnull(a.计算方式,1)  as 计算方式,a.id,isnull(a.是否隐藏,0) as 是否隐藏," & _
                  "cPCode_SAP SAP品种编号,cPName_SAP SAP品种名称,cBCode_SAP SAP版类编号,cBName_SAP SAP版类名称 " & _
                 " FROM 生产_版号规则 a "
        End If

        regularTbl = ModCommonVariable.g_Data.GetDataTable(sql)
    End Function
    ''' <summary>
    ''' Inserts a rule with only ten columns set, so every other column takes its database default.
    ''' The remark is sent as N'...' to keep Unicode text. The decimals are formatted with the
    ''' invariant culture, so 2.5 stays 2.5 even where the UI culture writes 2,5.
    ''' </summary>
    Shared Function addRegular(ByVal pinzhong As String, ByVal leibie As String, _
                               ByVal firstChar As String, ByVal theLength As Integer, ByVal theRemark As String, ByVal theState As Integer, ByVal theZhouqix As Decimal, ByVal theZhouqiG As Decimal, _
                               ByVal fentan As Decimal, ByVal yincang As Integer) As Boolean
        Dim sql As String
        sql = "insert into 生产_版号规则 (产品品种,版辊类别,首字符,版号长度,备注,生成方式,新制周期,改版周期,分摊比例,是否隐藏) values ('" & _
              SqlText(pinzhong) & "','" & SqlText(leibie) & "','" & SqlText(firstChar) & "'," & theLength & ",N'" & _
              SqlText(theRemark) & "'," & theState & "," & theZhouqix.ToString(CultureInfo.InvariantCulture) & "," & theZhouqiG.ToString(CultureInfo.InvariantCulture) & "," & _
              fentan.ToString(CultureInfo.InvariantCulture) & "," & yincang & ")"

        addRegular = ModCommonVariable.g_Data.ExecuteNonQuery(sql)
    End Function
    ''' <summary>
    ''' Adds capacity, transport time, calculation method and four further cycles. The cycles arrive
    ''' as strings and pass through SqlNum, so a blank field is stored as NULL. Note that theState
    ''' goes into 生成方式, while the parameter named state goes into 是否隐藏.
    ''' </summary>
    Shared Function addRegular(ByVal pinzhong As String, ByVal leibie As String, ByVal firstChar As String, ByVal theLength As Integer, ByVal theRemark As String, ByVal theState As Integer, ByVal theZhouqix As Decimal, ByVal theZhouqiG As Decimal, ByVal sharePer As Decimal, ByVal state As Integer, ByVal ShengChanNL As Decimal, ByVal YunShuTime As Decimal, ByVal FangShi As Integer, ByVal thezhouqiC As String, ByVal thezhouqiP As String, ByVal thezhouqiW As String, ByVal thezhouqiT As String) As Boolean
        Dim sql As String
        sql = "insert into 生产_版号规则 (产品品种,版辊类别,首字符,版号长度,备注,生成方式,新制周期,改版周期,分摊比例,是否隐藏,生产能力,运输时间,计算方式,重制周期,配版周期,外返周期,退镀周期) values ('" & _
              SqlText(pinzhong) & "','" & SqlText(leibie) & "','" & SqlText(firstChar) & "'," & theLength & ",N'" & _
              SqlText(theRemark) & "'," & theState & "," & theZhouqix.ToString(CultureInfo.InvariantCulture) & "," & theZhouqiG.ToString(CultureInfo.InvariantCulture) & "," & _
              sharePer.ToString(CultureInfo.InvariantCulture) & "," & state & "," & ShengChanNL.ToString(CultureInfo.InvariantCulture) & "," & YunShuTime.ToString(CultureInfo.InvariantCulture) & "," & FangShi & "," & SqlNum(thezhouqiC) & "," & SqlNum(thezhouqiP) & "," & SqlNum(thezhouqiW) & "," & SqlNum(thezhouqiT) & ")"
        addRegular = ModCommonVariable.g_Data.ExecuteNonQuery(sql)
    End Function

    ''' <summary>
    ''' Same column mapping as the previous overload, plus the four SAP code and name columns, which
    ''' are written as quoted text.
    ''' </summary>
    Shared Function addRegular(ByVal pinzhong As String, ByVal leibie As String, ByVal firstChar As String, ByVal theLength As Integer, ByVal theRemark As String, ByVal theState As Integer, ByVal theZhouqix As Decimal, ByVal theZhouqiG As Decimal, ByVal sharePer As Decimal, ByVal state As Integer, ByVal ShengChanNL As Decimal, ByVal YunShuTime As Decimal, ByVal FangShi As Integer, ByVal thezhouqiC As String, ByVal thezhouqiP As String, ByVal thezhouqiW As String, ByVal thezhouqiT As String, ByVal SAP_PZBH As String, ByVal SAP_PZMC As String, ByVal SAP_BLBH As String, ByVal SAP_BLMC As String) As Boolean
        Dim sql As String
        sql = "insert into 生产_版号规则 (产品品种,版辊类别,首字符,版号长度,备注,生成方式,新制周期,改版周期,分摊比例,是否隐藏,生产能力,运输时间,计算方式,重制周期,配版周期,外返周期,退镀周期,cPCode_SAP,cPName_SAP,cBCode_SAP,cBName_SAP) values ('" & _
              SqlText(pinzhong) & "','" & SqlText(leibie) & "','" & SqlText(firstChar) & "'," & theLength & ",N'" & _
              SqlText(theRemark) & "'," & theState & "," & theZhouqix.ToString(CultureInfo.InvariantCulture) & "," & theZhouqiG.ToString(CultureInfo.InvariantCulture) & "," & _
              sharePer.ToString(CultureInfo.InvariantCulture) & "," & state & "," & ShengChanNL.ToString(CultureInfo.InvariantCulture) & "," & YunShuTime.ToString(CultureInfo.InvariantCulture) & "," & FangShi & "," & SqlNum(thezhouqiC) & "," & SqlNum(thezhouqiP) & "," & SqlNum(thezhouqiW) & "," & SqlNum(thezhouqiT) & ",'" & SqlText(SAP_PZBH) & "','" & SqlText(SAP_PZMC) & "','" & SqlText(SAP_BLBH) & "','" & SqlText(SAP_BLMC) & "')"
        addRegular = ModCommonVariable.g_Data.ExecuteNonQuery(sql)
    End Function

    ''' <summary>
    ''' Rewrites the main fields of the rule whose ID is theID. fentan goes into 分摊比例 and yincang
    ''' into 是否隐藏, matching the short addRegular.
    ''' </summary>
    Shared Function updateRegular(ByVal pinzhong As String, ByVal leibie As String, _
                                 ByVal firstChar As String, ByVal theLength As Integer, ByVal theRemark As String, ByVal theState As Integer, ByVal theZhouqix As Decimal, ByVal theZhouqiG As Decimal, _
                                 ByVal theID As Integer, ByVal fentan As Decimal, ByVal yincang As Integer) As Boolean
        Dim sql As String
        sql = "update 生产_版号规则 set 产品品种='" & SqlText(pinzhong) & "',版辊类别='" & SqlText(leibie) & "',首字符='" & SqlText(firstChar) & _
              "',版号长度=" & theLength & ",备注=N'" & SqlText(theRemark) & _
              "',生成方式=" & theState & ",新制周期=" & theZhouqix.ToString(CultureInfo.InvariantCulture) & _
              ",改版周期=" & theZhouqiG.ToString(CultureInfo.InvariantCulture) & ",分摊比例=" & fentan.ToString(CultureInfo.InvariantCulture) & ",是否隐藏=" & yincang & " where ID=" & theID & ""

        updateRegular = ModCommonVariable.g_Data.ExecuteNonQuery(sql)
    End Function
    ''' <summary>
    ''' Update counterpart of the seventeen-argument addRegular, with the same mapping: theState
    ''' goes to 生成方式, state goes to 是否隐藏, and the cycle strings are sent through SqlNum.
    ''' </summary>
    Shared Function updateRegular(ByVal pinzhong As String, ByVal leibie As String, ByVal firstChar As String, ByVal theLength As Integer, ByVal theRemark As String, ByVal theState As Integer, ByVal theZhouqix As Decimal, ByVal theZhouqiG As Decimal, ByVal theID As Integer, ByVal sharePer As Decimal, ByVal state As Integer, ByVal ShengChanNL As Decimal, ByVal YunShuTime As Decimal, ByVal FangShi As Integer, ByVal thezhouqiC As String, ByVal thezhouqiP As String, ByVal thezhouqiW As String, ByVal thezhouqiT As String) As Boolean
        Dim sql As String
        sql = "update 生产_版号规则 set 产品品种='" & SqlText(pinzhong) & "',版辊类别='" & SqlText(leibie) & "',首字符='" & SqlText(firstChar) & _
               "',版号长度=" & theLength & ",备注=N'" & SqlText(theRemark) & _
               "',生成方式=" & theState & ",新制周期=" & theZhouqix.ToString(CultureInfo.InvariantCulture) & _
               ",改版周期=" & theZhouqiG.ToString(CultureInfo.InvariantCulture) & ",重制周期=" & SqlNum(thezhouqiC) & _
               ",配版周期=" & SqlNum(thezhouqiP) & ",外返周期=" & SqlNum(thezhouqiW) & _
               ",退镀周期=" & SqlNum(thezhouqiT) & ",分摊比例=" & sharePer.ToString(CultureInfo.InvariantCulture) & _
               " ,是否隐藏=" & state & _
               ",生产能力=" & ShengChanNL.ToString(CultureInfo.InvariantCulture) & ",运输时间=" & YunShuTime.ToString(CultureInfo.InvariantCulture) & _
               ",计算方式=" & FangShi & "where ID=" & theID & ""

        updateRegular = ModCommonVariable.g_Data.ExecuteNonQuery(sql)
    End Function

    ''' <summary>
    ''' Same update as the previous overload, plus the four SAP columns.
    ''' </summary>
    Shared Function updateRegular(ByVal pinzhong As String, ByVal leibie As String, ByVal firstChar As String, ByVal theLength As Integer, ByVal theRemark As String, ByVal theState As Integer, ByVal theZhouqix As Decimal, ByVal theZhouqiG As Decimal, ByVal theID As Integer, ByVal sharePer As Decimal, ByVal state As Integer, ByVal ShengChanNL As Decimal, ByVal YunShuTime As Decimal, ByVal FangShi As Integer, ByVal thezhouqiC As String, ByVal thezhouqiP As String, ByVal thezhouqiW As String, ByVal thezhouqiT As String, ByVal SAP_PZBH As String, ByVal SAP_PZMC As String, ByVal SAP_BLBH As String, ByVal SAP_BLMC As String) As Boolean
        Dim sql As String
        sql = "update 生产_版号规则 set 产品品种='" & SqlText(pinzhong) & "',版辊类别='" & SqlText(leibie) & "',首字符='" & SqlText(firstChar) & _
               "',版号长度=" & theLength & ",备注=N'" & SqlText(theRemark) & _
               "',生成方式=" & theState & ",新制周期=" & theZhouqix.ToString(CultureInfo.InvariantCulture) & _
               ",改版周期=" & theZhouqiG.ToString(CultureInfo.InvariantCulture) & ",重制周期=" & SqlNum(thezhouqiC) & _
               ",配版周期=" & SqlNum(thezhouqiP) & ",外返周期=" & SqlNum(thezhouqiW) & _
               ",退镀周期=" & SqlNum(thezhouqiT) & ",分摊比例=" & sharePer.ToString(CultureInfo.InvariantCulture) & _
               " ,是否隐藏=" & state & _
               ",生产能力=" & ShengChanNL.ToString(CultureInfo.InvariantCulture) & ",运输时间=" & YunShuTime.ToString(CultureInfo.InvariantCulture) & _
               ",计算方式=" & FangShi & ",cPCode_SAP='" & SqlText(SAP_PZBH) & "',cPName_SAP='" & SqlText(SAP_PZMC) & "',cBCode_SAP='" & SqlText(SAP_BLBH) & "',cBName_SAP= '" & SqlText(SAP_BLMC) & "' where ID=" & theID & ""

        updateRegular = ModCommonVariable.g_Data.ExecuteNonQuery(sql)
    End Function
    ''' <summary>
    ''' Removes the single rule row whose ID is theID.
    ''' </summary>
    Shared Function deleteRegular(ByVal theID As Integer) As Boolean
        Dim sql As String
        sql = "delete from 生产_版号规则 where ID=" & theID & ""
        deleteRegular = ModCommonVariable.g_Data.ExecuteNonQuery(sql)
    End Function
    '设置版号所有辊的优先级，当优先级发生变化的时候自动调用
    Sub SetPriority(ByVal cmd As SqlCommand, ByVal banhao As String)
        Dim maxPrior As Integer = 0
        Dim pri As Integer
        Dim gwxh As String

        ' The CASE tests its branches in order and the first match wins. 归类 '2' with rework gives
        ' 4, 特急 '1' gives 3, any other 归类 with rework gives 2, 特急 '0' gives 1, and anything else
        ' gives 0. For example, 归类 '1' with rework and 特急 '1' gives 3, because the 特急 branch is
        ' reached first.
        strSql = "select c.序号,(case when a.归类='2' and c.返工标志=1 then '4' when b.特急='1' then '3' when a.归类<>'2' and c.返工标志=1 then '2' "
        strSql = strSql & " when b.特急='0' then '1' else 0 End) as 优先级 from 生产_产品资料主表 a "
        ' The inner join drops the plate entirely when it has no 生产进度表 row. In that case the loop
        ' never runs and IFO14 is set to 0. The left join keeps a row even when the plate has no
        ' roll-position rows.
        strSql = strSql & " inner join 生产_生产进度表 b on a.版号=b.版号 "
        strSql = strSql & " left join 生产_辊位置表 c on a.版号=c.版号"
        strSql = strSql & " where a.版号='" & SqlText(banhao) & "'"
        dt = g_Data.GetDataTable(cmd, strSql)
        Dim i As Integer
        ' Each roll's priority is written back as text to its own row, keyed by plate and 序号.
        ' maxPrior keeps the highest value, so priorities 1, 4 and 2 leave maxPrior at 4.
        For i = 0 To dt.Rows.Count - 1
            gwxh = DataBase.Tools.GetTxt(dt.Rows(i)("序号"))
            pri = DataBase.Tools.GetNum(dt.Rows(i)("优先级"))
            strSql = "update 生产_辊位置表 set 优先级='" & pri & "' where 版号='" & SqlText(banhao) & "' and 序号='" & SqlText(gwxh) & "'"
            g_Data.ExecuteNonQuery(cmd, strSql)
            If pri > maxPrior Then
                maxPrior = pri
            End If
        Next
        ' Stores the highest roll priority of the plate in PRDIFO.IFO14, matched on IFO02 = plate
        ' number.
        strSql = "update PRDIFO set IFO14='" & maxPrior & "' where IFO02='" & SqlText(banhao) & "'"
        g_Data.ExecuteNonQuery(cmd, strSql)
    End Sub

    Function compStr(ByVal b As struBan, ByVal cmd As SqlCommand) As Integer
        ' The argument list must keep the exact parameter order of TELLEVAN_sp_SaveBan. The third
        ' value is the roll count zhshu scaled by computeConvert for this product, plate type, 归类
        ' and sizes.
        Dim result As String = GetOneResultByProcedure(cmd, "TELLEVAN_sp_SaveBan", b.lb, b.djbm, DataBase.Tools.SetNum(DataBase.Tools.GetNum(b.zhshu) * computeConvert(b.fenlei, b.banlei, b.guilei, b.bchang, b.zhchang)), b.guilei, b.libian, b.diaokeshendu, b.diaokekuandu, b.llcc, b.chcc, b.ddgy, b.thd, b.ghd, b.sysTime, DataBase.Tools.GetTxt(b.bhscfs), b.zt.kybzhi, b.scb, b.bsc, b.ywybh, b.ywy, b.hetongbh, b.fenlei, b.banlei, b.banhao, b.yuanbanhao, b.khming, b.lianxiren, b.dianhua, b.pming, b.jgrqi, b.jiaohuofs, b.yfrqi, b.zhshu, DataBase.Tools.GetTxt(b.xiliehuo), b.yinshualb, b.duopinzhong, b.daixing, b.xilieLb, b.danyuancc, b.toumingbian, b.zhangli, b.chongzhi, b.yanse, b.xh, b.qsys, b.yinshufs, b.chengyinwu, b.youme, b.zhibanziliao, b.shejilx, b.shejiren, b.tiaomabh, b.zhenghao, b.jiancexianwz, b.jiancexian, b.jcxkuandu1, b.makexian, b.makexianjl, b.hengpai, b.shupai, b.paibancx, b.paibancx1, b.chuxueyanse, b.wufengsm, b.paibanneicx, b.guangdian, b.guangdian1, b.shidiaokuai, b.paibantu, b.bchang, b.zhchang, b.dizeng, b.bangunly, b.zidailiaozs, b.zidailiaoxh, b.zidailiaowz, b.dutou, b.jiancao, b.bihouyq, b.dongpinghengqy, b.zhjing, b.banleibie, b.tuzhihao, DataBase.Tools.GetTxt(b.shgr), b.pb, b.czb, b.zuogaoqy, b.diaokeyq, b.jijiayq, b.dutongqy, b.dugeyq, b.dayangyq, b.fabanyq, b.ztfs, b.zgfs, b.dgPbt, b.ptbtz, b.dgCdm, b.dgHtm, b.dgPdf, b.CarveWidth, b.EngraveRemark, b.ColorInfo)
        ' result holds the procedure's return value as text, and SetNum converts it back into the
        ' Integer that compStr returns.
        compStr = DataBase.Tools.SetNum(result)
    End Function
    ''' <summary>
    ''' Values are matched to parameters by position. The value at index i is bound to the name in
    ''' row i of the syscolumns lookup, in the order the rows come back. The lookup runs through
    ''' g_Data without cmd, so it sits outside the caller's command.
    ''' </summary>
    Public Function GetOneResultByProcedure(ByVal cmd As SqlCommand, ByVal procedureName As String, ByVal ParamArray parameters() As Object) As String
        ' "-1" is only a starting value. It is replaced as soon as ExecuteNonQuery returns, and an
        ' exception leaves the function before that point.
        GetOneResultByProcedure = "-1"
        Dim strSql As String = "select [name],[type] from syscolumns where id=(select id from sysobjects where type='P' and name='" & procedureName & "')"
        Dim dt As DataTable = g_Data.GetDataTable(strSql)

        ' cmd is switched to stored-procedure mode and keeps that mode afterwards. A caller that
        ' reuses cmd for SQL text must set CommandType back first.
        cmd.CommandText = procedureName
        cmd.CommandType = CommandType.StoredProcedure

        ' When the procedure is not found, no named parameters are added, but the call is still
        ' executed.
        If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
            Dim pcount As Integer = dt.Rows.Count
            Dim parametersCount As Integer = parameters.Length
            Dim value As Object
            For i As Integer = 0 To parametersCount - 1
                ' Values beyond the procedure's parameter count are dropped. If there are fewer
                ' values than parameters, the remaining parameters are left unbound.
                If i >= pcount Then
                    Exit For
                End If

                value = parameters(i)
                ' Parameters are appended to whatever cmd.Parameters already holds. Nothing is
                ' cleared beforehand.
                cmd.Parameters.AddWithValue(dt.Rows(i)("name").ToString, value)
            Next
        End If

        ' SQL Server return values are integers. Reading the value through ToString turns, for
        ' example, a return of 57 into "57".
        Dim PValue As SqlParameter = cmd.Parameters.Add("RetVal", SqlDbType.VarChar)
        PValue.Direction = ParameterDirection.ReturnValue
        cmd.ExecuteNonQuery()
        GetOneResultByProcedure = cmd.Parameters("RetVal").Value.ToString
    End Function

End Class
