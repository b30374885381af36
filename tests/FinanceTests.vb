' Jobs J41-J48: a plate's fee record, fee audits, plate-fee rules, payments and their allocation,
' invoices, receivables and monthly settlement, staff loans, accounting periods.
Public Class FinanceTests

    ''' <summary>A value as a Decimal without trailing zeros (1060.0000 -> 1060).</summary>
    Private Shared Function D(ByVal value As Object) As Decimal
        ' Goes through GetNum as a Double, so DBNull, empty and non-numeric values read as 0, and
        ' the scale of a database decimal is dropped.
        Return CDec(Tools.GetNum(value))
    End Function

    Private Shared Function Num(ByVal sql As String) As Decimal
        Return D(One(sql))
    End Function

    ''' <summary>A new company (sb_Company) with one legacy customer (权限_客户管理表) per name; returns the company id.</summary>
    Private Shared Function Company(ByVal ParamArray names() As String) As Integer
        ' A random nine-digit id, seeded from a new Guid, so repeated runs pick different
        ' companies.
        Dim comp As Integer = New Random(Guid.NewGuid().GetHashCode()).Next(100000000, 999999999)
        ' The company takes the first name as its own name.
        Exec("insert into sb_Company(sysCompID,cCompName,bdel) values(" & comp & ",N'" & names(0) & "',0)")
        For Each n As String In names
            ' Each name becomes a customer under the one company. Searchhk in J44 then sums both
            ' customers' payments under the company id.
            Exec("insert into 权限_客户管理表(客户名称,sysCompID) values(N'" & n & "'," & comp & ")")
        Next
        Return comp
    End Function

    Private Shared Function CustomerId(ByVal name As String) As String
        ' max(id) picks the newest customer when the same name exists more than once.
        Return One("select max(id) from 权限_客户管理表 where 客户名称=N'" & name & "'")
    End Function

    ''' <summary>A salesperson, a market department and an office below it; returns the codes (person, office).</summary>
    Private Shared Function Staff() As String()
        Dim k As String = Key("")
        Exec("insert into sb_Person(cPerFeature1,cPerFeature2,cPerFeature26) values('P" & k & "',N'员" & k & "','1')")
        ' The office's cFaCode points at the market department M+k, which places the office below
        ' it.
        Exec("insert into sb_Department(cDeptCode,cDeptName,cFeeType,cFaCode) values('M" & k & "',N'市场" & k & "','LB0004','')")
        Exec("insert into sb_Department(cDeptCode,cDeptName,cFeeType,cFaCode) values('B" & k & "',N'办事处" & k & "','LB0004','M" & k & "')")
        Return New String() {"P" & k, "B" & k}
    End Function

    ''' <summary>A plate's fee row: customer id (or "null"), price, audited, entered on the given day.</summary>
    Private Shared Function Fee(ByVal kh As String, ByVal zj As Decimal, Optional ByVal srrq As String = "2035-01-10") As String
        ' Key("FN") gives the plate number. Other tests match plates by its first nine characters.
        Dim bh As String = Key("FN")
        ' 总价, LLBF and 尾款 all start at zj, audited '1'. kh is spliced in without quotes, so "null"
        ' stores SQL NULL.
        Exec("insert into 财务表(版号,客户名称,总价,LLBF,尾款,审核,输入日期,State) values('" & bh & "'," & kh & "," & zj & "," & zj & "," & zj & ",'1','" & srrq & "',0)")
        Return bh
    End Function

    Private Shared Function FeeCol(ByVal bh As String, ByVal col As String) As String
        Return One("select " & col & " from 财务表 where 版号='" & bh & "'")
    End Function

    ''' <summary>The 系统参数 row named name (inserted with value at id when missing); returns its value.</summary>
    Private Shared Function Param(ByVal id As Integer, ByVal name As String, ByVal value As String) As String
        ' The count comes back as text, so it is compared with "0".
        If One("select count(*) from 系统参数 where 参数名称=N'" & name & "'") = "0" Then
            Exec("insert into 系统参数(id,参数值,参数名称) values(" & id & ",'" & value & "',N'" & name & "')")
        End If
        ' A name already present keeps its stored value. Callers therefore use the returned value,
        ' not the one passed in.
        Return One("select 参数值 from 系统参数 where 参数名称=N'" & name & "' order by id")
    End Function

    <Fact>
    Public Sub J41_FeeIsRegisteredEditedDiscountedAndPriced()
        TestDb.Init()
        Dim fin As New ClsFinance
        ' jgzs 4, bc 50 and zc 30 are the count, length and circumference that J46 multiplies into
        ' an area.
        Dim cw As New ClsFinance.CW With {.bh = Key("FN"), .djrq = #3/1/2035#, .srrq = #3/2/2035#, .khmc = "1", .jgzs = 4, .bc = 50, .zc = 30, .zj = 1000}
        InTx(g_Data, Sub(cmd)
                         fin.AddCW(cmd, cw)
                         cw.pm = "品名X" : cw.fphao = "K0"
                         fin.EditCW(cmd, cw)
                         ' AddYH records the 100 in 优惠表 and also adds it to the fee's 优惠 column,
                         ' as the two checks below show.
                         fin.AddYH(cmd, New ClsFinance.YH With {.banhao = cw.bh, .yhrq = "2035-03-03", .khname = "1", .yhje = "100"})
                     End Sub)
        ' cJMTotal is the 减免 in the 尾款 formula below.
        Exec("update 财务表 set cJMTotal=50,到帐金额=600 where 版号='" & cw.bh & "'")
        cw.fpType = 1 : cw.perTax = 0.13D : cw.Tax = 130 : cw.TaxCode = "T01"
        ' updateBF stores the invoice type, rate, tax and tax code and recomputes 尾款. That 尾款 ends
        ' at 250, so the 130 tax is not added to it.
        InTx(g_Data, Sub(cmd) fin.updateBF(cmd, cw))

        Assert.Equal("品名X|K0|1|T01", FeeCol(cw.bh, "品名") & "|" & FeeCol(cw.bh, "发票号") & "|" & FeeCol(cw.bh, "审核") & "|" & FeeCol(cw.bh, "cTaxCode"))
        Assert.Equal(100D, Num("select 优惠 from 财务表 where 版号='" & cw.bh & "'"))
        Assert.Equal(100D, Num("select sum(优惠金额) from 优惠表 where 版号='" & cw.bh & "'"))
        ' 尾款 = 总价 - 优惠 - 减免 - 到帐金额 = 1000 - 100 - 50 - 600
        Assert.Equal(250D, Num("select 尾款 from 财务表 where 版号='" & cw.bh & "'"))
    End Sub

    <Fact>
    Public Sub UnauditedFeesShowTheirInvoiceTypeAndFeesAreFoundByPlatePrefix()
        TestDb.Init()
        ' The fee belongs to no customer, and code is a random seven-digit invoice type.
        Dim bh As String = Fee("null", 500), code As Integer = New Random(Guid.NewGuid().GetHashCode()).Next(1000000, 9999999)
        Exec("insert into sb_NormalType(cType,cCode,cText) values('FPType2','" & code & "',N'增票" & code & "')")
        Exec("update 财务表 set 审核='0',iInvoiceType=" & code & " where 版号='" & bh & "'")
        Dim fin As New ClsFinance
        ' SearchkhBF lists unaudited fees and shows iInvoiceType through its FPType2 text.
        Assert.Equal("增票" & code, fin.SearchkhBF().Select("版号='" & bh & "'").Single()("发票类型"))
        ' Searchcw2 matches on the first nine characters of the plate, and this plate is the only
        ' one found there.
        Assert.Equal(bh, fin.Searchcw2(bh.Substring(0, 9)).Rows.Cast(Of DataRow).Single()("版号"))
    End Sub

    <Fact>
    Public Sub AddCW_UpdatesThePlatesFeeRowWhenThereIsOneElseInsertsIt()
        TestDb.Init()
        Dim fin As New ClsFinance
        Dim cw As New ClsFinance.CW With {.bh = Key("FN"), .djrq = #3/1/2035#, .srrq = #3/2/2035#, .zj = 1000}
        ' The first AddCW inserts the row.
        InTx(g_Data, Sub(cmd) fin.AddCW(cmd, cw))
        Assert.Equal(1000D, Num("select 总价 from 财务表 where 版号='" & cw.bh & "'"))
        ' The row is marked audited so that the next AddCW can be seen resetting 审核.
        Exec("update 财务表 set 审核='1' where 版号='" & cw.bh & "'")
        cw.zj = 1200
        ' AddCW also runs without a command. On a plate that already has a row, it updates that
        ' row instead of adding one, so the count stays 1, 总价 and LLBF both become 1200, and 审核
        ' returns to 0.
        fin.AddCW(Nothing, cw)
        Assert.Equal("1", One("select count(*) from 财务表 where 版号='" & cw.bh & "'"))
        Assert.Equal("1200|1200|0", Num("select 总价 from 财务表 where 版号='" & cw.bh & "'") & "|" &
                     Num("select LLBF from 财务表 where 版号='" & cw.bh & "'") & "|" & FeeCol(cw.bh, "审核"))
    End Sub

    <Fact>
    Public Sub J42_AuditTakesTheCustomersInvoiceTypeAndRateElseTheDefaults()
        TestDb.Init()
        Dim name As String = Key("客户")
        Dim comp As Integer = Company(name)
        ' The customer's company info: invoice type '2' in CIN31, tax code 'T9' in CIN51, rate
        ' '0.06' in CIN42.
        Exec("insert into sb_CompInfo(CIN02,CIN31,CIN51,CIN42) values(" & comp & ",'2','T9','0.06')")
        ' The rate is read back, because an existing 增票税率 row keeps its own value.
        Dim rate As Decimal = D(Param(4101, "增票税率", "0.13"))
        Param(4102, "普票税率", "0.03")
        ' With no value stored, the expected default invoice type is "1".
        Dim defType As String = One("select isnull(参数值,'1') from 系统参数 where 参数名称='默认发票类型'")
        If defType = "" Then defType = "1"
        ' own has the customer with company info, and other has no customer, so it takes the
        ' defaults.
        Dim own As String = Fee(CustomerId(name), 1000), other As String = Fee("null", 1000)
        Exec("update 财务表 set 审核='0',到帐金额=100 where 版号 in ('" & own & "','" & other & "')")

        ' ShenHe_Default takes a where fragment and audits every fee it selects.
        InTx(g_Data, Sub(cmd) Call New ClsFinance().ShenHe_Default(cmd, "版号 in ('" & own & "','" & other & "')"))

        Assert.Equal("1|2|T9", FeeCol(own, "审核") & "|" & FeeCol(own, "iInvoiceType") & "|" & FeeCol(own, "cTaxCode"))
        ' own at 0.06: 总价 1000 becomes 1060, iTax is 60, and 尾款 is 1060 − 100 received = 960.
        Assert.Equal(New Decimal() {0.06D, 1060D, 60D, 960D}, New Decimal() {Num("select iTaxRate from 财务表 where 版号='" & own & "'"),
                     Num("select 总价 from 财务表 where 版号='" & own & "'"), Num("select iTax from 财务表 where 版号='" & own & "'"),
                     Num("select 尾款 from 财务表 where 版号='" & own & "'")})
        ' other takes the default type and the 增票税率 rate. At 0.13, for example, 总价 becomes
        ' round(1000 × 1.13, 2) = 1130.
        Assert.Equal(defType & "|" & rate & "|" & D(Math.Round(1000 * (1 + rate), 2)),
                     FeeCol(other, "iInvoiceType") & "|" & Num("select iTaxRate from 财务表 where 版号='" & other & "'") & "|" &
                     Num("select 总价 from 财务表 where 版号='" & other & "'"))
    End Sub

    <Fact>
    Public Sub J43_PlateFeeRuleIsAddedAndListedWithItsNames()
        TestDb.Init()
        Dim name As String = Key("客户")
        Company(name)
        Dim kh As String = CustomerId(name), code As String = Key("BG")
        ' The roll-structure code is shown through this BanGunType text.
        Exec("insert into sb_NormalType(cType,cCode,cText) values('BanGunType','" & code & "',N'无缝" & code & "')")
        Dim fin As New ClsFinance
        ' AddBanFei is called with Nothing as its second argument and returns True.
        Assert.True(fin.AddBanFei(New ClsFinance.StruBanFei With {.khmc = kh, .pzlb = "P01", .bgjg = code, .bcsx = 1000, .xlZhi = 300}, Nothing))

        ' pzlb "x" does not keep out the P01 rule, so this query does not narrow on that value.
        Dim dt As DataTable = fin.ListBanFeiByQuery(New ClsFinance.StruBanFei With {.khmc = kh, .pzlb = "x"})
        Assert.Equal(1, dt.Rows.Count)
        ' Codes come back as names: the customer's name, the roll structure's text, and xlZhi as
        ' 新料（支）.
        Assert.Equal(name & "|P01|无缝" & code & "|300", dt.Rows(0)("客户名称") & "|" & dt.Rows(0)("品种编号") & "|" &
                     dt.Rows(0)("版辊结构") & "|" & dt.Rows(0)("新料（支）"))
    End Sub

    <Fact>
    Public Sub J44_PaymentsAreRecordedListedAndSummedPerCompany()
        TestDb.Init()
        Dim n1 As String = Key("客户"), n2 As String = Key("客户")
        Dim comp As Integer = Company(n1, n2)
        Dim st() As String = Staff()
        Dim fin As New ClsFinance
        InTx(g_Data, Sub(cmd)
                         ' The first payment still has 1000 to allocate (SY). The second has
                         ' nothing left.
                         fin.AddHK(cmd, New ClsFinance.HK With {.hkrq = #3/5/2035#, .khname = CustomerId(n1), .hkje = "1000", .hkfs = "01", .ywy = st(0), .bsc = st(1), .SY = 1000})
                         fin.AddHK(cmd, New ClsFinance.HK With {.hkrq = #3/6/2035#, .khname = CustomerId(n2), .hkje = "500", .hkfs = "02", .ywy = st(0), .bsc = st(1), .SY = 0})
                     End Sub)

        ' shk takes the company id and lists only payments with something left, so the 500 with SY
        ' 0 is absent.
        Dim open As DataTable = fin.shk(CStr(comp))
        Assert.Equal(1, open.Rows.Count)
        Assert.Equal(1000D, D(open.Rows(0)("可分配金额")))
        ' Grouped per company, the two customers' payments add up to 1000 + 500 = 1500.
        Dim perCompany() As DataRow = fin.Searchhk(#3/1/2035#, #3/31/2035#, "客户", "").Select("id=" & comp)
        Assert.Equal(1500D, D(perCompany(0)("回款金额")))
        ' Narrowed to customer n1, only its 1000 is left.
        Dim perCustomer As DataTable = fin.Searchhk2(#3/1/2035#, #3/31/2035#, "客户", "", "", "", n1, "")
        Assert.Equal(n1 & "|1000", perCustomer.Rows(0)("客户名称") & "|" & D(perCustomer.Rows(0)("回款金额")))
    End Sub

    <Fact>
    Public Sub BHQS_SpendsAPaymentOverPlatesOldestFirstAndOverTheirInvoiceLines()
        TestDb.Init()
        Dim name As String = Key("客户")
        Company(name)
        Dim kh As String = CustomerId(name)
        Dim a As String = Fee(kh, 1000), b As String = Fee(kh, 800)
        Dim lines As New Dictionary(Of String, String)
        ' Invoice lines: a has one of 1000, and b has two, of 300 and 400.
        For Each p As String In New String() {a & ":1000", b & ":300", b & ":400"}
            Dim bh As String = p.Split(":"c)(0), je As String = p.Split(":"c)(1), kp As String = Key("KP")
            Exec("insert into 发票表(开票号码,开票金额) values('" & kp & "','" & je & "')")
            Exec("insert into 发票明细表(发票ID,版号,开票金额,尾款,状态) values(" & One("select id from 发票表 where 开票号码='" & kp & "'") & ",'" & bh & "'," & je & "," & je & ",0)")
            ' max(ID) right after the insert maps each line to its new 发票明细表 row.
            lines(p) = One("select max(ID) from 发票明细表 where 版号='" & bh & "'")
        Next
        For Each bh As String In New String() {a, b}
            ' Neither plate is released yet, and both have a BFQS_BanInfo row.
            Exec("insert into 生产_生产进度表(版号,允许发版,State) values('" & bh & "',0,0)")
            Exec("insert into BFQS_BanInfo(BFQS02) values('" & bh & "')")
        Next
        ' A payment of 1500 with all 1500 still remaining.
        Exec("insert into 回款表(回款日期,客户名称,回款金额,回款方式,剩余) values('2035-03-05'," & kh & ",1500,'01',1500)")
        Dim hkid As String = One("select max(ID) from 回款表 where 客户名称=" & kh)
        ' dt carries the columns by which BHQS reads each selected plate, including 可签金额 and the
        ' 入库日期 that fixes the order.
        Dim dt As New DataTable
        dt.Columns.Add("版号") : dt.Columns.Add("客户名称ID") : dt.Columns.Add("业务员ID")
        dt.Columns.Add("版费", GetType(Decimal)) : dt.Columns.Add("到帐金额", GetType(Decimal))
        dt.Columns.Add("可签金额", GetType(Decimal)) : dt.Columns.Add("入库日期", GetType(Date))
        ' b is stocked on 1/2 and a on 1/1.
        dt.Rows.Add(b, kh, "", 800D, 0D, 800D, #1/2/2035#)
        dt.Rows.Add(a, kh, "", 1000D, 0D, 1000D, #1/1/2035#)

        ' The list names b first; a was stocked earlier, so it is paid first and in full.
        InTx(g_Data, Sub(cmd) Call New ClsFinance().BHQS(cmd, New ClsFinance.HK With {.hkrq = #3/5/2035#, .hkfs = "01"}, hkid, b & "," & a, 1500D, Now, dt, ""))

        ' a takes 1000 and reaches 尾款 0. b takes the remaining 500, leaving 800 − 500 = 300.
        Assert.Equal("1000|0|500|300", Num("select 到帐金额 from 财务表 where 版号='" & a & "'") & "|" & Num("select 尾款 from 财务表 where 版号='" & a & "'") & "|" &
                     Num("select 到帐金额 from 财务表 where 版号='" & b & "'") & "|" & Num("select 尾款 from 财务表 where 版号='" & b & "'"))
        ' The whole 1500 is spent.
        Assert.Equal(0D, Num("select 剩余 from 回款表 where ID=" & hkid))
        ' Only the fully paid plate a is released, and only a's BFQS_BanInfo row is removed.
        Assert.Equal("1|0", One("select count(*) from 生产_生产进度表 where 版号='" & a & "' and 允许发版=1") & "|" &
                     One("select count(*) from 生产_生产进度表 where 版号='" & b & "' and 允许发版=1"))
        Assert.Equal("0|1", One("select count(*) from BFQS_BanInfo where BFQS02='" & a & "'") & "|" & One("select count(*) from BFQS_BanInfo where BFQS02='" & b & "'"))
        ' One 回款记录 amount per plate: 1000 for a and 500 for b.
        Assert.Equal(New Decimal() {1000D, 500D}, New Decimal() {Num("select sum(cast(金额 as decimal(18,2))) from 回款记录 where 回款ID='" & hkid & "' and 版号='" & a & "'"),
                     Num("select sum(cast(金额 as decimal(18,2))) from 回款记录 where 回款ID='" & hkid & "' and 版号='" & b & "'")})
        ' b's 500 fills its first invoice line (300) and leaves 200 on the second.
        Dim paid As New List(Of String)
        ' Each entry is received/left/count of signing records joined to a 回款记录 of the same plate.
        For Each p As String In New String() {a & ":1000", b & ":300", b & ":400"}
            paid.Add(Num("select 到账金额 from 发票明细表 where ID=" & lines(p)) & "/" & Num("select 尾款 from 发票明细表 where ID=" & lines(p)) & "/" &
                     One("select count(*) from 发票签收明细表 s inner join 回款记录 r on s.签收明细ID=r.id where s.发票明细ID=" & lines(p) & " and r.版号=s.版号"))
        Next
        Assert.Equal("1000/0/1 300/0/1 200/200/1", String.Join(" ", paid))
    End Sub

    <Fact>
    Public Sub J45_InvoiceIsSplitOverPlatesFoundAndUndone()
        TestDb.Init()
        Dim name As String = Key("客户")
        Company(name)
        Dim kh As String = CustomerId(name), st() As String = Staff()
        Dim a As String = Fee(kh, 1000), b As String = Fee(kh, 1000)
        ' a already carries invoice K0, so the new number is appended after a comma.
        Exec("update 财务表 set 发票号='K0' where 版号='" & a & "'")
        ' b is settled under f6 with a 30-day term.
        Exec("update 财务表 set 结算方式='f6',结算周期=30 where 版号='" & b & "'")
        Dim fin As New ClsFinance
        Dim kp As String = Key("KP")
        ' BhJinE lists plate,amount pairs separated by semicolons, splitting the 1000 into 600 for
        ' a and 400 for b.
        InTx(g_Data, Sub(cmd) fin.AddFP(cmd, New ClsFinance.FP With {.khname = kh, .ywy = st(0), .bsc = st(1), .kphao = kp, .kpje = "1000",
                                                                     .kprq = "2035-04-01", .BhJinE = a & ",600;" & b & ",400"}))

        Assert.Equal("600|K0," & kp & "|400|" & kp, Num("select 开票金额 from 财务表 where 版号='" & a & "'") & "|" & FeeCol(a, "发票号") & "|" &
                     Num("select 开票金额 from 财务表 where 版号='" & b & "'") & "|" & FeeCol(b, "发票号"))
        Dim fpid As String = One("select id from 发票表 where 开票号码='" & kp & "'")
        ' Each line starts with 尾款 equal to its amount. b's due date is kprq 2035-04-01 plus 30
        ' days, at 23:59:59, and a's is empty.
        Assert.Equal("600/600 400/400", Num("select 尾款 from 发票明细表 where 发票ID=" & fpid & " and 版号='" & a & "'") & "/" &
                     Num("select 开票金额 from 发票明细表 where 发票ID=" & fpid & " and 版号='" & a & "'") & " " &
                     Num("select 尾款 from 发票明细表 where 发票ID=" & fpid & " and 版号='" & b & "'") & "/" &
                     Num("select 开票金额 from 发票明细表 where 发票ID=" & fpid & " and 版号='" & b & "'"))
        ' Only b is settled on a 30-day term (f6), so only its line gets a due date.
        Assert.Equal("|2035-05-01 23:59:59", One("select 应回款时间 from 发票明细表 where 发票ID=" & fpid & " and 版号='" & a & "'") & "|" &
                     One("select 应回款时间 from 发票明细表 where 发票ID=" & fpid & " and 版号='" & b & "'"))
        ' Found by invoice number, Searchfpmx and Searchcw1 each list both plates.
        Assert.Equal(2, fin.Searchfpmx(kp).Rows.Count)
        Assert.Equal(2, fin.Searchcw1(kp).Rows.Count)

        ' updatafp takes the plates as a comma list.
        InTx(g_Data, Sub(cmd) fin.updatafp(cmd, a & "," & b))
        Assert.Equal(2, fin.SearchKHFP(kh).Rows.Count)
    End Sub

    <Fact>
    Public Sub SearchKHFP_PendingInvoiceApplicationsCountAsInvoiced()
        TestDb.Init()
        Dim name As String = Key("客户")
        Company(name)
        Dim kh As String = CustomerId(name)
        ' Three fees of 1000 for one customer.
        Dim part As String = Fee(kh, 1000), applied As String = Fee(kh, 1000), waiting As String = Fee(kh, 1000)
        ' part and applied are each invoiced 600, which leaves 400.
        Exec("update 财务表 set 发票号='X',开票金额=600 where 版号 in ('" & part & "','" & applied & "')")
        ' waiting carries invoice type 3.
        Exec("update 财务表 set iInvoiceType=3 where 版号='" & waiting & "'")
        Dim sq As String = Key("SQ")
        Exec("insert into FINSQA(SQA01,SQA03,SQA16) values('" & sq & "',1,1)")
        ' An application for the 400 left on applied.
        Exec("insert into FINSQB(SQB02,SQB04,SQB11) values('" & sq & "','" & applied & "',400)")
        Dim fin As New ClsFinance
        Dim t1 As Date = #1/1/2035#, t2 As Date = #1/31/2035#

        ' The eighth flag lists plates whose remainder is covered by an application: applied, with
        ' 400 to invoice and 1000 − 600 − 400 = 0 left.
        Dim done As DataTable = fin.SearchKHFP(kh, "", t1, t2, False, False, False, True, False)
        Assert.Equal(applied & "|400|0", done.Rows(0)("版号") & "|" & D(done.Rows(0)("待开票金额")) & "|" & D(done.Rows(0)("剩余金额")))
        Assert.Equal(1, done.Rows.Count)
        ' The seventh flag lists the partly invoiced plate, and the ninth lists the one with type
        ' 3.
        Assert.Equal(part, fin.SearchKHFP(kh, "", t1, t2, False, False, True, False, False).Rows(0)("版号"))
        Assert.Equal(waiting, fin.SearchKHFP(kh, "", t1, t2, False, False, False, False, True).Rows(0)("版号"))
        ' Shown with its discounts: the uninvoiced fee and a pending discount on it.
        InTx(g_Data, Sub(cmd) fin.AddYH(cmd, New ClsFinance.YH With {.banhao = waiting, .yhrq = "2035-01-12", .khname = kh, .yhje = "100"}))
        ' The fifth argument True adds discount rows to the listing.
        Dim shown As DataTable = fin.SearchKHFP(kh, "", t1, t2, True)
        Assert.Equal(2, shown.Rows.Count)
        ' The discount row is marked by 加工材料 '优惠查询' and carries the 100.
        Assert.Equal(100D, CDec(shown.Select("加工材料='优惠查询'").Single()("优惠")))
    End Sub

    <Fact>
    Public Sub J46_ReceivablesAreSummedPerCustomerAndListedPerPlate()
        TestDb.Init()
        Dim name As String = Key("客户")
        Company(name)
        Dim kh As String = CustomerId(name), st() As String = Staff()
        ' Entered in May 2036, inside the month summed below.
        Dim bh As String = Fee(kh, 1000, "2036-05-10")
        Exec("update 财务表 set 业务员='" & st(0) & "',加工支数=4,版长=50,周长=30,到帐金额=600 where 版号='" & bh & "'")
        ' A discount of 100, a relief of 50 and a payment of 600 for the same plate and customer.
        Exec("insert into 优惠表(版号,客户名称,业务员,优惠金额,优惠日期,State) values('" & bh & "'," & kh & ",'" & st(0) & "',100,'2036-05-11',0)")
        Exec("insert into 减免表(版号,减免金额,减免日期) values('" & bh & "',50,'2036-05-12')")
        Exec("insert into 回款表(回款日期,客户名称,业务员,回款金额) values('2036-05-12'," & kh & ",'" & st(0) & "',600)")
        Dim fin As New ClsFinance

        Dim sum() As DataRow = fin.KH_HZ(#5/1/2036#, #5/31/2036#).Select("客户名称='" & name & "'")
        ' 欠款 is 1000 − 600 − 100 = 300, so the relief of 50 is not subtracted in this summary.
        Assert.Equal("1000|600|100|300", D(sum(0)("本月版费")) & "|" & D(sum(0)("回款金额")) & "|" &
                     D(sum(0)("优惠金额")) & "|" & D(sum(0)("欠款")))
        ' 折厘米价 is 850 / 60 = 14.1666…, rounded to 14.17.
        Dim dt As DataTable = fin.Searchcw(bh, "", "", "", #5/1/2036#, #5/31/2036#, 2, "", "", "")
        ' 面积 4×50×30/100; 尾款 1000-100-50-600; 折厘米价 (1000-100-50)/60
        Assert.Equal("60|250|14.17", D(dt.Rows(0)("面积_平方厘米")) & "|" & D(dt.Rows(0)("尾款")) & "|" & D(dt.Rows(0)("折厘米价")))
    End Sub

    ' Another g_CurrentCultureName names a column (tests run one at a time: TestDb).
    <Fact>
    Public Sub SearchDK_ListsOpenFeesWithTheRollTypeInTheUsersLanguage()
        TestDb.Init()
        Dim st() As String = Staff(), bh As String = Fee("null", 800), code As String = Key("BG")
        Exec("update 财务表 set 业务员='" & st(0) & "' where 版号='" & bh & "'")
        ' The [en-US] column holds the English text for the roll type.
        Exec("insert into sb_NormalType(cType,cCode,cText,[en-US]) values('BanGunType','" & code & "',N'无缝','Seamless')")
        Exec("insert into 生产_产品资料主表(版号,版辊结构) values('" & bh & "','" & code & "')")
        g_CurrentCultureName = "en-US"
        Try
            ' The fee of 800, entered 2035-01-10 for this salesperson, is still open inside
            ' January.
            Dim row As DataRow = New ClsFinance().SearchDK(#1/1/2035#, #2/1/2035#, "", "", st(0), "").Rows.Cast(Of DataRow).Single()
            Assert.Equal(bh & "|Seamless|800", row("版号") & "|" & row("版辊结构") & "|" & D(row("尾款")))
        Finally
            ' Set back to zh-CN so later tests read the Chinese names.
            g_CurrentCultureName = "zh-CN"
        End Try
    End Sub

    <Fact>
    Public Sub DelMonth_RefusesWhileALaterMonthIsSettledElseDeletesTheMonth()
        TestDb.Init()
        Dim name As String = Key("客户")
        Company(name)
        Dim kh As String = CustomerId(name), st() As String = Staff()
        ' Settlements from 2099 on are cleared, so the counts below see only this test's rows.
        Exec("delete from 月结算 where 结算日期>='2099-01-01'")
        For Each d As String In New String() {"2099-03-25", "2099-05-25"}
            Exec("insert into 月结算(结算日期,客户名称,业务员,累计欠款) values('" & d & " 08:00:00'," & kh & ",'" & st(0) & "',300)")
        Next
        Dim fin As New ClsFinance
        ' SearchMonth with a year and month finds March. With the customer name, it lists both
        ' settlements, newest first.
        Assert.Equal(1, fin.SearchMonth("2099", "3").Rows.Count)
        Dim mine As DataTable = fin.SearchMonth(name)
        Assert.Equal("2|2099-05-25", mine.Rows.Count & "|" & CDate(mine.Rows(0)("结算日期")).ToString("yyyy-MM-dd"))

        ' March cannot be deleted while May exists, and the call returns −2.
        Assert.Equal(-2, fin.delMonth("2099", "3"))
        Exec("delete from 月结算 where 结算日期>='2099-04-01'")
        ' With April onward gone, the one March row is deleted. A second try finds nothing and
        ' returns 0.
        Assert.Equal(1, fin.delMonth("2099", "3"))
        Assert.Equal(0, fin.SearchMonth("2099", "3").Rows.Count)
        Assert.Equal(0, fin.delMonth("2099", "3"))
    End Sub

    <Fact>
    Public Sub J47_LoanIsRepaidOnlyByTheFullAmount()
        TestDb.Init()
        ' The sfgh texts are added only when missing, and they are what 已归还 is read from.
        For Each s As String In New String() {"0:未归还", "1:已归还"}
            If One("select count(*) from sb_NormalType where cType='sfgh' and cCode='" & s.Split(":"c)(0) & "'") = "0" Then
                Exec("insert into sb_NormalType(cType,cCode,cText) values('sfgh','" & s.Split(":"c)(0) & "',N'" & s.Split(":"c)(1) & "')")
            End If
        Next
        Dim who As String = Key("员")
        Dim loan As New ClsLoan
        loan.AddJK(New ClsLoan.money With {.rq = #6/1/2035#, .xm = who, .je = 500, .yjhk = "2035-07-01", .yy = "周转"})
        Dim id As String = One("select max(ID) from 借款表 where 姓名='" & who & "'")

        ' A repayment of 300 on a loan of 500 leaves it open: 是否归还 stays 0 and 还款日期 stays empty.
        loan.AddHK(New ClsLoan.money With {.ID = id, .je = 300, .hkrq = "2035-06-10"})
        Assert.Equal("0|", One("select 是否归还 from 借款表 where ID=" & id) & "|" & One("select 还款日期 from 借款表 where ID=" & id))
        ' A repayment equal to the whole 500 closes the loan with that date.
        loan.AddHK(New ClsLoan.money With {.ID = id, .je = 500, .hkrq = "2035-06-20"})
        Dim row() As DataRow = loan.SearchJK(#6/1/2035#, #6/2/2035#).Select("ID=" & id)
        ' Column 6 holds the 是否归还 code shown as its sfgh text.
        Assert.Equal("已归还|2035-06-20", row(0)(6) & "|" & CDate(row(0)("还款日期")).ToString("yyyy-MM-dd"))
    End Sub

    <Fact>
    Public Sub J48_ReadConfigLoadsThePeriodAndTheCurrentPeriodHoldsServerTime()
        TestDb.Init()
        ' Each entry is id:value:name. The value runs to the last colon, so "26 08:00:00" keeps
        ' its own colons.
        For Each p As String In New String() {"1:26 08:00:00:财务开始日", "2:25 23:59:59:财务结束日", "20:20:显示起始日"}
            Dim f() As String = p.Split(New Char() {":"c}, 2)
            Dim val As String = f(1).Substring(0, f(1).LastIndexOf(":"c)), nm As String = f(1).Substring(f(1).LastIndexOf(":"c) + 1)
            ' Inserted when missing, overwritten otherwise, so the values read below are known.
            If One("select count(*) from 系统参数 where id=" & f(0)) = "0" Then
                Exec("insert into 系统参数(id,参数值,参数名称) values(" & f(0) & ",'" & val & "',N'" & nm & "')")
            Else
                Exec("update 系统参数 set 参数值='" & val & "' where id=" & f(0))
            End If
        Next
        ' Cleared, so the 20 checked below can only come from ReadConfig.
        ModCommon.DayValue = 0
        ModCommon.ReadConfig()
        Assert.Equal("26 08:00:00|25 23:59:59|20", ModCommon.strFinanceBeginDate & "|" & ModCommon.strFinanceEndDate & "|" & ModCommon.DayValue)

        ' The period is computed from the database server's clock.
        Dim srv As Date = ClsCommon.GetServerTime()
        Dim first As New Date(srv.Year, srv.Month, 1)
        ' Begin day 26 is at or above the cutoff of 20, so the period starts the month before: the
        ' 1st, minus one month, plus 25 days, plus 8 hours.
        Assert.Equal(first.AddMonths(-1).AddDays(25).AddHours(8), ModCommon.FinanceBeginDate)
        ' End day 25 falls in the current month: the 1st plus 24 days plus 86399 seconds, which is
        ' 23:59:59 on the 25th.
        Assert.Equal(first.AddDays(24).AddSeconds(86399), ModCommon.FinanceEndDate)
        Dim shown As Date = ModCommon.ShouldShowFinanceBeginDate
        ' After the period's end, the begin date shown moves one month forward.
        Assert.Equal(If(srv > ModCommon.FinanceEndDate, ModCommon.FinanceBeginDate.AddMonths(1), ModCommon.FinanceBeginDate), shown)
    End Sub

    <Fact>
    Public Sub FinanceMonth_TheDayCutoffMovesThePeriodAcrossMonths()
        ' These are shared module fields, saved here and put back in Finally.
        Dim keep() As String = {ModCommon.strFinanceBeginDate, ModCommon.strFinanceEndDate, CStr(ModCommon.DayValue)}
        Try
            ModCommon.strFinanceBeginDate = "26 08:00:00" : ModCommon.strFinanceEndDate = "25 23:59:59" : ModCommon.DayValue = 20
            ' Begin day 26 >= 20: June's period starts in May; end day 25 >= 20: it ends in June.
            Assert.Equal(#5/26/2008 8:00:00 AM#, ModCommon.SingleMonthFinanceBeginDate("2008-6"))
            Assert.Equal(#6/25/2008 11:59:59 PM#, ModCommon.SingleMonthFinanceEndDate("2008-6"))
            ' June 27 is after June's end on the 25th, so it belongs to July. June 25 at 10:00
            ' stays in June. December 27 belongs to January 2009.
            Assert.Equal("2008-7|2008-6|2009-1", ModCommon.ShouldInFinanceMonth("2008-6-27 10:00") & "|" &
                         ModCommon.ShouldInFinanceMonth("2008-6-25 10:00") & "|" & ModCommon.ShouldInFinanceMonth("2008-12-27 10:00"))
            Assert.Equal("2009", ModCommon.ShouldInFinanceYear("2008-12-27 10:00"))
            ' A day's financial end is 08:00 on the next day.
            Assert.Equal(#6/2/2008 8:00:00 AM#, ModCommon.SingleDayFinanceEndDate("2008-6-1"))

            ' Cutoff 30: both days fall below it, so June's period runs from June 26 into July.
            ModCommon.DayValue = 30
            Assert.Equal(#6/26/2008 8:00:00 AM#, ModCommon.SingleMonthFinanceBeginDate("2008-6"))
            Assert.Equal(#7/25/2008 11:59:59 PM#, ModCommon.SingleMonthFinanceEndDate("2008-6"))

            ' A begin day past the month's end is clamped to its last day (June has 30).
            ModCommon.strFinanceBeginDate = "31 08:00:00" : ModCommon.DayValue = 20
            Assert.Equal(#6/30/2008 8:00:00 AM#, ModCommon.SingleMonthFinanceBeginDate("2008-7"))
        Finally
            ' Puts the saved values back even when an assertion fails.
            ModCommon.strFinanceBeginDate = keep(0) : ModCommon.strFinanceEndDate = keep(1) : ModCommon.DayValue = CInt(keep(2))
        End Try
    End Sub
End Class
