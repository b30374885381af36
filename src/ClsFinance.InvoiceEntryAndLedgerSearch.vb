' Records invoices against the finance ledger (财务表) and runs ledger and payment-received (回款表)
' reports. The two AddFP overloads insert an invoice row into 发票表, then push amounts and invoice
' numbers back onto ledger rows; the second overload also splits the invoice across plates into
' 发票明细表. Searchcw, Searchhk and Searchhk2 build one SQL string each and return a DataTable. Writes
' build statements through the Tools composer, so each statement begins with InitcomposeStr.
' Methods that take a SqlCommand run on the caller's command, so their inserts and updates share
' whatever connection the caller supplies.
Imports TELLEVAN.DataBase
Imports System.Data.SqlClient
Imports System.Collections.Generic

Partial Public Class ClsFinance

    ''' <summary>
    ''' Inserts one invoice row, then optionally rewrites ledger rows. bh and bh2 are passed as the
    ''' update's condition text, the slot AddSZsh fills with a 版号 = '...' clause, so callers must
    ''' supply ready-made conditions. An empty string skips that update.
    ''' </summary>
    Public Sub AddFP(ByVal cmd As SqlCommand, ByVal fp As FP, ByVal bh As String, bh2 As String, ByVal kpjeAll As Double, ByVal kphaoAll As String)
        ' Resets the shared composer so columns set for an earlier statement are not carried into
        ' this insert.
        Tools.InitcomposeStr()
        Tools.SetTxtValue("客户名称", fp.khname)
        Tools.SetTxtValue("业务员", fp.ywy)
        Tools.SetTxtValue("办事处", fp.bsc)
        Tools.SetTxtValue("版类", fp.bl)
        Tools.SetTxtValue("开票号码", fp.kphao)
        Tools.SetTxtValue("开票金额", fp.kpje)
        Tools.SetTxtValue("开票日期", fp.kprq)
        Tools.SetTxtValueN("开票单位", fp.kpdw)
        Tools.SetTxtValue("发票代码", fp.FPDM)
        Tools.SetTxtValueN("备注", fp.fpbz)
        Tools.SetTxtValue("发票类型", fp.fplx)
        Tools.SetTxtValue("货物名称", fp.hwmc)
        Tools.SetTxtValue("规格型号", fp.ggxh)
        Tools.SetTxtValue("单位", fp.dw)
        Tools.SetTxtValue("数量", fp.sl)
        Tools.SetTxtValue("申请ID", fp.sqID)

        strSql = Tools.ComposetoStr("insert", "发票表", "")
        g_Data.ExecuteNonQuery(cmd, strSql)
        ' The bh update runs before the bh2 update. If both conditions select the same row, 开票金额
        ' is zeroed and then set to kpjeAll, so kpjeAll is what remains.
        If bh <> "" Then
            Tools.InitcomposeStr()
            Tools.SetTxtValue("发票号", kphaoAll)
            Tools.SetTxtValue("开票金额", 0)
            strSql = Tools.ComposetoStr("update", "财务表", bh)
            g_Data.ExecuteNonQuery(cmd, strSql)
        End If
        If bh2 <> "" Then
            Tools.InitcomposeStr()
            Tools.SetTxtValue("开票金额", kpjeAll)
            strSql = Tools.ComposetoStr("update", "财务表", bh2)
            g_Data.ExecuteNonQuery(cmd, strSql)
        End If
    End Sub

    ''' <summary>
    ''' Inserts the invoice with customer and tax fields, then spreads its amount over plates listed
    ''' in fp.BhJinE. For each plate it adds a detail row and raises that plate's ledger amount,
    ''' appending the invoice number.
    ''' </summary>
    Public Sub AddFP(ByVal cmd As SqlCommand, ByVal fp As FP)
        Tools.InitcomposeStr()
        Tools.SetTxtValue("客户名称", fp.khname)
        Tools.SetTxtValue("业务员", fp.ywy)
        Tools.SetTxtValue("办事处", fp.bsc)
        Tools.SetTxtValue("版类", fp.bl)
        Tools.SetTxtValue("开票号码", fp.kphao)
        Tools.SetTxtValue("开票金额", fp.kpje)
        Tools.SetTxtValue("开票日期", fp.kprq)
        Tools.SetTxtValueN("开票单位", fp.kpdw)
        Tools.SetTxtValue("发票代码", fp.FPDM)
        Tools.SetTxtValueN("备注", fp.fpbz)
        Tools.SetTxtValue("发票类型", fp.fplx)
        Tools.SetTxtValue("货物名称", fp.hwmc)
        Tools.SetTxtValue("规格型号", fp.ggxh)
        Tools.SetTxtValue("单位", fp.dw)
        Tools.SetTxtValue("数量", fp.sl)
        Tools.SetTxtValue("申请ID", fp.sqID)
        Tools.SetTxtValue("iCustomerID", fp.iCustomerID)
        Tools.SetTxtValue("iTax", fp.iTax)
        Tools.SetTxtValue("iNoTax", fp.iNoTax)
        strSql = Tools.ComposetoStr("insert", "发票表", "")
        g_Data.ExecuteNonQuery(cmd, strSql)
        '发票根据版号分解   fp.BhJinE="sdf,12.4;sdf,45.5 
        Dim fpID As Decimal
        ' Read on the same command right after the insert, so the id belongs to the invoice just
        ' written; each detail row links to it through 发票ID.
        fpID = g_Data.GetOneResult(cmd, "select @@identity")
        Dim banhao, bh() As String, bhje As Decimal
        Dim t As Date, t2 As Date
        ' Server time is read once, so every detail row of this invoice gets the same 最后修改日期.
        t = g_Data.GetOneResult("select getdate()")
        ' Each element must be "plate,amount". For "A1,100;B2,50" the loop runs twice: A1 with
        ' 100, then B2 with 50. An element without a comma, including the empty one left by a
        ' trailing ';', makes Split(",")(1) throw.
        bh = fp.BhJinE.Split(";")

        For i As Integer = 0 To bh.Length - 1
            banhao = bh(i).Split(",")(0)
            ' Converted implicitly from text to Decimal, so a non-numeric amount throws before
            ' anything is written for this plate.
            bhje = bh(i).Split(",")(1)

            Tools.InitcomposeStr()
            Tools.SetTxtValue("版号", banhao)
            Tools.SetTxtValue("序号", "")
            Tools.SetNumValue("发票ID", fpID)
            Tools.SetNumValue("开票金额", bhje)
            ' A new detail row starts at state 0, and its 尾款 equals the full amount billed to the
            ' plate.
            Tools.SetNumValue("状态", 0)
            Tools.SetTxtValue("最后修改日期", t)
            Tools.SetNumValue("尾款", bhje)

            '登记付款方式为账期6的,自动计算应回款时间
            strSql = "select 结算周期 from 财务表 where  版号='" + Replace(banhao, "'", "''") + "' and 结算方式='f6'"
            ' The cycle is empty when the plate has no 'f6' row.
            Dim jiesuanZhouqi As String = g_Data.GetOneResult(cmd, strSql)
            ' The due date is the invoice date plus the cycle in days, at the last second of that
            ' day. For a cycle of "30", 应回款时间 is 30 days after kprq at 23:59:59.
            If jiesuanZhouqi <> "" Then
                Dim dt1, dt2 As Date
                dt1 = Convert.ToDateTime(fp.kprq)
                dt2 = dt1.AddDays(Tools.GetNum(jiesuanZhouqi))
                t2 = dt2.ToString("yyyy-MM-dd") + " 23:59:59"
                ' Set only when a cycle was found. The composer is reset every iteration, so a
                ' plate without one leaves 应回款时间 unset even if an earlier plate set t2.
                Tools.SetTxtValue("应回款时间", t2)
            End If

            strSql = Tools.ComposetoStr("insert", "发票明细表", "")
            g_Data.ExecuteNonQuery(cmd, strSql)

            ' Adds to the ledger rather than overwriting it. 开票金额 treats null as 0, and 发票号 is
            ' comma-appended: empty becomes "X1", then a later invoice "X2" gives "X1,X2". Every
            ' ledger row with this 版号 is updated. A plate listed twice in BhJinE adds both amounts
            ' and appends the number twice.
            strSql = "update 财务表  set 开票金额 = isnull(开票金额,0) + " & bhje & ",发票号=isnull(发票号,'') + (case when isnull(发票号,'')='' then '" & Replace(fp.kphao, "'", "''") & "' else '," & Replace(fp.kphao, "'", "''") & "' end) where 版号='" & Replace(banhao, "'", "''") & "'"
            g_Data.ExecuteNonQuery(cmd, strSql)
        Next
    End Sub

    ''' <summary>
    ''' Builds the ledger report. leibie selects which date column the stime/etime window applies
    ''' to. The other arguments add filters only when non-blank after trimming.
    ''' </summary>
    Public Function Searchcw(ByVal bh As String, ByVal bsc As String, ByVal ywy As String, ByVal khmc As String, ByVal stime As DateTime, ByVal etime As DateTime, ByVal leibie As Integer, ByVal scb As String, ByVal pz As String, ByVal bl As String) As DataTable

        Dim strSql As String
        Dim dt As DataTable
        Dim fldbgh, fldcl, fldyxhd, fldbm, fldcpdl, fldspbj As String

        ' For other cultures, each lookup text is read from a column named after the culture code
        ' and falls back to the Chinese text when that column is null.
        If g_CurrentCultureName = "zh-CN" Then
            fldbgh = "m.cText"
            fldcl = "e.cText"
            fldyxhd = "n.cText"
            fldbm = "g.cDeptName"
            fldcpdl = "o.cText"
            fldspbj = "p.cText"
        Else
            fldbgh = "isnull(m.[" & g_CurrentCultureName & "],m.cText) "
            fldcl = "isnull(e.[" & g_CurrentCultureName & "],e.cText) "
            fldyxhd = "isnull(n.[" & g_CurrentCultureName & "],n.cText) "
            fldbm = "isnull(g.[" & g_CurrentCultureName & "],g.cDeptName) "
            fldcpdl = "isnull(o.[" & g_CurrentCultureName & "],o.cText) "
            fldspbj = "isnull(p.[" & g_CurrentCultureName & "],p.cText) "
        End If

        Dim strChaX As String = ""
        ' leibie 1 filters on 登记日期, 3 on 审核时间, and 2 or any other value on 输入日期. The window
        ' excludes stime and includes etime.
        Select Case leibie
            Case 1
                strChaX = strChaX & "A.登记日期 > '" & stime & "' AND A.登记日期 <= '" & etime & "'"
            Case 2
                strChaX = strChaX & "A.输入日期 > '" & stime & "' AND A.输入日期 <= '" & etime & "'"
            Case 3
                strChaX = strChaX & "A.审核时间 > '" & stime & "' AND A.审核时间 <= '" & etime & "'"
            Case Else
                strChaX = strChaX & "A.输入日期 > '" & stime & "' AND A.输入日期 <= '" & etime & "'"
        End Select

        Dim strChaXyhr As String
        ' Discounts and reductions are summed over the same window whatever leibie is, so they
        ' follow their own dates, not the ledger date.
        strChaXyhr = "优惠日期> '" & stime & "' AND 优惠日期 <= '" & etime & "'"
        Dim strChaXjmr As String
        strChaXjmr = "减免日期> '" & stime & "' AND 减免日期 <= '" & etime & "'"

        ' 面积_平方厘米 = 加工支数*版长*周长/100, and 折厘米价 divides the net price by it (0 when the area is 0).
        ' For 2 pieces, 版长 100 and 周长 50, the area is 100; with 总价 500 and 优惠 50, 折厘米价 is 4.50. 尾款
        ' subtracts 到帐金额 as well. 账龄 is filled only while 尾款 is non-zero, 回款期 only once it reaches
        ' zero.
        strSql = "SELECT b.客户名称,a.客户名称 as 客户名称id,a.业务员 as 业务员id,a.版号,a.品名,a.加工支数 as 支数,a.版长,a.周长,(select " & IIf(g_CurrentCultureName = "zh-CN", "生产_品种版类.类别名称", "isnull([" + g_CurrentCultureName + "],生产_品种版类.类别名称)") & " from 生产_品种版类 where 生产_品种版类.类别编号=j.分类) as 印版品种,(select " & IIf(g_CurrentCultureName = "zh-CN", "生产_品种版类.类别名称", "isnull([" + g_CurrentCultureName + "],生产_品种版类.类别名称)") & " from 生产_品种版类 where 生产_品种版类.类别编号=j.版类) as 版辊类别," & fldbgh & " as 版辊结构," & fldcl & " as 材料,a.自带料支数," & fldyxhd & " as 印版类别,j.多品种 as 品种数,a.激光支数,convert(decimal(18,2),(A.加工支数*A.版长*A.周长/100)) as 面积_平方厘米,isnull(A.计算单价,0) as 计算单价,a.总价,isnull(a.LLBF,0) as 理论版费,isnull(k.优惠,0) as 优惠,isnull(Q.减免,0) as 减免," & _
            "case when (A.加工支数*A.版长*A.周长/100)=0 then 0 else convert(decimal(18,2),((A.总价-isnull(k.优惠,0)-isnull(Q.减免,0))/(A.加工支数*A.版长*A.周长/100))) end as 折厘米价,convert(varchar(16),A.登记日期,20) as 登记日期,convert(varchar(16),A.输入日期,20) as 发版日期,convert(varchar(16),A.应回款时间,20) as 应回款时间,convert(varchar(16),A.审核时间,20) as 审核时间,f.cPerFeature2 as 业务员," & fldbm & " as 办事处," & fldcpdl & " as 审核,A.到帐金额,(A.总价-isnull(k.优惠,0)-isnull(Q.减免,0)-isnull(A.到帐金额,0)) as 尾款,case when (A.总价-isnull(k.优惠,0)-isnull(Q.减免,0)-isnull(A.到帐金额,0)) !='0' then datediff(day,j.发版时间,getdate()) end as 账龄,case when (A.总价-isnull(k.优惠,0)-isnull(Q.减免,0)-isnull(A.到帐金额,0))='0' then DateDiff(day,j.发版时间,a.到帐日期) end as 回款期,k.申免原因 AS 优惠原因,Q.减免原因," & _
            fldspbj & " AS 死帐标识,A.发票号,j.电雕工艺 ,l.开票日期 " & _
            "FROM 财务表 a "
        strSql += " left join 权限_客户管理表 b on a.客户名称=b.id "
        strSql += " left join sb_NormalType e on a.加工材料=e.cCode and e.cType='BanGunSource' "
        strSql += " left join sb_Person f on a.业务员=f.cPerFeature1 "
        strSql += " left join sb_Department g on a.办事处=g.cDeptCode and cFeeType<>'LB0005' "
        strSql += " left join dbo.生产_产品资料主表 j on A.版号=j.版号 "
        ' Collapses discounts to one row per plate, counting only active rows, so the join does
        ' not repeat ledger rows. max(备注) keeps a single reason.
        strSql += " LEFT  JOIN (SELECT 版号, SUM(优惠金额) AS 优惠,max(备注) as 申免原因 FROM dbo.优惠表 where (dbo.[优惠表].[State] =0 or dbo.[优惠表].[State] is null) and " & strChaXyhr & " GROUP BY 版号) k ON A.版号 = k.版号 "
        strSql += " left join 发票表 l on A.发票号=l.开票号码 "
        strSql += " left join sb_NormalType m on j.版辊结构=m.cCode and m.cType='BanGunType' "
        strSql += " left join sb_NormalType n on j.印版类别=n.cCode and n.cType='YinShuaType' "
        strSql += " left join sb_NormalType o on a.审核=o.cCode and o.cType='bfsh' "
        strSql += " left join sb_NormalType p on a.死帐=p.cCode and p.cType='szhFlag' "
        ' Reductions are collapsed per plate the same way but without a State filter.
        strSql += " LEFT  JOIN (SELECT 版号, SUM(减免金额) AS 减免,max(减免原因) as 减免原因 FROM dbo.减免表 where " & strChaXjmr & " GROUP BY 版号) Q ON A.版号 = Q.版号 "
        ' Only active ledger rows (State 0 or null) inside the chosen date window are returned.
        strSql += " WHERE (a.[State] =0 or a.[State] is null) and  (" & strChaX & ") "
        If Trim(bh) <> "" Then
            ' A prefix match: "AB" selects every plate number starting with AB.
            strSql = strSql & " and A.版号 like '" & Replace(Trim(bh), "'", "''") & "%'"
        End If
        If Trim(bsc) <> "" Then
            strSql = strSql & " and A.办事处='" & Replace(Trim(bsc), "'", "''") & "'"
        End If

        If Trim(ywy) <> "" Then
            strSql = strSql & " and A.业务员='" & Replace(Trim(ywy), "'", "''") & "'"
        End If
        If Trim(khmc) <> "" Then
            ' khmc may hold several comma-separated customer ids; BuildIdInList turns them into
            ' the list for in().
            strSql = strSql & " and B.id in(" & BuildIdInList(Trim(khmc)) & ")"
        End If
        If Trim(scb) <> "" Then
            strSql = strSql & " and A.市场部='" & Replace(Trim(scb), "'", "''") & "'"
        End If

        If Trim(pz) <> "" Then
            strSql = strSql & " and A.类别='" & Replace(Trim(pz), "'", "''") & "'"
        End If
        If Trim(bl) <> "" Then
            ' The product-row State check is added only with the plate-type filter; without it,
            ' rows whose product row is inactive are still listed.
            strSql = strSql & " and A.版类='" & Replace(Trim(bl), "'", "''") & "' And (j.[State] =0 or j.[State] is null) "
        End If
        dt = g_Data.GetDataTable(strSql)
        Return dt
    End Function

    ''' <summary>
    ''' Turns a comma-separated list into SQL literals. Surrounding single quotes are stripped and
    ''' doubled quotes undone. Blank parts are dropped, integers are emitted bare and normalized,
    ''' and other text is quoted with quotes doubled. "12, 'ab', ,x'y" becomes "12,'ab','x''y'", and
    ''' "007" becomes 7. If every part is blank, the result is empty.
    ''' </summary>
    Private Function BuildIdInList(ByVal list As String) As String
        Dim items As New List(Of String)
        Dim n As Long
        For Each part As String In list.Split(","c)
            Dim item As String = part.Trim()
            If item.Length >= 2 AndAlso item.StartsWith("'") AndAlso item.EndsWith("'") Then
                item = item.Substring(1, item.Length - 2).Replace("''", "'")
            End If
            If item = "" Then Continue For
            If Long.TryParse(item, n) Then
                items.Add(n.ToString())
            Else
                items.Add("'" & Replace(item, "'", "''") & "'")
            End If
        Next
        Return String.Join(",", items)
    End Function

    ''' <summary>
    ''' Sets 死帐审核 on every ledger row with this plate number, using g_Data's own execution instead
    ''' of a caller's command.
    ''' </summary>
    Public Sub AddSZsh(ByVal BHao As String, ByVal sh As String)
        Tools.InitcomposeStr()
        Tools.SetTxtValue("死帐审核", sh)
        strSql = Tools.ComposetoStr("update", "财务表", "版号 = '" & Replace(BHao, "'", "''") & "'")
        g_Data.ExecuteNonQuery(strSql)
    End Sub

    ''' <summary>
    ''' Deletes every ledger row for the plate on the caller's command, so it runs alongside the
    ''' caller's other statements on that command.
    ''' </summary>
    Public Sub Delcw(ByVal cmd As SqlCommand, ByVal banhao As String)
        strSql = "DELETE FROM 财务表" & _
                 " WHERE (版号 = '" & Replace(banhao, "'", "''") & "')"
        g_Data.ExecuteNonQuery(cmd, strSql)
    End Sub


    ''' <summary>
    ''' Totals 回款金额 in the window (start excluded, end included) per customer or per salesperson.
    ''' Dates are formatted with the invariant culture. A non-empty hkfs keeps payments whose 回款方式
    ''' contains it. An lx other than 客户 or 业务员 leaves strSql unassigned, and Nothing is passed to
    ''' GetDataTable.
    ''' </summary>
    Public Function Searchhk(ByVal sdate As Date, ByVal edate As Date, ByVal lx As String, ByVal hkfs As String) As DataTable
        Dim strSql As String
        Dim dt As DataTable

        If hkfs = "" Then
            If lx = "客户" Then
                ' Customers are grouped by the id returned by HD_fn_GetNewKHid_ByOldid, so old
                ' customer ids that map to one syscompid are summed into one row.
                strSql = "SELECT b.syscompid id,c.ccompname 客户名称, SUM(a.回款金额) AS 回款金额 FROM 回款表 a left join (select id,dbo.HD_fn_GetNewKHid_ByOldid(id) syscompid from 权限_客户管理表) b on a.客户名称=b.id left join sb_company c on b.syscompid = c.syscompid WHERE a.回款日期 > '" & sdate.ToString("yyyyMMdd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "' AND a.回款日期 <= '" & edate.ToString("yyyyMMdd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "' group by b.syscompid,c.ccompname"
            End If

            If lx = "业务员" Then
                strSql = "SELECT b.cPerFeature1,b.cPerFeature2 as 业务员, SUM(a.回款金额) AS 回款金额 FROM 回款表 a left join sb_Person b on a.业务员=b.cPerFeature1 WHERE a.回款日期 > '" & sdate.ToString("yyyyMMdd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "' AND a.回款日期 <= '" & edate.ToString("yyyyMMdd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "' GROUP BY b.cPerFeature1,b.cPerFeature2"
            End If
        Else

            If lx = "客户" Then
                strSql = "SELECT b.syscompid id,c.ccompname 客户名称, SUM(a.回款金额) AS 回款金额 FROM 回款表 a left join (select id,dbo.HD_fn_GetNewKHid_ByOldid(id) syscompid from 权限_客户管理表) b on a.客户名称=b.id left join sb_company c on b.syscompid = c.syscompid  WHERE a.回款日期 > '" & sdate.ToString("yyyyMMdd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "' AND a.回款日期 <= '" & edate.ToString("yyyyMMdd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "' and a.回款方式 like '%" + Replace(hkfs, "'", "''") + "%' group by b.syscompid,c.ccompname"
            End If

            If lx = "业务员" Then
                strSql = "SELECT b.cPerFeature1,b.cPerFeature2 as 业务员, SUM(a.回款金额) AS 回款金额 FROM 回款表 a left join sb_Person b on a.业务员=b.cPerFeature1 WHERE a.回款日期 > '" & sdate.ToString("yyyyMMdd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "' AND a.回款日期 <= '" & edate.ToString("yyyyMMdd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "' and a.回款方式 like '%" + Replace(hkfs, "'", "''") + "%' GROUP BY b.cPerFeature1,b.cPerFeature2"
            End If
        End If

        dt = g_Data.GetDataTable(strSql)
        Return dt
    End Function

    ''' <summary>
    ''' Totals payments by market department, office, customer or salesperson, with optional
    ''' name-substring filters. A filter value of "合计" is treated like a blank one.
    ''' </summary>
    Public Function Searchhk2(ByVal sdate As Date, ByVal edate As Date, ByVal lx As String, ByVal scb As String, ByVal bsc As String, ByVal ywy As String, ByVal khmc As String, ByVal hkfs As String) As DataTable
        Dim strSql As String 'sdate 开始时间 edate 结束时间 
        Dim dt As DataTable
        Dim strChaX As String 'scb 市场部 bsc 办事处 ywy 业务员 khmc 客户名称
        Dim fldbm, fldbsc As String

        ' When no filter applies, strChaX stays Nothing, which & treats as an empty string in the
        ' final query.
        If Trim(scb) <> "" And Trim(scb) <> "合计" Then
            ' Keeps payments whose office is a child of any department whose name contains scb.
            strChaX = "  and a.办事处 in (select cDeptCode from sb_Department where cFaCode in (select cDeptCode from sb_Department where cDeptName like '%" & Replace(Trim(scb), "'", "''") & "%'))"
        End If

        If Trim(bsc) <> "" And Trim(bsc) <> "合计" Then
            strChaX = strChaX & " and d.cDeptName like '%" & Replace(Trim(bsc), "'", "''") & "%'"
        End If

        If Trim(ywy) <> "" And Trim(ywy) <> "合计" Then
            strChaX = strChaX & " and c.cPerFeature2 like '%" & Replace(Trim(ywy), "'", "''") & "%'"
        End If

        If Trim(khmc) <> "" And Trim(khmc) <> "合计" Then
            strChaX = strChaX & " and b.客户名称 like '%" & Replace(Trim(khmc), "'", "''") & "%'"
        End If

        If g_CurrentCultureName = "zh-CN" Then
            fldbm = "e.cDeptName"
            fldbsc = "d.cDeptName"
        Else
            fldbm = "isnull(e.[" & g_CurrentCultureName & "],e.cDeptName) "
            fldbsc = "isnull(d.[" & g_CurrentCultureName & "],d.cDeptName) "
        End If

        strSql = " left join 权限_客户管理表 b on a.客户名称=b.id left join sb_Person c on a.业务员=c.cPerFeature1 left join sb_Department d on a.办事处=d.cDeptCode "
        ' The inner join on the parent department drops payments whose office has no parent
        ' department row, in every grouping and not only 市场部.
        strSql = strSql & " inner join sb_Department e on d.cFaCode=e.cDeptCode left join sb_NormalType f on a.回款方式=f.cCode and f.cType='hkMode' left join sb_NormalType h on a.cYSKMode=h.cCode and h.cType='yskMode' "
        ' At this point strSql holds only the joins and WHERE clause. Each branch below wraps it
        ' with SELECT and GROUP BY, appending the filters and then the hkfs condition.
        strSql = strSql & " WHERE (a.回款日期 > '" & sdate.ToString("yyyyMMdd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "' AND a.回款日期 <= '" & edate.ToString("yyyyMMdd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "')"

        ' As in Searchhk, an lx that matches no branch leaves strSql as just the join tail, which
        ' is then run as-is.
        If hkfs = "" Then
            If lx = "市场部" Then
                strSql = "SELECT " & fldbm & " as 市场部,SUM(a.回款金额) as 回款金额 FROM 回款表 a " & strSql & strChaX & " GROUP BY " & fldbm & ""
            End If

            If lx = "办事处" Then
                strSql = "SELECT " & fldbsc & " as 办事处,SUM(a.回款金额) as 回款金额 FROM 回款表 a " & strSql & strChaX & " GROUP BY " & fldbsc & ""
            End If

            If lx = "客户" Then
                strSql = "SELECT b.客户名称 as 客户名称,SUM(a.回款金额) as 回款金额 FROM 回款表 a " & strSql & strChaX & " GROUP BY b.客户名称"
            End If

            If lx = "业务员" Then
                strSql = "SELECT c.cPerFeature2 as 业务员,SUM(a.回款金额) as 回款金额 FROM 回款表 a " & strSql & strChaX & " GROUP BY c.cPerFeature2"
            End If
        Else
            If lx = "市场部" Then
                strSql = "SELECT " & fldbm & " as 市场部,SUM(a.回款金额) as 回款金额 FROM 回款表 a " & strSql & strChaX & " and a.回款方式 like '%" + Replace(hkfs, "'", "''") + "%' GROUP BY " & fldbm & ""
            End If

            If lx = "办事处" Then
                strSql = "SELECT " & fldbsc & " as 办事处,SUM(a.回款金额) as 回款金额 FROM 回款表 a " & strSql & strChaX & " and a.回款方式 like '%" + Replace(hkfs, "'", "''") + "%' GROUP BY " & fldbsc & ""
            End If

            If lx = "客户" Then
                strSql = "SELECT b.客户名称 as 客户名称,SUM(a.回款金额) as 回款金额 FROM 回款表 a " & strSql & strChaX & " and a.回款方式 like '%" + Replace(hkfs, "'", "''") + "%' GROUP BY b.客户名称"
            End If

            If lx = "业务员" Then
                strSql = "SELECT c.cPerFeature2 as 业务员,SUM(a.回款金额) as 回款金额 FROM 回款表 a " & strSql & strChaX & " and a.回款方式 like '%" + Replace(hkfs, "'", "''") + "%' GROUP BY c.cPerFeature2"
            End If
        End If

        dt = g_Data.GetDataTable(strSql)
        Return dt
    End Function

End Class
