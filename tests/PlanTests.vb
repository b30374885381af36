' Jobs J21-J26: promised delivery time, workshop plan times, plan load and plan-versus-done,
' production and business targets, the work-in-progress board, orders received/finished/late.
Public Class PlanTests

    ''' <summary>
    ''' Workshops 011 机加工, 0121 镀铜, 013 电雕 and 0122 镀铬 with plan hours (iZhQA) 4, 4, 8, 2 and replan
    ''' hours (iZhQB) 1, 2, 3, 1; the other numbers a department record holds are filled when empty.
    ''' </summary>
    Private Shared Sub Departments()
        For Each d As String In New String() {"011:机加工:4:1", "0121:镀铜:4:2", "013:电雕:8:3", "0122:镀铬:2:1"}
            Dim p() As String = d.Split(":"c)
            If One("select count(*) from sb_Department where cDeptCode='" & p(0) & "'") = "0" Then
                Exec("insert into sb_Department(cDeptCode,cDeptName,cFeeType,cFaCode) values('" & p(0) & "',N'" & p(1) & "','LB0004','')")
            End If
            Exec("update sb_Department set iZhQA=" & p(2) & ",iZhQB=" & p(3) & ",iEmployeeQty=isnull(iEmployeeQty,0),iLimit=isnull(iLimit,0)," &
                 "cFaCode=isnull(cFaCode,''),cFeeType=isnull(cFeeType,'LB0004') where cDeptCode='" & p(0) & "'")
        Next
    End Sub

    ''' <summary>A plate-number rule of kind pz, category B, first character A, with both cycles in hours.</summary>
    Private Shared Sub Rule(ByVal pz As String, ByVal xz As Integer, ByVal gb As Integer)
        Exec("insert into 生产_版号规则(产品品种,版辊类别,首字符,新制周期,改版周期) values('" & pz & "','B','A'," & xz & "," & gb & ")")
    End Sub

    <Fact>
    Public Sub J21_PromisedDeliveryTimeFollowsTheCustomersSlotsAndTheKindsCycles()
        TestDb.Init()
        Dim u As String = Uid()
        Exec("insert into 权限_客户管理表(客户名称,发货时间) values(N'客户" & u & "','8:00/13:00/20:00')")
        Dim slots() As String = New ClsClientManage().GetFHTime(One("select id from 权限_客户管理表 where 客户名称=N'客户" & u & "'"))
        Assert.Equal(New String() {"8:00", "13:00", "20:00"}, slots)
        Rule("PZ" & u, 48, 24)
        ' Received 14:20: the 13:00 slot is nearest; new plates take 48 h, revisions 24 h, then 2 h earlier.
        Assert.Equal(#3/3/2024 11:00:00 AM#, TBan2_0.GetYFRQ("0", "PZ" & u, "B_A", "0", "2024-03-01 14:20", slots))
        ' Shipping three days on, a minute earlier when another plate is due at that time.
        Exec("insert into 生产_产品资料表(版号,预付日期,State) values('FH" & u & "','2031-05-04 08:00',0)")
        Assert.Equal(#5/4/2031 7:59:00 AM#, New ClsJiHua().getFhjh("送货", "2031-05-01 08:00", Nothing))
        Assert.Equal(#3/2/2024 11:00:00 AM#, TBan2_0.GetYFRQ("1", "PZ" & u, "B_A", "0", "2024-03-01 14:20", slots))
        ' A kind without a rule takes 72 h; any lb other than "0" is receipt plus three days.
        Assert.Equal(#3/4/2024 11:00:00 AM#, TBan2_0.GetYFRQ("0", "NO" & u, "B_A", "0", "2024-03-01 14:20", slots))
        Assert.Equal(#3/4/2024 2:20:00 PM#, TBan2_0.GetYFRQ("0", "PZ" & u, "B_A", "1", "2024-03-01 14:20", slots))
    End Sub

    <Fact>
    Public Sub J21_OtherFormsKeepTheSlotOrTheReceiptTimeAndWrapBeforeTwoOClock()
        TestDb.Init()
        Dim u As String = Uid()
        Rule("PZ" & u, 48, 24)
        Dim slots() As String = {"8:00", "13:00", "20:00"}
        Dim jh As New ClsJiHua
        Assert.Equal(#3/3/2024 11:00:00 AM#, jh.GetYFRQ("0", "PZ" & u, "B_A", "0", "2024-03-01 14:20", slots))
        Assert.Equal(#3/3/2024 11:00:00 AM#, New ClsBan().GetYFRQ("0", "PZ" & u, "B_A", "0", "2024-03-01 14:20", slots))
        ' lb other than "0": the cycle is added to the slot and the time is not moved.
        Assert.Equal(#3/3/2024 1:00:00 PM#, jh.GetYFRQ("0", "PZ" & u, "B_A", "1", "2024-03-01 14:20", slots))
        ' No slots: the receipt time itself; 01:30 two days on moves to 23:30 of that same day.
        Assert.Equal(#3/3/2024 11:30:00 PM#, jh.GetYFRQ("0", "PZ" & u, "B_A", "0", "2024-03-01 01:30", Nothing))
        Assert.Equal(#3/3/2024 11:30:00 PM#, New ClsBan().GetYFRQ("0", "PZ" & u, "B_A", "0", "2024-03-01 01:30", {""}))
        ' The shared form without a slot starts at midnight of the receipt day: 00:00 + 48 h -> 22:00.
        Assert.Equal(#3/3/2024 10:00:00 PM#, TBan2_0.GetYFRQ("0", "PZ" & u, "B_A", "0", "2024-03-01 01:30", {""}))
    End Sub

    <Fact>
    Public Sub J22_PlanTimesSplitTheSpanByWorkshopHoursAndAreSaved()
        TestDb.Init()
        Departments()
        Dim bh As String = "PL" & Uid()
        Exec("insert into 生产_生产进度表(版号,料库计划,State) values('" & bh & "','2024-02-28 08:00',0)")
        Dim p As New ClsJiHua, jh As New ClsBan.struBanJh
        ' 48 h from receipt to delivery, split 4:4:8 along the route and chained.
        InTx(g_Data, Sub(cmd)
                         p.getJh(cmd, bh, "011,0121,013", "", "2024-03-01 08:00", "2024-03-03 08:00", jh)
                         p.saveJh(bh, jh, cmd)
                     End Sub)
        Assert.Equal(#3/1/2024 8:00:00 PM#, CDate(jh.jjjh))
        Assert.Equal(#3/2/2024 8:00:00 AM#, CDate(jh.dtjh))
        Assert.Equal(#3/3/2024 8:00:00 AM#, CDate(jh.ddjh))
        Assert.Equal("", jh.zzbjh)
        ' Saved: every plan column is written, so the old stores plan is cleared.
        Dim saved As ClsBan.struBanJh = p.queryBanJh(bh)
        Assert.Equal(#3/1/2024 8:00:00 PM#, CDate(saved.jjjh))
        Assert.Equal(#3/3/2024 8:00:00 AM#, CDate(saved.ddjh))
        Assert.Null(saved.lkjh)
    End Sub

    <Fact>
    Public Sub J22_NamedFormsChainTheRouteAndTiePrepressToCopper()
        TestDb.Init()
        Departments()
        Dim p As New ClsJiHua, a As New ClsBan.struBanJh, b As New ClsBan.struBanJh, c As New ClsBan.struBanJh
        p.getJh("X", "011,0121,013", "x", #3/1/2024 8:00:00 AM#, #3/3/2024 8:00:00 AM#, a)
        Assert.Equal(#3/1/2024 8:00:00 PM#, CDate(a.jjjh))
        Assert.Equal(#3/3/2024 8:00:00 AM#, CDate(a.ddjh))
        Assert.Equal("", a.zzbjh)
        ' A route without machining chains from the start time too.
        Dim n As New ClsBan.struBanJh
        p.getJh("X", "0121,013", "x", #3/1/2024 8:00:00 AM#, #3/3/2024 8:00:00 AM#, n)
        Assert.Equal(#3/3/2024 8:00:00 AM#, CDate(n.ddjh))
        ' Without a delivery time each workshop takes its own hours; another plate's plan at the same
        ' time moves this one by 10 ms only.
        Exec("insert into 生产_生产进度表(版号,机加工计划,State) values('PL" & Uid() & "','2024-03-01 12:00',0)")
        p.getJh1("X", "011,0121,013", "", "2024-03-01 08:00", "", b)
        Assert.Equal(#3/1/2024 12:00:00 PM#, CDate(b.jjjh))
        Assert.Equal(#3/1/2024 4:00:00 PM#, CDate(b.dtjh))
        Assert.Equal(#3/2/2024#, CDate(b.ddjh))
        ' Prepress (010) on a route with copper plating ends with copper plating.
        p.getJh("X", "011,0121,013", ",010,", "2024-03-01 08:00", "2024-03-03 08:00", c)
        Assert.Equal(#3/2/2024 8:00:00 AM#, CDate(c.dtjh))
        Assert.Equal(c.dtjh, c.zzbjh)
        Assert.Equal(c.dtjh, c.hgjh)
    End Sub

    <Fact>
    Public Sub J22_ReplanResumesAfterTheFinishedWorkshopAndKeepsLaterBasePlans()
        TestDb.Init()
        Departments()
        Dim p As New ClsJiHua, jh As New ClsBan.struBanJh, jhBase As New ClsBan.struBanJh, all As New ClsBan.struBanJh, packed As New ClsBan.struBanJh
        jh.jjjh = "2024-03-01 20:00"
        packed.bzfbjh = "2024-03-04 09:00"
        jhBase.dtjh = "2024-03-02 10:00"
        InTx(g_Data, Sub(cmd)
                         ' Machining done: copper from 20:00 (+2 h) but not before its base plan, engraving +3 h, chrome +1 h.
                         p.getJhfg(cmd, "X", "011,0121,013,0122", "", "", "", jhBase, jh, "011", False)
                         ' A workshop off the route: the whole route from the server time.
                         p.getJhfg(cmd, "X", "011,0121,013,0122", "", "", "", New ClsBan.struBanJh, all, "", False)
                         ' Packing (017) done: the next stage follows its plan.
                         p.getJhfg(cmd, "X", "017,0122", "", "", "", New ClsBan.struBanJh, packed, "017", False)
                     End Sub)
        Assert.Equal(#3/4/2024 10:00:00 AM#, CDate(packed.dljh))
        Assert.Equal("2024-03-01 20:00", jh.jjjh)
        Assert.Equal(#3/2/2024 10:00:00 AM#, CDate(jh.dtjh))
        Assert.Equal(#3/2/2024 1:00:00 PM#, CDate(jh.ddjh))
        Assert.Equal(#3/2/2024 2:00:00 PM#, CDate(jh.dljh))
        Assert.InRange(CDate(all.jjjh), Now.AddMinutes(50), Now.AddMinutes(70))
        Assert.Equal(2.0, (CDate(all.dtjh) - CDate(all.jjjh)).TotalHours)
    End Sub

    <Fact>
    Public Sub J22_WorkshopLeadTimeFollowsPlateTypeAndKind()
        TestDb.Init()
        Departments()
        Dim bh As String = "PL" & Uid(), p As New ClsJiHua, b As New struBan With {.banlei = "包装版", .guilei = "新制"}
        Exec("insert into 生产_生产进度表(版号,State) values('" & bh & "',0)")
        Dim hours As Func(Of Double) = Function() CDate(One("select 镀铜计划 from 生产_生产进度表 where 版号='" & bh & "'")).Subtract(ClsCommon.GetServerTime()).TotalHours
        ' Copper plating (0121) from now: packaging plates 6 h, revised 5 h, rework 4 h; kinds not listed 4 h.
        For Each c As String In New String() {"包装版::6", "包装版:改版:5", "包装版:改版:4:fg", "特版::4"}
            Dim f() As String = c.Split(":"c)
            b.banlei = f(0)
            b.guilei = f(1)
            b.zt.fgbzhi = (f.Length > 3)
            InTx(g_Data, Sub(cmd) p.setCjjh(cmd, bh, "0121", b))
            Assert.InRange(hours(), CDbl(f(2)) - 0.05, CDbl(f(2)) + 0.01)
        Next
        ' A given plan time goes to the workshop's column, and prepress (010) keeps its own.
        InTx(g_Data, Sub(cmd)
                         p.setCjjh(cmd, bh, "0121", #3/2/2024 8:00:00 AM#)
                         p.setCjjh(cmd, bh, "010", #3/1/2024 6:00:00 PM#)
                     End Sub)
        Assert.Equal(#3/2/2024 8:00:00 AM#, CDate(One("select 镀铜计划 from 生产_生产进度表 where 版号='" & bh & "'")))
        Assert.Equal(#3/1/2024 6:00:00 PM#, CDate(One("select gzzhjhua from 生产_生产进度表 where 版号='" & bh & "'")))
    End Sub

    ''' <summary>A far-future 15 January 08:00 that no other test's dates reach, for reports over all plates.</summary>
    Private Shared Function Window() As Date
        Return New Date(3000 + New Random(Guid.NewGuid().GetHashCode()).Next(6000), 1, 15, 8, 0, 0)
    End Function

    Private Shared Function Sql(ByVal d As Date) As String
        Return "'" & d.ToString("yyyy-MM-dd HH:mm:ss") & "'"
    End Function

    ''' <summary>An in-production plate (product table) of kind bl with zs rollers due yf, and its progress row with the given plan columns.</summary>
    Private Shared Function WipPlate(ByVal bl As String, ByVal zs As Integer, ByVal yf As Date, ByVal cols As String, ByVal vals As String) As String
        Dim bh As String = "PL" & Uid()
        Exec("insert into 生产_产品资料表(版号,版类,支数,状态,预付日期,State) values('" & bh & "','" & bl & "'," & zs & ",'在制'," & Sql(yf) & ",0)")
        Exec("insert into 生产_生产进度表(版号,State" & cols & ") values('" & bh & "',0" & vals & ")")
        Return bh
    End Function

    <Fact>
    Public Sub J23_PlanLoadPerWorkshopAndWorkingDayCountsSmallPlatesHalf()
        TestDb.Init()
        ModCommon.strFinanceBeginDate = "26 08:00:00"
        Dim d As Date = Window()
        ' A working day starts at 08:00: 02:00 belongs to the day before.
        Dim rq As Date = d.AddHours(18)
        Assert.Equal(d, New ClsJiHua().NowToStandard(rq))
        Assert.Equal(d, rq)
        WipPlate("BZ00001", 4, d.AddHours(4), ",机加工计划", "," & Sql(d.AddHours(18)))
        WipPlate("BL", 3, d.AddDays(1), ",机加工计划,电雕计划", "," & Sql(d.AddHours(25)) & "," & Sql(d.AddHours(12)))
        WipPlate("BL", 5, d.AddDays(5), "", "")
        ' Plans inside the day after strq: machining 4/2, engraving 3; the plate with no plan adds nothing.
        Dim p As New ClsJiHua, zs() As Double = {0, 0}, zs2() As Double = {0, 0}, fb As Double
        p.queryCjjh(d, {"011", "013"}, zs)
        Assert.Equal(New Double() {2, 3}, zs)
        p.queryJjJh(d, {"011", "013"}, zs2)
        Assert.Equal(zs, zs2)
        ' Due within the day, both ends included: 4/2 + 3.
        p.queryCjjh(d, fb)
        Assert.Equal(5.0, fb)
        ' Machining load per working day from strq to edrq.
        Dim day(2) As String, jj(2) As Double
        p.queryJjJh(d, d.AddDays(2), day, jj)
        Assert.Equal(New String() {CStr(d.Day), CStr(d.Day + 1), CStr(d.Day + 2)}, day)
        Assert.Equal(New Double() {2, 3, 0}, jj)
    End Sub

    <Fact>
    Public Sub J23_PlanVersusDoneFillsMonthAndDayBuckets()
        TestDb.Init()
        Dim d As Date = Window().Date
        For Each r As String In New String() {"小版:10:5:36", "BL:7:10:64", "BL:3:54:"}
            Dim f() As String = r.Split(":"c)
            Exec("insert into 生产_产品资料主表(版号,版类,支数,预付日期,入库时间,State) values('PL" & Uid() & "','" & f(0) & "'," & f(1) & "," &
                 Sql(d.AddDays(CInt(f(2)))) & "," & If(f(3) = "", "null", Sql(d.AddDays(CInt(f(3))))) & ",0)")
        Next
        ' Company: planned by due date, done by stock-in, 小版 half; month buckets labelled by their end month.
        Dim p As New ClsJiHua, m(2) As String, jh(2) As Double, wc(2) As Double
        p.queryCjJihua_Month({"公司"}, d, d.AddMonths(3), m, jh, wc)
        Assert.Equal(New String() {"2", "3", "4"}, m)
        Assert.Equal(New Double() {12, 3, 0}, jh)
        Assert.Equal(New Double() {0, 5, 7}, wc)
        ' One workshop: planned and done times of its completion records, day buckets labelled by their day.
        Dim cj As String = "CJ" & Uid()
        For Each r As String In New String() {"小版:4:10:33", "BL:3:34:36", "BL:9:90:"}
            Dim f() As String = r.Split(":"c)
            Exec("insert into 生产_车间完成记录表(车间,版号,版类,支数,计划时间,完成时间,State) values('" & cj & "','PL" & Uid() & "','" & f(0) & "'," & f(1) & "," &
                 Sql(d.AddHours(CInt(f(2)))) & "," & If(f(3) = "", "null", Sql(d.AddHours(CInt(f(3))))) & ",0)")
        Next
        Dim dy(2) As String
        p.queryCjJihua_Day({cj}, d, d.AddDays(3), dy, jh, wc)
        Assert.Equal(New String() {"15", "16", "17"}, dy)
        Assert.Equal(New Double() {2, 3, 0}, jh)
        Assert.Equal(New Double() {0, 5, 0}, wc)
    End Sub

    ''' <summary>
    ''' An in-production plate of category fl, class gl, kind bl with zs rollers 1100 x 500 due yf: its
    ''' film at pw, and n rollers at gw (second position gw2).
    ''' </summary>
    Private Shared Function BoardPlate(ByVal fl As String, ByVal gl As String, ByVal bl As String, ByVal zs As Integer, ByVal yf As Date,
                                       ByVal pw As String, ByVal gw As String, ByVal gw2 As String, ByVal n As Integer) As String
        Dim bh As String = "PL" & Uid()
        Exec("insert into 生产_产品资料表(版号,分类,归类,版类,支数,版长,周长,状态,预付日期,接稿日期,State) values('" & bh & "','" & fl & "','" & gl & "','" &
             bl & "'," & zs & ",1100,500,'在制'," & Sql(yf) & ",getdate(),0)")
        Exec("insert into 生产_生产进度表(版号,片位置,辊位置,State) values('" & bh & "','" & pw & "','" & gw & "',0)")
        For i As Integer = 1 To n
            Exec("insert into 生产_辊位置表(版号,序号,辊位置,辊位置2,State) values('" & bh & "','" & i & "','" & gw & "','" & gw2 & "',0)")
        Next
        Return bh
    End Function

    Private Shared Function Dazs(ByVal board() As ClsBan.StruscTj, ByVal xiangmu As String) As Double
        Dim s As Double
        For Each e As ClsBan.StruscTj In board
            If e.xiangmu = xiangmu Then s += e.dazs
        Next
        Return s
    End Function

    <Fact>
    Public Sub J25_BoardCountsRollersPerWorkshopAndFilmsPerPlaceSmallPlatesHalf()
        TestDb.Init()
        Dim fl As String = "FL" & Uid(), due As Date = Now.AddDays(2)
        BoardPlate(fl, "0", "BL", 2, due, "009", "011", "", 2)
        BoardPlate(fl, "1", "BZ00001", 2, due, "009", "011", "", 2)
        BoardPlate(fl, "0", "BL", 3, due, "010", "", "", 0)
        Dim cb As New ClsBan, board() As ClsBan.StruscTj = New ClsJiHua().tjQueryChejian(fl)
        ' Rollers at 011: 2 large + 2 small count 3; converted 1100*500*4/5500.
        Dim e As ClsBan.StruscTj = cb.getStruscTj(board, "011")
        Assert.Equal({2.0, 2.0, 3.0, 400.0}, {e.dazs, e.xiaozs, e.zhzs, e.zhzs5500})
        ' Films by place count the plate's rollers; the plate without rollers shows only there and in the total.
        e = cb.getStruscTj(board, "009")
        Assert.Equal({2.0, 2.0}, {e.dazs, e.xiaozs})
        Assert.Equal(3.0, cb.getStruscTj(board, "010").dazs)
        Assert.Equal(3.0, cb.getStruscTj(board, "雕前").zhzs)
        Assert.Equal(6.0, cb.getStruscTj(board, "合计").zhzs)
        Assert.Equal(0.0, cb.getStruscTj(board, "凹样辊").zhzs)
        Assert.Equal("结束", board(Array.FindIndex(board, Function(x) x.xiangmu = "特急") + 1).xiangmu)
        ' Rush rows count only the category's plates.
        Exec("update 生产_生产进度表 set 特急='1' where 版号='" & BoardPlate("FR" & Uid(), "0", "BL", 1, due, "009", "011", "", 1) & "'")
        board = New ClsJiHua().tjQueryChejian(fl)
        Assert.Equal({0.0, 0.0}, {cb.getStruscTj(board, "特急套").hjzs, cb.getStruscTj(board, "特急").dazs})

        ' The rework board (class 2) by second position, workshop and place.
        Dim fw As String = "FW" & Uid()
        BoardPlate(fw, "2", "BL", 2, due, "016", "0110", "01212", 2)
        board = New ClsJiHua().tjQueryChejianWF(fw)
        Assert.Equal({2.0, 2.0, 2.0}, {cb.getStruscTj(board, "01212").dazs, cb.getStruscTj(board, "0110").dazs, cb.getStruscTj(board, "016").dazs})

        ' The overdue board takes every category: a plate past its due time adds its 支数 at its workshop and place.
        Dim before() As ClsBan.StruscTj = New ClsJiHua().tjQueryCjws("")
        BoardPlate("FO" & Uid(), "0", "BL", 2, Now.AddDays(-1), "016", "0121", "", 2)
        board = New ClsJiHua().tjQueryCjws("")
        Assert.Equal(2.0, Dazs(board, "0121") - Dazs(before, "0121"))
        Assert.Equal(2.0, Dazs(board, "016") - Dazs(before, "016"))
    End Sub

    <Fact>
    Public Sub J26_OrdersReceivedFinishedAndLate()
        TestDb.Init()
        Dim u As String = Uid(), fl As String = "FL" & u, d As Date = Window().Date
        Exec("insert into 生产_品种版类(类别编号,类别名称) values('XB" & u & "',N'小版')")
        Exec("insert into sb_Department(cDeptCode,cDeptName,cFeeType,cFaCode) values('M" & u & "',N'市场" & u & "','LB0004',''),('O" & u & "',N'办事处" & u & "','LB0004','M" & u & "')")
        ' kind, rollers, class, state, category, received, due, stocked (days after d)
        For Each r As String In New String() {"XB" & u & ":4:0:入库:" & fl & ":1:5:7.5", "BL:2:1:在制:" & fl & ":2:9:", "BL:3:0:业务:" & fl & ":2:9:",
                                              "BL:1:3:入库:" & fl & ":2:9:3", "BL:5:0:入库:FX:0:4:3", "BL:6:0:入库:FX:0::3"}
            Dim f() As String = r.Split(":"c)
            Exec("insert into 生产_产品资料主表(版号,版类,支数,归类,状态,分类,接稿日期,预付日期,入库时间,市场部,办事处,版长,周长,State) values('PL" & Uid() & "','" &
                 f(0) & "'," & f(1) & ",'" & f(2) & "',N'" & f(3) & "','" & f(4) & "'," & Sql(d.AddDays(CDbl(f(5)))) & "," &
                 If(f(6) = "", "null", Sql(d.AddDays(CDbl(f(6))))) & "," & If(f(7) = "", "null", Sql(d.AddDays(CDbl(f(7))))) & ",'M" & u & "','O" & u & "',1100,500,0)")
        Next
        ' Received (class 0/1, not 业务): 4 small + 2 large = 4; stocked: the 4 small = 2; days from
        ' receipt to stock of plates stocked 4 to 1 days before the end: 6.5.
        Dim sc() As ClsBan.StruscTj = New ClsBan().TjquerySc(d, d.AddDays(10), fl)
        Assert.Equal({"接活", "入库", "周期"}, {sc(0).xiangmu, sc(1).xiangmu, sc(2).xiangmu})
        Assert.Equal({2.0, 4.0, 4.0, 600.0}, {sc(0).dazs, sc(0).xiaozs, sc(0).hjzs, sc(0).zhzs5500})
        Assert.Equal({0.0, 4.0, 2.0}, {sc(1).dazs, sc(1).xiaozs, sc(1).hjzs})
        Assert.Equal(6.5, sc(2).hjzs)
        ' Received per market department (class 3 left out): 9 rollers, 1100*500*9 mm2 = 4.95 m2.
        Dim t As DataTable = New ClsJiHua().queryYeWuLh(d, d.AddDays(10), "分类='" & fl & "'", "市场部")
        Assert.Equal(1, t.Rows.Count)
        Assert.Equal({"市场" & u, "9", "4.95", "9.00"}, {CStr(t.Rows(0)("市场部")), CStr(t.Rows(0)("接版数")), CStr(t.Rows(0)("接版面积")), CStr(t.Rows(0)("标准版支数"))})
        ' Late: stocked after the due time or without one; by market department, then by its offices.
        For Each t In {New ClsJiHua().ShowYewuWq(1, "", d, d.AddDays(10)), New ClsJiHua().ShowYewuWq(2, "市场" & u, d, d.AddDays(10))}
            Assert.Equal(1, t.Rows.Count)
            Assert.Equal({"4", "2"}, {CStr(t.Rows(0)("总套数")), CStr(t.Rows(0)("误期数"))})
        Next
        Assert.Equal("办事处" & u, New ClsJiHua().ShowYewuWq(2, "市场" & u, d, d.AddDays(10)).Rows(0)("办事处"))
        ' By customer of one salesperson: the plates hold the customer's id, the list shows its name.
        Assert.True(ClsClientManage.getDefInstance().AppendUserAndEditUser(New ClsClientManage.StructClientManageType With {.cName = "客户" & u, .firstTime = "2020-01-02"}, "lq"))
        Exec("update 生产_产品资料主表 set 业务员编号=@p0,客户名称=@p1 where 市场部=@p2", "Y" & u, ClsEmployee.getKehuNumByName("客户" & u), "M" & u)
        Dim byCustomer As DataRow = New ClsJiHua().ShowYewuWq(4, "Y" & u, d, d.AddDays(10)).Rows.Cast(Of DataRow).Single()
        Assert.Equal({"客户" & u, "4", "2"}, {CStr(byCustomer("客户名称")), CStr(byCustomer("总套数")), CStr(byCustomer("误期数"))})
    End Sub

    <Fact>
    Public Sub J24_TargetsAreAddedOnceAndUpdatedByWorkshopOrItemAndRange()
        TestDb.Init()
        Dim cj As String = "CJ" & Uid()
        Dim jh As New ClsJiHua
        jh.AddShengchanMubiao(cj, 500, "2024-3")
        jh.AddShengchanMubiao(cj, 600, "2024-3")
        jh.AddShengchanMubiao(cj, 7000, "2024")
        Dim t As DataTable = jh.ListShengchanMubiao(cj, "2024-3")
        Assert.Equal(1, t.Rows.Count)
        Assert.Equal(600D, CDec(t.Rows(0)("目标")))
        ' The list by range length: 6 characters are "quarters", 4 are years.
        t = jh.ListSCMB(cj, 6)
        Assert.Equal(1, t.Rows.Count)
        Assert.Equal("2024-3", t.Rows(0)("季度"))
        Assert.Equal(7000D, CDec(jh.ListSCMB(cj, 4).Rows(0)("目标")))

        Dim a As String = "YW" & Uid(), b As String = "YW" & Uid()
        jh.AddYewuMubiao(a, 90, "2024-3")
        jh.AddYewuMubiao(b, 30, "2024-3")
        jh.AddYewuMubiao(a, 80, "2024-3")
        t = jh.ListYewuMubiao(a, "2024-3")
        Assert.Equal(1, t.Rows.Count)
        Assert.Equal(80D, CDec(t.Rows(0)("目标")))
        t = jh.ShowYewuMubiao({a, b}, "2024-3")
        Assert.Equal(2, t.Rows.Count)
        Assert.Equal(b, t.Rows(0)("项目名称"))
    End Sub
End Class
