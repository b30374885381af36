' Jobs J49-J52: store items and their lots, issuing and receiving materials, the stock month-end and the store reports.
' The store lives in dbStore (g_DataStore); the forms hand the store methods a command on a store connection.
Public Class StoreTests

    ''' <summary>The values of the first row of a store query, without trailing zeros, joined by |.</summary>
    Private Shared Function Row(ByVal sql As String) As String
        ' Only the first row is read, so the query must return at least one row; the callers pass
        ' aggregates or the key of a row they created.
        Return Vals(ModCommonVariable.g_DataStore.GetDataTable(sql).Rows(0))
    End Function

    Private Shared Function Vals(ByVal r As DataRow) As String
        ' Decimal values go through N, so a money column stored with decimals still compares as
        ' plain text such as 100 or -20 in the expected strings.
        Return String.Join("|", Array.ConvertAll(r.ItemArray, Function(v) If(TypeOf v Is Decimal, N(v), Tools.GetTxt(v))))
    End Function

    Private Shared Function N(ByVal v As Object) As String
        ' The value goes through Tools.GetNum and then Decimal, so the text holds the number
        ' alone, e.g. 60 for a total after issuing 4 of 10 at 10 each.
        Return CStr(CDec(Tools.GetNum(v)))
    End Function

    ''' <summary>A material type (费用名称表 LB0005 and sb_NormalType CaiLiao) named "材" & code; returns the code.</summary>
    Private Shared Function MaterialType() As String
        ' The code is T plus ten hex digits, so it needs no quoting and stays unique across runs.
        Dim code As String = Key("T")
        ' Both rows go into the main database (g_Data), not the store, so that item lookups and
        ' reports can turn the code into the name 材 plus code.
        ModCommonVariable.g_Data.ExecuteNonQuery("insert into 费用名称表(费用名称,当前节点编号,费用类别编号) values(N'材" & code & "','" & code & "','LB0005')")
        ModCommonVariable.g_Data.ExecuteNonQuery("insert into sb_NormalType(cCode,cType,cText) values('" & code & "','CaiLiao',N'材" & code & "')")
        Return code
    End Function

    ''' <summary>A stock item (库存表) with real and book quantity, total and average price; returns its number.</summary>
    Private Shared Function Item(ByVal qty As Decimal, ByVal total As Decimal, Optional ByVal type As String = "", Optional ByVal house As String = "一库",
                                 Optional ByVal id As String = Nothing) As String
        ' J49 passes its own ids with a shared prefix so that one Query_Produce on the prefix
        ' finds both items.
        If id Is Nothing Then id = Key("M")
        ' Real and book quantity start equal, and the average is total/qty with zero kept for an
        ' empty item, e.g. Item(10,100) gives price 10 and Item(0,0) gives 0 instead of dividing
        ' by zero.
        Exec(g_DataStore, "insert into 库存表(料号,物品名称,材料类型,实物数量,账面数量,总额,平均单价,库房,单位) values('" & id & "',N'铜球" & id & "','" & type & "'," &
                          qty & "," & qty & "," & total & "," & If(qty = 0, 0, total / qty) & ",N'" & house & "','kg')")
        Return id
    End Function

    Private Shared Function Lot(ByVal id As String, ByVal qty As Decimal, ByVal hw As String) As String
        ' PC and VPC are derived from the location, so lot H1 has PH1 and VH1, the three values
        ' the issue-by-lot calls pass back.
        Exec(g_DataStore, "insert into WHSKCC(料号,实物数量,HW,PC,VPC,dLastIn) values('" & id & "'," & qty & ",'" & hw & "','P" & hw & "','V" & hw & "',getdate())")
        ' The item id is unique to the test and tests run one at a time, so max(ID) for it is the
        ' lot just inserted.
        Return One(g_DataStore, "select max(ID) from WHSKCC where 料号='" & id & "'")
    End Function

    ''' <summary>实物数量|账面数量|总额|平均单价|使用频率 of an item.</summary>
    Private Shared Function Stock(ByVal id As String) As String
        ' isnull makes a fresh item read 0 in the last field; the issue tests expect it to count
        ' issue calls, 1, 2, 3.
        Return Row("select 实物数量,账面数量,总额,平均单价,isnull(使用频率,0) from 库存表 where 料号='" & id & "'")
    End Function

    Private Shared Function Issued(ByVal id As String) As String
        ' "1|2|20|10|" reads as one line of 2 units for 20 at price 10 with no issue style.
        Return Row("select count(*),sum(出库数量),sum(金额),max(单价),max(出库方式) from 出库表 where 料号='" & id & "'")
    End Function

    <Fact>
    Public Sub J49_StockItemsAreFoundWithTheirLotsAndRead()
        TestDb.Init()
        Dim type As String = MaterialType()
        Dim k As String = Key("M")
        ' Item A holds 10 units split into lots of 6 and 4; item B holds nothing and has no lot.
        Dim id As String = Item(10, 100, type, "一库", k & "A")
        Item(0, 0, type, "一库", k & "B")
        Lot(id, 6, "H1")
        Dim lot2 As String = Lot(id, 4, "H2")

        Dim inStock As DataTable = New ClsStore().Query_Produce(k, "铜球", True)
        ' Sorting by 库位 fixes the order, and each lot's 库位 is its HW, so the lots read 6|H1 then
        ' 4|H2.
        Assert.Equal("6|H1,4|H2", String.Join(",", inStock.Select("", "库位").Select(Function(r) Tools.GetNum(r("实物数量")) & "|" & r("库位"))))
        ' With False the query for the same prefix returns three rows, one more than with True.
        Assert.Equal(3, New ClsStore().Query_Produce(k, "铜球", False).Rows.Count)
        ' A name with an apostrophe must match nothing without breaking the query.
        Assert.Empty(New ClsStore().Query_Produce(k, "Kid's", False).Rows)

        Dim goods As New ClsGoods
        Assert.True(goods.getInformation(id))
        ' Average price 10 is 100/10, and theType is the name the material type row gives the
        ' code.
        Assert.Equal("10|10|100|10|材" & type & "|" & type & "|一库", goods.physicalQuantity & "|" & goods.inventedQuantity & "|" & goods.totalMoney & "|" &
                     goods.perPrice & "|" & goods.theType & "|" & goods.theTypeCode & "|" & goods.theHouse)
        ' An unknown item number makes the lookup return False.
        Assert.False(New ClsGoods().getInformation(Key("M")))
        InTx(g_DataStore, Sub(cmd)
                              ' The lot is matched on item, HW, PC and VPC on the caller's
                              ' transactional command; a location with no lot gives False.
                              Assert.True(goods.getInformationByWHSKCC(cmd, id, "H2", "PH2", "VH2"))
                              Assert.False(New ClsGoods().getInformationByWHSKCC(cmd, id, "H9", "", ""))
                          End Sub)
        ' The failed lookup used a new object, so goods still holds lot H2: its 4 units, the
        ' item's total 100 and lot2's ID.
        Assert.Equal("4|100|" & lot2, goods.physicalQuantity & "|" & goods.KCmoney & "|" & goods.WHSKCC_ID)
    End Sub

    <Fact>
    Public Sub J50_RequestIsQueuedThenIssuedAgainstIt()
        TestDb.Init()
        Dim type As String = MaterialType()
        Dim id As String = Item(10, 100, type)
        ' The request only queues a line in 车间出库表 with 是否付货 False; the stock checked below falls
        ' only by the issue of 4.
        InTx(g_DataStore, Sub(cmd) Call New ClsStore().OutStore1(cmd, id, 4, "013", "P1", "P2", "凹版", "品种", "B01", "", "公司A", ""))
        Dim rec As String = One(g_DataStore, "select ID from 车间出库表 where 料号='" & id & "'")
        Assert.Equal("4|False|铜球" & id & "|" & type, Row("select 数量,是否付货,物品名称,材料类型 from 车间出库表 where ID=" & rec))

        Dim ok As Boolean
        ' Passing the request's ID marks it delivered, and the issue line takes version B01 from
        ' the request although none is passed here.
        InTx(g_DataStore, Sub(cmd) ok = ClsStore.OutStoreWithCheJian(cmd, id, 4, "013", "", "P1", "P2", "", "", "", #3/6/2035#, "公司A", rec))
        Assert.True(ok)
        ' Real quantity 10-4=6 and total 100-4*10=60, while book quantity stays 10 and the count
        ' becomes 1.
        Assert.Equal("6|10|60|10|1", Stock(id))
        Assert.Equal("True", One(g_DataStore, "select 是否付货 from 车间出库表 where ID=" & rec))
        Assert.Equal("4|40|10|B01|" & type & "|P1", Row("select 出库数量,金额,单价,版号,材料类型,提货人 from 出库表 where 料号='" & id & "'"))

        ' with no request the issue line takes the quantity (and plate data) given
        InTx(g_DataStore, Sub(cmd) ok = ClsStore.OutStoreWithCheJian(cmd, id, 1, "013", "", "P1", "P2", "凹版", "品种", "B02", #3/6/2035#, "公司A"))
        Assert.True(ok)
        Assert.Equal("1|10|凹版", Row("select 出库数量,金额,版辊类别 from 出库表 where 料号='" & id & "' and 版号='B02'"))
        ' This overload takes the money (20 for 2 units), and the test expects the line to be
        ' written with 出库方式 调整.
        InTx(g_DataStore, Sub(cmd) ok = ClsStore.OutStoreWithCheJian(cmd, id, 2, 20, "013", "", "P1", "P2", #3/6/2035#, "公司A"))
        Assert.True(ok)
        Assert.Equal("2|20", Row("select 出库数量,金额 from 出库表 where 料号='" & id & "' and 出库方式='调整'"))
    End Sub

    <Fact>
    Public Sub J50_IssueByLotDrawsTheLotDown()
        TestDb.Init()
        Dim id As String = Item(10, 100)
        Dim l1 As String = Lot(id, 6, "H1")
        Dim ok As Boolean
        ' The taker text contains an apostrophe to check it is quoted; the lot is identified by
        ' HW, PC and VPC.
        InTx(g_DataStore, Sub(cmd) ok = ClsStore.OutStoreByKHPC(cmd, id, 2, 20, "013", "O'Neil 领", "P1", "P2", "", "", "", #3/6/2035#, "公司A", 0, "", "H1", "PH1", "VH1"))
        Assert.True(ok)
        ' Lot H1 falls from 6 to 4 by the 2 issued.
        Assert.Equal("4", N(One(g_DataStore, "select 实物数量 from WHSKCC where ID=" & l1)))
        Assert.Equal("1|2|20|10|", Issued(id))
        Assert.Equal("H1|PH1|VH1", Row("select HW,PC,VPC from 出库表 where 料号='" & id & "'"))
        ' the item's own stock row is left to the caller
        Assert.Equal("10|10|100|10|0", Stock(id))
    End Sub

    <Fact>
    Public Sub IssueByLot_LastUnitsDropTheLotAndTakeTheRemainingMoney_NoLotGetsANegativeOne()
        TestDb.Init()
        Dim whole As String = Item(4, 40)
        Dim l As String = Lot(whole, 4, "H1")
        Dim bare As String = Item(5, 50)
        ' Money 39 is passed on purpose: issuing the last 4 units books the remaining 40, not 39,
        ' and deletes the emptied lot.
        InTx(g_DataStore, Sub(cmd) ClsStore.OutStoreByKHPC(cmd, whole, 4, 39, "013", "", "P1", "P2", "", "", "", #3/6/2035#, "公司A", 0, "", "H1", "PH1", "VH1"))
        ' With no lot for the item, a lot row with -2 units and empty HW and PC is expected
        ' afterwards.
        InTx(g_DataStore, Sub(cmd) ClsStore.OutStoreByKHPC(cmd, bare, 2, 20, "013", "", "P1", "P2", "", "", "", #3/6/2035#, "公司A"))
        Assert.Equal("0", One(g_DataStore, "select count(*) from WHSKCC where ID=" & l))
        Assert.Equal("1|4|40|10|", Issued(whole))
        Assert.Equal("1|-2||", Row("select count(*),sum(实物数量),max(HW),max(PC) from WHSKCC where 料号='" & bare & "'"))
    End Sub

    <Fact>
    Public Sub IssuingAllTakesTheRemainingMoney_IssuingMoreThanInStockIsNotRefused()
        TestDb.Init()
        Dim id As String = Item(10, 100)
        InTx(g_DataStore, Sub(cmd)
                              ' Both issues share one transaction, so the second sees the first's
                              ' 60 remaining.
                              ClsStore.OutStore(cmd, id, 4, 40, "013", "", "P1", "P2", #3/6/2035#, "公司A")
                              ClsStore.OutStore(cmd, id, 6, 59, "013", "", "P1", "P2", #3/6/2035#, "公司A")   ' the rest, in the same transaction
                          End Sub)
        ' The second issue's 59 is replaced by the remaining 60, so the total reaches exactly 0,
        ' while the price stays 10 and the count is 2.
        Assert.Equal("0|0|0|10|2", Stock(id))
        Assert.Equal("2|10|100|10|调整", Issued(id))

        Dim over As String = Item(10, 100)
        Dim ok As Boolean
        ' Issuing 12 of 10 succeeds; this overload lowers only the real quantity, giving -2 and a
        ' total of 100-120=-20.
        InTx(g_DataStore, Sub(cmd) ok = ClsStore.OutStore(cmd, over, 12, "013", "", "P1", "P2", "", "", "", #3/6/2035#, "公司A"))
        Assert.True(ok)
        Assert.Equal("-2|10|-20|10|1", Stock(over))
        Assert.Equal("1|12|120|10|", Issued(over))
        ' An unknown item returns False.
        InTx(g_DataStore, Sub(cmd) ok = ClsStore.OutStore(cmd, Key("M"), 1, 10, "013", "", "P1", "P2", #3/6/2035#, "公司A"))
        Assert.False(ok)
    End Sub

    <Fact>
    Public Sub RealQuantityAgainstBookQuantity()
        TestDb.Init()
        Dim id As String = Item(10, 100)
        ' the issues with plate data and money lower only the real quantity, each with its issue line
        InTx(g_DataStore, Sub(cmd) ClsStore.OutStore(cmd, id, 2, 20, "013", "", "P1", "P2", "凹版", "品种", "B01", #3/6/2035#, "公司A"))
        InTx(g_DataStore, Sub(cmd) ClsStore.OutStoreWithCheJian(cmd, id, 1, 10, "013", "", "P1", "P2", "凹版", "品种", "B01", #3/6/2035#, "公司A"))
        ' Two plate-data issues of 2 and 1 lower the real quantity to 7 and the total to 70, with
        ' book quantity still 10.
        Assert.Equal("7|10|70|10|2", Stock(id))
        Assert.Equal("2|3|30|10|", Issued(id))
        ' the direct issue lowers both
        InTx(g_DataStore, Sub(cmd) ClsStore.OutStore(cmd, id, 2, 20, "013", "", "P1", "P2", #3/6/2035#, "公司A"))
        ' This direct issue lowers both quantities by 2, to 5 and 8.
        Assert.Equal("5|8|50|10|3", Stock(id))
    End Sub

    <Fact>
    Public Sub J50_IssueLineIsEditedInItsGrid()
        TestDb.Init()
        Dim id As String = Item(10, 100)
        InTx(g_DataStore, Sub(cmd) ClsStore.OutStore(cmd, id, 4, 40, "013", "", "P1", "P2", #3/6/2035#, "公司A"))
        Dim sql As String = "select * from 出库表 where 料号='" & id & "'"
        Dim dt As DataTable = g_DataStore.GetDataTable(sql)
        dt.Rows(0)("备注") = "退回"
        ' The edited table is written back through the query it was read with; the return value is
        ' message text.
        Assert.Equal("修改成功！", New ClsStore().OutStoreUpdate(dt, sql))
        Assert.Equal("退回|4", Row("select 备注,出库数量 from 出库表 where 料号='" & id & "'"))
    End Sub

    <Fact>
    Public Sub J51_ReceivingAddsQuantityAndMoneyAndReweighsThePrice()
        TestDb.Init()
        Dim id As String = Item(10, 100, "", "二库")
        Dim ok As Boolean
        ' Receiving 5 for 80 gives 15 units and 180 in total, so the average is reweighed to
        ' 180/15=12, with book quantity unchanged.
        InTx(g_DataStore, Sub(cmd) ok = New ClsStore().InStore(cmd, id, 5, "产地", "供应商", "D01", "P01", #3/5/2035#, "采购", "RK1", "FP1", 80, 16, 12, "经手", "保管", "二库", "1", "", "公司A"))
        Assert.True(ok)
        Assert.Equal("15|10|180|12|0", Stock(id))
        ' The receipt line keeps the before values (10, 100, 10) and the after values (15, 180).
        Assert.Equal("正式入库|5|80|10|100|10|15|180", Row("select 入库方式,入库数量,金额,当前库存,当前金额,当前均价,入后库存,入后金额 from 库房入库表 where 料号='" & id & "'"))

        ' the plain receipt runs on the caller's store command and adds the quantity only
        InTx(g_DataStore, Sub(cmd) ok = New ClsStore().InStore(cmd, id, 3, "采购", "保管", "供应商", "", #3/6/2035#))
        Assert.True(ok)
        ' Only the real quantity moves, 15+3=18; total and price stay.
        Assert.Equal("18|10|180|12|0", Stock(id))
        Assert.Equal("3|二库", Row("select 入库数量,库房 from 库房入库表 where 料号='" & id & "' and 入库方式 is null"))

        ' a receipt goes back with the caller's transaction
        Using cn As New SqlConnection(g_DataStore.ConnectionString)
            cn.Open()
            Using tx As SqlTransaction = cn.BeginTransaction(), cmd As New SqlCommand("", cn, tx)
                ' InStore reports success, but the work is rolled back with the caller's
                ' transaction, so stock stays at 18.
                Assert.True(New ClsStore().InStore(cmd, id, 5, "", "", "", "", #3/7/2035#, "", "", "", 50, 10, 10, "", "", "二库", "1", "", "公司A"))
                tx.Rollback()
            End Using
        End Using
        Assert.Equal("18|10|180|12|0", Stock(id))
    End Sub

    <Fact>
    Public Sub ReceiptStyles_EstimatedIsBookedAndReversingNeedsTheRecord()
        TestDb.Init()
        Dim id As String = Item(10, 100)
        Dim store As New ClsStore
        Dim Receive = Function(qty As Decimal, money As Decimal, style As String, rec As Integer)
                          Dim ok As Boolean
                          InTx(g_DataStore, Sub(cmd) ok = store.InStore(cmd, id, qty, "", "", "", "", #3/5/2035#, "", "", "", money, 10, 10, "", "", "一库", style, "", "公司A", rec))
                          Return ok
                      End Function
        ' Style 2 is expected to book an estimated receipt (暂估入库): 5 for 50 keeps the price at 10.
        Assert.True(Receive(5, 50, "2", 0))
        Assert.Equal("15|10|150|10|0", Stock(id))
        Dim est As Integer = CInt(One(g_DataStore, "select id from 库房入库表 where 料号='" & id & "' and 入库方式='暂估入库'"))

        ' A reversal without the estimate record's id is refused and changes nothing.
        Assert.False(Receive(-5, -50, "冲账", 0))
        Assert.Equal("15|10|150|10|0", Stock(id))
        ' Given the id, the reversal takes off the 5 and 50 and marks the estimate 已处理.
        Assert.True(Receive(-5, -50, "冲账", est))
        Assert.Equal("10|10|100|10|0", Stock(id))
        Assert.Equal("已处理", One(g_DataStore, "select 入库方式 from 库房入库表 where id=" & est))

        Assert.False(Receive(1, 10, "9", 0))
        Assert.Equal("2", One(g_DataStore, "select count(*) from 库房入库表 where 料号='" & id & "'"))   ' the refused reversal wrote nothing
        Dim known As Boolean = True
        ' known starts True, so the False result shows that the call returned False for an unknown
        ' item.
        InTx(g_DataStore, Sub(cmd) known = store.InStore(cmd, Key("M"), 1, "", "", "", "", #3/5/2035#, "", "", "", 10, 10, 10, "", "", "一库", "1", "", "公司A"))
        Assert.False(known)
    End Sub

    <Fact>
    Public Sub J52_MonthEndCarriesEachMonthsStock()
        TestDb.Init()
        Dim id As String = Item(10, 100)
        Dim rnd As New Random(Guid.NewGuid().GetHashCode())
        ' A random far year keeps month rows from other runs apart; AddMonths clamps 31 January to
        ' the end of February.
        Dim m1 As Date = New Date(rnd.Next(2100, 2900), 1, 31), m2 As Date = m1.AddMonths(1)
        Dim store As New ClsStore
        Dim Month = Function(m As Date) Row("select count(*),max(实物数量),max(总额) from 库存月份统计表 where 料号='" & id & "' and 月份='" & m.ToString("yyyy-MM-dd") & "'")

        InTx(g_DataStore, Sub(cmd) store.settle(cmd, m1))
        InTx(g_DataStore, Sub(cmd) ClsStore.OutStore(cmd, id, 4, 40, "013", "", "P1", "P2", m2, "公司A"))
        ' Settling after the issue of 4 records 6 units and 60 for m2, while m1 keeps its 10 and
        ' 100.
        InTx(g_DataStore, Sub(cmd) store.settle(cmd, m2))
        Assert.Equal("1|10|100", Month(m1))
        Assert.Equal("1|6|60", Month(m2))
        Assert.Equal(1, store.getRecord(m1).Tables(0).Select("料号='" & id & "'").Length)

        Dim gone As Boolean
        InTx(g_DataStore, Sub(cmd) gone = store.deleteRecord(cmd, m1))
        Assert.True(gone)
        ' Deleting m1 removes only that month's rows; m2 is then deleted too, to clean up.
        Assert.Equal("0||", Month(m1))
        Assert.Equal("1|6|60", Month(m2))
        InTx(g_DataStore, Sub(cmd) store.deleteRecord(cmd, m2))
    End Sub

    <Fact>
    Public Sub J52_ReportsListSumAndBalanceTheIssues()
        TestDb.Init()
        Dim type As String = MaterialType()
        ' A unique suffix gives this test its own house, company, department and person, so report
        ' rows from other tests don't mix in.
        Dim k As String = Key("")
        Dim house As String = "库" & k, company As String = "公司" & k
        ModCommonVariable.g_Data.ExecuteNonQuery("insert into sb_Department(cDeptCode,cDeptName) values('D" & k & "',N'车间" & k & "')")
        ModCommonVariable.g_Data.ExecuteNonQuery("insert into sb_Person(cPerFeature1,cPerFeature2) values('P" & k & "',N'员" & k & "')")
        Dim id As String = Item(10, 100, type, house)
        Dim day As Date = New Date(New Random(Guid.NewGuid().GetHashCode()).Next(2100, 2900), 6, 15)
        ' A receipt of 10 for 100 on the same day feeds the money and balance reports.
        Exec(g_DataStore, "insert into 财务入库表(料号,入库日期,入库数量,金额) values('" & id & "','" & day.ToString("yyyy-MM-dd") & "',10,100)")
        InTx(g_DataStore, Sub(cmd) ClsStore.OutStore(cmd, id, 4, 40, "D" & k, "", "P" & k, "", day, company))
        InTx(g_DataStore, Sub(cmd) ClsStore.OutStore(cmd, id, 2, 20, "D" & k, "", "P" & k, "", day, company))
        Dim store As New ClsStore, d1 As Date = day.AddDays(-1), d2 As Date = day.AddDays(1)

        Dim lines As DataTable = store.getInformation(d1, d2, 1, "", company)
        ' Mode 1 lists the lines with department, type and person names filled in; the two issues
        ' add up to 6 units and 60.
        Assert.Equal("车间" & k & "|材" & type & "|员" & k & "|6|60", lines.Rows(0)("车间") & "|" & lines.Rows(0)("材料类型") & "|" & lines.Rows(0)("领用人") & "|" &
                     N(lines.Compute("sum(出库数量)", "")) & "|" & N(lines.Compute("sum(金额)", "")))
        Dim sum As DataTable = store.getInformation(d1, d2, 2, "", company)
        Assert.Equal("公司,车间,其它,材" & type & ",车间汇总", String.Join(",", sum.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
        ' In mode 2 the type column holds the money for each department, followed by a 合计 row.
        Assert.Equal(company & "|车间" & k & "||60|60", Vals(sum.Rows(0)))
        Assert.Equal("|合计|0|60|60", Vals(sum.Rows(1)))
        Assert.Equal("材" & type & "|40", Vals(store.getInformation(d1, d2, 6).Select("库房='" & house & "'")(0)).Replace("|" & house, ""))
        Assert.Equal(1, store.getInformation(d1, d2, 5).Select("料号='" & id & "'").Length)

        Assert.Equal(house & "|材" & type & "|100", Vals(store.getMoney(house, type, d1, d2, 2).Rows(0)))
        Dim bal As DataRow = store.getBanMoney(house, type, d1, d2, 1).Rows(0)
        ' The balance is receipts minus issues: 10-6=4 units and 100-60=40 in money.
        Assert.Equal("10|100|6|60|4|40", String.Join("|", New String() {"入库总数量", "入库总金额", "出库总数量", "出库总金额", "数量差值", "金额差值"}.Select(Function(c) N(bal(c)))))
    End Sub
End Class
