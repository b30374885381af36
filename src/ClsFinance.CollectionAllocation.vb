' Applies a customer payment (a 回款表 row) to plate numbers and their invoice lines, and provides
' the lookup queries around that. BHQS drives the flow, calling updateDK, Addhkjl, updateHK,
' updateYXFB and AddFPQS for each plate it pays. All writes go through the caller's SqlCommand, so
' they share its connection and any transaction it carries. The writers build statements through
' the shared Tools compose state and the class-level strSql field, so each must run
' InitcomposeStr, its Set calls and ComposetoStr without interleaving. shk and both Searchsz
' overloads only read, localising display columns by the current culture.
Option Strict Off
Option Explicit On
Imports System.Data.SqlClient
Imports System.Math
Imports TELLEVAN.DataBase
Partial Public Class ClsFinance

    ''' <summary>
    ''' Writes one 财务表 row, matched by cBan.bhao, in one of two modes: fs "1" stores the 付款 fields
    ''' and fs "2" the 到帐 fields. Both modes store 尾款 and the server time as dModify, and any other
    ''' fs adds no columns before the statement is composed. In mode "2", 结算方式 is written only when
    ''' jsfs is non-empty, and 结算周期 only when jszq is also non-zero. The values written come from
    ''' cBan, not from those two parameters.
    ''' </summary>
    Public Sub updateDK(ByVal cmd As SqlCommand, ByVal cBan As Ban, ByVal fs As String, Optional ByVal jsfs As String = "", Optional ByVal jszq As Integer = 0)
        Dim dModify As String = ClsCommon.GetServerTime()
        ' Starts a fresh column list in the shared Tools state before any Set call; every writer
        ' in this class keeps the same Init, Set, Compose order.
        Tools.InitcomposeStr()
        If fs = "1" Then
            Tools.SetTxtValue("付款金额", cBan.fkje)
            Tools.SetTxtValue("付款日期", cBan.fktime)
            Tools.SetTxtValue("付款方式", cBan.fkfs)
            Tools.SetTxtValue("尾款", cBan.wk)
            Tools.SetTxtValue("dModify", dModify)
        ElseIf fs = "2" Then
            Tools.SetTxtValue("到帐金额", cBan.dkje)
            Tools.SetTxtValue("到帐方式", cBan.dkfs)
            Tools.SetTxtValue("到帐日期", cBan.dktime)
            Tools.SetTxtValue("尾款", cBan.wk)
            Tools.SetTxtValue("dModify", dModify)
            If jsfs <> "" Then
                Tools.SetTxtValue("结算方式", cBan.jsfs)
                If jszq <> 0 Then
                    Tools.SetNumValue("结算周期", cBan.jszq)
                End If
            End If
        End If
        ' The 版号 is embedded as a quoted literal with single quotes doubled, e.g. AB'1 becomes
        ' 'AB''1'.
        strSql = Tools.ComposetoStr("update", "财务表", "版号 = '" & Replace(cBan.bhao, "'", "''") & "'")
        g_Data.ExecuteNonQuery(cmd, strSql)
    End Sub
    ''' <summary>
    ''' Updates the 月结算 row whose id is banhao with every "期初欠款-" removed, e.g. 期初欠款-1203 matches id
    ''' '1203'. dzje is written to the 办事处 column and the server time to 到账日期.
    ''' </summary>
    Public Sub updateDKYJ(ByVal cmd As SqlCommand, ByVal banhao As String, ByVal dzje As Decimal)
        Dim serverTime As String = ClsCommon.GetServerTime()
        Tools.InitcomposeStr()
        Tools.SetTxtValue("办事处", dzje)
        Tools.SetTxtValue("到账日期", serverTime)
        strSql = Tools.ComposetoStr("update", "月结算", "id = '" & Replace(Replace(banhao, "期初欠款-", ""), "'", "''") & "'")
        g_Data.ExecuteNonQuery(cmd, strSql)
    End Sub
    ''' <summary>
    ''' Inserts one 回款记录 row from hkjl, with 撤销 written as a number and the rest as text. AddFPQS
    ''' reads the newest identity of 回款记录 to link its rows, so in BHQS this insert must come before
    ''' that call.
    ''' </summary>
    Public Sub Addhkjl(ByVal cmd As SqlCommand, ByVal hkjl As hkjl)
        Tools.InitcomposeStr()
        Tools.SetTxtValue("版号", hkjl.banhao)
        Tools.SetTxtValue("回款ID", hkjl.hkid)
        Tools.SetTxtValue("日期", hkjl.rq)
        Tools.SetTxtValue("客户", hkjl.kh)
        Tools.SetTxtValue("金额", hkjl.je)
        Tools.SetTxtValue("方式", hkjl.fs)
        Tools.SetTxtValue("业务员", hkjl.ywy)
        Tools.SetNumValue("撤销", hkjl.cx)
        Tools.SetTxtValue("到帐日期", hkjl.dzrq)
        strSql = Tools.ComposetoStr("insert", "回款记录", "")
        g_Data.ExecuteNonQuery(cmd, strSql)
    End Sub
    ''' <summary>
    ''' Overwrites 剩余 on the 回款表 row ID with syje; BHQS passes the running balance after each plate,
    ''' so the stored value follows oldJE as it shrinks.
    ''' </summary>
    Public Sub updateHK(ByVal cmd As SqlCommand, ByVal syje As Decimal, ByVal id As String)
        Tools.InitcomposeStr()
        Tools.SetTxtValue("剩余", syje)
        strSql = Tools.ComposetoStr("update", "回款表", "ID ='" & Replace(id, "'", "''") & "'")
        g_Data.ExecuteNonQuery(cmd, strSql)
    End Sub
    ''' <summary>
    ''' Lists payments that still have a non-zero 剩余, oldest 回款日期 first, with the customer name and
    ''' the payment-method text from sb_NormalType of type hkMode. 可分配金额 starts as a copy of 剩余, and
    ''' 选择 as a constant false bit.
    ''' </summary>
    Public Function shk(ByVal khmc As String) As DataTable
        Dim strSql As String
        Dim tb As DataTable
        Dim shkMode As String
        ' zh-CN reads the base cText; other cultures read the column named after the culture and
        ' fall back to cText when it is null.
        If g_CurrentCultureName = "zh-CN" Then
            shkMode = "f.cText"
        Else
            shkMode = "isnull(f.[" & g_CurrentCultureName & "],f.cText) "
        End If
        ' A non-empty khmc is replaced by the scalar result of dbo.HD_fn_GetAllKHid_BySyscompid,
        ' which is later placed unquoted inside IN (...), so it has to be a comma-separated id
        ' list. An empty khmc skips both the lookup and the customer filter.
        If khmc <> "" Then
            khmc = g_Data.GetOneResult(String.Format("select dbo.HD_fn_GetAllKHid_BySyscompid('{0}',0)", Replace(khmc, "'", "''")))
        End If
        strSql = "SELECT cast(0 as bit) 选择,a.ID, a.客户名称 客户ID, b.客户名称, a.回款金额, a.剩余, a.剩余 可分配金额,f.cCode,a.回款方式 hkcode," & shkMode & " as 回款方式,回款日期,b.sysCompID FROM 回款表 a "
        strSql = strSql & " left join 权限_客户管理表 b on a.客户名称=b.id "
        strSql = strSql & " left join sb_NormalType f on a.回款方式=f.cCode and f.cType='hkMode' "
        strSql = strSql & " WHERE  剩余 <> 0"
        If khmc <> "" Then
            strSql = strSql & " AND b.id in(" & Trim(khmc) & ")"
        End If
        strSql = strSql & " order by 回款日期"
        tb = g_Data.GetDataTable(strSql)
        Return tb
    End Function

    ''' <summary>
    ''' Sets 允许发版 to 1 in 生产_生产进度表 for the 版号; BHQS calls it only when a plate's new 尾款 is exactly
    ''' zero.
    ''' </summary>
    Public Sub updateYXFB(ByVal cmd As SqlCommand, ByVal banhao As String)
        Tools.InitcomposeStr()
        Tools.SetTxtValue("允许发版", 1)
        strSql = Tools.ComposetoStr("update", "生产_生产进度表", "版号 = '" & Replace(banhao, "'", "''") & "'")
        g_Data.ExecuteNonQuery(cmd, strSql)
    End Sub
    ''' <summary>
    ''' Spreads QSJinE over the plate's open invoice lines in ID order, taking from each line at
    ''' most its 尾款. For each line it touches, it logs a 发票签收明细表 row and raises that line's 到账金额.
    ''' </summary>
    Public Sub AddFPQS(ByVal cmd As SqlCommand, ByVal banhao As String, ByVal QSJinE As Decimal, ByVal DZtime As DateTime, ByVal hkjl As hkjl)
        Dim dt As DataTable
        ' Only lines with 状态 = 0, whose invoice has neither HZKPHM nor OldKPHM set and whose 尾款 is
        ' non-zero, are candidates.
        strSql = "select a.ID,a.版号,a.发票ID,a.ID 发票明细ID,a.开票金额,a.到账金额,a.尾款 from dbo.发票明细表 a inner join dbo.发票表 b on a.发票ID=b.ID where a.状态=0 and b.HZKPHM is null and b.OldKPHM is null and a.版号='" & Replace(banhao, "'", "''") & "' and a.尾款<>0 order by a.id"
        dt = g_Data.GetDataTable(cmd, strSql)
        Dim lineAmount As Decimal, remaining As Decimal
        remaining = QSJinE
        lineAmount = 0
        For i As Integer = 0 To dt.Rows.Count - 1 Step 1
            ' Takes the smaller of remaining and 尾款: with remaining 500 and lines of 尾款 300 and
            ' 400, the first gets 300 and the second 200. When the two are equal, the Else branch
            ' gives the same amount.
            If Tools.GetNum(remaining) > Tools.GetNum(dt.Rows(i)("尾款")) Then
                lineAmount = Tools.GetNum(dt.Rows(i)("尾款"))
            Else
                lineAmount = remaining
            End If
            remaining = remaining - lineAmount
            ' Once remaining reaches zero the loop keeps going, but every later lineAmount is 0,
            ' so nothing more is written.
            If lineAmount <> 0 Then
                ' 签收明细ID comes from ident_current on 回款记录, the latest identity issued for that
                ' table, which ties this row to the 回款记录 insert Addhkjl made just before; amounts
                ' and DZtime are concatenated as literals.
                strSql = "insert into dbo.发票签收明细表(版号,发票明细ID,开票金额,签收明细ID,到账金额,到账日期)" & _
                                    "select '" & Replace(banhao, "'", "''") & "'," & dt.Rows(i)("ID") & "," & _
                                    dt.Rows(i)("开票金额") & ",ident_current('[dbzhiban].dbo.回款记录')," & lineAmount & ",'" & _
                                    DZtime & "'"
                g_Data.ExecuteNonQuery(cmd, strSql)
                ' 尾款 is recomputed as 开票金额 minus the new 到账金额 rather than decremented. For
                ' example, 开票金额 300, a null 到账金额 and lineAmount 300 give 到账金额 300 and 尾款 0, which
                ' drops the line from later queries.
                strSql = "update dbo.发票明细表 set 到账金额=isnull(到账金额,0)+" & lineAmount & _
                                    ",尾款=开票金额-(isnull(到账金额,0)+" & lineAmount & _
                                    "),最后修改日期=getdate() where ID=" & dt.Rows(i)("ID") & ""
                g_Data.ExecuteNonQuery(cmd, strSql)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Allocates payment RetID, with oldJE still unallocated, across the plates listed in the
    ''' comma-separated QSBH. It uses rows of dtBh2 sorted by 入库日期, so the oldest plate is paid
    ''' first. Each plate receives the smaller of oldJE and its 可签金额. Plates whose 尾款 becomes zero
    ''' are collected, and their BFQS_BanInfo rows are deleted at the end.
    ''' </summary>
    Public Sub BHQS(ByVal cmd As SqlCommand, ByVal HK As HK, ByVal RetID As String, ByVal QSBH As String, ByVal oldJE As Decimal, _
                    ByVal curTime As DateTime, ByVal dtBh2 As DataTable, ByVal ywyCode As String)
        Dim penddelBH As String
        Dim arrBH As New ArrayList
        penddelBH = ""
        ' dk is reused across iterations, and every field updateDK reads in mode "2" is reassigned
        ' per plate. dk.jsfs and dk.jszq stay unset because updateDK is called without jsfs.
        Dim dk As Ban
        Dim hkid As String = RetID
        Dim hkjl As hkjl
        Dim cQSClientDk As Decimal
        cQSClientDk = 0
        Dim dr() As DataRow
        Dim strSql As String
        ' A Nothing dtBh2 skips allocation entirely, leaving the payment's 剩余 untouched.
        If dtBh2 IsNot Nothing Then
            If ywyCode = "" Then
                ' QSBH "A1,B2" becomes the filter 版号 in ('A1','B2'). A non-empty ywyCode is
                ' appended unquoted, so it must be a numeric 业务员ID.
                dr = dtBh2.Select("版号 in ('" & QSBH.Replace(",", "','") & "') ", "入库日期 asc")
            Else
                dr = dtBh2.Select("版号 in ('" & QSBH.Replace(",", "','") & "') and 业务员ID=" & ywyCode & "", "入库日期 asc")
            End If

            For i As Integer = 0 To dr.Length - 1 Step 1
                ' arrBH lets only the first row per 版号, the one with the earliest 入库日期, count, so
                ' duplicate rows for one plate are ignored.
                If Not arrBH.Contains(Tools.GetTxt(dr(i)("版号"))) Then
                    arrBH.Add(Tools.GetTxt(dr(i)("版号")))
                    cQSClientDk = Tools.GetNum(dr(i)("可签金额"))
                    ' Full branch: the payment covers the plate's 可签金额. Example: oldJE 1000, 可签金额
                    ' 600, 到帐金额 300 and 版费 1000 give dkje 900 and 尾款 100. They also leave 剩余 at
                    ' 400 and oldJE at 400 for the next plate.
                    If Tools.GetNum(oldJE) >= Tools.GetNum(cQSClientDk) Then
                        dk.dkje = Tools.GetNum(dr(i)("到帐金额")) + Tools.GetNum(cQSClientDk)
                        dk.dkfs = HK.hkfs
                        dk.dktime = HK.hkrq
                        dk.wk = Tools.GetNum(dr(i)("版费")) - (Tools.GetNum(dr(i)("到帐金额")) + Tools.GetNum(cQSClientDk))
                        dk.bhao = Tools.GetTxt(dr(i)("版号"))
                        Call updateDK(cmd, dk, "2")
                        hkjl.banhao = Tools.GetTxt(dr(i)("版号"))
                        hkjl.fs = HK.hkfs
                        hkjl.hkid = hkid
                        hkjl.je = Tools.GetNum(cQSClientDk)
                        hkjl.kh = Tools.GetTxt(dr(i)("客户名称ID"))
                        hkjl.rq = curTime
                        hkjl.ywy = Tools.GetTxt(dr(i)("业务员ID"))
                        hkjl.cx = False
                        ' 到帐日期 of the log row is the later of the payment date and the plate's
                        ' 入库日期.
                        If Convert.ToDateTime(HK.hkrq) > Convert.ToDateTime(Tools.GetTxt(dr(i)("入库日期"))) Then
                            hkjl.dzrq = HK.hkrq
                        Else
                            hkjl.dzrq = Tools.GetTxt(dr(i)("入库日期"))
                        End If
                        Call Addhkjl(cmd, hkjl)
                        ' Runs before oldJE is reduced, so the value passed is computed here as
                        ' the balance after this plate.
                        Call updateHK(cmd, oldJE - Tools.GetNum(cQSClientDk), hkid)
                        If dk.wk = 0 Then
                            Call updateYXFB(cmd, Tools.GetTxt(dr(i)("版号")))
                            If penddelBH = "" Then
                                penddelBH = Tools.GetTxt(dr(i)("版号"))
                            Else
                                penddelBH = penddelBH & "," & Tools.GetTxt(dr(i)("版号"))
                            End If
                        End If
                        ' Runs after Addhkjl so the invoice sign-off rows link to this log entry.
                        Call AddFPQS(cmd, Tools.GetTxt(dr(i)("版号")), Tools.GetNum(cQSClientDk), HK.hkrq, hkjl)
                        oldJE = oldJE - Tools.GetNum(cQSClientDk)
                    Else
                        dk.dkje = Tools.GetNum(dr(i)("到帐金额")) + Tools.GetNum(oldJE)
                        dk.dkfs = HK.hkfs
                        dk.dktime = HK.hkrq
                        dk.wk = Tools.GetNum(dr(i)("版费")) - (Tools.GetNum(dr(i)("到帐金额")) + Tools.GetNum(oldJE))
                        dk.bhao = Tools.GetTxt(dr(i)("版号"))
                        Call updateDK(cmd, dk, "2")
                        hkjl.banhao = Tools.GetTxt(dr(i)("版号"))
                        hkjl.fs = HK.hkfs
                        hkjl.hkid = hkid
                        hkjl.je = Tools.GetNum(oldJE)
                        hkjl.kh = Tools.GetTxt(dr(i)("客户名称ID"))
                        hkjl.rq = curTime
                        hkjl.ywy = Tools.GetTxt(dr(i)("业务员ID"))
                        hkjl.cx = False
                        If Convert.ToDateTime(HK.hkrq) > Convert.ToDateTime(Tools.GetTxt(dr(i)("入库日期"))) Then
                            hkjl.dzrq = HK.hkrq
                        Else
                            hkjl.dzrq = Tools.GetTxt(dr(i)("入库日期"))
                        End If
                        Call Addhkjl(cmd, hkjl)
                        Call updateHK(cmd, 0, hkid)
                        If dk.wk = 0 Then
                            Call updateYXFB(cmd, Tools.GetTxt(dr(i)("版号")))
                            If penddelBH = "" Then
                                penddelBH = Tools.GetTxt(dr(i)("版号"))
                            Else
                                penddelBH = penddelBH & "," & Tools.GetTxt(dr(i)("版号"))
                            End If
                        End If
                        Call AddFPQS(cmd, Tools.GetTxt(dr(i)("版号")), Tools.GetNum(oldJE), HK.hkrq, hkjl)
                        oldJE = 0
                    End If
                    ' Stops once the payment is used up, which happens after every partial branch
                    ' and after a full branch whose 可签金额 equalled oldJE.
                    If Tools.GetNum(oldJE) = 0 Then
                        Exit For
                    End If
                End If
            Next i
        End If
        ' The fully paid plate numbers become a quoted IN list, with single quotes doubled before
        ' the commas are turned into separators.
        If penddelBH <> "" Then
            strSql = " delete from dbo.BFQS_BanInfo where BFQS02 in ('" & penddelBH.Replace("'", "''").Replace(",", "','") & "') "
            g_Data.ExecuteNonQuery(cmd, strSql)
        End If
    End Sub
    ''' <summary>
    ''' Totals 死帐 财务表 rows in the date range, grouped by lx: "ywy" by salesperson, "kh" by customer,
    ''' "pz" by 印刷品种 and "bl" by 版类. Each grouping sums 总价, 到帐金额 and 优惠金额. lx must be one of these
    ''' four, because otherwise sele stays empty.
    ''' </summary>
    Public Function Searchsz(ByVal lx As String, ByVal stime As DateTime, ByVal etime As DateTime) As DataTable
        Dim strSql, sele, strtj, strtj1 As String
        Dim dt As DataTable
        Dim pzmc, blmc As String
        If g_CurrentCultureName = "zh-CN" Then
            pzmc = "e.cText"
            blmc = "f.类别名称"
        Else
            pzmc = "isnull(e.[" & g_CurrentCultureName & "],e.cText) "
            blmc = "isnull(f.[" & g_CurrentCultureName & "],f.类别名称) "
        End If
        sele = ""
        strtj = ""
        ' The range excludes stime and includes etime. The DateTime values are concatenated as
        ' text, so their format follows the current culture's string conversion.
        strtj1 = "(a.输入日期 > '" & stime & "' AND a.输入日期 <= '" & etime & "') AND a.死帐 = '1'"

        If Trim(lx) = "ywy" Then
            strtj = " GROUP BY c.cPerFeature1,c.cPerFeature2"
            sele = "c.cPerFeature1,c.cPerFeature2 as 业务员, SUM(a.总价) AS 累计死帐, SUM(a.到帐金额) AS 到帐金额, SUM(b.优惠金额) AS 优惠金额"
        End If
        If Trim(lx) = "kh" Then
            strtj = " GROUP BY d.id,d.客户名称"
            sele = "d.id,d.客户名称, SUM(a.总价) AS 累计死帐, SUM(a.到帐金额) AS 到帐金额, SUM(b.优惠金额) AS 优惠金额"
        End If
        If Trim(lx) = "pz" Then
            ' Both the localised expression and the base column are grouped, so the select list
            ' can show the localised one.
            strtj = " GROUP BY e.cCode," & pzmc & ",e.cText"
            sele = "e.cCode," & pzmc & " as 印刷品种, SUM(a.总价) AS 累计死帐, SUM(a.到帐金额) AS 到帐金额, SUM(b.优惠金额) AS 优惠金额"
        End If
        If Trim(lx) = "bl" Then
            strtj = " GROUP BY f.类别编号," & blmc & ",f.类别名称"
            sele = "f.类别编号 as 版辊编号," & blmc & " as 版类, SUM(a.总价) AS 累计死帐, SUM(a.到帐金额) AS 到帐金额, SUM(b.优惠金额) AS 优惠金额"
        End If
        strSql = "SELECT " & sele & " FROM 财务表 a LEFT OUTER JOIN 优惠表 b ON a.版号 = b.版号 "
        strSql = strSql & " left join sb_Person c on a.业务员=c.cPerFeature1 "
        strSql = strSql & " left join 权限_客户管理表 d on a.客户名称=d.id "
        strSql = strSql & " left join sb_NormalType e on a.印刷品种=e.cCode and e.cType='YinShuaType' "
        strSql = strSql & " left join 生产_品种版类 f on a.版类=f.类别编号 "
        ' Rows with no 优惠表 match have a null b.State, so they still pass the State filter.
        strSql = strSql & " WHERE  (a.[State] =0 or a.[State] is null) and  (b.[State] =0 or b.[State] is null) and  " & strtj1 & strtj
        dt = g_Data.GetDataTable(strSql)
        Return dt
    End Function
    ''' <summary>
    ''' Lists individual 死帐 rows in the same date range with localised office, category, 版类 and
    ''' material names. Each non-blank filter narrows the result by exact match and blank filters
    ''' are ignored; note that bl matches a.版号.
    ''' </summary>
    Public Function Searchsz(ByVal pz As String, ByVal bl As String, ByVal bsc As String, ByVal ywy As String, ByVal khmc As String, ByVal stime As DateTime, ByVal etime As DateTime) As DataTable
        Dim strSql, strtj As String
        Dim dt As DataTable
        Dim bscMc, jgclMc, banleiMc, lbMc As String
        If g_CurrentCultureName = "zh-CN" Then
            bscMc = "e.cDeptName"
            lbMc = "f.类别名称"
            banleiMc = "g.类别名称"
            jgclMc = "h.cText"
        Else
            bscMc = "isnull(e.[" & g_CurrentCultureName & "],e.cDeptName) "
            lbMc = "isnull(f.[" & g_CurrentCultureName & "],f.类别名称) "
            banleiMc = "isnull(g.[" & g_CurrentCultureName & "],g.类别名称) "
            jgclMc = "isnull(h.[" & g_CurrentCultureName & "],h.cText) "
        End If
        strtj = "(a.输入日期 > '" & stime & "' AND a.输入日期 <= '" & etime & "') AND a.死帐 = '1'"
        strSql = "SELECT c.客户名称, a.品名, a.版号, CONVERT(varchar(100), a.输入日期, 20) AS 输入日期, d.cPerFeature2 as 业务员, " & _
                 bscMc & " as 办事处, a.总价, b.优惠金额, a.加工支数, a.版长, a.周长, " & lbMc & " as 类别, " & banleiMc & " as 版类, " & jgclMc & " as 加工材料, a.备注 FROM 财务表 a LEFT OUTER JOIN 优惠表 b ON a.版号 = b.版号 "
        strSql = strSql & " left join 权限_客户管理表 c on a.客户名称=c.id "
        strSql = strSql & " left join sb_Person d on a.业务员=d.cPerFeature1 "
        strSql = strSql & " left join sb_Department e on a.办事处=e.cDeptCode "
        strSql = strSql & " left join 生产_品种版类 f on a.类别=f.类别编号 "
        strSql = strSql & " left join 生产_品种版类 g on a.版类=g.类别编号 "
        strSql = strSql & " left join sb_NormalType h on a.加工材料=h.cCode and h.cType='BanGunSource' "
        strSql = strSql & " WHERE  (a.[State] =0 or a.[State] is null) and  (b.[State] =0 or b.[State] is null) and  " & strtj
        If Trim(bl) <> "" Then
            strSql = strSql & " AND a.版号='" & Replace(Trim(bl), "'", "''") & "'"
        End If
        If Trim(bsc) <> "" Then
            strSql = strSql & " AND a.办事处='" & Replace(Trim(bsc), "'", "''") & "'"
        End If
        If Trim(ywy) <> "" Then
            strSql = strSql & " AND a.业务员='" & Replace(Trim(ywy), "'", "''") & "'"
        End If
        If Trim(khmc) <> "" Then
            strSql = strSql & " AND a.客户名称='" & Replace(Trim(khmc), "'", "''") & "'"
        End If
        If Trim(pz) <> "" Then
            strSql = strSql & " AND a.印刷品种='" & Replace(Trim(pz), "'", "''") & "'"
        End If
        dt = g_Data.GetDataTable(strSql)
        Return dt
    End Function

    Public Structure BF
        Public khname As String
        Public bfgz As String
        Public bf As String
    End Structure

    ''' <summary>
    ''' updateDK reads fkje, fktime and fkfs in mode "1", dkje, dkfs, dktime, jsfs and jszq in mode
    ''' "2", and bhao and wk in both. BHQS fills only the 到帐 fields, wk and bhao.
    ''' </summary>
    Public Structure Ban
        Public bhao As String
        Public zhishu As Integer
        Public yspz As String
        Public bchang As String
        Public zchang As String
        Public pming As String
        Public khming As String
        Public bf As Decimal
        Public fkje As Decimal
        Public ywy As String
        Public fktime As DateTime
        Public dktime As DateTime
        Public fkfs As String
        Public dkje As Decimal
        Public dkfs As String
        Public wk As Decimal
        Public jsfs As String
        Public jszq As Integer
    End Structure

    Public Structure CW
        Public bh As String
        Public srrq As DateTime
        Public djrq As DateTime
        Public khmc As String
        Public pm As String
        Public jgzs As Integer
        Public jiguangzs As Integer
        Public zidailiaozs As Integer
        Public bc As Decimal
        Public zc As Decimal
        Public lb As String
        Public bl As String
        Public jgcl As String
        Public zj As Decimal
        Public yh As Decimal
        Public bz As String
        Public ywy As String
        Public bsc As String
        Public fbh As Decimal
        Public ydj As Decimal
        Public bjje As Decimal
        Public yf As Decimal
        Public fphao As String
        Public pact As String
        Public pzly As String
        Public scb As String
        Public yspz As String
        Public jslb As String
        Public jsdj As String
        Public fpType As Integer
        Public perTax As Decimal
        Public Tax As Decimal
        Public TaxCode As String
    End Structure

    Public Structure FP
        Public khname As String
        Public ywy As String
        Public bsc As String
        Public bl As String
        Public kphao As String
        Public kpje As String
        Public kprq As String
        Public kpdw As String
        Public FPDM As String
        Public id As String
        Public fpbz As String
        Public fplx As String
        Public hwmc As String
        Public ggxh As String
        Public dw As String
        Public sl As String
        Public sqID As String
        Public BhJinE As String
        Public iCustomerID As Decimal
        Public iVoucherID As Decimal
        Public iTax As Decimal
        Public iNoTax As Decimal
    End Structure

    ''' <summary>
    ''' BHQS uses hkfs as the method for both 财务表 and the log row. It uses hkrq as the arrival date
    ''' and the invoice sign-off date.
    ''' </summary>
    Public Structure HK
        Public hkrq As DateTime
        Public khname As String
        Public hkje As String
        Public hkfs As String
        Public ywy As String
        Public bsc As String
        Public bl As String
        Public bz As String
        Public ID As String
        Public SY As Decimal
        Public bank As String
        Public iInvoiceType As Integer
        Public yskMode As String
        Public cdhm As String
    End Structure

    Public Structure StruBanFei
        Public ID As Integer
        Public khmc As String
        Public pzlb As String
        Public pzmc As String
        Public bgjg As String
        Public zdlx As String
        Public talx As String
        Public tapzs As String
        Public bcsx As Single
        Public bcxx As Single
        Public zcsx As Single
        Public zcxx As Single
        Public xlZhi As Single
        Public xlCM As Single
        Public ygJian As Single
        Public ygJianbyMianji As Single
        Public tdZhi As Single
        Public xjZhi As Single
        Public xjCM As Single
        Public djZhi As Single
        Public bzfTan As Single
        Public bzfMu As Single
        Public bzfTie As Single
        Public yfQi As Single
        Public yfTie As Single
        Public yfKong As Single
        Public sm As String
        Public bzfZhi As String
        Public chemo As String
        Public guangdiao As String
        Public gaiban As String
    End Structure

    Public Structure StruFY
        Public id As Integer
        Public FyLb As String
        Public lb As String
        Public je As Decimal
        Public dT As DateTime
        Public FyNr As String
        Public FySsBm As String
        Public FySsR As String
        Public DjR As String
        Public bz As String
    End Structure

    Public Structure StructClientManageType
        Public id As Integer
        Public cName As String
        Public cAddress As String
        Public cCharacher As String
        Public firstTime As String
        Public mainEquipment As String
        Public mainProduct As String
        Public bhgg As String
        Public boardChairman As String
        Public artificialPerson As String
        Public generalManager As String
        Public produceGeneralManager As String
        Public PlateCharge As String
        Public dept As String
        Public man As String
        Public quantity As String
        Public tel As String
        Public fox As String
        Public http As String
        Public email As String
        Public ywyid As String
        Public fhTime As String
        Public clientType As String
        Public banfei As String
        Public wj As String
        Public xd As String
        Public nj As String
        Public flh As String
        Public jcgg As String
        Public dz As String
    End Structure

    Public Structure YH
        Public banhao As String
        Public yhrq As String
        Public khname As String
        Public yhje As String
        Public ywy As String
        Public bsc As String
        Public bl As String
        Public bz As String
        Public banlei As String
    End Structure

End Class
