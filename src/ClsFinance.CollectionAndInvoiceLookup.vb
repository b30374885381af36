Imports TELLEVAN.DataBase

Partial Public Class ClsFinance


    ''' <summary>
    ''' Lists 回款表 payments in a date window, with optional filters for market department (scb),
    ''' office, salesperson, customer name and payment method. A filter that is blank or equal to
    ''' "合计" is not applied. All filters except the method are collected in strTmp and appended
    ''' after the date condition.
    ''' </summary>
    Function Searchhk2(ByVal sdate As Date, ByVal edate As Date, ByVal scb As String, ByVal bsc As String, ByVal ywy As String, ByVal khmc As String, ByVal hkfs As String) As DataTable
        Dim strsql, strTmp As String

        ' If this branch is skipped, strTmp is still Nothing, and VB's & treats Nothing as an
        ' empty string, so the appends below still work.
        If Trim(scb) <> "" And Trim(scb) <> "合计" Then
            ' scb picks market departments by name substring, and the payment is kept when its
            ' office's parent (cFaCode) is one of them. Example: scb "东" keeps payments from any
            ' office whose parent department name contains 东.
            strTmp = " " & " and a.办事处 in (select cDeptCode from sb_Department where cFaCode in (select cDeptCode from sb_Department where cDeptName like '%" & Replace(Trim(scb), "'", "''") & "%'))"
        End If

        If Trim(bsc) <> "" And Trim(bsc) <> "合计" Then
            ' The office, salesperson and customer filters are substring LIKE matches on the
            ' joined display names, not exact matches on stored codes as in Searchhk.
            strTmp = strTmp & " and d.cDeptName like '%" & Replace(Trim(bsc), "'", "''") & "%'"
        End If

        If Trim(ywy) <> "" And Trim(ywy) <> "合计" Then
            strTmp = strTmp & " and c.cPerFeature2 like '%" & Replace(Trim(ywy), "'", "''") & "%'"
        End If

        If Trim(khmc) <> "" And Trim(khmc) <> "合计" Then
            strTmp = strTmp & " and b.客户名称 like '%" & Replace(Trim(khmc), "'", "''") & "%'"
        End If

        Dim msBmc As String
        Dim msBsc As String
        Dim msHKFS As String
        Dim msYskMode As String
        If g_CurrentCultureName = "zh-CN" Then
            msBmc = "e.cDeptName"
            msBsc = "d.cDeptName"
            msHKFS = "f.cText"
            msYskMode = "h.cText"
        Else
            msBmc = "isnull(e.[" & g_CurrentCultureName & "],e.cDeptName) "
            msBsc = "isnull(d.[" & g_CurrentCultureName & "],d.cDeptName) "
            msHKFS = "isnull(f.[" & g_CurrentCultureName & "],f.cText) "
            msYskMode = "isnull(h.[" & g_CurrentCultureName & "],h.cText) "
        End If

        ' For 回款方式 '3', the shown method is the method text, a hyphen and the 预收款 mode text from
        ' cYSKMode. Other methods show the method text alone. Under SQL Server's default null
        ' handling, + yields null if either part is null, and the same holds for the
        ' bank-and-account column.
        strsql = "SELECT a.ID, b.客户名称, c.cPerFeature2 as 业务员, " & msBmc & " as 市场部, " & msBsc & " as 办事处, a.回款日期, a.回款金额, (case when a.回款方式='3' then " & msHKFS & " + '-' + " & msYskMode & " else " & msHKFS & " end) as 回款方式,a.剩余,g.cBank + '-' + g.cAccount 银行账号, a.备注,a.cCDHM 承兑号码 FROM 回款表 a "
        strsql = strsql & " left join 权限_客户管理表 b on a.客户名称=b.id left join sb_Person c on a.业务员=c.cPerFeature1 left join sb_Department d on a.办事处=d.cDeptCode "
        ' This join is inner, unlike the left joins around it. A payment whose office row is
        ' missing, or whose office has no parent department row, is dropped from the result.
        strsql = strsql & " inner join sb_Department e on d.cFaCode=e.cDeptCode left join sb_NormalType f on a.回款方式=f.cCode and f.cType='hkMode' left join sb_Bank g on a.cBank=g.ID left join sb_NormalType h on a.cYSKMode=h.cCode and h.cType='yskMode' "


        ' The dates are written with the invariant culture in yyyyMMdd form, so SQL Server reads
        ' them the same way whatever the client culture is. The window leaves out a payment
        ' exactly at sdate and keeps one exactly at edate.
        strsql = strsql & " WHERE (a.回款日期 > '" & sdate.ToString("yyyyMMdd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "' AND a.回款日期 <= '" & edate.ToString("yyyyMMdd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "')"
        ' An empty hkfs adds no method condition. Any other value is a substring match on the
        ' stored method code, so "1" also matches "10" or "21".
        If hkfs = "" Then
            strsql = strsql & strTmp
        Else
            strsql = strsql & strTmp & " and a.回款方式 like '%" & Replace(hkfs, "'", "''") & "%'"
        End If
        Return g_Data.GetDataTable(strsql)
    End Function
    ''' <summary>
    ''' Lists payments like Searchhk2, but it filters by plate type, office code, salesperson code
    ''' and a customer id list, and it shows 版类 instead of 市场部. Every join here is a left join, so a
    ''' payment is not dropped for a missing lookup row.
    ''' </summary>
    Public Function Searchhk(ByVal sdate As Date, ByVal edate As Date, ByVal bl As String, ByVal bsc As String, ByVal ywy As String, ByVal khmc As String, ByVal hkfs As String) As DataTable
        Dim strsql As String

        Dim msBmc As String
        Dim msBanLei As String
        Dim msHKFS As String
        Dim msYskMode As String
        If g_CurrentCultureName = "zh-CN" Then
            msBmc = "d.cDeptName"
            msBanLei = "e.类别名称"
            msHKFS = "f.cText"
            msYskMode = "h.cText"
        Else
            msBmc = "isnull(d.[" & g_CurrentCultureName & "],d.cDeptName) "
            msBanLei = "isnull(e.[" & g_CurrentCultureName & "],e.类别名称) "
            msHKFS = "isnull(f.[" & g_CurrentCultureName & "],f.cText) "
            msYskMode = "isnull(h.[" & g_CurrentCultureName & "],h.cText) "
        End If

        strsql = "SELECT a.ID, b.客户名称, c.cPerFeature2 as 业务员, " & msBmc & " as 办事处, " & msBanLei & " as 版类, a.回款日期, a.回款金额, (case when a.回款方式='3' then " & msHKFS & " + '-' + " & msYskMode & " else " & msHKFS & " end) as 回款方式,a.剩余,g.cBank + '-' + g.cAccount 银行账号, a.备注,a.cCDHM 承兑号码 FROM 回款表 a "
        strsql = strsql & " left join 权限_客户管理表 b on a.客户名称=b.id "
        strsql = strsql & " left join sb_Person c on a.业务员=c.cPerFeature1 "
        strsql = strsql & " left join sb_Department d on a.办事处=d.cDeptCode "
        strsql = strsql & " left join 生产_品种版类 e on a.版类=e.类别编号 "
        strsql = strsql & " left join sb_NormalType f on a.回款方式=f.cCode and f.cType='hkMode' "
        strsql = strsql & " left join sb_Bank g on a.cBank=g.ID"
        strsql = strsql & " left join sb_NormalType h on a.cYSKMode=h.cCode and h.cType='yskMode' "

        ' The method LIKE is always part of the WHERE here. An empty hkfs gives LIKE '%%', which
        ' matches every non-null 回款方式 but still leaves out rows whose method is null.
        strsql = strsql & " WHERE (a.回款日期 > '" & sdate.ToString("yyyyMMdd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "' AND a.回款日期 <= '" & edate.ToString("yyyyMMdd HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "' and a.回款方式 like '%" & Replace(hkfs, "'", "''") & "%')"
        ' "全部" and blank both mean that no plate-type filter is applied.
        If Trim(bl) <> "全部" And Trim(bl) <> "" Then
            strsql = strsql & " and a.版类='" & Replace(Trim(bl), "'", "''") & "'"
        End If
        If Trim(bsc) <> "" Then
            strsql = strsql & " and a.办事处='" & Replace(Trim(bsc), "'", "''") & "'"
        End If
        If Trim(ywy) <> "" Then
            strsql = strsql & " and a.业务员='" & Replace(Trim(ywy), "'", "''") & "'"
        End If
        ' khmc is a comma-separated list of customer ids, turned into a SQL IN list by ToInList.
        If Trim(khmc) <> "" Then
            strsql = strsql & " and a.客户名称 in(" & ToInList(Trim(khmc)) & ")"
        End If
        Return g_Data.GetDataTable(strsql)
    End Function
    ''' <summary>
    ''' Turns a comma-separated list into the body of a SQL IN list. Items that parse as a Long are
    ''' written as invariant integers. All other items become quoted literals with inner quotes
    ''' doubled. Example: "12, 'A''B',C" gives 12,'A''B','C'. An empty input gives one empty item,
    ''' so the result is '' and matches only empty values.
    ''' </summary>
    Private Function ToInList(ByVal ids As String) As String
        Dim parts() As String = ids.Split(","c)
        For i As Integer = 0 To parts.Length - 1
            Dim p As String = Trim(parts(i))
            Dim n As Long
            If Long.TryParse(p, n) Then
                parts(i) = n.ToString(Globalization.CultureInfo.InvariantCulture)
            Else
                ' An item that arrives already quoted has its outer quotes removed and its doubled
                ' quotes undone before it is quoted again, so it ends up quoted once rather than
                ' twice. A lone ' is shorter than two characters, so it is not unwrapped and
                ' becomes ''''.
                If p.Length >= 2 AndAlso p.StartsWith("'") AndAlso p.EndsWith("'") Then
                    p = p.Substring(1, p.Length - 2).Replace("''", "'")
                End If
                parts(i) = "'" & Replace(p, "'", "''") & "'"
            End If
        Next
        Return String.Join(",", parts)
    End Function
    ''' <summary>
    ''' Deletes only the 回款表 row. Any 回款记录 rows or invoice-line allocations made from this payment
    ''' are left as they are. This call is given no SqlCommand, unlike the allocation methods.
    ''' </summary>
    Sub DelHK(ByVal HKID As String)
        strSql = "DELETE FROM 回款表 WHERE (ID = '" & Replace(HKID, "'", "''") & "')"
        g_Data.ExecuteNonQuery(strSql)
    End Sub
    ''' <summary>
    ''' Rewrites the payment's editable columns, including 剩余, from hk.SY. The caller must therefore
    ''' supply the balance that should remain; otherwise allocations already made against this
    ''' payment are no longer reflected in 剩余.
    ''' </summary>
    Sub editHK(ByVal hk As HK)
        Tools.InitcomposeStr()
        Tools.SetTxtValue("回款日期", hk.hkrq)
        Tools.SetTxtValue("客户名称", hk.khname)
        Tools.SetTxtValue("回款金额", hk.hkje)
        Tools.SetTxtValue("回款方式", hk.hkfs)
        Tools.SetTxtValue("业务员", hk.ywy)
        Tools.SetTxtValue("办事处", hk.bsc)
        Tools.SetTxtValue("版类", hk.bl)
        Tools.SetTxtValueN("备注", hk.bz)
        Tools.SetNumValue("剩余", hk.SY)

        strSql = Tools.ComposetoStr("update", "回款表", "ID ='" & hk.ID & "'")
        g_Data.ExecuteNonQuery(strSql)
    End Sub
    ''' <summary>
    ''' Lists plates entered in the 输入日期 window that have no invoice yet (发票号 null or empty), oldest
    ''' first. 总价, 优惠 and 减免 read 0 when null. The LB0005 condition sits in the department join, so
    ''' an office of that fee type leaves 办事处 null instead of removing the row.
    ''' </summary>
    Function SearchKHFP(ByVal banlei As String, ByVal BSC As String, ByVal YWY As String, ByVal KHname As String, ByVal banhao As String, ByVal atime As Date, ByVal btime As Date) As DataTable
        Dim strsql As String

        Dim msGYCL As String
        Dim msBMC As String
        If g_CurrentCultureName = "zh-CN" Then
            msGYCL = "e.cText"
            msBMC = "g.cDeptName"
        Else
            msGYCL = "isnull(e.[" & g_CurrentCultureName & "],e.cText) "
            msBMC = "isnull(g.[" & g_CurrentCultureName & "],g.cDeptName) "
        End If

        strsql = "SELECT a.版号,a.加工支数,a.版长,a.周长,z.颜色,b.客户名称,a.品名,convert(varchar(16),a.登记日期,20) as 登记日期,a.输入日期 as 发版日期," & msGYCL & " as 加工材料,isnull(a.总价,0) as 总价,isnull(a.优惠,0) as 优惠,isnull(a.cJMTotal,0) as 减免,f.cPerFeature2 as 业务员," & msBMC & " as 办事处 FROM 财务表 a "
        strsql = strsql & " left join 权限_客户管理表 b on a.客户名称=b.id "
        strsql = strsql & " left join sb_NormalType e on a.加工材料=e.cCode and e.cType='BanGunSource' "
        strsql = strsql & " left join sb_Person f on a.业务员=f.cPerFeature1 "
        strsql = strsql & " left join sb_Department g on a.办事处=g.cDeptCode and g.cfeetype<>'LB0005' "
        strsql = strsql & " left join 生产_产品资料主表 z on a.版号=z.版号 "
        strsql = strsql & " WHERE (a.[State] =0 or a.[State] is null) and  (a.发票号 IS NULL OR a.发票号='') AND a.输入日期 > '" & atime & "' AND a.输入日期 <= '" & btime & "' "
        '再当月版号，销售员，版类，办事处，固定
        If Trim(banlei) <> "全部" And Trim(banlei) <> "" Then strsql = strsql & " AND (a.版类 = '" & Replace(banlei, "'", "''") & "')" '无“全部”的情况下
        If BSC <> "" Then strsql = strsql & " AND (a.办事处 = '" & Replace(BSC, "'", "''") & "')"
        If banhao <> "" Then strsql = strsql & " AND (a.版号 = '" & Replace(banhao, "'", "''") & "')"
        ' KHname is a comma-separated customer id list, expanded through ToInList.
        If KHname <> "" Then strsql = strsql & " AND (a.客户名称 in(" & ToInList(KHname) & "))"
        If YWY <> "" Then strsql = strsql & " AND (a.业务员 = '" & Replace(YWY, "'", "''") & "')"
        strsql = strsql & " ORDER BY a.输入日期 "
        Return g_Data.GetDataTable(strsql)
    End Function
    ''' <summary>
    ''' Pairs invoices dated in the window with the live 财务表 rows whose 发票号 equals the invoice
    ''' number exactly. A plate whose 发票号 holds several comma-separated numbers is not returned
    ''' here. Invoice-side filters go into stmp inside the 发票表 subquery, and the plate-number filter
    ''' goes into stmp2 inside the 财务表 subquery.
    ''' </summary>
    Function Searchfp(ByVal bl As String, ByVal bsc As String, ByVal ywy As String, ByVal khmc As String, ByVal bh As String, ByVal kphao As String, ByVal kpdw As String, ByVal stime As Date, ByVal etime As Date) As DataTable
        Dim strsql As String
        Dim stmp As String
        Dim msBmc As String

        If g_CurrentCultureName = "zh-CN" Then
            msBmc = "g.cDeptName"
        Else
            msBmc = "isnull(g.[" & g_CurrentCultureName & "],g.cDeptName) "
        End If

        stmp = ""
        Dim stmp2 As String = ""

        If Trim(bl) <> "全部" And Trim(bl) <> "" Then
            stmp = stmp & " and 版类='" & Replace(Trim(bl), "'", "''") & "'"
        End If
        If Trim(bsc) <> "" Then
            stmp = stmp & " and 办事处='" & Replace(Trim(bsc), "'", "''") & "'"
        End If
        If Trim(ywy) <> "" Then
            stmp = stmp & " and 业务员='" & Replace(Trim(ywy), "'", "''") & "'"
        End If
        If Trim(khmc) <> "" Then
            stmp = stmp & " and 客户名称 in(" & ToInList(Trim(khmc)) & ")"
        End If
        ' The plate number is a substring match and narrows only the 财务表 side of the join.
        If Trim(bh) <> "" Then
            stmp2 = stmp2 & " and 版号 like '%" & Replace(Trim(bh), "'", "''") & "%'"
        End If
        If Trim(kphao) <> "" Then
            stmp = stmp & " and 开票号码 like '%" & Replace(Trim(kphao), "'", "''") & "%'"
        End If
        If Trim(kpdw) <> "" Then
            stmp = stmp & " and 开票单位 like '%" & Replace(Trim(kpdw), "'", "''") & "%'"
        End If

        '再当月发票号，版类，业务员，办事处,开票单位
        strsql = "select c.客户名称, f.cPerFeature2 as 业务员, " & msBmc & " as 办事处,b2.IFB28 as 客户订单号, b.版号, b.品名, b.加工支数, b.版长, b.周长, isnull(b.总价,0) as 总价, isnull(b.优惠,0) as 优惠,a.开票号码, a.开票金额, a.开票日期, a.开票单位,a.备注   from (select * from 发票表 where 开票日期 > '" & stime & "' AND 开票日期 <= '" & etime & "' " & stmp & ") a " & _
            "inner join (select * from 财务表 where (dbo.[财务表].[State] =0 or dbo.[财务表].[State] is null) and  1=1 " & stmp2 & ") as b on a.开票号码=b.发票号 "
        ' PRDIFB is matched on IFB02 = 版号, and supplies IFB28 as the customer order number. It is
        ' a left join, so a plate with no PRDIFB row is kept with a null order number.
        strsql = strsql & " left join PRDIFB b2 on b2.IFB02 = b.版号 "
        strsql = strsql & " left join 权限_客户管理表 c on a.客户名称=c.id "
        strsql = strsql & " left join sb_Person f on a.业务员=f.cPerFeature1 "
        strsql = strsql & " left join sb_Department g on a.办事处=g.cDeptCode and g.cfeetype<>'LB0005' "

        Return g_Data.GetDataTable(strsql)
    End Function
    ''' <summary>
    ''' Lists invoices themselves, one row per 发票表 row, with no plate detail. The 红字发票号码 and 原发票号码
    ''' columns show '' when HZKPHM or OldKPHM is null, so callers can test them as text.
    ''' </summary>
    Function Searchfp1(ByVal bl As String, ByVal bsc As String, ByVal ywy As String, ByVal khmc As String, ByVal bh As String, ByVal kphao As String, ByVal kpdw As String, ByVal stime As Date, ByVal etime As Date) As DataTable
        Dim strsql As String
        Dim msBmc As String

        If g_CurrentCultureName = "zh-CN" Then
            msBmc = "g.cDeptName"
        Else
            msBmc = "isnull(g.[" & g_CurrentCultureName & "],g.cDeptName) "
        End If

        strsql = "SELECT ''as aa ,c.客户名称, f.cPerFeature2 as 业务员, " & msBmc & " as 办事处, a.开票号码, a.开票金额,a.iNoTax as 未含税金额,a.iTax as 税额, a.开票日期, a.开票单位,a.备注,a.id,a.iVoucherID,isnull(a.HZKPHM,'') 红字发票号码,isnull(a.OldKPHM,'') 原发票号码 FROM 发票表 a "
        strsql = strsql & " left join 权限_客户管理表 c on a.客户名称=c.id "
        strsql = strsql & " left join sb_Person f on a.业务员=f.cPerFeature1 "
        strsql = strsql & " left join sb_Department g on a.办事处=g.cDeptCode and g.cfeetype<>'LB0005' "

        strsql = strsql & " WHERE (a.开票日期 > '" & stime & " ' AND a.开票日期 <= '" & etime & "')  " '再当月发票号，版类，业务员，办事处,开票单位
        If Trim(bl) <> "全部" And Trim(bl) <> "" Then
            strsql = strsql & " and a.版类='" & Replace(Trim(bl), "'", "''") & "'"
        End If
        If Trim(bsc) <> "" Then
            strsql = strsql & " and a.办事处='" & Replace(Trim(bsc), "'", "''") & "'"
        End If
        If Trim(ywy) <> "" Then
            strsql = strsql & " and a.业务员='" & Replace(Trim(ywy), "'", "''") & "'"
        End If
        If Trim(khmc) <> "" Then
            strsql = strsql & " and a.客户名称 in(" & ToInList(Trim(khmc)) & ")"
        End If
        If Trim(kpdw) <> "" Then
            strsql = strsql & " and a.开票单位 like '%" & Replace(Trim(kpdw), "'", "''") & "%'"
        End If
        If Trim(kphao) <> "" Then
            strsql = strsql & " and a.开票号码 like '%" & Replace(Trim(kphao), "'", "''") & "%'"
        End If

        Return g_Data.GetDataTable(strsql)
    End Function
    ''' <summary>
    ''' Returns the plates behind one invoice number, and the linking method depends on whether the
    ''' invoice has 发票明细表 lines. With lines, plates come through those lines (状态 other than 1), and
    ''' 开票金额 is each line's amount. Without lines, plates are matched by the text of 财务表.发票号, and
    ''' 开票金额 is the invoice total.
    ''' </summary>
    Function Searchfpmx(ByVal fph As String)

        Dim strsql As String
        Dim msBmc As String

        If g_CurrentCultureName = "zh-CN" Then
            msBmc = "g.cDeptName"
        Else
            msBmc = "isnull(g.[" & g_CurrentCultureName & "],g.cDeptName) "
        End If

        strsql = "select 1 from 发票表 a inner join 发票明细表 b on a.ID=b.发票ID where a.开票号码='" & Replace(fph, "'", "''") & "'"


        ' The probe yields "1" only when at least one detail line joins to this invoice number;
        ' anything else takes the text-matching branch.
        If g_Data.GetOneResult(strsql) = "1" Then
            strsql = "SELECT e.客户名称,f.cPerFeature2 as 业务员," & msBmc & " as 办事处,c.IFB28 as 客户订单号, c.版号, c.品名,c.颜色, c.加工支数,c.激光支数,c.自带料支数,c.版长, c.周长, isnull(c.总价,0) as 总价,isnull(c.优惠,0) as 优惠,c.入库时间, d.开票号码, isnull(c.开票金额,0)开票金额, d.开票日期, d.开票单位 "
            strsql = strsql & " FROM 发票表 d left JOIN (select a.入库时间,a.发票号,a.版号, a.品名, a.加工支数,b.颜色,a.激光支数,a.自带料支数, a.版长, a.周长, a.总价, a.优惠  ,h.发票ID,h.开票金额,b2.ifb28 "
            strsql = strsql & " from 财务表 a left join PRDIFB b2 on b2.IFB02 = a.版号 left join dbo.[生产_产品资料主表] b on (a.[State] =0 or a.[State] is null) and a.版号=b.版号 And (b.[State] =0 or b.[State] is null)"
            strsql = strsql & " left join 发票明细表 h on h.状态<>1 and h.版号=a.版号 where (a.[State] =0 or a.[State] is null)) c "
            strsql = strsql & " ON c.发票ID=d.ID "
            strsql = strsql & " left join 权限_客户管理表 e on d.客户名称=e.id "
            strsql = strsql & " left join sb_Person f on d.业务员=f.cPerFeature1 "
            strsql = strsql & " left join sb_Department g on d.办事处=g.cDeptCode "
            ' The cfeetype test is in the WHERE, not in the join. An invoice whose office lookup
            ' finds no row has a null cfeetype, which fails <> and removes the invoice from the
            ' result.
            strsql = strsql & " WHERE   d.开票号码='" & Replace(fph, "'", "''") & "' and g.cfeetype<>'lb0005' "

        Else
            strsql = "SELECT e.客户名称,f.cPerFeature2 as 业务员," & msBmc & " as 办事处, c.版号, c.品名,c.颜色, c.加工支数,c.激光支数,c.自带料支数,c.版长, c.周长, isnull(c.总价,0) as 总价,isnull(c.优惠,0) as 优惠,c.入库时间, d.开票号码, d.开票金额, d.开票日期, d.开票单位 "
            strsql = strsql & " FROM 发票表 d left JOIN (select a.入库时间,a.发票号,a.版号, a.品名, a.加工支数,b.颜色,a.激光支数,a.自带料支数, a.版长, a.周长, a.总价, a.优惠 "
            strsql = strsql & " from 财务表 a left join dbo.[生产_产品资料主表] b on (a.[State] =0 or a.[State] is null) and a.版号=b.版号 And (b.[State] =0 or b.[State] is null) where (a.[State] =0 or a.[State] is null)) c "
            ' 发票号 may list several invoice numbers separated by commas. The four tests match the
            ' number as the whole value, or as the first, a middle or the last item. Example:
            ' invoice B2 matches "A1,B2,C3" through '%,B2,%' but not "B22,C3", because the prefix
            ' test requires 'B2,'.
            strsql = strsql & " ON (c.发票号 = d.开票号码 OR c.发票号 LIKE d.开票号码 + ',%' OR c.发票号 LIKE '%,' + d.开票号码 + ',%' OR c.发票号 LIKE '%,' + d.开票号码) "

            strsql = strsql & " left join 权限_客户管理表 e on d.客户名称=e.id "
            strsql = strsql & " left join sb_Person f on d.业务员=f.cPerFeature1 "
            strsql = strsql & " left join sb_Department g on d.办事处=g.cDeptCode "
            strsql = strsql & " WHERE   d.开票号码='" & Replace(fph, "'", "''") & "' and g.cfeetype<>'lb0005' "
        End If

        Return g_Data.GetDataTable(strsql)
    End Function
    ''' <summary>
    ''' Returns every column of the invoice with this exact number. An empty kph adds no WHERE, so
    ''' every invoice is returned.
    ''' </summary>
    Function Searchfp(ByVal kph As String) As DataTable
        Dim strsql As String = "select a.* FROM 发票表 a"
        If kph <> "" Then
            strsql = strsql & " where a.开票号码='" & Replace(kph, "'", "''") & "'"
        End If

        Return g_Data.GetDataTable(strsql)
    End Function

    ''' <summary>
    ''' Finds live finance rows linked to one invoice number, using the same four comma-list tests
    ''' as Searchfpmx. The select list comes from cwTostr(False).
    ''' </summary>
    Function Searchcw1(ByVal kph As String) As DataTable
        Dim strsql As String
        Dim kphSql As String = Replace(kph, "'", "''")

        strsql = cwTostr(False) & " where (a.[State] =0 or a.[State] is null) and  (a.发票号='" & kphSql & "' or a.发票号 like '" & kphSql & ",%' or " & _
        "a.发票号 like '%," & kphSql & ",%' or a.发票号 like '%," & kphSql & "')"

        Return g_Data.GetDataTable(strsql)
    End Function

    ''' <summary>
    ''' tj is appended as raw SQL after the State filter, so the caller writes the condition and its
    ''' quoting.
    ''' </summary>
    Function Searchcw3(ByVal tj As String) As DataTable
        Dim strsql As String = ""
        If Not tj = "" Then
            strsql = cwTostr(False) & "  where (a.[State] =0 or a.[State] is null) and  " & tj
        End If

        Return g_Data.GetDataTable(strsql)
    End Function

    ''' <summary>
    ''' Clears 发票号 on every plate in the comma-separated tj. The loop builds "  版号='A' or  版号='B' or
    ''' ", and removing three characters at the last "or" drops the trailing "or ". The trailing one
    ''' is always the last occurrence, so an "or" inside a plate number does not matter.
    ''' </summary>
    Sub updatafp(ByVal cmd As SqlClient.SqlCommand, ByVal tj As String)

        Dim banhaos() As String = tj.Split(","c)
        Dim i As Integer = 0
        Dim s As String = " "
        For i = 0 To banhaos.Length - 1
            s = s & " 版号='" & Replace(banhaos(i), "'", "''") & "' or "
        Next
        s = s.Remove(s.LastIndexOf("or"), 3)

        Tools.InitcomposeStr()
        Tools.SetValue("发票号", "null")
        strSql = Tools.ComposetoStr("update", "财务表", s)


        g_Data.ExecuteNonQuery(cmd, strSql)
    End Sub
    ''' <summary>
    ''' Runs three updates on the caller's cmd. They write the invoice header by fp.id, set 发票号 on
    ''' the plates selected by the raw condition bh, and set 开票金额 on the plates selected by bh2. bh
    ''' and bh2 are WHERE texts built by the caller.
    ''' </summary>
    Sub updatafp(ByVal cmd As SqlClient.SqlCommand, ByVal fp As FP, ByVal bh As String, ByVal bh2 As String)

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
        strSql = Tools.ComposetoStr("update", "发票表", " id=" & fp.id)
        g_Data.ExecuteNonQuery(cmd, strSql)

        Tools.InitcomposeStr()
        Tools.SetTxtValue("发票号", fp.kphao)
        strSql = Tools.ComposetoStr("update", "财务表", bh)
        g_Data.ExecuteNonQuery(cmd, strSql)

        Tools.InitcomposeStr()
        Tools.SetTxtValue("开票金额", fp.kpje)
        strSql = Tools.ComposetoStr("update", "财务表", bh2)
        g_Data.ExecuteNonQuery(cmd, strSql)

    End Sub

    ''' <summary>
    ''' Used when plates carry several invoices. Both plate sets get the combined number text
    ''' kphaoAll. Plates in bh get 开票金额 0, and plates in bh2 get kpjeAll. The bh2 update runs last,
    ''' so a plate matching both conditions ends with kpjeAll.
    ''' </summary>
    Sub updatafp(ByVal cmd As SqlClient.SqlCommand, ByVal fp As FP, ByVal bh As String, ByVal bh2 As String, ByVal kpjeAll As Double, ByVal kphaoAll As String)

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
        strSql = Tools.ComposetoStr("update", "发票表", " id=" & fp.id)
        g_Data.ExecuteNonQuery(cmd, strSql)

        Tools.InitcomposeStr()
        Tools.SetTxtValue("发票号", kphaoAll)
        Tools.SetTxtValue("开票金额", 0)
        strSql = Tools.ComposetoStr("update", "财务表", bh)
        g_Data.ExecuteNonQuery(cmd, strSql)

        Tools.InitcomposeStr()
        Tools.SetTxtValue("发票号", kphaoAll)
        Tools.SetTxtValue("开票金额", kpjeAll)
        strSql = Tools.ComposetoStr("update", "财务表", bh2)
        g_Data.ExecuteNonQuery(cmd, strSql)

    End Sub

    ''' <summary>
    ''' Matches plate numbers by prefix: bh "AB" finds "AB" and "AB12" but not "XAB". A % or _ in bh
    ''' acts as a LIKE wildcard.
    ''' </summary>
    Function Searchcw2(ByVal bh As String) As DataTable
        Dim strsql As String

        strsql = cwTostr(False) & " where (a.[State] =0 or a.[State] is null) and  a.版号 like '" & Replace(bh, "'", "''") & "%'"

        Return g_Data.GetDataTable(strsql)
    End Function
End Class
