Imports TELLEVAN.Workflow
Imports TELLEVAN.SystemData
Imports System.Data.SqlClient

Partial Public Class ClsFinance

    ''' <summary>
    ''' Sets 加工支数 to zs on the 财务表 rows whose 版号 equals bh, and runs the statement on the caller's
    ''' cmd, so it joins whatever connection or transaction that command carries. Single quotes in
    ''' bh are doubled so the value stays inside the literal.
    ''' </summary>
    Public Sub updatezs(ByVal bh As String, ByVal zs As String, ByVal cmd As SqlCommand)
        ' The composer keeps its field list between calls, so it is reset first. Without the
        ' reset, fields set by an earlier call would leak into this UPDATE.
        Call DataBase.Tools.InitcomposeStr()
        Call DataBase.Tools.SetTxtValue("加工支数", zs)
        ' The composed text goes into the shared strSql field and is then handed to cmd. Another
        ' call that composes into strSql between these two lines would replace it.
        strSql = DataBase.Tools.ComposetoStr("update", "财务表", "版号='" & Replace(bh, "'", "''") & "'")
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Same pattern as updatezs, but writes the integer bgly into 加工材料 for the rows with 版号 = bh.
    ''' </summary>
    Public Sub updateBGLY(ByVal bh As String, ByVal bgly As Integer, ByVal cmd As SqlCommand)
        Call DataBase.Tools.InitcomposeStr()
        Call DataBase.Tools.SetTxtValue("加工材料", bgly)
        strSql = DataBase.Tools.ComposetoStr("update", "财务表", "版号='" & Replace(bh, "'", "''") & "'")
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Inserts one 版费规则表 rule from struBF and returns the Boolean that g_Data.ExecuteNonQuery gives
    ''' for the composed text.
    ''' </summary>
    Public Function AddBanFei(ByVal struBF As StruBanFei, ByVal cmd As SqlCommand) As Boolean
        ' The reset keeps fields from an earlier composition out of this INSERT.
        Call DataBase.Tools.InitcomposeStr()
        Call DataBase.Tools.SetTxtValue("客户名称", struBF.khmc)
        Call DataBase.Tools.SetTxtValue("品种类别", struBF.pzlb)
        Call DataBase.Tools.SetTxtValue("品种名称", struBF.pzmc)
        Call DataBase.Tools.SetTxtValue("版辊结构", struBF.bgjg)
        Call DataBase.Tools.SetTxtValue("制袋类型", struBF.zdlx)
        Call DataBase.Tools.SetTxtValue("图案类型", struBF.talx)
        Call DataBase.Tools.SetTxtValue("图案品种数", struBF.tapzs)
        Call DataBase.Tools.SetTxtValue("版长上限", struBF.bcsx)
        Call DataBase.Tools.SetTxtValue("版长下限", struBF.bcxx)
        Call DataBase.Tools.SetTxtValue("周长上限", struBF.zcsx)
        Call DataBase.Tools.SetTxtValue("周长下限", struBF.zcxx)

        ' Column names that contain full-width parentheses are bracketed so they are valid SQL
        ' identifiers.
        Call DataBase.Tools.SetTxtValue("[新料（支）]", struBF.xlZhi)
        Call DataBase.Tools.SetTxtValue("[新料（CM）]", struBF.xlCM)
        Call DataBase.Tools.SetTxtValue("[原辊（减）]", struBF.ygJian)
        Call DataBase.Tools.SetTxtValue("[原辊（面积减）]", struBF.ygJianbyMianji)
        Call DataBase.Tools.SetTxtValue("[退镀（支）]", struBF.tdZhi)
        Call DataBase.Tools.SetTxtValue("[限价（支）]", struBF.xjZhi)
        Call DataBase.Tools.SetTxtValue("[限价（CM）]", struBF.xjCM)
        Call DataBase.Tools.SetTxtValue("[底价（支）]", struBF.djZhi)
        Call DataBase.Tools.SetTxtValue("[包装费（毯）]", struBF.bzfTan)
        Call DataBase.Tools.SetTxtValue("[包装费（木）]", struBF.bzfMu)
        Call DataBase.Tools.SetTxtValue("[包装费（铁）]", struBF.bzfTie)
        Call DataBase.Tools.SetTxtValue("[运费（汽）]", struBF.yfQi)
        Call DataBase.Tools.SetTxtValue("[运费（铁）]", struBF.yfTie)
        Call DataBase.Tools.SetTxtValue("[运费（空）]", struBF.yfKong)

        Call DataBase.Tools.SetTxtValue("说明", struBF.sm)
        ' The 纸箱 column holds bzfZhi. ListBanFeiByQuery returns it under the alias 包装费（纸）.
        Call DataBase.Tools.SetTxtValue("纸箱", struBF.bzfZhi)
        Call DataBase.Tools.SetTxtValue("车磨加收", struBF.chemo)
        Call DataBase.Tools.SetTxtValue("光雕加收", struBF.guangdiao)
        Call DataBase.Tools.SetTxtValue("改版加收", struBF.gaiban)

        Dim sqlText As String
        ' An empty condition is passed because an INSERT has no key.
        sqlText = DataBase.Tools.ComposetoStr("insert", "版费规则表", "")

        Return g_Data.ExecuteNonQuery(sqlText)
    End Function

    ''' <summary>
    ''' Writes the same columns as AddBanFei, in the same order, to the existing rule chosen by
    ''' struBF.ID.
    ''' </summary>
    Public Function UpdateBanFei(ByVal struBF As StruBanFei, ByVal cmd As SqlCommand) As Boolean
        Call DataBase.Tools.InitcomposeStr()
        Call DataBase.Tools.SetTxtValue("客户名称", struBF.khmc)
        Call DataBase.Tools.SetTxtValue("品种类别", struBF.pzlb)
        Call DataBase.Tools.SetTxtValue("品种名称", struBF.pzmc)
        Call DataBase.Tools.SetTxtValue("版辊结构", struBF.bgjg)
        Call DataBase.Tools.SetTxtValue("制袋类型", struBF.zdlx)
        Call DataBase.Tools.SetTxtValue("图案类型", struBF.talx)
        Call DataBase.Tools.SetTxtValue("图案品种数", struBF.tapzs)
        Call DataBase.Tools.SetTxtValue("版长上限", struBF.bcsx)
        Call DataBase.Tools.SetTxtValue("版长下限", struBF.bcxx)
        Call DataBase.Tools.SetTxtValue("周长上限", struBF.zcsx)
        Call DataBase.Tools.SetTxtValue("周长下限", struBF.zcxx)

        Call DataBase.Tools.SetTxtValue("[新料（支）]", struBF.xlZhi)
        Call DataBase.Tools.SetTxtValue("[新料（CM）]", struBF.xlCM)
        Call DataBase.Tools.SetTxtValue("[原辊（减）]", struBF.ygJian)
        Call DataBase.Tools.SetTxtValue("[原辊（面积减）]", struBF.ygJianbyMianji)
        Call DataBase.Tools.SetTxtValue("[退镀（支）]", struBF.tdZhi)
        Call DataBase.Tools.SetTxtValue("[限价（支）]", struBF.xjZhi)
        Call DataBase.Tools.SetTxtValue("[限价（CM）]", struBF.xjCM)
        Call DataBase.Tools.SetTxtValue("[底价（支）]", struBF.djZhi)
        Call DataBase.Tools.SetTxtValue("[包装费（毯）]", struBF.bzfTan)
        Call DataBase.Tools.SetTxtValue("[包装费（木）]", struBF.bzfMu)
        Call DataBase.Tools.SetTxtValue("[包装费（铁）]", struBF.bzfTie)
        Call DataBase.Tools.SetTxtValue("[运费（汽）]", struBF.yfQi)
        Call DataBase.Tools.SetTxtValue("[运费（铁）]", struBF.yfTie)
        Call DataBase.Tools.SetTxtValue("[运费（空）]", struBF.yfKong)

        Call DataBase.Tools.SetTxtValue("说明", struBF.sm)
        Call DataBase.Tools.SetTxtValue("纸箱", struBF.bzfZhi)
        Call DataBase.Tools.SetTxtValue("车磨加收", struBF.chemo)
        Call DataBase.Tools.SetTxtValue("光雕加收", struBF.guangdiao)
        Call DataBase.Tools.SetTxtValue("改版加收", struBF.gaiban)

        Dim sqlText As String
        ' ID is appended without quotes, so the key is compared as a number.
        sqlText = DataBase.Tools.ComposetoStr("update", "版费规则表", "ID= " & struBF.ID)

        Return g_Data.ExecuteNonQuery(sqlText)
    End Function

    ''' <summary>
    ''' Lists the rules that are not logically deleted and match struBF. Each code column comes back
    ''' twice: once as the raw code under a 编号-style alias, and once as its display name from a
    ''' lookup subquery.
    ''' </summary>
    Public Function ListBanFeiByQuery(ByVal struBF As StruBanFei) As DataTable
        Dim sqlText As String
        ' For any culture other than zh-CN, each lookup reads the column named after the culture
        ' and falls back to the Chinese text when that column is NULL. For en-US this gives
        ' isnull([en-US],[类别名称]).
        If g_CurrentCultureName <> "zh-CN" Then


            sqlText = "select (select 客户名称 from [dbZhiBan].dbo.[权限_客户管理表] where id=[版费规则表].[客户名称]) as 客户名称 ," &
               "[品种类别] as [品种编号],(select distinct isnull([" & g_CurrentCultureName & "],[类别名称]) from [生产_品种版类] where [类别编号]=[品种类别] ) as [印版品种]," &
               "[品种名称] as [版辊编号],(select distinct isnull([" & g_CurrentCultureName & "],[类别名称]) from [生产_品种版类] where [类别编号]=[品种名称] ) as [版辊类别]," &
               "[版辊结构] as [版辊结构编号],(select isnull([" & g_CurrentCultureName & "],[cText]) from [sb_NormalType]  where cType='BanGunType' and [cCode]=[版辊结构]) as [版辊结构]," &
               "[制袋类型] as [制袋类型编号],(select isnull([" & g_CurrentCultureName & "],[cText]) from [sb_NormalType]  where cType='DaiType' and [cCode]=[制袋类型]) as [制袋类型]," &
               "[图案类型] as [图案类型编号],(select isnull([" & g_CurrentCultureName & "],[cText]) from [sb_NormalType]  where cType='YinShuaType' and [cCode]=[图案类型]) as [图案类型]," &
               "[图案品种数] as [图案品种数编号],[图案品种数] ," &
               "[版长上限],[版长下限],[周长上限],[周长下限]," &
               "[新料（支）],[新料（CM）],[原辊（减）],[原辊（面积减）],[底价（支）]," &
               "[车磨加收],[光雕加收],[改版加收],[退镀（支）],[包装费（毯）],[包装费（木）],[包装费（铁）],[纸箱] as [包装费（纸）]," &
               "[运费（汽）],[运费（铁）],[运费（空）]," &
               "[说明],[ID],[逻辑删除] from dbo.版费规则表 where [逻辑删除]=0 "
        Else
            sqlText = "select (select 客户名称 from [dbZhiBan].dbo.[权限_客户管理表] where id=[版费规则表].[客户名称]) as 客户名称 ," &
              "[品种类别] as [品种编号],(select distinct [类别名称] from [生产_品种版类] where [类别编号]=[品种类别] ) as [印版品种]," &
              "[品种名称] as [版辊编号],(select distinct [类别名称] from [生产_品种版类] where [类别编号]=[品种名称] ) as [版辊类别]," &
              "[版辊结构] as [版辊结构编号],(select [cText] from [sb_NormalType]  where cType='BanGunType' and [cCode]=[版辊结构]) as [版辊结构]," &
              "[制袋类型] as [制袋类型编号],(select [cText] from [sb_NormalType]  where cType='DaiType' and [cCode]=[制袋类型]) as [制袋类型]," &
              "[图案类型] as [图案类型编号],(select [cText] from [sb_NormalType]  where cType='YinShuaType' and [cCode]=[图案类型]) as [图案类型]," &
              "[图案品种数] as [图案品种数编号],[图案品种数] ," &
              "[版长上限],[版长下限],[周长上限],[周长下限]," &
              "[新料（支）],[新料（CM）],[原辊（减）],[原辊（面积减）],[底价（支）]," &
              "[车磨加收],[光雕加收],[改版加收],[退镀（支）],[包装费（毯）],[包装费（木）],[包装费（铁）],[纸箱] as [包装费（纸）]," &
              "[运费（汽）],[运费（铁）],[运费（空）]," &
              "[说明],[ID],[逻辑删除] from dbo.版费规则表 where [逻辑删除]=0 "
        End If

        ' The WHERE clause sees the stored column, not the 客户名称 alias from the SELECT list, so
        ' khmc must be the customer id. An empty value or "0" adds no customer filter. In VB an
        ' unset (Nothing) string compares equal to "", so it also adds no filter.
        If struBF.khmc <> "" And struBF.khmc <> "0" Then
            sqlText = sqlText & " and 客户名称='" & Replace(struBF.khmc, "'", "''") & "'"
        End If

        ' For this field and the five that follow, "" or "x" adds no filter. Any other value must
        ' match the stored code exactly.
        If struBF.pzlb <> "" And struBF.pzlb <> "x" Then
            sqlText = sqlText & " and 品种类别='" & Replace(struBF.pzlb, "'", "''") & "'"
        End If

        If struBF.pzmc <> "" And struBF.pzmc <> "x" Then
            sqlText = sqlText & " and 品种名称='" & Replace(struBF.pzmc, "'", "''") & "'"
        End If

        If struBF.bgjg <> "" And struBF.bgjg <> "x" Then
            sqlText = sqlText & " and 版辊结构='" & Replace(struBF.bgjg, "'", "''") & "'"
        End If

        If struBF.zdlx <> "" And struBF.zdlx <> "x" Then
            sqlText = sqlText & " and 制袋类型='" & Replace(struBF.zdlx, "'", "''") & "'"
        End If

        If struBF.talx <> "" And struBF.talx <> "x" Then
            sqlText = sqlText & " and 图案类型='" & Replace(struBF.talx, "'", "''") & "'"
        End If

        If struBF.tapzs <> "" And struBF.tapzs <> "x" Then
            sqlText = sqlText & " and 图案品种数='" & Replace(struBF.tapzs, "'", "''") & "'"
        End If
        ' Rules come back sorted ascending by lower plate-length bound, then by lower
        ' circumference bound.
        sqlText = sqlText & " order by 版长下限,周长下限"
        Return g_Data.GetDataTable(sqlText)
    End Function

    ''' <summary>
    ''' Records the stock-in date rq for order banhao with customer id KH. It also fills in
    ''' settlement data when the order has none, sets the payment-due time and advance-receipt
    ''' fields, and stamps 优惠表. Every statement that goes through cmd shares its connection.
    ''' </summary>
    Public Sub Updaterktime(ByVal cmd As SqlCommand, ByVal banhao As String, ByVal rq As Date, ByVal KH As String)
        ' Both values are escaped once here, so later concatenations use them as they are.
        banhao = Replace(banhao, "'", "''")
        KH = Replace(KH, "'", "''")
        Dim jsfs As String
        Dim jszq As Integer
        Dim jslb As String
        Dim sqlText As String = "select 结算方式 from dbo.[财务表] where 版号='" & banhao & "'"
        ' An empty result means the order has no settlement method yet. In that case it is taken
        ' from the customer's company record.
        jsfs = g_Data.GetOneResult(cmd, sqlText)
        Dim needSettle As Boolean = False
        jslb = ""
        Dim dt As DataTable
        ' sysTypeCode 1, 3 or 4 limits which company records count. If no row matches, jsfs stays
        ' "" and jszq stays 0, and these are still written because needSettle is set below.
        If jsfs = "" Then
            sqlText = "select c.ctext 结算方式,c.cCode,CIN07,isnull(CIN13,0) CIN13,isnull(CIN46,0) CIN46,CIN47 from dbo.sb_company a left join dbo.sb_CompInfo b on a.sysCompID=b.CIN02 left join sb_normaltype c on c.ctype='CustomerType' and c.cCode=b.CIN12  left join 权限_客户管理表 d on a.sysCompID =d.sysCompID where sysTypeCode in (1,3,4) and d.ID='" & KH & "'"
            dt = g_Data.GetDataTable(cmd, sqlText)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                ' Customers whose type text is 协议客户 take their method from CIN07 and period from
                ' CIN13. Other customers use only the type code as the method, and jszq stays 0.
                If dt.Rows(0)("结算方式") = "协议客户" Then
                    ' A nonzero CIN46 also yields a settlement category from CIN47. A nonempty
                    ' category changes which columns are written and which due-date branch is
                    ' taken.
                    If dt.Rows(0)("CIN46").ToString() = "0" Then
                        jsfs = dt.Rows(0)("CIN07")
                        jszq = dt.Rows(0)("CIN13")
                    Else
                        jslb = dt.Rows(0)("CIN47")
                        jsfs = dt.Rows(0)("CIN07")
                        jszq = dt.Rows(0)("CIN13")
                    End If
                Else
                    jsfs = dt.Rows(0)("cCode")
                End If
            End If
            ' needSettle makes the UPDATE write the settlement values found above.
            needSettle = True
        Else
            needSettle = False
            sqlText = "select isnull(结算周期,0) from dbo.[财务表] where 版号='" & banhao & "'"
            ' A stored method already exists, so only its period is read. A NULL period or
            ' non-numeric text becomes 0.
            jszq = CInt(Val(g_Data.GetOneResult(cmd, sqlText)))
        End If
        Dim yhkSql, yhkDate, ipAddress, logText As String
        Dim intervalDays As Integer
        Dim paramSql, dueTime, productType, zsDays As String
        ' Stock-in date, input date and modify time are all set to the same rq.
        sqlText = "update 财务表 set 入库时间='" & rq & "',输入日期='" & rq & "',[dModify]='" & rq & "'"
        ' With a category, only cJSLB is written. Otherwise the method and period are written.
        If needSettle Then
            If jslb <> "" Then
                sqlText = sqlText & ",cJSLB='" & Replace(jslb, "'", "''") & "'"
            Else
                sqlText = sqlText & ",结算方式='" & Replace(jsfs, "'", "''") & "',结算周期=" & jszq.ToString() & ""
            End If
        End If
        ' And binds tighter than Or, so a nonempty jslb always uses the database function,
        ' whatever jsfs is. With an empty jslb, f6 gets no due time at all, and f7 goes to the
        ' branch below.
        If jsfs <> "f6" And jsfs <> "f7" Or jslb <> "" Then
            yhkSql = "declare @date datetime select @date = getDate() select yhkDate from dbo.HD_fn_GetYHKDate('" & banhao & "',@date,'','')"
            yhkDate = g_Data.GetOneResult(cmd, yhkSql)
            If yhkDate <> "" Then
                sqlText = sqlText & ",应回款时间='" & Replace(yhkDate, "'", "''") & "'"
            End If
        ElseIf jsfs = "f7" Then
            ' The f7 queries and the log insert run through g_Data without cmd.
            paramSql = "select cast(isnull(参数,0) as int) from [参数表] where 参数名称='入库与发版间隔天数'"
            intervalDays = g_Data.GetOneResult(paramSql)
            ' The due time is today's server date plus jszq plus the configured interval, cut to
            ' the date and ended at 23:59:59. For example, jszq 30 and interval 5 give today+35
            ' days, written as yyyy-mm-dd 23:59:59.
            paramSql = "declare @date datetime select @date = getDate() select CONVERT(varchar(10), dateadd(day,cast(isnull(" & (jszq + intervalDays) & ",'0') as int),@date), 20)+' 23:59:59'"
            dueTime = g_Data.GetOneResult(paramSql)
            If dueTime <> "" Then
                sqlText = sqlText & ",应回款时间='" & Replace(dueTime, "'", "''") & "'"
            End If
            ' The log records the first address that DNS returns for this machine's host name.
            ipAddress = System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName()).AddressList(0).ToString()
            logText = "订单结算方式为[提货" & jszq & "天]，根据入库时间计算应回款时间为：入库时间+（" & intervalDays & " + " & jszq & "）天，版号：" & banhao
            ' Writes one 财务日志表 row for the current user, with module 车间看板 and action 包装完成,
            ' explaining how the due time was derived.
            paramSql = "insert into dbzhiban.dbo.财务日志表([日期],[用户],[部门],[人员编号],[ip地址],[业务模块],[业务操作],[操作内容],[是否删除]) values(getdate(),'" & Replace(g_CurrentUserName, "'", "''") & "','" & Replace(g_CurrentPersonDept, "'", "''") & "','" & Replace(g_CurrentUserID, "'", "''") & "','" & Replace(ipAddress, "'", "''") & "','车间看板','包装完成','" & logText & "',0)"
            g_Data.ExecuteNonQuery(paramSql)
        End If
        ' This block runs for every method except f7, including the case where jsfs is f7 but a
        ' category routed the due time through the function.
        If jsfs <> "f7" Then
            productType = g_Data.GetOneResult("select b.CIN43 from dbo.sb_company a left join dbo.sb_CompInfo b on a.sysCompID=b.CIN02 join 权限_客户管理表 c  on  a.sysCompID=c.sysCompID where sysTypeCode in (1,3,4) and a.bdel=0 and c.id='" & KH & "'")
            ' Advance-receipt days come from HD_fn_GetZSDays using the method, period and
            ' customer.
            zsDays = g_Data.GetOneResult("select dbo.HD_fn_GetZSDays('" & Replace(jsfs, "'", "''") & "'," & jszq & ",'" & KH & "')")
            ' dAdvancesReceivedTime is the current server time plus zsDays days, not rq plus those
            ' days.
            sqlText = sqlText & ",iProductType='" & Replace(productType, "'", "''") & "',iAdvancesReceivedDays='" & Replace(zsDays, "'", "''") & "', dAdvancesReceivedTime=DATEADD(day,'" & Replace(zsDays, "'", "''") & "',convert(varchar(19), getdate(), 20))"
        End If
        sqlText = sqlText & " where 版号='" & banhao & "'"
        ' All accumulated SET clauses apply to every 财务表 row with this 版号.
        g_Data.ExecuteNonQuery(cmd, sqlText)
        ' Only 优惠表 rows that have no 发版日期 yet are stamped, so a date set earlier is kept.
        sqlText = "update 优惠表 set 发版日期='" & rq & "' where  版号='" & banhao & "' AND 发版日期 IS NULL"
        g_Data.ExecuteNonQuery(cmd, sqlText)
    End Sub

    ''' <summary>
    ''' Loads the customer whose 客户名称 equals userName into the shared type1 structure.
    ''' </summary>
    Public Sub ClientManageGetOneName(ByVal userName As String)
        Dim dt As DataTable
        Dim sqlText As String = "select * from  权限_客户管理表 where 客户名称='" & Replace(userName, "'", "''") & "'"
        dt = g_Data.GetDataTable(sqlText)
        ' When no row matches, type1 keeps whatever it held before. When several rows match, only
        ' the first is used.
        If dt.Rows.Count > 0 Then
            type1.id = Convert.ToInt32(dt.Rows(0)("id"))
            type1.cName = dt.Rows(0)("客户名称")
            type1.cAddress = dt.Rows(0)("公司地址")
            type1.cCharacher = dt.Rows(0)("企业性质")
            type1.firstTime = dt.Rows(0)("初次合作时间")
            type1.mainEquipment = dt.Rows(0)("主要设备")
            type1.mainProduct = dt.Rows(0)("主导产品")
            type1.bhgg = dt.Rows(0)("版辊规格")
            type1.boardChairman = dt.Rows(0)("董事长")
            type1.artificialPerson = dt.Rows(0)("法人")
            type1.generalManager = dt.Rows(0)("总经理")
            type1.produceGeneralManager = dt.Rows(0)("生产经理")
            type1.PlateCharge = dt.Rows(0)("制版主管")
            type1.dept = dt.Rows(0)("隶属部门")
            type1.man = dt.Rows(0)("服务业务员")
            type1.quantity = dt.Rows(0)("制版量")
            type1.tel = dt.Rows(0)("电话")
            type1.fox = dt.Rows(0)("传真")
            type1.http = dt.Rows(0)("网址")
            type1.email = dt.Rows(0)("Email")
            type1.ywyid = dt.Rows(0)("业务员id")
            type1.fhTime = dt.Rows(0)("发货时间")
            type1.clientType = dt.Rows(0)("客户结算类别")
            type1.banfei = dt.Rows(0)("版费额度")
            type1.wj = dt.Rows(0)("外径")
            type1.xd = dt.Rows(0)("斜度")
            type1.nj = dt.Rows(0)("内径")
            type1.flh = dt.Rows(0)("法兰厚")
            type1.jcgg = dt.Rows(0)("键槽规格")
        End If
    End Sub
End Class
