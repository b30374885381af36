' Builds and runs the finance queries that list uninvoiced, partly invoiced and pending rows of
' 财务表, and records new invoices. The three cw* builders return a SELECT and FROM with left joins
' but no WHERE; each SearchKHFP/SearchYWYFP overload picks a builder, appends state, date,
' invoice-status, customer and salesperson filters, optionally unions discount and relief rows,
' and passes the text to g_Data.GetDataTable. Display names follow g_CurrentCultureName, with a
' fallback to the Chinese column. AddFP writes an invoice row and then adjusts 财务表 through the
' same SqlCommand, composing each statement with Tools.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports TELLEVAN.DataBase

Partial Public Class ClsFinance

#Region "属性说明"

#End Region

    ''' <summary>
    ''' Checks that a caller-supplied list can be placed inside an SQL IN (...) and returns it
    ''' unchanged. It accepts comma-separated integers (a leading minus is allowed) or single-quoted
    ''' strings with an optional N prefix and doubled inner quotes, with spaces around commas. For
    ''' example, "3, -7,N'ab''c'" passes, while "3;x" or an empty string throws ArgumentException.
    ''' \z anchors the match at the very end, so a trailing newline also fails.
    ''' </summary>
    Private Shared Function ToSqlInList(ByVal list As String) As String
        If Not Regex.IsMatch(list, "^\s*(?:-?[0-9]+|N?'(?:[^']|'')*')(?:\s*,\s*(?:-?[0-9]+|N?'(?:[^']|'')*'))*\s*\z") Then
            Throw New ArgumentException("Invalid list of values.", "list")
        End If
        Return list
    End Function


    ''' <summary>
    ''' Returns the shared SELECT ... FROM 财务表 a plus lookup joins used by SearchKHFP(KHname) and
    ''' SearchYWYFP; callers append WHERE and ORDER BY. With flag False, rows come straight from
    ''' 财务表, including a 结算方式 text looked up in sb_NormalType (type 'PayCyc') and defaulting to ''.
    ''' With flag True, 优惠金额 and 减免金额 are read from aliases j and m, which this method never joins,
    ''' so the caller must append joins for those aliases.
    ''' </summary>
    Public Function cwTostr(Optional ByVal flag As Boolean = False) As String
        Dim lbMc, banleiMc, jgclMc, bscMc, dzfsMc, scbMc, shMc, szMc As String
        ' For zh-CN the base name columns are used directly. For any other culture each name comes
        ' from a column named after the culture, such as c.[en-US], and isnull falls back to the
        ' base column when that translation is NULL.
        If g_CurrentCultureName = "zh-CN" Then
            lbMc = "c.类别名称"
            banleiMc = "d.类别名称"
            jgclMc = "e.cText"
            bscMc = "g.cDeptName"
            dzfsMc = "h.cText"
            scbMc = "i.cDeptName"
            shMc = "l.cText"
            szMc = "k.cText"

        Else
            lbMc = "isnull(c.[" & g_CurrentCultureName & "],c.类别名称) "
            banleiMc = "isnull(d.[" & g_CurrentCultureName & "],d.类别名称) "
            jgclMc = "isnull(e.[" & g_CurrentCultureName & "],e.cText) "
            bscMc = "isnull(g.[" & g_CurrentCultureName & "],g.cDeptName) "
            dzfsMc = "isnull(h.[" & g_CurrentCultureName & "],h.cText) "
            scbMc = "isnull(i.[" & g_CurrentCultureName & "],i.cDeptName) "
            shMc = "isnull(l.[" & g_CurrentCultureName & "],l.cText) "
            szMc = "isnull(k.[" & g_CurrentCultureName & "],k.cText) "
        End If
        Dim retstr As String

        If Not flag Then
            retstr = "SELECT a.版号,a.输入日期,b.客户名称,a.品名,isnull(a.加工支数,0) as 加工支数,a.版长,a.周长,z.颜色," _
            & lbMc & " as 类别," _
            & banleiMc & " as 版类," _
            & jgclMc & " as 加工材料,isnull(a.总价,0) as 总价,isnull(a.优惠,0) as 优惠,isnull(a.cJMTotal,0) as 减免,a.备注,f.cPerFeature2 as 业务员," _
            & bscMc & " as 办事处,a.发版号,a.议定价,a.保价金额,a.运费,a.发票号,a.付款,a.到帐,a.合同号,a.登记日期," _
            & shMc & " as 审核,isnull(a.付款金额,0) as 付款金额,a.付款日期,a.付款方式,isnull(a.到帐金额,0) as 到帐金额,a.到帐日期," _
            & dzfsMc & " as 到帐方式,a.印刷品种,a.客户级别,isnull(a.尾款,0) as 尾款,a.申免批准理由," _
            & szMc & " as 死帐,a.ID,a.入库时间,a.发版单打印," _
            & scbMc & " as 市场部,a.开票金额,a.死帐审核,a.计算类别,a.计算单价,a.审核时间,a.激光支数,a.自带料支数," _
            & "isnull(a.结算方式,'') 结算方式编号," _
            & "isnull((select [cText] from [sb_NormalType] where cType='PayCyc' and [cCode]=isnull(a.[结算方式],'')),'') 结算方式 " _
            & "FROM 财务表 a "
        Else
            ' Kept column for column in line with the flag False list: 加工材料 becomes the constant
            ' '优惠查询' and 总价 becomes 0. That lets the two shapes be combined with union all.
            retstr = "SELECT a.版号,a.输入日期,b.客户名称,a.品名,isnull(a.加工支数,0) as 加工支数,a.版长,a.周长,z.颜色," _
            & lbMc & " as 类别," _
            & banleiMc & " as 版类,'优惠查询' as [加工材料],0 as [总价], isnull(j.优惠金额,0) as 优惠金额,isnull(m.减免金额,0) as 减免金额,a.备注,f.cPerFeature2 as 业务员," _
            & bscMc & " as 办事处,a.发版号,a.议定价,a.保价金额,a.运费,a.发票号,a.付款,a.到帐,a.合同号,a.登记日期," _
            & shMc & " as 审核,isnull(a.付款金额,0) as 付款金额,a.付款日期,a.付款方式,isnull(a.到帐金额,0) as 到帐金额,a.到帐日期," _
            & dzfsMc & " as 到帐方式,a.印刷品种,a.客户级别,isnull(a.尾款,0) as 尾款,a.申免批准理由," _
            & szMc & " as 死帐,a.ID,a.入库时间,a.发版单打印," _
            & scbMc & " as 市场部,a.开票金额,a.死帐审核,a.计算类别,a.计算单价,a.审核时间,a.激光支数,a.自带料支数 " _
            & "FROM 财务表 a "
        End If

        ' All lookups are left joins, so a 财务表 row stays in the result even when its customer,
        ' category, department or code has no match; the name column is then NULL. The
        ' sb_NormalType joins include cType in the ON clause so each alias reads only its own code
        ' family.
        retstr = retstr & " left join 权限_客户管理表 b on a.客户名称=b.id "
        retstr = retstr & " left join 生产_品种版类 c on a.类别=c.类别编号 "
        retstr = retstr & " left join 生产_品种版类 d on a.版类=d.类别编号 "
        retstr = retstr & " left join sb_NormalType e on a.加工材料=e.cCode and e.cType='BanGunSource' "
        retstr = retstr & " left join sb_Person f on a.业务员=f.cPerFeature1 "
        retstr = retstr & " left join sb_Department g on a.办事处=g.cDeptCode "
        retstr = retstr & " left join sb_NormalType h on a.到帐方式=h.cCode and h.cType='hkMode' "
        retstr = retstr & " left join sb_Department i on a.市场部=i.cDeptCode "
        retstr = retstr & " left join sb_NormalType l on a.审核=l.cCode and l.cType='bfsh' "
        retstr = retstr & " left join sb_NormalType k on a.死帐=k.cCode and k.cType='szhFlag' "

        retstr = retstr & " left join 生产_产品资料主表 z on a.版号=z.版号 "
        Return retstr
    End Function

    ''' <summary>
    ''' Same query as cwTostr, but it drops 结算方式 and adds invoice-amount columns. 已开票金额 is 开票金额 with
    ''' NULL read as 0. 待开票金额 is 总价 − 优惠 − cJMtotal − 开票金额; for example 1000 − 50 − 30 − 200 = 720.
    ''' 本次开票金额 is a constant 0.00. The seven-argument SearchKHFP uses this builder for both branches
    ''' of its union.
    ''' </summary>
    Public Function cwTostrNew(Optional ByVal flag As Boolean = False) As String
        Dim lbMc, banleiMc, jgclMc, bscMc, dzfsMc, scbMc, shMc, szMc As String
        If g_CurrentCultureName = "zh-CN" Then
            lbMc = "c.类别名称"
            banleiMc = "d.类别名称"
            jgclMc = "e.cText"
            bscMc = "g.cDeptName"
            dzfsMc = "h.cText"
            scbMc = "i.cDeptName"
            shMc = "l.cText"
            szMc = "k.cText"

        Else
            lbMc = "isnull(c.[" & g_CurrentCultureName & "],c.类别名称) "
            banleiMc = "isnull(d.[" & g_CurrentCultureName & "],d.类别名称) "
            jgclMc = "isnull(e.[" & g_CurrentCultureName & "],e.cText) "
            bscMc = "isnull(g.[" & g_CurrentCultureName & "],g.cDeptName) "
            dzfsMc = "isnull(h.[" & g_CurrentCultureName & "],h.cText) "
            scbMc = "isnull(i.[" & g_CurrentCultureName & "],i.cDeptName) "
            shMc = "isnull(l.[" & g_CurrentCultureName & "],l.cText) "
            szMc = "isnull(k.[" & g_CurrentCultureName & "],k.cText) "
        End If
        Dim retstr As String

        If Not flag Then
            retstr = "SELECT a.版号,a.输入日期,b.客户名称,a.品名,isnull(a.加工支数,0) as 加工支数,a.版长,a.周长,z.颜色," _
            & lbMc & " as 类别," _
            & banleiMc & " as 版类," _
            & jgclMc & " as 加工材料,isnull(a.总价,0) as 总价,isnull(a.优惠,0) as 优惠,isnull(a.cJMTotal,0) as 减免,a.备注,f.cPerFeature2 as 业务员," _
            & bscMc & " as 办事处,a.发版号,a.议定价,a.保价金额,a.运费,a.发票号,a.付款,a.到帐,a.合同号,a.登记日期," _
            & shMc & " as 审核,isnull(a.付款金额,0) as 付款金额,a.付款日期,a.付款方式,isnull(a.到帐金额,0) as 到帐金额,a.到帐日期," _
            & dzfsMc & " as 到帐方式,a.印刷品种,a.客户级别,isnull(a.尾款,0) as 尾款,a.申免批准理由," _
            & szMc & " as 死帐,a.ID,a.入库时间,a.发版单打印," _
            & scbMc & " as 市场部,isnull(a.开票金额,0) 已开票金额,isnull(a.总价,0)-isnull(a.优惠,0)-isnull(a.cJMtotal,0)-isnull(a.开票金额,0) 待开票金额,0.00 as 本次开票金额,a.死帐审核,a.计算类别,a.计算单价,a.审核时间,a.激光支数,a.自带料支数 " _
            & "FROM 财务表 a "
        Else
            ' Its column count and order match the flag False branch, which union all needs. 待开票金额
            ' is still computed from 财务表, so it is NULL on discount or relief rows that have no
            ' matching 财务表 row.
            retstr = "SELECT a.版号,a.输入日期,b.客户名称,a.品名,isnull(a.加工支数,0) as 加工支数,a.版长,a.周长,z.颜色," _
            & lbMc & " as 类别," _
            & banleiMc & " as 版类,'优惠查询' as [加工材料],0 as [总价], isnull(j.优惠金额,0) as 优惠金额,isnull(m.减免金额,0) as 减免金额,a.备注,f.cPerFeature2 as 业务员," _
            & bscMc & " as 办事处,a.发版号,a.议定价,a.保价金额,a.运费,a.发票号,a.付款,a.到帐,a.合同号,a.登记日期," _
            & shMc & " as 审核,isnull(a.付款金额,0) as 付款金额,a.付款日期,a.付款方式,isnull(a.到帐金额,0) as 到帐金额,a.到帐日期," _
            & dzfsMc & " as 到帐方式,a.印刷品种,a.客户级别,isnull(a.尾款,0) as 尾款,a.申免批准理由," _
            & szMc & " as 死帐,a.ID,a.入库时间,a.发版单打印," _
            & scbMc & " as 市场部,isnull(a.开票金额,0) 已开票金额,isnull(a.总价,0)-isnull(a.优惠,0)-isnull(a.cJMtotal,0)-isnull(a.开票金额,0) 待开票金额,0.00 as 本次开票金额,a.死帐审核,a.计算类别,a.计算单价,a.审核时间,a.激光支数,a.自带料支数 " _
            & "FROM 财务表 a "
        End If

        retstr = retstr & " left join 权限_客户管理表 b on a.客户名称=b.id "
        retstr = retstr & " left join 生产_品种版类 c on a.类别=c.类别编号 "
        retstr = retstr & " left join 生产_品种版类 d on a.版类=d.类别编号 "
        retstr = retstr & " left join sb_NormalType e on a.加工材料=e.cCode and e.cType='BanGunSource' "
        retstr = retstr & " left join sb_Person f on a.业务员=f.cPerFeature1 "
        retstr = retstr & " left join sb_Department g on a.办事处=g.cDeptCode "
        retstr = retstr & " left join sb_NormalType h on a.到帐方式=h.cCode and h.cType='hkMode' "
        retstr = retstr & " left join sb_Department i on a.市场部=i.cDeptCode "
        retstr = retstr & " left join sb_NormalType l on a.审核=l.cCode and l.cType='bfsh' "
        retstr = retstr & " left join sb_NormalType k on a.死帐=k.cCode and k.cType='szhFlag' "

        retstr = retstr & " left join 生产_产品资料主表 z on a.版号=z.版号 "

        Return retstr
    End Function
    ''' <summary>
    ''' Lists live rows of 财务表 (State 0 or NULL) whose 发票号 is NULL or empty, oldest 输入日期 first. An
    ''' empty KHname returns every customer; otherwise KHname must be a list accepted by
    ''' ToSqlInList, or ArgumentException is thrown before any query runs.
    ''' </summary>
    Public Function SearchKHFP(ByVal KHname As String) As DataTable
        Dim sqlstr As String = cwTostr(False)
        If KHname = "" Then
            '未开票查询
            sqlstr = sqlstr & " WHERE (a.[State] =0 or a.[State] is null) and  (a.发票号 IS NULL OR a.发票号='')  ORDER BY a.输入日期 "
        Else
            sqlstr = sqlstr & " WHERE (a.[State] =0 or a.[State] is null) and  (a.发票号 IS NULL OR a.发票号='') AND (a.客户名称 in(" & ToSqlInList(KHname) & ")) ORDER BY a.输入日期 "
        End If
        Return g_Data.GetDataTable(sqlstr)

    End Function

    ''' <summary>
    ''' Same uninvoiced filter for one salesperson. Single quotes in YWname are doubled, so O'Neil
    ''' becomes 'O''Neil' in the SQL text. The rows come back in no guaranteed order.
    ''' </summary>
    Public Function SearchYWYFP(ByVal YWname As String) As DataTable
        Dim sqlstr As String = cwTostr(False)
        sqlstr = sqlstr & " WHERE (a.[State] =0 or a.[State] is null) and  (发票号 IS NULL OR 发票号='') AND (a.业务员 = '" & Replace(YWname, "'", "''") & "') "
        Return g_Data.GetDataTable(sqlstr)

    End Function
    ''' <summary>
    ''' Query for uninvoiced or partly invoiced rows within a date window. The window is exclusive
    ''' at atime and inclusive at btime, and both DateTime values are turned into text by string
    ''' concatenation. zt also chooses the sort column at the end: 输入日期 when False, 登记日期 when True.
    ''' </summary>
    Public Function SearchKHFP(ByVal KHname As String, ByVal YWY As String, ByVal atime As DateTime, ByVal btime As DateTime, Optional ByVal blnShow As Boolean = False, Optional ByVal zt As Boolean = False, Optional ByVal bfkp As Boolean = False) As DataTable
        Dim sqlstr As String = cwTostrNew(False)
        ' With zt True, rows whose 输入日期 is NULL or empty are added to the date window rather than
        ' dropped.
        If Not zt Then
            '登记日期
            sqlstr = sqlstr & " WHERE (a.[State] =0 or a.[State] is null)  AND a.输入日期 > '" & atime & "' AND a.输入日期 <= '" & btime & "'"

        ElseIf zt Then
            '记账年月
            sqlstr = sqlstr & " WHERE (a.[State] =0 or a.[State] is null) AND ((a.输入日期 > '" & atime & "' AND a.输入日期 <= '" & btime & "') or (a.输入日期 is null or a.输入日期=''))"

        End If

        ' bfkp False keeps rows with no invoice number. bfkp True keeps rows that already have an
        ' invoice number but whose net amount is still above 开票金额. For example, 总价 1000, 优惠 50,
        ' cJMtotal 30 and 开票金额 800 gives 920 > 800, so the row is kept.
        If Not bfkp Then
            '未开票查询
            sqlstr = sqlstr & " and  (a.发票号 IS NULL OR a.发票号='')"
        Else
            '部分开票查询
            sqlstr = sqlstr & " and isnull(a.发票号,'')<>'' and isnull(a.总价,0)-isnull(a.优惠,0)-isnull(a.cJMtotal,0)>isnull(a.开票金额,0)"
        End If

        ' The customer and salesperson conditions are collected apart from the main WHERE so that
        ' the same text can be appended again after each union all branch below.
        Dim tempStr As String = ""
        If KHname <> "" Then
            tempStr = tempStr & " AND (a.客户名称 in (" & ToSqlInList(KHname) & "))"
        End If

        If YWY <> "" Then
            tempStr = tempStr & " AND (a.业务员 = '" & Replace(YWY, "'", "''") & "')"
        End If
        sqlstr = sqlstr & tempStr
        '加入优惠查询
        If blnShow = True Then
            ' This adds discount rows from 优惠表 that are live and not yet invoiced and that fall in
            ' the same date window. The right join keeps every such discount row even without a
            ' matching 财务表 row. Because only j is joined in this branch, the relief expression on
            ' m is replaced by the literal 0.
            sqlstr = sqlstr & " union all " & Replace(cwTostrNew(True), "isnull(m.减免金额,0)", "0") & " right join 优惠表 j on a.版号=j.版号 where  (j.[State] =0 or j.[State] is null) and  (j.开票号码='' or j.开票号码 is null) and j.优惠日期 > '" & atime & "' AND j.优惠日期 <= '" & btime & "'"
            sqlstr = sqlstr & tempStr

            '加入减免查询
            sqlstr = sqlstr & " union all " & Replace(cwTostrNew(True), "isnull(j.优惠金额,0)", "0") & " right join 减免表 m on a.版号=m.版号 where  m.减免日期 > '" & atime & "' AND m.减免日期 <= '" & btime & "'"
            ' The mirror case for 减免表 rows: m is joined here, so the discount expression on j is
            ' replaced by 0. No State or invoice-number condition is applied to m.
            sqlstr = sqlstr & tempStr

        End If
        ' Placed after the union branches, so it orders the combined result.
        If Not zt Then
            '登记日期
            sqlstr = sqlstr & " ORDER BY a.输入日期 "

        ElseIf zt Then
            '记账年月
            sqlstr = sqlstr & " ORDER BY a.登记日期 "

        End If

        Return g_Data.GetDataTable(sqlstr)
    End Function
    ''' <summary>
    ''' Builds the SELECT used by the invoicing screen. With flag False it joins derived table a1,
    ''' which for each 版号 gets 待开票金额 and 待审批优惠减免 from dbo.HD_fn_GetDSPJE with modes 1 and 4. 剩余金额 is
    ''' the net amount minus 开票金额, 待开票金额 and 待审批优惠减免; for example 1000 − 50 − 30 − 200 − 100 − 20 =
    ''' 600. Display names fall back per culture as in cwTostr, and 发票类型 is resolved from code
    ''' family 'FPType'.
    ''' </summary>
    Public Function cwTostrNew_FP(Optional ByVal flag As Boolean = False) As String
        Dim lbMc, banleiMc, jgclMc, bscMc, dzfsMc, scbMc, shMc, szMc, fplxMc As String
        If g_CurrentCultureName = "zh-CN" Then
            lbMc = "c.类别名称"
            banleiMc = "d.类别名称"
            jgclMc = "e.cText"
            bscMc = "g.cDeptName"
            dzfsMc = "h.cText"
            scbMc = "i.cDeptName"
            shMc = "l.cText"
            szMc = "k.cText"
            fplxMc = "m.cText"
        Else
            lbMc = "isnull(c.[" & g_CurrentCultureName & "],c.类别名称) "
            banleiMc = "isnull(d.[" & g_CurrentCultureName & "],d.类别名称) "
            jgclMc = "isnull(e.[" & g_CurrentCultureName & "],e.cText) "
            bscMc = "isnull(g.[" & g_CurrentCultureName & "],g.cDeptName) "
            dzfsMc = "isnull(h.[" & g_CurrentCultureName & "],h.cText) "
            scbMc = "isnull(i.[" & g_CurrentCultureName & "],i.cDeptName) "
            shMc = "isnull(l.[" & g_CurrentCultureName & "],l.cText) "
            szMc = "isnull(k.[" & g_CurrentCultureName & "],k.cText) "
            fplxMc = "isnull(m.[" & g_CurrentCultureName & "],m.cText) "
        End If
        Dim retstr As String

        If Not flag Then
            retstr = "SELECT convert(bit,0)[选择],a.版号,a.输入日期,b.客户名称,f.cPerFeature2 as 业务员,isnull(a.总价,0) as 总价,isnull(a.优惠,0) as 优惠,isnull(a.cJMTotal,0) as 减免,isnull(a.到帐金额,0) as 到帐金额,isnull(a.尾款,0) as 尾款,isnull(a.开票金额,0) 已开票金额,isnull(a1.待开票金额,0) 待开票金额,isnull(a1.待审批优惠减免,0) 待审批优惠减免, isnull(a.总价,0)-isnull(a.优惠,0)-isnull(a.cJMtotal,0)-isnull(a.开票金额,0) - isnull(a1.待开票金额,0) - isnull(a1.待审批优惠减免,0) 剩余金额,0.00 as 本次开票金额," _
            & fplxMc & " as 发票类型,a.品名,isnull(a.加工支数,0) as 加工支数,a.版长,a.周长,z.颜色," _
            & lbMc & " as 类别," _
            & banleiMc & " as 版类," _
            & jgclMc & " as 加工材料,a.备注," _
            & bscMc & " as 办事处,a.发版号,a.议定价,a.保价金额,a.运费,a.发票号,a.付款,a.到帐,a.合同号,a.登记日期," _
            & shMc & " as 审核,isnull(a.付款金额,0) as 付款金额,a.付款日期,a.付款方式,a.到帐日期," _
            & dzfsMc & " as 到帐方式,a.印刷品种,a.客户级别,a.申免批准理由," _
            & szMc & " as 死帐,a.ID,a.入库时间,a.发版单打印," _
            & scbMc & " as 市场部,a.死帐审核,a.计算类别,a.计算单价,a.审核时间,a.激光支数,a.自带料支数 "
            ' The CASE is tested in order, so iInvoiceType 3 always yields '0', even for an
            ' audited row with money left. Otherwise the row gives '1' only when 审核 is '1' and the
            ' remainder is not zero; for example, a remainder of 600 gives '1' and a remainder of
            ' 0 gives '0'.
            retstr = retstr & ",case when isnull(a.iInvoiceType,0)=3 then '0' when a.审核='1' and isnull(a.总价,0)-isnull(a.cJMTotal,0)-isnull(a.优惠,0)-isnull(a.开票金额,0) - isnull(a1.待开票金额,0) - isnull(a1.待审批优惠减免,0) <>0 then '1' else '0' end 是否可以开票"
            ' NULL customer or salesperson ids are returned as '-1', so KHID and YWYID always hold
            ' a value.
            retstr = retstr & ",isnull(a.客户名称,'-1') AS KHID,isnull(a.业务员,'-1') AS YWYID "
            retstr = retstr & ",isnull(a.iInvoiceType,0) iInvoiceType,isnull(a.iTaxRate,'0') AS iTaxRate "
            retstr = retstr & " FROM 财务表 a left join (SELECT 版号,isnull(待审批金额,0)待审批金额,isnull(dbo.HD_fn_GetDSPJE(a.版号,0,1),0) as 待开票金额,isnull(dbo.HD_fn_GetDSPJE(a.版号,0,4),0) 待审批优惠减免 FROM dbo.财务表 a left join ( SELECT SQB04,SUM(SQB11) AS 待审批金额 FROM FINSQB WHERE SQB02 IN (select SQA01 from FINSQA WHERE SQA03 = 6 AND SQA16 in (1,2)) GROUP BY SQB04 ) b on a.版号 = b.SQB04)a1 on a.版号 = a1.版号 "
        Else
            ' This shape has no a1 join and no 选择, 剩余金额 or 是否可以开票 columns. Its 待开票金额 is the plain
            ' net amount minus 开票金额.
            retstr = "SELECT a.版号,a.输入日期,b.客户名称,f.cPerFeature2 as 业务员,0 as [总价], isnull(j.优惠金额,0) as 优惠金额,isnull(m.减免金额,0) as 减免金额,isnull(a.到帐金额,0) as 到帐金额,isnull(a.尾款,0) as 尾款,isnull(a.开票金额,0) 已开票金额,isnull(a.总价,0)-isnull(a.优惠,0)-isnull(a.cJMtotal,0)-isnull(a.开票金额,0) 待开票金额,0.00 as 本次开票金额,a.品名,isnull(a.加工支数,0) as 加工支数,a.版长,a.周长,z.颜色," _
            & lbMc & " as 类别," _
            & banleiMc & " as 版类,'优惠查询' as [加工材料],a.备注," _
            & bscMc & " as 办事处,a.发版号,a.议定价,a.保价金额,a.运费,a.发票号,a.付款,a.到帐,a.合同号,a.登记日期," _
            & shMc & " as 审核,isnull(a.付款金额,0) as 付款金额,a.付款日期,a.付款方式,a.到帐日期," _
            & dzfsMc & " as 到帐方式,a.印刷品种,a.客户级别,a.申免批准理由," _
            & szMc & " as 死帐,a.ID,a.入库时间,a.发版单打印," _
            & scbMc & " as 市场部,a.死帐审核,a.计算类别,a.计算单价,a.审核时间,a.激光支数,a.自带料支数 " _
            & "FROM 财务表 a "
        End If

        retstr = retstr & " left join 权限_客户管理表 b on a.客户名称=b.id "
        retstr = retstr & " left join 生产_品种版类 c on a.类别=c.类别编号 "
        retstr = retstr & " left join 生产_品种版类 d on a.版类=d.类别编号 "
        retstr = retstr & " left join sb_NormalType e on a.加工材料=e.cCode and e.cType='BanGunSource' "
        retstr = retstr & " left join sb_Person f on a.业务员=f.cPerFeature1 "
        retstr = retstr & " left join sb_Department g on a.办事处=g.cDeptCode "
        retstr = retstr & " left join sb_NormalType h on a.到帐方式=h.cCode and h.cType='hkMode' "
        retstr = retstr & " left join sb_Department i on a.市场部=i.cDeptCode "
        retstr = retstr & " left join sb_NormalType l on a.审核=l.cCode and l.cType='bfsh' "
        retstr = retstr & " left join sb_NormalType k on a.死帐=k.cCode and k.cType='szhFlag' "
        retstr = retstr & " left join sb_NormalType m on a.iInvoiceType=m.cCode and m.cType='FPType' "
        retstr = retstr & " left join 生产_产品资料主表 z on a.版号=z.版号 "

        Return retstr
    End Function
    '开票管理 
    Public Function SearchKHFP(ByVal KHname As String, ByVal YWY As String, ByVal atime As DateTime, ByVal btime As DateTime, ByVal blnShow As Boolean, ByVal zt As Boolean, ByVal bfkp As Boolean, ByVal ykp As Boolean, ByVal wait As Boolean) As DataTable
        ' Invoice-management search over audited rows. It uses the same date window and zt rules
        ' as the seven-argument overload. The three flags ykp, bfkp and wait choose which invoice
        ' states are returned, and the result rows carry the a1-based remainder columns from
        ' cwTostrNew_FP.
        Dim sqlstr As String = cwTostrNew_FP(False)
        If Not zt Then
            '登记日期
            sqlstr = sqlstr & " WHERE (a.[State] =0 or a.[State] is null)  AND a.输入日期 > '" & atime & "' AND a.输入日期 <= '" & btime & "'"
        ElseIf zt Then
            '记账年月
            sqlstr = sqlstr & " WHERE (a.[State] =0 or a.[State] is null) AND ((a.输入日期 > '" & atime & "' AND a.输入日期 <= '" & btime & "') or (a.输入日期 is null or a.输入日期=''))"
        End If


        ' Only rows whose 审核 is '1' are eligible, which matches the audit condition in 是否可以开票.
        sqlstr = sqlstr & " and a.审核='1' "

        ' Fully invoiced means a type other than 3 with a remainder of exactly 0. Partly invoiced
        ' means a type other than 3 with a nonzero remainder, and net minus pending relief also
        ' different from 开票金额. Pending means type 3. The three conditions exclude one another, so
        ' OR-ing any two of them never counts a row twice.
        Dim strYKP As String = "isnull(a.iInvoiceType,0)<>3 and isnull(a.总价,0)-isnull(a.cJMTotal,0)-isnull(a.优惠,0)-isnull(a.开票金额,0) - isnull(a1.待开票金额,0) - isnull(a1.待审批优惠减免,0) = 0"
        Dim strBfKP As String = "isnull(a.iInvoiceType,0)<>3 and isnull(a.总价,0)-isnull(a.cJMTotal,0)-isnull(a.优惠,0)-isnull(a.开票金额,0) - isnull(a1.待开票金额,0) - isnull(a1.待审批优惠减免,0) <>0 and (isnull(a.总价,0)-isnull(a.优惠,0)-isnull(a.cJMTotal,0)- isnull(a1.待审批优惠减免,0)<>isnull(a.开票金额,0))"
        Dim strWait As String = "isnull(a.iInvoiceType,0)=3"
        ' With all three flags set, no status condition is added, so every audited row in the
        ' window is returned. That includes rows that fit none of the three conditions, such as a
        ' nonzero remainder where net minus pending relief equals 开票金额.
        If ykp = True And bfkp = True And wait = True Then

        ElseIf ykp = True And bfkp = False And wait = False Then
            '已开票
            sqlstr = sqlstr & " and " & strYKP

        ElseIf ykp = False And bfkp = True And wait = False Then
            '部分开票
            sqlstr = sqlstr & " and " & strBfKP

        ElseIf ykp = False And bfkp = False And wait = True Then
            '待审批
            sqlstr = sqlstr & " and " & strWait

        ElseIf ykp = True And bfkp = True And wait = False Then
            '已开票+部分开票
            sqlstr = sqlstr & " and ((" & strYKP & ") or (" & strBfKP & "))"

        ElseIf ykp = True And bfkp = False And wait = True Then
            '已开票+待审批
            sqlstr = sqlstr & " and ((" & strYKP & ") or (" & strWait & "))"

        ElseIf ykp = False And bfkp = True And wait = True Then
            '部分开票+待审批
            sqlstr = sqlstr & " and ((" & strBfKP & ") or (" & strWait & "))"
        Else
            ' With all three flags False, the always-false condition makes the query return an
            ' empty table instead of ignoring the status filter.
            sqlstr = sqlstr & " and (1<>1)"

        End If

        Dim tempStr As String = ""
        If KHname <> "" Then
            tempStr = tempStr & " AND (a.客户名称 in (" & ToSqlInList(KHname) & "))"
        End If

        If YWY <> "" Then
            tempStr = tempStr & " AND (a.业务员 = '" & Replace(YWY, "'", "''") & "')"
        End If
        sqlstr = sqlstr & tempStr
        '加入优惠查询
        If blnShow = True Then
            sqlstr = sqlstr & " union all " & " right join 优惠表 j on a.版号=j.版号 where  (j.[State] =0 or j.[State] is null) and  (j.开票号码='' or j.开票号码 is null) and j.优惠日期 > '" & atime & "' AND j.优惠日期 <= '" & btime & "'"

            ' Repeats the customer and salesperson filter after the discount branch, as in the
            ' seven-argument overload.
            sqlstr = sqlstr & tempStr

            '加入减免查询
            sqlstr = sqlstr & " union all " & " right join 减免表 m on a.版号=m.版号 where  m.减免日期 > '" & atime & "' AND m.减免日期 <= '" & btime & "'"
            sqlstr = sqlstr & tempStr

        End If
        ' Both branches end with the same sort rule as the seven-argument overload.
        If Not zt Then
            '登记日期
            sqlstr = sqlstr & " ORDER BY a.输入日期 "
        ElseIf zt Then
            '记账年月
            sqlstr = sqlstr & " ORDER BY a.登记日期 "
        End If

        Return g_Data.GetDataTable(sqlstr)
    End Function

    ''' <summary>
    ''' Records one invoice and then updates 财务表. The insert into 发票表 always runs. The two updates
    ''' run only when bh or bh2 is non-empty, and each key is handed to Tools.ComposetoStr as the
    ''' third argument. All statements go through the caller's cmd, so they run on whatever
    ''' connection and transaction that command carries.
    ''' </summary>
    Public Sub AddFP(ByVal cmd As SqlCommand, ByVal fp As FP, ByVal bh As String, ByVal bh2 As String)
        ' The compose buffer is reset before each statement is built, so fields set for the 发票表
        ' insert are not carried into the 财务表 updates.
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

        ' strSql is a class-level member, so each call to ComposetoStr replaces the statement
        ' built before it.
        strSql = Tools.ComposetoStr("insert", "发票表", "")
        g_Data.ExecuteNonQuery(cmd, strSql)

        ' For the rows named by bh, this stores the new invoice number and sets 开票金额 to 0.
        If bh <> "" Then
            '减去已开票金额
            Tools.InitcomposeStr()
            Tools.SetTxtValue("发票号", fp.kphao)
            Tools.SetTxtValue("开票金额", 0)
            strSql = Tools.ComposetoStr("update", "财务表", bh)
            g_Data.ExecuteNonQuery(cmd, strSql)
        End If

        ' For the rows named by bh2, 开票金额 is set to this invoice's amount fp.kpje, not added to
        ' the existing value. It runs after the bh update, so if bh and bh2 name the same row,
        ' fp.kpje is the value that remains.
        If bh2 <> "" Then
            '修改已开票金额
            Tools.InitcomposeStr()
            Tools.SetTxtValue("开票金额", fp.kpje)
            strSql = Tools.ComposetoStr("update", "财务表", bh2)
            g_Data.ExecuteNonQuery(cmd, strSql)
        End If
        
    End Sub

End Class
