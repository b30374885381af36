' Jobs J05-J10: register, modify, read back and delete a plate order (ClsBan and the web form
' TBan2_0), plate-making-platform data and old roller stock; then the rules they rest on.
Public Class PlateOrderTests

    ''' <summary>
    ''' The shared test database is prepared in the constructor, so it runs before each test in this
    ''' class.
    ''' </summary>
    Public Sub New()
        TestDb.Init()
    End Sub

    ''' <summary>A conversion rule of product fenlei (rules of other products never match it).</summary>
    Private Shared Sub AddRule(ByVal fenlei As String, ByVal banchang As String, ByVal zhouchang As String, ByVal factor As Integer)
        ' The rule is stored enabled, with empty roller category and grouping, and its ranges kept
        ' as text such as 100<版长<=800. An empty range string is stored as passed, and
        ' ConversionRule_FirstPassingRangeWins shows that an empty 周长范围 does not stop the rule
        ' from matching.
        Exec("insert into 生产_折算规则表(产品品种,版辊类别,归类,版长范围,周长范围,折算支数,是否启用) values('" & fenlei &
             "','','',N'" & banchang & "',N'" & zhouchang & "'," & factor & ",1)")
    End Sub

    ''' <summary>A new order of 3 rollers in 2 groups (1;2 red, 3 blue), 600 x 400.</summary>
    Private Shared Function NewOrder(ByVal bh As String, ByVal fenlei As String) As struBan
        ' The order starts from the default instance's newBan template, and its fields are then
        ' overwritten; the tests change some of them further before saving again.
        Dim b As struBan = ClsBan.getDefInstance().newBan(Nothing)
        ' J05 reads banlei "BL-1" back as 版类 "BL". zhshu 3 agrees with the three sizes given in
        ' llcc and chcc.
        b.banhao = bh : b.fenlei = fenlei : b.banlei = "BL-1" : b.guilei = "0" : b.zhshu = 3
        ' In xh, ";" joins rollers 1 and 2 into one group and a full-width comma separates roller
        ' 3; J05 reads it back as "1;2,3". yanse gives one colour per group, not per roller.
        b.xh = "1;2，3" : b.yanse = "红,蓝" : b.llcc = "100,101,102" : b.chcc = "200,201,202"
        ' A plate length of 600 lies inside the 100<版长<=800 range that J05 and the conversion-rule
        ' test use.
        b.pming = "测试品" : b.khming = "1001" : b.bchang = 600 : b.zhchang = 400 : b.libian = "5"
        ' zuogaoqy comes back through queryBan as bangongyi.hg (J07), and it stays in 画稿工艺 when a
        ' later modify changes 做稿要求.
        b.zuogaoqy = "做稿要求" : b.czb = True : b.jgrqi = "2024-01-02 08:00:00" : b.sysTime = "2024-01-02 08:00:00"
        Return b
    End Function

    ''' <summary>A web order: two colour sequences (1;2 red, 3 blue), one unit per group and a background unit.</summary>
    Private Shared Function NewWebOrder(ByVal bh As String) As CBan2_0
        ' Every array member is given a value, the unused detail lists as empty arrays rather than
        ' Nothing, before saveban, EditBan or GetInsertSql read it.
        Dim w As New CBan2_0
        w.banhao = bh : w.pming = "网上品" : w.khming = "客户乙" : w.zhshu = 3 : w.gunzs = 3
        w.fenleiCode = "F1" : w.banleiCode = "B1" : w.bchang = 800 : w.zhchang = 400 : w.zhijing = 100
        w.jgrqi = "2024-01-02 08:00:00" : w.yfrqi = "2024-01-09 08:00:00" : w.djTime = "2024-01-02 08:00:00"
        ' Each sequence has bs "1". J07 expects the first one read back with bs "2", the number of
        ' rollers in group 1;2.
        w.SeXu = {New SeXu With {.sexu = "1", .yanse = "红", .yansecode = "0", .xh = "1;2", .bs = "1", .gybh = "", .yinshuafsh = ""},
                  New SeXu With {.sexu = "2", .yanse = "蓝", .yansecode = "0", .xh = "3", .bs = "1", .gybh = "", .yinshuafsh = ""}}
        ' One size pair per roller, three in all, matching zhshu and gunzs.
        w.chicun = {New chicun With {.llcc = 100, .chcc = 200}, New chicun With {.llcc = 101, .chcc = 201},
                    New chicun With {.llcc = 102, .chcc = 202}}
        ' Two units. J09 expects the second one to appear in the plate file as "Unit2=30,20;".
        w.dy = {New dy With {.unitX = 10, .unitY = 20, .zb = 1, .breedName = "1"},
                New dy With {.unitX = 30, .unitY = 20, .zb = 2, .breedName = "1"}}
        ' tsdy 1 with a 120 by 80 size is the background unit; J07 reads tsdy back as 1.
        w.tsdy = 1 : w.tsdy_w = 120 : w.tsdy_h = 80
        w.pbcx_color = {New cxcolor With {.name = "0"}}
        w.zhibanziliao = {} : w.dycxDetail = {} : w.pzsDetail = {} : w.pbcwzhouxiang = {} : w.pbcwhengxiang = {}
        w.xdDetail = {} : w.qmkxDetail = {} : w.zmkxDetail = {} : w.hmkxDetail = {} : w.jcxDetail = {}
        w.gdDetail = New gdDetail
        Return w
    End Function

    ''' <summary>
    ''' Counts the rows whose key column (版号 unless col names another) equals bh. The tests use it
    ''' to check that per-plate records were written or removed.
    ''' </summary>
    Private Shared Function Count(ByVal table As String, ByVal bh As String, Optional ByVal col As String = "版号") As Integer
        Return CInt(One("select count(*) from " & table & " where " & col & "='" & bh & "'"))
    End Function

    <Fact>
    Public Sub J05_RegisterPlateOrder()
        Dim bh As String = Key("PO"), fl As String = Key("F")
        ' The rule has factor 2, and a length of 600 falls in its range, so the three rollers give
        ' 3 × 2 = 6 for 折合支数 below.
        AddRule(fl, "100<版长<=800", "", 2)
        InTx(g_Data, Sub(cmd) ClsBan.getDefInstance().save(cmd, NewOrder(bh, fl)))
        Assert.Equal("6", One("select cast(折合支数 as int) from 生产_产品资料主表 where 版号='" & bh & "'"))
        Assert.Equal("BL|1;2,3", One("select 版类+'|'+序号 from 生产_产品资料表 where 版号='" & bh & "'"))
        ' One 生产_辊位置表 row per roller.
        Assert.Equal(3, Count("生产_辊位置表", bh))
        ' The product is 1 only when 版号表 and 生产_生产进度表 each hold exactly one row for the plate.
        Assert.Equal(1, Count("版号表", bh) * Count("生产_生产进度表", bh))
        Assert.True(New ClsBan().BanhaoIsExist(bh))   ' a second registration is refused

        Dim wb As String = Key("PW"), design As String = Key("SJ")
        ' The design record starts with an empty SheJi004, and saveban is expected to write the
        ' new plate number into it.
        Exec("insert into PRD_SheJi(SheJi001,SheJi004) values('" & design & "','')")
        Dim w As CBan2_0 = NewWebOrder(wb)
        w.shejiName = design
        ' saveban returns 1 on success. PRDIFD then holds one IFD02 row per roller.
        Assert.Equal(1, New TBan2_0().saveban(w))
        Assert.Equal(wb, One("select SheJi004 from PRD_SheJi where SheJi001='" & design & "'"))
        Assert.Equal(3, Count("PRDIFD", wb, "IFD02"))
        Assert.Equal("网上品", One("select 品名 from 生产_产品资料主表 where 版号='" & wb & "'"))
        ' A plate saved through the web form reads back with BanType 1.
        Assert.Equal(1, ClsBan.getDefInstance().queryBan(wb).BanType)
    End Sub

    <Fact>
    Public Sub J06_ModifyPlateOrder()
        Dim bh As String = Key("PO")
        ' An empty product category means no conversion rule can match this order.
        Dim b As struBan = NewOrder(bh, "")
        InTx(g_Data, Sub(cmd) ClsBan.getDefInstance().save(cmd, b))
        ' lb "修改" makes the next save update the existing order instead of inserting a new one.
        ' The new llcc changes roller 2's size from 101 to 111.
        b.lb = "修改" : b.pming = "改后品" : b.zuogaoqy = "新要求" : b.llcc = "110,111,112"
        Dim gy As New ClsBan.struBanGongxi With {.tx = "图像新工艺"}
        ' Both saves share one transaction, so the modified order and its process text commit
        ' together.
        InTx(g_Data, Sub(cmd)
                         ClsBan.getDefInstance().save(cmd, b)
                         ClsBan.getDefInstance().saveGongyi(cmd, bh, gy)
                     End Sub)
        Dim back As struBan = ClsBan.getDefInstance().queryBan(bh)
        Assert.Equal("改后品", back.pming)
        Assert.Equal("新要求", back.zuogaoqy)
        Assert.Equal("图像新工艺", back.bangongyi.tx)
        Assert.Equal("111", One("select cast(理论尺寸 as int) from 生产_辊位置表 where 版号='" & bh & "' and 序号='2'"))

        Dim wb As String = Key("PW")
        Dim w As CBan2_0 = NewWebOrder(wb)
        Call New TBan2_0().saveban(w)
        ' EditBan is expected to take the digits of the picture name as iJpgID, so
        ' "pics/000123.jpg" gives 123.
        w.pming = "网上改" : w.bchang = 820 : w.tuzhi = "pics/000123.jpg"
        Assert.Equal(1, New TBan2_0().EditBan(w))
        Assert.Equal("123", One("select iJpgID from sa_BanJPG where iBanID='" & wb & "'"))
        Dim wback As CBan2_0 = TBan2_0.GetBan(wb, "zh-CN")
        Assert.Equal(820.0, wback.bchang)
        Assert.Equal("网上改", One("select 品名 from 生产_产品资料表 where 版号='" & wb & "'"))
    End Sub

    <Fact>
    Public Sub J07_ReadPlateBack()
        Dim bh As String = Key("PO")
        InTx(g_Data, Sub(cmd) ClsBan.getDefInstance().save(cmd, NewOrder(bh, "")))
        Dim cls As ClsBan = ClsBan.getDefInstance()
        Dim q As struBan = cls.queryBan(bh)
        Assert.Equal(bh, q.banhao)
        Assert.Equal(3, q.zhshu)
        Assert.Equal(600.0, q.bchang)
        ' queryBan puts the order's zuogaoqy into bangongyi.hg.
        Assert.Equal("做稿要求", q.bangongyi.hg)
        Assert.True(q.czb)
        Assert.Equal("1001", cls.queryBanBasicInfo(bh).khming)
        ' queryBanQc returns the groups in their saved form, "1;2,3".
        Assert.Equal("1;2,3", cls.queryBanQc(bh).xh)

        Dim dept As String = Key("D")
        ' The department row lets queryScjl show 出活部门 as its name, 出活车间, rather than as the code.
        Exec("insert into sb_Department(cDeptCode,cDeptName) values('" & dept & "',N'出活车间')")
        Exec("insert into 生产_生产记录表(版号,序号,生产支数,出活部门,接活部门,日期,备注) values('" & bh & "','1',1,'" & dept & "','',getdate(),'')")
        Dim scjl As DataTable = cls.queryScjl(bh)
        Assert.Equal("出活车间", scjl.Rows(0)("出活部门"))

        Dim wb As String = Key("PW")
        Call New TBan2_0().saveban(NewWebOrder(wb))
        Dim w As CBan2_0 = TBan2_0.GetBan(wb, "zh-CN")
        Assert.Equal(wb, w.banhao)
        Assert.Equal("网上品", w.pming)
        Assert.Equal("1;2", w.SeXu(0).xh)
        Assert.Equal("2", w.SeXu(0).bs)   ' the group's rollers added up, as GetBanPrint does
        Assert.Equal("2", TBan2_0.GetBanPrint(wb, "zh-CN").SeXu(0).bs)
        Assert.Equal(102.0, w.chicun(2).llcc)
        Assert.Equal(2, w.dy.Length)
        Assert.Equal(1, w.tsdy)
        Assert.Equal(800.0, TBan2_0.GetBanPrint(wb, "zh-CN").bchang)
    End Sub

    <Fact>
    Public Sub J08_DeletePlateOrder()
        Dim bh As String = Key("PO")
        InTx(g_Data, Sub(cmd) ClsBan.getDefInstance().save(cmd, NewOrder(bh, "")))
        ' A row already named 版号_del exists. After the deletion, the test expects exactly one
        ' finance row named 版号_del1.
        Exec("insert into 财务表(版号) values('" & bh & "')")
        Exec("insert into 财务表(版号) values('" & bh & "_del')")
        InTx(g_Data, Sub(cmd) ClsBan.getDefInstance().DeleteBan(cmd, bh))
        ' A deleted plate reads back as a struBan with an empty banhao, not as Nothing.
        Assert.Equal("", ClsBan.getDefInstance().queryBan(bh).banhao)
        Assert.Equal(0, Count("生产_辊位置表", bh) + Count("版号表", bh) + Count("生产_生产进度表", bh))
        Assert.Equal(1, Count("财务表", bh & "_del1"))

        Dim wb As String = Key("PW")
        Call New TBan2_0().saveban(NewWebOrder(wb))
        ' deleteban returns 1. The product row, the PRDIFL rows and the picture link are all
        ' expected to be gone.
        Assert.Equal(1, New TBan2_0().deleteban(wb))
        Assert.Equal("", TBan2_0.GetBan(wb, "zh-CN").banhao)
        Assert.Equal(0, Count("生产_产品资料表", wb) + Count("PRDIFL", wb, "IFL02") + Count("sa_BanJPG", wb, "iBanID"))
    End Sub

    <Fact>
    Public Sub J09_PlatformData()
        Dim bh As String = Key("PO")
        Dim sql As String = ""
        ' The order is saved, and then its platform insert and update statements are built and
        ' run, all on one command and in one transaction.
        InTx(g_Data, Sub(cmd)
                         Dim b As struBan = NewOrder(bh, "")
                         ClsBan.getDefInstance().save(cmd, b)
                         ' Both names contain an apostrophe. Reading back "Tom's 饼干" shows that
                         ' the generated insert and update both keep it.
                         b.pming = "Kid's 饼干"
                         sql = ClsBan.getDefInstance().getInsertSql(cmd, b, "张三")
                         g_Data.ExecuteNonQuery(cmd, sql)
                         b.pming = "Tom's 饼干"
                         g_Data.ExecuteNonQuery(cmd, ClsBan.getDefInstance().getUpdateSql(cmd, b, "张三"))
                     End Sub)
        Assert.StartsWith("insert into WorkSystem(", sql)
        Assert.Equal("Tom's 饼干", One("select pming from WorkSystem where banhao='" & bh & "'"))

        Dim wb As String = Key("PW")
        Dim w As CBan2_0 = NewWebOrder(wb)
        Call New TBan2_0().saveban(w)
        ' The formula parameter is replaced. With 3 rollers, IIF(支数 > 2, 1.5, 1) gives the 1.5
        ' asserted for gongyi.
        Exec("delete from 参数表 where 参数名称='制作部画稿公式'")
        Exec("insert into 参数表(参数名称,参数) values('制作部画稿公式','IIF(支数 > 2, 1.5, 1)')")
        ' This statement runs outside any transaction.
        g_Data.ExecuteNonQuery(New TBan2_0().GetInsertSql(w, "张三", ""))
        Assert.Equal("1.5", One("select cast(cast(gongyi as float) as varchar(20)) from WorkSystem where banhao='" & wb & "'"))
        Assert.Equal(wb & "1H," & wb & "1B," & wb & "BJ", ClsBan.GetUnitFile(wb))
        ' GetBanFile returns semicolon-separated key=value text that starts with BanHao and then
        ' Unit.
        Assert.StartsWith("BanHao=" & wb & ";Unit=", ClsBan.GetBanFile(wb))
        Assert.Contains("Unit2=30,20;", ClsBan.GetBanFile(wb))
    End Sub

    <Fact>
    Public Sub J10_ReserveOldRollerStock()
        Dim wb As String = Key("PW"), stock As String = Key("JL")
        Dim w As CBan2_0 = NewWebOrder(wb)
        ' Random diameter and length make it unlikely that this stock row matches other test data.
        ' dutou_waijing 50 is compared with the stock's 堵孔外径 40.
        w.zhijing = New Random().Next(200, 900) : w.bchang = New Random().Next(1000, 3000) : w.dutou_waijing = 50
        Call New TBan2_0().saveban(w)
        ' IFD16 is set to 1 on every roller of the order.
        Exec("update PRDIFD set IFD16=1 where IFD02='" & wb & "'")
        ' The stock row holds 2 rollers with the order's length, circumference 400 and a diameter
        ' 0.5 above the order's.
        ModCommonVariable.g_DataStore.ExecuteNonQuery("insert into 旧料登记表(材料编号,材料名称,支数,版长,周长,直径,单价,iCK,iHW,iGG,bDel,堵孔外径) values('" &
                                                      stock & "',4,2," & w.bchang & ",400," & (w.zhijing + 0.5) & ",10,1,1,1,0,40)")
        ' The roller numbers are passed as "1','3", ready to sit inside a quoted SQL in-list. Two
        ' rollers are asked for, and the stock holds two.
        Dim todo As ArrayList = ClsBan.getDefInstance().MatchJiuLiao(wb, "1','3")
        Assert.Equal(4, todo.Count)
        ' The four statements run together. They are expected to bring the stock's 支数 to 0 and add
        ' two 旧料待使用表 rows.
        Assert.True(g_Data.ExecuteNonQueryMulti(todo))
        Assert.Equal("0", ModCommonVariable.g_DataStore.GetOneResult("select 支数 from 旧料登记表 where 材料编号='" & stock & "'"))
        Assert.Equal("2", ModCommonVariable.g_DataStore.GetOneResult("select count(*) from 旧料待使用表 where 旧料编号='" & stock & "'"))
    End Sub

    <Fact>
    Public Sub SaveProcedure_CreatesThenModifies()
        Dim bh As String = Key("PS")
        Dim b As struBan = NewOrder(bh, "")
        b.sysTime = "2024-01-02 08:00:00"
        Dim cls As ClsBan = ClsBan.getDefInstance()
        ' compStr inserts the new order and returns 1. The second call, with lb 修改, updates it and
        ' also returns 1.
        InTx(g_Data, Sub(cmd) Assert.Equal(1, cls.compStr(b, cmd)))
        b.lb = "修改" : b.pming = "改名" : b.zuogaoqy = "改要求"
        InTx(g_Data, Sub(cmd) Assert.Equal(1, cls.compStr(b, cmd)))
        Assert.Equal(1, Count("生产_产品资料主表", bh))
        ' 画稿工艺 keeps the first zuogaoqy, while 做稿要求 takes the new text.
        Assert.Equal("改名|做稿要求|改要求", One("select 品名+'|'+画稿工艺+'|'+做稿要求 from 生产_产品资料表 where 版号='" & bh & "'"))
        Assert.Equal("102", One("select cast(理论尺寸 as int) from 生产_辊位置表 where 版号='" & bh & "' and 序号='3'"))
    End Sub

    <Fact>
    Public Sub ConversionRule_FirstPassingRangeWins()
        Dim fl As String = Key("F")
        AddRule(fl, "100<版长<=800", "", 2)
        AddRule(fl, "800<版长<=2000", "0<周长<=500", 3)
        Dim cls As ClsBan = ClsBan.getDefInstance()
        ' 600 lies only in the first range, so the factor is 2.
        Assert.Equal(2.0, cls.computeConvert(fl, "BL", "0", 600, 400))
        ' 900 fails the first range but passes the second (周长 400 lies in 0<周长<=500), so the
        ' factor is 3.
        Assert.Equal(3.0, cls.computeConvert(fl, "BL", "0", 900, 400))
        ' With 周长 600, 900 fails both rules, so the factor is 1.
        Assert.Equal(1.0, cls.computeConvert(fl, "BL", "0", 900, 600))
    End Sub

    <Fact>
    Public Sub MissingPlate_ReadsEmpty()
        Dim bh As String = Key("PX")
        Dim q As struBan = ClsBan.getDefInstance().queryBanBasicInfo(bh)
        ' An unknown plate reads back with lb "修改" and an empty banhao. The readers below likewise
        ' return empty values instead of failing.
        Assert.Equal("修改", q.lb)
        Assert.True(q.banhao = "")
        Assert.Equal("", TBan2_0.GetBan(bh, "zh-CN").banhao)
        Assert.Equal("", ClsBan.GetBanFile(bh))
        Assert.Empty(ClsBan.getDefInstance().MatchJiuLiao(bh, "1"))
    End Sub
End Class
