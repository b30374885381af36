Imports TELLEVAN.DataBase
Imports TELLEVAN.CommonClass.ClsCommon
Imports TELLEVAN.CommonClass.ClsBan

Partial Public Class ClsFinance
    ''' <summary>
    ''' Looks up one row of 权限_客户管理表 by its id and copies its columns as strings into the class
    ''' field type1, which isAllowFaban reads right after calling this. Only the first row is used.
    ''' When no row matches, type1 keeps whatever an earlier call left in it.
    ''' </summary>
    Public Sub ClientManageGetOneName(ByVal userID As String, ByVal messingValue As String)
        Dim strSql As String
        Dim datatable1 As DataTable
        ' Single quotes in the id are doubled so the value stays inside the SQL string literal.
        strSql = "select * from  权限_客户管理表 where id='" & Replace(userID, "'", "''") & "'"
        datatable1 = g_Data.GetDataTable(strSql)
        If datatable1.Rows.Count > 0 Then
            type1.id = Convert.ToInt32(datatable1.Rows(0)("id"))
            type1.cName = CType(datatable1.Rows(0)("客户名称"), String)
            type1.cAddress = CType(datatable1.Rows(0)("公司地址"), String)
            type1.cCharacher = CType(datatable1.Rows(0)("企业性质"), String)
            type1.firstTime = CType(datatable1.Rows(0)("初次合作时间"), String)
            type1.mainEquipment = CType(datatable1.Rows(0)("主要设备"), String)

            type1.mainProduct = CType(datatable1.Rows(0)("主导产品"), String)
            type1.bhgg = CType(datatable1.Rows(0)("版辊规格"), String)
            type1.boardChairman = CType(datatable1.Rows(0)("董事长"), String)
            type1.artificialPerson = CType(datatable1.Rows(0)("法人"), String)
            type1.generalManager = CType(datatable1.Rows(0)("总经理"), String)
            type1.produceGeneralManager = CType(datatable1.Rows(0)("生产经理"), String)
            type1.PlateCharge = CType(datatable1.Rows(0)("制版主管"), String)
            type1.dept = CType(datatable1.Rows(0)("隶属部门"), String)
            type1.man = CType(datatable1.Rows(0)("服务业务员"), String)
            type1.quantity = CType(datatable1.Rows(0)("制版量"), String)
            type1.tel = CType(datatable1.Rows(0)("电话"), String)
            type1.fox = CType(datatable1.Rows(0)("传真"), String)
            type1.http = CType(datatable1.Rows(0)("网址"), String)
            type1.email = CType(datatable1.Rows(0)("Email"), String)
            type1.ywyid = CType(datatable1.Rows(0)("业务员id"), String)
            type1.fhTime = CType(datatable1.Rows(0)("发货时间"), String)
            type1.clientType = CType(datatable1.Rows(0)("客户结算类别"), String)
            type1.banfei = CType(datatable1.Rows(0)("版费额度"), String)

            type1.wj = CType(datatable1.Rows(0)("外径"), String)
            type1.xd = CType(datatable1.Rows(0)("斜度"), String)
            type1.nj = CType(datatable1.Rows(0)("内径"), String)
            type1.flh = CType(datatable1.Rows(0)("法兰厚"), String)
            type1.jcgg = CType(datatable1.Rows(0)("键槽规格"), String)
        End If
    End Sub
    ''' <summary>
    ''' 上机前检查是否允许上机
    ''' </summary>
    ''' <param name="banhao"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function isAllowFaban(ByVal banhao As String) As Boolean
        ' Gets the plate's client id from its basic info, loads that client into type1, then picks
        ' a rule by 客户结算类别. A value of "1", empty or Nothing always allows the plate. "2" compares
        ' the client's outstanding amount with the 版费额度 limit. "3" and "0" block when this plate's
        ' 尾款 is above zero. Any other value allows it.
        Dim banQuery As New ClsBan '版信息
        Dim banInfo As struBan
        Dim financeQuery As New ClsFinance '财务
        Dim ban_caiwu As Ban
        banInfo = banQuery.queryBanBasicInfo(banhao, Nothing)
        Dim clientName As String = banInfo.khming
        ' The khming value is passed as the id key of 权限_客户管理表, matching how SearchkhBF joins
        ' 财务表.客户名称 to that table's id.
        Me.ClientManageGetOneName(clientName, "")
        Dim bufeijiesuanfangshi As String, jine As Double
        bufeijiesuanfangshi = type1.clientType
        ' A limit that is empty or not numeric counts as 0, so under rule "2" any positive
        ' outstanding amount blocks the plate.
        If IsNumeric(type1.banfei) Then
            jine = Double.Parse(type1.banfei)
        Else
            jine = 0
        End If
        ' The plate's finance row is read before the branch, but only rules "3" and "0" use it.
        ban_caiwu = financeQuery.SearchBan(banhao)
        ' VB string equality treats Nothing as equal to "", so a client with no setting also takes
        ' this branch.
        If bufeijiesuanfangshi = "1" Or bufeijiesuanfangshi Is Nothing Or bufeijiesuanfangshi = "" Then
            Return True
        ElseIf bufeijiesuanfangshi = "2" Then
            Dim dt As DataTable = Nothing
            Dim i As Int16
            Dim qiankuan As Double
            Dim Sql As String
            Dim safeName As String = Replace(clientName, "'", "''")
            ' Three SUM queries without GROUP BY are unioned. Each returns one row even when
            ' nothing matches, holding NULL in that case, and tagged '1' for charges, '2' for
            ' discounts and '3' for payments.
            Sql = "select sum(isnull(总价,0)) as 'money' ,'1' as type  from 财务表 where 客户名称='" & safeName & "' union all select sum(isnull(优惠金额,0)) as 'money','2' as type from 优惠表  where 客户名称='" & safeName & "' union all select sum(isnull(回款金额,0)) as 'money','3' as type from 回款表 where 客户名称='" & safeName & "'"
            dt = g_Data.GetDataTable(Sql)
            i = 0 : qiankuan = 0
            For i = 0 To dt.Rows.Count - 1
                ' Example: charges 5000, discounts 300 and payments 4000 give 700 outstanding. A
                ' limit of 1000 allows the plate and a limit of 500 blocks it. A NULL sum counts
                ' as 0.
                If dt.Rows(i)(1) = "1" Then qiankuan += Double.Parse(IIf(Not (dt.Rows(i)(0) Is System.DBNull.Value), dt.Rows(i)(0), 0))
                If dt.Rows(i)(1) = "2" Then qiankuan -= Double.Parse(IIf(Not (dt.Rows(i)(0) Is System.DBNull.Value), dt.Rows(i)(0), 0))
                If dt.Rows(i)(1) = "3" Then qiankuan -= Double.Parse(IIf(Not (dt.Rows(i)(0) Is System.DBNull.Value), dt.Rows(i)(0), 0))
            Next
            ' An outstanding amount exactly equal to the limit still allows the plate.
            If qiankuan <= jine Then
                Return True
            Else
                Return False
            End If
        ElseIf bufeijiesuanfangshi = "3" Then
            ' wk comes from SearchBan, which keeps the last live 财务表 row found for this plate.
            If ban_caiwu.wk > 0 Then
                Return False
            Else
                Return True
            End If
        ElseIf bufeijiesuanfangshi = "0" Then
            If ban_caiwu.wk > 0 Then
                Return False
            Else
                Return True
            End If
        Else
            Return True
        End If
    End Function
    Public Function SearchBan(ByVal bhao As String) As Ban
        Dim dt As DataTable
        Dim i As Integer
        Dim strsql As String
        Dim ban As Ban
        ' Only live rows are read, meaning State is 0 or NULL, for the exact plate number.
        strsql = "SELECT 版号, 周长, 客户名称, 品名, 版长, 加工支数, 总价, 付款金额, 付款日期, 到帐日期, 付款方式, 印刷品种, 业务员, 到帐金额, 到帐方式, 尾款 FROM 财务表 WHERE (dbo.[财务表].[State] =0 or dbo.[财务表].[State] is null) and  (版号 = '" & Replace(bhao, "'", "''") & "')"
        dt = g_Data.GetDataTable(strsql)
        ' Every matching row overwrites the same fields, so with several rows the last one
        ' returned wins. Text columns go through IfisNull, giving a trimmed string or "" for
        ' DBNull. Amounts go through Tools.SetNum.
        For i = 0 To dt.Rows.Count - 1
            ban.bchang = IfisNull(dt.Rows(i)("版长"))
            ban.bf = Tools.SetNum(dt.Rows(i)("总价"))
            ban.bhao = IfisNull(dt.Rows(i)("版号"))
            ' Dates are assigned only when the column holds a value. Otherwise the field keeps its
            ' default.
            If Not IsDBNull(dt.Rows(i)("到帐日期")) Then ban.dktime = CDate(dt.Rows(i)("到帐日期"))
            ban.fkfs = IfisNull(dt.Rows(i)("付款方式"))
            ban.fkje = Tools.SetNum(dt.Rows(i)("付款金额"))
            If Not IsDBNull(dt.Rows(i)("付款日期")) Then ban.fktime = CDate(dt.Rows(i)("付款日期"))
            ban.khming = IfisNull(dt.Rows(i)("客户名称"))
            ban.pming = IfisNull(dt.Rows(i)("品名"))
            ban.yspz = IfisNull(dt.Rows(i)("印刷品种"))
            ban.ywy = IfisNull(dt.Rows(i)("业务员"))
            ban.zchang = IfisNull(dt.Rows(i)("周长"))
            ban.zhishu = Tools.SetNum(dt.Rows(i)("加工支数"))
            ban.dkje = Tools.SetNum(dt.Rows(i)("到帐金额"))
            ban.dkfs = IfisNull(dt.Rows(i)("到帐方式"))
            ban.wk = Tools.SetNum(dt.Rows(i)("尾款"))

        Next
        Return ban
    End Function
    ''' <summary>
    ''' Turns a DBNull cell into "" and any other cell into its trimmed string, so " A01 " becomes
    ''' "A01".
    ''' </summary>
    Public Function IfisNull(ByVal text As Object) As String
        If IsDBNull(text) Then
            Return ""
        End If
        Return Trim(CStr(text))
    End Function
    Public Function DateisNull(ByVal text As Object) As Date
        Dim dt As Date
        If IsDBNull(text) Then
            dt = CDate("")
        Else
            dt = ClsCommon.GetServerTime()
        End If
        Return dt
    End Function
    Public Function SearchBF(ByVal khname As String, ByVal lx As String) As Double

        Return Nothing
    End Function
    Public Function SearchBF(ByVal bhao As String) As Double
        Return 0
    End Function
    Public Function SearchBF(ByVal khname As String, ByVal ywy As String, ByVal atime As DateTime, ByVal btime As DateTime) As DataTable
        Dim strsql As String
        Dim dtBF As DataTable
        ' Rows are kept when 输入日期 is strictly after atime and up to and including btime.
        strsql = "SELECT 合同号, 登记日期, 版号, 加工支数, 版长,周长, 品名, 客户名称, 总价 FROM 财务表 WHERE (dbo.[财务表].[State] =0 or dbo.[财务表].[State] is null) and  (输入日期 > '" & atime & "' AND 输入日期 <= '" & btime & "')"
        ' A blank or all-space client or salesman adds no filter. A non-blank one is trimmed
        ' before the match.
        If Trim(khname) <> "" Then
            strsql = strsql & " and 客户名称='" & Replace(Trim(khname), "'", "''") & "'"
        End If
        If Trim(ywy) <> "" Then
            strsql = strsql & " and 业务员='" & Replace(Trim(ywy), "'", "''") & "'"
        End If

        dtBF = g_Data.GetDataTable(strsql)
        Return dtBF
    End Function
    Public Sub updateCWyhk(ByVal cmd As SqlClient.SqlCommand, ByVal bh As String, ByVal yhksj As DateTime)
        ' The same pattern recurs in every writer here: start a new column list, set the values,
        ' then compose the statement. The result goes into the class field strSql and runs on the
        ' caller's command, so it joins whatever connection or transaction that command carries.
        Tools.InitcomposeStr()
        Tools.SetTxtValue("版号", bh)
        Tools.SetTxtValue("应回款时间", CStr(yhksj))
        strSql = Tools.ComposetoStr("update", "财务表", "版号='" & Replace(bh, "'", "''") & "'")
        g_Data.ExecuteNonQuery(cmd, strSql)
    End Sub
    Public Sub UpdateFbrq(ByVal cmd As SqlClient.SqlCommand, ByVal banhao As String, ByVal rq As DateTime)
        Dim strsql As String
        ' The IS NULL guards keep the first release date. A second call for the same plate changes
        ' neither 财务表 nor 优惠表.
        strsql = "update 财务表 set 输入日期='" & rq & "',dModify='" & rq & "' where  版号='" & Replace(banhao, "'", "''") & "' AND 输入日期 IS NULL"
        g_Data.ExecuteNonQuery(cmd, strsql)
        strsql = "update 优惠表 set 发版日期='" & rq & "' where  版号='" & Replace(banhao, "'", "''") & "' AND 发版日期 IS NULL"
        g_Data.ExecuteNonQuery(cmd, strsql)
    End Sub
    Public Function SearchkhBF() As DataTable
        Dim dtBF As DataTable
        Dim strsql As String

        ' The invoice-type text comes from sb_NormalType. zh-CN reads cText, while other cultures
        ' read the column named after the culture and fall back to cText. 税率% shows iTaxRate times
        ' 100, so 0.13 displays as 13. 税金合计 adds iTax, iYHTax and iJMTax.
        strsql = "SELECT a.版号,a.加工支数,a.版长,a.周长,b.id,b.客户名称,a.品名,a.登记日期,a.输入日期 as 发版日期,a.加工材料,a.总价,a.优惠,c.cPerFeature1,c.cPerFeature2 as 业务员,d.cDeptCode,d.cDeptName as 办事处,a.审核,(select " & IIf(g_CurrentCultureName = "zh-CN", "cText", "ISNULL([" & g_CurrentCultureName & "],cText)") & " as cText from sb_NormalType where cType='FPType2' and cCode=a.iInvoiceType)  as 发票类型,cast(isnull(A.iTaxRate,0)*100 as float) [税率%],cast(isnull(A.iTax,0) as float) 税金,cast(isnull(A.iYHTax,0) + isnull(A.iJMTax,0) as float) 优惠税,cast(isnull(A.iTax,0) + isnull(A.iYHTax,0) + isnull(A.iJMTax,0) as float) 税金合计 FROM 财务表 a "
        ' Left joins keep finance rows that have no matching client, salesman or department.
        strsql = strsql & " left join 权限_客户管理表 b on a.客户名称=b.id "
        strsql = strsql & " left join sb_Person c on a.业务员=c.cPerFeature1 "
        strsql = strsql & " left join sb_Department d on a.办事处=d.cDeptCode "
        ' Only live, unreviewed rows (审核 = '0') are listed, newest 登记日期 first.
        strsql = strsql & " WHERE (a.[State] =0 or a.[State] is null) and  (a.审核 = '0') order by a.登记日期 desc "
        dtBF = g_Data.GetDataTable(strsql)
        Return dtBF
    End Function
    Public Sub updateBF(ByVal cmd As SqlClient.SqlCommand, ByVal cw As CW)
        ' One server time stamp is used for both 审核时间 and dModify.
        Dim time1 As String = GetServerTime()
        Tools.InitcomposeStr()
        Tools.SetTxtValue("总价", CStr(cw.zj))
        Tools.SetTxtValue("审核", "1")
        Tools.SetTxtValue("计算类别", cw.jslb)
        Tools.SetTxtValue("计算单价", cw.jsdj)
        Tools.SetTxtValue("审核时间", time1)
        Tools.SetTxtValue("dModify", time1)
        Tools.SetNumValue("iInvoiceType", CDbl(cw.fpType))
        Tools.SetTxtValue("cTaxCode", cw.TaxCode)
        Tools.SetNumValue("iTaxRate", Convert.ToDouble(cw.perTax))
        Tools.SetNumValue("iTax", Convert.ToDouble(cw.Tax))
        Tools.SetTxtValue("审核人", g_CurrentPersonID)

        strSql = Tools.ComposetoStr("update", "财务表", "版号 = '" & Replace(cw.bh, "'", "''") & "'")
        g_Data.ExecuteNonQuery(cmd, strSql)
        ' This runs after the update above so it reads the newly written 总价. Example: 总价 1000, 优惠
        ' 100, cJMTotal NULL and 到帐金额 500 give 尾款 400.
        strSql = "update 财务表 set 尾款=总价-isnull(优惠,0)-isnull(cJMTotal,0)-isnull(到帐金额,0) where 版号='" & Replace(cw.bh, "'", "''") & "'"
        g_Data.ExecuteNonQuery(cmd, strSql)
    End Sub
    ''' <summary>
    ''' 财务表审核
    ''' </summary>
    ''' <param name="cmd"></param>
    ''' <param name="BH"></param>
    ''' <param name="FPType"></param>
    ''' <param name="TaxCode"></param>
    ''' <param name="TaxRate"></param>
    ''' <remarks></remarks>
    Public Sub ShenHe(ByVal cmd As SqlClient.SqlCommand, ByVal BH As String, Optional ByVal FPType As Integer = 0, Optional ByVal TaxCode As String = "", Optional ByVal TaxRate As Double = 0)
        ' BH is a complete WHERE condition, not a bare plate number. ShenHe_Default passes it in
        ' the form 版号='...'. The three statements must run in this order, because 尾款 depends on
        ' the recomputed 总价.
        Tools.InitcomposeStr()
        Dim time1 As String = GetServerTime()
        Tools.SetTxtValue("审核", "1")
        Tools.SetTxtValue("审核时间", time1)
        Tools.SetTxtValue("dModify", time1)
        Tools.SetTxtValue("审核人", g_CurrentPersonID)
        strSql = Tools.ComposetoStr("update", "财务表", BH)
        g_Data.ExecuteNonQuery(cmd, strSql)
        ' 总价 and iTax are rebuilt from llbf. Example: llbf 1000 at rate 0.13 gives 总价 1130.00 and
        ' iTax 130.00. With the default rate of 0, 总价 equals llbf.
        strSql = "update [财务表] set 总价=cast(llbf*(1+" & TaxRate & ") as  decimal(18,2)), iInvoiceType = " & FPType & ",iTaxRate = " & TaxRate & ",iTax = cast( llbf*" & TaxRate & " as decimal(18,2)) ,cTaxCode = '" & Replace(TaxCode, "'", "''") & "' where " & BH
        g_Data.ExecuteNonQuery(cmd, strSql)
        strSql = "update 财务表 set 尾款=总价-isnull(优惠,0)-isnull(cJMTotal,0)-isnull(到帐金额,0) where " & BH
        g_Data.ExecuteNonQuery(cmd, strSql)
    End Sub
    ''' <summary>
    ''' 全部审核
    ''' </summary>
    ''' <param name="cmd"></param>
    ''' <param name="BH"></param>
    ''' <remarks></remarks>
    Public Sub ShenHe_Default(ByVal cmd As SqlClient.SqlCommand, ByVal BH As String)
        ' The default invoice type comes from the 默认发票类型 parameter, and a blank result falls back
        ' to "1".
        Dim FPType1 As String = g_Data.GetOneResult("select isnull(参数值,'1') from 系统参数 where 参数名称='默认发票类型'")
        If FPType1 = "" Then
            FPType1 = "1"
        End If
        ' Each plate's client is mapped through HD_fn_GetNewKHid_ByOldid to its sb_compinfo
        ' record. That record supplies the invoice type (CIN31), tax code (CIN51) and rate
        ' (CIN42). A missing rate falls back to the system parameter.
        Dim Sql As String = "select 版号,isnull(CIN31,'" & FPType1 & "') 发票类型,isnull(BB.CIN51,'') 税码,isnull(CIN42,CC.税率) 税率 from (select 版号,dbo.HD_fn_GetNewKHid_ByOldid(客户名称) newID from 财务表 where " & BH & ") AA left join sb_compinfo BB on AA.newID=BB.cin02 "
        ' 增票税率 maps to invoice type 1 and every other listed parameter to type 2. The match uses
        ' '1' when CIn31 is NULL. Because the join is inner, plates whose type matches no
        ' parameter row drop out and are not reviewed.
        Sql = Sql & " inner join (select case 参数名称 when  '增票税率' then 1 else 2 end 发票类型,参数值 税率 from 系统参数 where 参数名称 in('增票税率','普票税率')) CC on  isnull(BB.CIn31,'1')=CC.发票类型"
        Dim dt As DataTable = g_Data.GetDataTable(Sql)
        Dim i As Integer
        Dim where_BH As String = ""
        Dim TaxRate As String = ""
        Dim FPType As String = ""
        Dim TaxCode As String = ""
        For i = 0 To dt.Rows.Count - 1
            where_BH = "版号='" & Replace(dt.Rows(i)("版号").ToString, "'", "''") & "'"
            FPType = dt.Rows(i)("发票类型").ToString
            TaxRate = dt.Rows(i)("税率").ToString
            TaxCode = dt.Rows(i)("税码").ToString
            ShenHe(cmd, where_BH, FPType, TaxCode, Convert.ToDouble(TaxRate))
        Next

    End Sub
    Public Sub AddYH(ByVal cmd As SqlClient.SqlCommand, ByVal yh As YH)
        Tools.InitcomposeStr()
        Tools.SetTxtValue("版号", yh.banhao)
        Tools.SetTxtValue("优惠日期", yh.yhrq)
        Tools.SetTxtValue("客户名称", yh.khname)
        Tools.SetTxtValue("优惠金额", yh.yhje)
        Tools.SetTxtValue("业务员", yh.ywy)
        Tools.SetTxtValue("办事处", yh.bsc)
        Tools.SetTxtValue("印刷品种", yh.bl)
        Tools.SetTxtValue("版类", yh.banlei)
        Tools.SetTxtValueN("备注", yh.bz)
        strSql = Tools.ComposetoStr("insert", "优惠表", "")
        g_Data.ExecuteNonQuery(cmd, strSql)
        ' The discount is added onto 优惠, with NULL counted as 0. The amount is placed into the SQL
        ' expression as is, so it must be numeric text. 尾款 is not recomputed here.
        strSql = "update 财务表 set 优惠=isnull(优惠,0) +" & yh.yhje & ",[dModify]=getdate() where 版号 ='" & Replace(yh.banhao, "'", "''") & "'"
        g_Data.ExecuteNonQuery(cmd, strSql)
    End Sub
    ''' <summary>
    ''' Inserts one 回款表 row and nothing else. The payment reaches isAllowFaban only through its
    ''' per-client sum over 回款表.
    ''' </summary>
    Public Sub AddHK(ByVal cmd As SqlClient.SqlCommand, ByVal hk As HK)
        Tools.InitcomposeStr()
        Tools.SetTxtValue("回款日期", CStr(hk.hkrq))
        Tools.SetTxtValue("客户名称", hk.khname)
        Tools.SetTxtValue("回款金额", hk.hkje)
        Tools.SetTxtValue("回款方式", hk.hkfs)
        Tools.SetTxtValue("业务员", hk.ywy)
        Tools.SetTxtValue("办事处", hk.bsc)
        Tools.SetTxtValue("版类", hk.bl)
        Tools.SetTxtValue("备注", hk.bz)
        Tools.SetTxtValue("剩余", CStr(hk.SY))
        Tools.SetTxtValue("cBank", hk.bank)
        Tools.SetNumValue("iInvoiceType", CDbl(hk.iInvoiceType))
        Tools.SetTxtValue("cYSKMode", hk.yskMode)
        Tools.SetTxtValue("cCDHM", hk.cdhm)
        strSql = Tools.ComposetoStr("insert", "回款表", "")
        g_Data.ExecuteNonQuery(cmd, strSql)
    End Sub
End Class
