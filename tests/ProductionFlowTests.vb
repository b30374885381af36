' Jobs J11-J20: a plate's rollers, routes, release, workshop completion, completion records,
' stop/restart, rework, stock and dispatch, status flags and shutdown for improvement.
Public Class ProductionFlowTests

    ' Plate route 009 -> 010 -> 016; roller route 0110 (machining) -> 013 -> 015 -> 016 -> 017.
    Private Const PlateRoute As String = "009,010,016"
    ''' <summary>
    ''' Machining (0110) is the first step on the roller route.
    ''' </summary>
    Private Const RollerRoute As String = "0110,013,015,016,017"

    ''' <summary>The workshops the flow passes, named as the progress table's time columns expect.</summary>
    Private Shared Sub Departments()
        ' Each entry is code:name:parent. 01011 sits under 010 as a sub-workshop, and the others
        ' have no parent.
        For Each d As String In New String() {"009:生产工艺部:", "010:制作部:", "01011:画稿:010", "0110:机加工:", "013:电雕:",
                                              "014:光雕:", "015:凹样:", "016:总检:", "017:包装:"}
            Dim p() As String = d.Split(":"c)
            ' A row is inserted only when its code is missing, so repeated calls leave the
            ' existing departments as they are.
            If One("select count(*) from sb_Department where cDeptCode='" & p(0) & "'") = "0" Then
                Exec("insert into sb_Department(cDeptCode,cDeptName,cFeeType,cFaCode,iZhQA) values('" & p(0) & "',N'" & p(1) & "','LB0004','" & p(2) & "',8)")
            End If
        Next
    End Sub

    ''' <summary>A registered plate (on the stated customer) with rollers 1 (红) and 2 (蓝) at gw and both routes.</summary>
    Private Shared Function NewPlate(ByVal gw As String, Optional ByVal kh As String = "") As String
        TestDb.Init()
        Departments()
        ' Ten hex characters of a new GUID give each call its own plate number.
        Dim bh As String = "PF" & Guid.NewGuid().ToString("N").Substring(0, 10)
        ' Both product tables get the same row: 2 rollers, groups "1,2", colours 红 and 蓝, length
        ' 1000, circumference 500, state 登记, received a day ago and due in a day.
        For Each t As String In New String() {"生产_产品资料表", "生产_产品资料主表"}
            Exec("insert into " & t & "(版号,支数,序号,颜色,版类,归类,分类,状态,接稿日期,预付日期,版长,周长,客户名称,State) values('" &
                 bh & "',2,'1,2','红,蓝','BL','0','包装版','登记',dateadd(day,-1,getdate()),dateadd(day,1,getdate()),1000,500,'" & kh & "',0)")
        Next
        ' The piece starts at 009 and the rollers at gw, with the proof, stop and rework flags
        ' cleared.
        Exec("insert into 生产_生产进度表(版号,片位置,辊位置,看样标志,停制标志,返工标志,State) values('" & bh & "','009','" & gw & "',0,0,0,0)")
        Exec("insert into PRDIFO(IFO02) values('" & bh & "')")
        For i As Integer = 1 To 2
            ' Roller 1 gets 红 and order 0; roller 2 gets 蓝 and order 1.
            Exec("insert into 生产_辊位置表(版号,序号,颜色,顺序,辊位置,辊位顺序,创建时间,State) values('" & bh & "','" & i & "','" &
                 IIf(i = 1, "红", "蓝") & "'," & (i - 1) & ",'" & gw & "','0',getdate(),0)")
        Next
        ' With an empty 车间, liucheng_save stores the plate route and the roller route for the
        ' whole plate.
        InTx(g_Data, Sub(cmd) Call New ClsLiuCheng().liucheng_save(cmd, bh, "", PlateRoute, RollerRoute))
        Return bh
    End Function

    Private Shared Function RollerAt(ByVal bh As String, ByVal xh As String) As String
        Return One("select 辊位置 from 生产_辊位置表 where 版号='" & bh & "' and 序号='" & xh & "'")
    End Function

    Private Shared Function Progress(ByVal bh As String, ByVal col As String) As String
        Return One("select " & col & " from 生产_生产进度表 where 版号='" & bh & "'")
    End Function

    <Fact>
    Public Sub J11_RollersAreCreatedEditedMovedAndDeleted()
        Dim bh As String = NewPlate("009")
        ' The rollers are removed so that creatGw builds them afresh.
        Exec("delete from 生产_辊位置表 where 版号='" & bh & "'")
        Dim gw As New ClsBanGunWei
        InTx(g_Data, Sub(cmd)
                         ' The edits run in this order in one transaction, and the asserts depend
                         ' on that order. Moving group 1 down comes before roller 2 is deleted,
                         ' which leaves groups "3,1" and colours 黄 and 红.
                         gw.creatGw(cmd, bh, 3, "1;2,3", "红,蓝", "100,100,100", "101,101,101", "009", "", Now)
                         gw.editGw(cmd, bh, "3", "3", "黄", "009", 2, "1")
                         gw.movedownXh(cmd, bh, "1")
                         gw.delGw(cmd, bh, "2")
                         gw.updateThick(cmd, bh, 0.12, 0.008, "1", "120", "121")
                     End Sub)
        ' Colour groups swapped by movedownXh, roller 2 gone, roller 3 recoloured.
        Assert.Equal("3,1", One("select 序号 from 生产_产品资料主表 where 版号='" & bh & "'"))
        Assert.Equal("黄,红", One("select 颜色 from 生产_产品资料表 where 版号='" & bh & "'"))
        ' querygw with an empty second argument is expected to return the two remaining rollers.
        ' gwcolle(1) carries the thickness and size that updateThick set.
        Dim r As ClsBan.GunWei = gw.querygw(bh, "")
        Assert.Equal(2, r.count)
        Assert.Equal(0.12, r.gwcolle(1).thd, 4)
        Assert.Equal(120.0, r.gwcolle(1).llcc, 4)
        ' 辊位信息 holds workshop:rollers, here 009 holding rollers 3 and 1.
        Assert.Equal("009:3,1", Progress(bh, "辊位信息"))

        Dim b As New ClsBan
        Dim thd As Double, ghd As Double
        ' TongHouDu_Query returns the saved values through its ByRef arguments.
        InTx(g_Data, Sub(cmd) b.TongHouDu_save(bh, "", 0.15, 0.009, cmd))
        b.TongHouDu_Query(bh, "", thd, ghd)
        Assert.Equal(0.15, thd, 4)
        Assert.Equal(0.009, ghd, 4)
    End Sub

    <Fact>
    Public Sub J12_RoutesAreSavedReadAndChanged()
        Dim bh As String = NewPlate("0110")
        Dim lc As New ClsLiuCheng
        ' Passing Nothing as the command runs the query outside a transaction.
        Assert.Equal(3, lc.liucheng_query_pian(Nothing, bh).Rows.Count)   ' the plate route that NewPlate saved
        Dim steps As DataTable = Nothing
        InTx(g_Data, Sub(cmd)
                         ' An empty plate route with a roller route given replaces only the roller
                         ' route; four steps come back in route order.
                         lc.liucheng_save(cmd, bh, "", "", "0110,013,014,016")
                         steps = lc.liucheng_query_gun(cmd, bh)
                         Call New ClsFinance().UpdateLiuCheng(1, bh, "2", "013", "tester", "P01", "127.0.0.1", cmd)
                     End Sub)
        Dim codes As String = ""
        For Each d As DataRow In steps.Rows
            ' Each code is followed by a space, including the last one.
            codes &= d("cDeptCode") & " "
        Next
        Assert.Equal("0110 013 014 016 ", codes)
        Assert.Equal("电雕", CStr(steps.Rows(1)("cDeptName")))
        ' 013 before 014: engraving process 4 and the laser flag on the plate.
        Assert.Equal("4", One("select 电雕工艺 from 生产_辊位置表 where 版号='" & bh & "' and 序号='1'"))
        Assert.Equal("1", One("select cast(是否过光雕 as int) from 生产_产品资料主表 where 版号='" & bh & "'"))
        ' Roller 2 got its own route, engraving replaced by laser.
        Assert.Equal("0110,014,014,016", One("select 流程 from 生产_流程 where 版号='" & bh & "' and 序号='2' and 类别='辊流程' and 车间=''"))
        Assert.Equal("1", One("select count(*) from 日志表 where 日志=N'工艺审核中修改流程,版号" & bh & "序号2电雕改光雕'"))
        ' Adding engraving (op 7) to roller 1 rebuilds its plate route from the plate route, not the roller route.
        InTx(g_Data, Sub(cmd) Call New ClsFinance().UpdateLiuCheng(7, bh, "1", "013", "tester", "P01", "127.0.0.1", cmd))
        Assert.Equal(",013" & PlateRoute, One("select 流程 from 生产_流程 where 版号='" & bh & "' and 序号='1' and 类别='片流程' and 车间=''"))

        ' Templates of a plate category, and machining steps rebuilt per roller from its material.
        Dim cat As String = "C" & bh
        ' Templates are keyed by a 版号 of the form 基本流程,,category. The plate template is 009,010,
        ' and the roller template for workshop 011 is 0111,0113.
        Exec("insert into 生产_流程(版号,类别,序号,车间,流程,State) values('基本流程,," & cat & "','片流程','','','009,010',0)")
        Exec("insert into 生产_流程(版号,类别,序号,车间,流程,State) values('基本流程,," & cat & "','辊流程','','011','0111,0113',0)")
        ' This is the plate's own 011 roller route, which ResetJijiaGx is expected to rebuild.
        Exec("insert into 生产_流程(版号,类别,序号,车间,流程,State) values('" & bh & "','辊流程','','011','0111,0112,0113',0)")
        ' Material 1 gives the rows 0113 and 0115,0111. Roller 2 is expected to end up with
        ' 0113,0111.
        Exec("insert into 生产_机加流程(版类别,材料,流程,工序) values('" & cat & "','1','基本流程','0113')")
        Exec("insert into 生产_机加流程(版类别,材料,流程,工序) values('" & cat & "','1','基本流程','0115,0111')")
        Dim plc As String = "", glc As String = ""
        InTx(g_Data, Sub(cmd)
                         ' getPlc and getGlc read the category templates, the latter for workshop
                         ' 011.
                         plc = lc.getPlc(cmd, cat, "")
                         glc = lc.getGlc(cmd, cat, "", "011")
                         lc.ResetJijiaGx(cmd, bh, cat)
                     End Sub)
        Assert.Equal("009,010", plc)
        Assert.Equal("0111,0113", glc)
        Assert.Equal("0113,0111", One("select 流程 from 生产_流程 where 版号='" & bh & "' and 序号='2' and 类别='辊流程' and 车间='011'"))
    End Sub

    <Fact>
    Public Sub J13_ReleaseSendsPieceToPrepressAndRollersToMachining()
        Dim bh As String = NewPlate("009")
        ' ywtj is given the roller destination 0110 and the piece destination 010.
        InTx(g_Data, Sub(cmd) Call New ClsBan().ywtj(cmd, bh, "0110", "010"))
        Assert.Equal("在制", One("select 状态 from 生产_产品资料主表 where 版号='" & bh & "'"))
        Assert.Equal("010", Progress(bh, "片位置"))
        Assert.Equal("0110", RollerAt(bh, "2"))
        ' Exactly one production record goes to 0110, marked WR.
        Assert.Equal("1", One("select count(*) from 生产_生产记录表 where 版号='" & bh & "' and 接活部门='0110' and 备注='WR'"))
        ' The two-day gap to delivery restarts now; the last workshop on the route is planned for delivery.
        Dim yf As Date = CDate(One("select 预付日期 from 生产_产品资料表 where 版号='" & bh & "'"))
        ' The delivery date is expected 48 hours after the server time, within 0.1 hours either
        ' way.
        Assert.InRange((yf - ClsCommon.GetServerTime()).TotalHours, 47.9, 48.1)
        Assert.Equal(yf.ToString("yyyy-MM-dd HH:mm"), CDate(Progress(bh, "包装计划")).ToString("yyyy-MM-dd HH:mm"))
    End Sub

    <Fact>
    Public Sub J14_WorkshopsAreCompletedInRouteOrder()
        Dim bh As String = NewPlate("0110")
        ' Roller 1 lists 0110 among its reported rework steps, and both rework flags are set.
        Exec("update 生产_辊位置表 set 报返工序=',0110',返工标志=1 where 版号='" & bh & "' and 序号='1'")
        Exec("update 生产_生产进度表 set 返工标志=1 where 版号='" & bh & "'")
        Dim b As New ClsBan
        InTx(g_Data, Sub(cmd)
                         b.CjgunWc(bh, "1,2", "0110", "", cmd)
                         ' RollerAtTx reads through cmd, so it sees the still-uncommitted move of
                         ' the lowest roller position to 013.
                         Assert.Equal("013", RollerAtTx(cmd, bh))
                         ' changeGw moves the rollers from 013 to 015. PushCjgunWc then completes
                         ' 015, stamping 凹样完成时间 and setting each roller's next step to 016 without
                         ' moving it.
                         Call New ClsBanGunWei().changeGw(cmd, bh, "013", "015")
                         b.PushCjgunWc(bh, "1,2", "015", "", cmd)
                     End Sub)
        Assert.NotEqual("", Progress(bh, "机加工完成时间"))
        Assert.NotEqual("", Progress(bh, "凹样完成时间"))
        Assert.Equal("1", One("select count(*) from 生产_生产记录表 where 版号='" & bh & "' and 出活部门='0110' and 接活部门='013' and 序号='1,2'"))
        ' Completing 0110 cleared it from roller 1's reported rework steps, and so the rework flags.
        Assert.Equal("0", One("select cast(返工标志 as int) from 生产_辊位置表 where 版号='" & bh & "' and 序号='1'"))
        Assert.Equal("0", Progress(bh, "cast(返工标志 as int)"))
        ' Pushed rollers wait with their next step until the workshop pushes its batch.
        Assert.Equal("016", One("select 辊下工序 from 生产_辊位置表 where 版号='" & bh & "' and 序号='1'"))
        ' PushBan for 015 with 2 is expected to return text starting "015-", after which roller 1
        ' stands at 016.
        Assert.StartsWith("015-", b.PushBan("015", 2))
        Assert.Equal("016", RollerAt(bh, "1"))
        Assert.True(b.IsAllowComplete(bh))

        ' The last sub-step of 013 (光刻) done: the roller goes to the second 015 of its route.
        Dim twice As String = NewPlate("013")
        ' Roller 1 carries 0130 as its position within 013.
        Exec("update 生产_辊位置表 set 辊位置2='0130' where 版号='" & twice & "' and 序号='1'")
        InTx(g_Data, Sub(cmd)
                         Dim lc As New ClsLiuCheng
                         ' The roller route visits 015 twice, and the second save records 0130 as
                         ' 013's sub-step.
                         lc.liucheng_save(cmd, twice, "", "", "015,013,015,016")
                         lc.liucheng_save(cmd, twice, "", "", "013:0130")
                         b.CjgunWc(twice, "1", "013", "0130", cmd)
                     End Sub)
        ' 辊位顺序 1 picks out the second 015 on the route, not the first.
        Assert.Equal("015|1", One("select 辊位置+'|'+cast(辊位顺序 as varchar) from 生产_辊位置表 where 版号='" & twice & "' and 序号='1'"))
    End Sub

    Private Shared Function RollerAtTx(ByVal cmd As SqlCommand, ByVal bh As String) As String
        Return g_Data.GetOneResult(cmd, "select min(辊位置) from 生产_辊位置表 where 版号='" & bh & "'")
    End Function

    <Fact>
    Public Sub J15_CompletionRecordCarriesStopDetailsAndFreesTheMachine()
        Dim bh As String = NewPlate("013")
        Dim b As New ClsBan
        Dim s As struBan = b.queryBan(bh)
        Dim hd As New DataTable
        For Each c As String In New String() {"类型", "开始时间", "结束时间", "时长"}
            hd.Columns.Add(c)
        Next
        ' One stop of type 2, lasting 1.5 hours.
        hd.Rows.Add("2", "2024-03-01 09:00", "2024-03-01 10:30", "1.5")
        Exec("insert into MES_DC_EQUIPMENT(cbanhao,cxuhao,equipment_code,process_code,iJGStatus) values('" & bh & "','1','EQ-" & bh & "','013',1)")
        InTx(g_Data, Sub(cmd)
                         ' The 08:00 to 14:30 record covers both rollers, and its 累计时间 is 6.5
                         ' hours with the 1.5-hour stop not taken off. It is expected to write a
                         ' PRDHPD row whose HPD02 is this record's id, log XFLog itype 3 and clear
                         ' cbanhao on the equipment.
                         b.Cjscrecord(cmd, bh, 2, "1,2", "013", "2024-03-01 08:00", "", "2024-03-01 14:30", "张三", s, "停电", False, 0, hd)
                         b.Cjscrecord(cmd, bh, 1, "1", "013", "", "", "2024-03-01 15:00", "张三", s, "一组", False, "1", 0, Nothing)
                         ' This overload takes a 工序, here 01301, which is stored with roller 2's
                         ' record.
                         b.Cjscrecord(cmd, bh, 1, "2", "013", "", "", "2024-03-01 15:10", "张三", s, "一组", False, "1", "01301", 0, Nothing)
                     End Sub)
        Assert.Equal("01301", One("select 工序 from 生产_车间完成记录表 where 版号='" & bh & "' and 序号='2'"))
        Dim id As String = One("select min(id) from 生产_车间完成记录表 where 版号='" & bh & "'")
        Assert.Equal("6.5", CDec(One("select 累计时间 from 生产_车间完成记录表 where id=" & id)).ToString("0.#"))
        Assert.Equal(id, One("select HPD02 from PRDHPD where HPD04='" & bh & "'"))
        Assert.Equal("3", One("select itype from MES_DC_XFLog where cbanhao='" & bh & "'"))
        Assert.Equal("1", One("select count(*) from MES_DC_EQUIPMENT where equipment_code='EQ-" & bh & "' and cbanhao=''"))
        ' Holidays within a workshop stay count by their hours: 08:00-12:00 gives 4.
        Dim day As Date = New Date(1990, 1, 1).AddDays(New Random().Next(3000))
        Exec("insert into sb_HolidaySet(假期,begintime,endtime,bDel) values('" & day.ToString("yyyy-MM-dd") & "',8,12,0)")
        ' Over a one-day span, GetHDTime reports num 4: begin hour 8 to end hour 12.
        Dim h As DataTable = b.GetHDTime(day.ToString("yyyy-MM-dd"), day.AddDays(1).ToString("yyyy-MM-dd"))
        Assert.Equal("4", CStr(h.Rows(0)("num")))
    End Sub

    <Fact>
    Public Sub J16_StopAndRestartProduction()
        Dim bh As String = NewPlate("013")
        ' The stop is dated two hours back at 013, with both the piece flag and the roller flag
        ' set.
        Dim k As New ClsKaiTinZhi(New ClsBan) With {.banhao = bh, .rqi = CStr(Now.AddHours(-2)), .bumen = "013", .yyin = "客户暂停", .pflage = True, .gflage = True}
        ' Stopping with 停制 sets the product state, PRDIFO.IFO13 to 9, and makes IsAllowComplete
        ' false.
        InTx(g_Data, Sub(cmd) k.tzhi("停制", cmd))
        Assert.Equal("停制", One("select 状态 from 生产_产品资料表 where 版号='" & bh & "'"))
        Assert.Equal("9", One("select IFO13 from PRDIFO where IFO02='" & bh & "'"))
        Assert.False(New ClsBan().IsAllowComplete(bh))

        ' The fee (500 once priced) and a discount and a waiver pending for the restart.
        Dim fin As New ClsFinance, cw As New ClsFinance.CW With {.bh = bh, .djrq = Now, .srrq = Now, .khmc = "1", .jgzs = 2, .bc = 50, .zc = 30, .zj = 500}
        InTx(g_Data, Sub(cmd)
                         fin.AddCW(cmd, cw)
                         fin.updateBF(cmd, cw)
                     End Sub)
        ' A pending discount of 100 and a pending waiver of 20 for the plate.
        Exec("insert into temp_YH(版号,优惠金额,客户名称,业务员,cYHTYpe) values(@p0,100,'1','Y1','1')", bh)
        Exec("insert into temp_JM(版号,减免金额,客户名称,业务员,减免类别) values(@p0,20,'1','Y1','1')", bh)
        k.pflage = False : k.gflage = False : k.rqi = CStr(Now) : k.yyin = "恢复"
        ' kzhi runs outside any transaction. It is expected to apply both pending amounts, leaving
        ' 500 − 100 − 20 = 380 as 尾款. It also carries the salesman into 优惠表 and 减免表 and records a
        ' stop time of about 2 hours.
        k.kzhi()
        Assert.Equal(380D, CDec(One("select 尾款 from 财务表 where 版号='" & bh & "'")))
        Assert.Equal("Y1|Y1", One("select (select 业务员 from 优惠表 where 版号='" & bh & "')+'|'+(select 业务员 from 减免表 where 版号='" & bh & "')"))
        Assert.True(New ClsBan().IsAllowComplete(bh))
        Assert.InRange(CDec(One("select 停制时间 from 生产_产品资料主表 where 版号='" & bh & "'")), 1.9D, 2.1D)
        Dim rec As DataTable = k.queryRecord(bh)
        ' Two records, the stop and the restart, with the stop first.
        Assert.Equal(2, rec.Rows.Count)
        Assert.Equal("客户暂停", CStr(rec.Rows(0)("停制原因")))
    End Sub

    <Fact>
    Public Sub J17_ReworkFlagsRollersAndRaisesPriority()
        Dim bh As String = NewPlate("015")
        InTx(g_Data, Sub(cmd)
                         ' Together these calls are expected to set the rework flag, count one
                         ' rework, send the piece back to 010 and record " 返工:013:1,2" with its
                         ' leading space. Roller 2 and PRDIFO.IFO14 are expected to get priority
                         ' 2.
                         Call New ClsQuality().fangong(cmd, bh, 1, "2", "010", 1, "013", 0, "", "色差", "")
                         Call New ClsJiHua().fangong(cmd, bh, 1, "1", "", 0, "013", 0, "", "色差")
                         Call New ClsZt().changeQualityBF(cmd, bh, False)
                         Call New ClsBan().SetPriority(cmd, bh)
                     End Sub)
        Assert.Equal("1", Progress(bh, "cast(返工标志 as int)"))
        Assert.Equal("0", Progress(bh, "cast(画稿系数 as int)"))
        Assert.Equal("010", Progress(bh, "片位置"))
        Assert.Equal(" 返工:013:1,2", Progress(bh, "辊位信息"))
        Assert.Equal("1", Progress(bh, "返工次数"))
        Assert.Equal("2", One("select 优先级 from 生产_辊位置表 where 版号='" & bh & "' and 序号='2'"))
        Assert.Equal("2", One("select IFO14 from PRDIFO where IFO02='" & bh & "'"))
    End Sub

    <Fact>
    Public Sub J18_StockAndDispatch()
        TestDb.Init()
        Dim cust As String = "客户" & Guid.NewGuid().ToString("N").Substring(0, 8)
        ' The customer has 客户结算类别 2 and 版费额度 5000, the credit limit that isAllowFaban checks.
        Exec("insert into 权限_客户管理表(客户名称,公司地址,企业性质,初次合作时间,主要设备,主导产品,版辊规格,董事长,法人,总经理,生产经理,制版主管,隶属部门," &
             "服务业务员,制版量,电话,传真,网址,Email,业务员id,发货时间,客户结算类别,版费额度,外径,斜度,内径,法兰厚,键槽规格) values(N'" & cust &
             "','','','2020-01-01','','','','','','','','','','','','','','','','','','2','5000','','','','','')")
        Dim kh As String = One("select max(id) from 权限_客户管理表 where 客户名称=N'" & cust & "'")
        Dim bh As String = NewPlate("016", kh)
        ' Total 8000 owed, settlement f1 with a 30-day period.
        Exec("insert into 财务表(版号,客户名称,总价,尾款,结算方式,结算周期,State) values('" & bh & "','" & kh & "',8000,8000,'f1',30,0)")
        Exec("insert into 优惠表(版号,客户名称,优惠金额) values('" & bh & "','" & kh & "',500)")
        Exec("insert into 回款表(客户名称,回款金额) values('" & kh & "',3000)")
        InTx(g_Data, Sub(cmd)
                         ' ruku sets 入库. Updaterktime is then expected to set the due date 30 days
                         ' ahead, at 23:59:59.
                         Call New ClsBan().ruku(cmd, bh)
                         Call New ClsFinance().Updaterktime(cmd, bh, Now, kh)
                     End Sub)
        Assert.Equal("入库", One("select 状态 from 生产_产品资料主表 where 版号='" & bh & "'"))
        Assert.Equal(Now.AddDays(30).ToString("yyyy-MM-dd") & " 23:59:59", CDate(One("select 应回款时间 from 财务表 where 版号='" & bh & "'")).ToString("yyyy-MM-dd HH:mm:ss"))
        ' Credit customer: owes 8000 - 500 - 3000 = 4500, within the 5000 limit.
        Assert.True(New ClsFinance().isAllowFaban(bh))
        ' faban writes 发版 to the product state, the roller position and the piece position.
        InTx(g_Data, Sub(cmd) Call New ClsBan().faban(cmd, bh))
        Assert.Equal("发版", One("select 状态 from 生产_产品资料表 where 版号='" & bh & "'"))
        Assert.Equal("发版", RollerAt(bh, "2"))
        Assert.Equal("发版", Progress(bh, "片位置"))

        ' Settlement "pick-up plus days" (f7): due at the end of the day the interval parameter later, and logged.
        If One("select count(*) from 参数表 where 参数名称='入库与发版间隔天数'") = "0" Then Exec("insert into 参数表(参数名称,参数) values('入库与发版间隔天数','2')")
        Dim days As Integer = CInt(One("select cast(isnull(参数,0) as int) from 参数表 where 参数名称='入库与发版间隔天数'"))
        Dim bh7 As String = NewPlate("016", kh)
        Exec("insert into 财务表(版号,客户名称,总价,尾款,结算方式,State) values('" & bh7 & "','" & kh & "',100,0,'f7',0)")
        InTx(g_Data, Sub(cmd) Call New ClsFinance().Updaterktime(cmd, bh7, Now, kh))
        Assert.Equal(Now.AddDays(days).ToString("yyyy-MM-dd") & " 23:59:59", CDate(One("select 应回款时间 from 财务表 where 版号='" & bh7 & "'")).ToString("yyyy-MM-dd HH:mm:ss"))
        ' Exactly one finance log line ending with 版号： and the plate number.
        Assert.Equal("1", One("select count(*) from 财务日志表 where 操作内容 like N'%版号：" & bh7 & "'"))
    End Sub

    <Fact>
    Public Sub J19_StatusFlags()
        Dim bh As String = NewPlate("013")
        Dim b As New ClsBan, z As New ClsZt
        InTx(g_Data, Sub(cmd)
                         ' Two changState overloads with different argument orders both set 状态.
                         b.changState(bh, "在制", cmd)
                         ' changeJJprint with True is expected to store -1 in 机加是否打印;
                         ' ClsZt.changeJJprint with False stores 0.
                         b.changeJJprint(cmd, bh, True)
                         b.danzhiShow(cmd, bh, True)
                         ' changeDy stores its reason in 重打样原因.
                         z.changeDy(cmd, bh, True, "客户改色")
                     End Sub)
        Assert.Equal("在制", One("select 状态 from 生产_产品资料主表 where 版号='" & bh & "'"))
        Assert.Equal("-1", Progress(bh, "机加是否打印"))
        Assert.Equal("客户改色", Progress(bh, "重打样原因"))
        Assert.Equal("1", One("select 单支显示标志 from 生产_产品资料表 where 版号='" & bh & "'"))
        InTx(g_Data, Sub(cmd)
                         b.changState(cmd, bh, "停制")
                         z.changeJJprint(bh, False, cmd)
                     End Sub)
        Assert.Equal("停制", One("select 状态 from 生产_产品资料表 where 版号='" & bh & "'"))
        Assert.Equal("0", Progress(bh, "机加是否打印"))
    End Sub

    <Fact>
    Public Sub J20_ShutdownForImprovement()
        Dim bh As String = NewPlate("013")
        ' With length 333, circumference 500 and 2 rollers, the plate adds 333 × 500 × 2 / 1000000
        ' = 0.333 m² to the in-production area.
        Exec("update 生产_产品资料表 set 状态='在制',版长=333 where 版号='" & bh & "'")
        ' The state parameter is created as 0 only when it is missing.
        If One("select count(*) from 参数表 where 参数名称='停工改善状态'") = "0" Then Exec("insert into 参数表(参数名称,参数) values('停工改善状态',0)")
        Dim b As New ClsBan
        Dim zz As DataRow = b.GetZZ_Area_PC().Rows(0)
        ' The area in production to two places (decimal(18,2)), this plate's 0.333 m² among it.
        Dim area As Decimal = CDec(One("select sum(a.版长 * a.周长 * a.支数 / 1000000.00) from 生产_产品资料表 a inner join 生产_生产进度表 b on a.版号=b.版号 and b.看样标志<>1" &
                                       " where (a.state=0 or a.state is null) and a.状态='在制' and (a.归类='0' or a.归类='1')"))
        Assert.Equal(Math.Round(area, 2, MidpointRounding.AwayFromZero), CDec(zz("iArea")))
        Assert.True(CDec(zz("iPC")) >= 2D)
        Dim reason As String = "超量" & bh
        ' Type 2 starts a shutdown with the current area and count. With 24 as the last argument,
        ' dMinDate_Recovery is expected 24 × 60 = 1440 minutes after dBeginDate, and the state
        ' parameter becomes 2.
        Assert.True(b.DoShutImprove("2", CDec(zz("iArea")), CDec(zz("iPC")), "120", "300", "admin", reason, "24"))
        Assert.Equal("2", b.getParameterValuebyKey("停工改善状态"))
        Dim hours As String = One("select datediff(minute,dBeginDate,dMinDate_Recovery) from PRD_shut_improve_Record where cReason=N'" & reason & "'")
        Assert.Equal(CStr(24 * 60), hours)
        ' Type 0 is expected to end the shutdown, setting the state parameter back to 0 and
        ' closing the record.
        Assert.True(b.DoShutImprove("0", 0, 0, "", "", "admin", "", ""))
        Assert.Equal("0", b.getParameterValuebyKey("停工改善状态"))
        ' bClosed takes iType 2 as bit: 1.
        Assert.Equal("1", One("select cast(bClosed as int) from PRD_shut_improve_Record where cReason=N'" & reason & "'"))
    End Sub

    ' Rule: a roller with a route of its own follows it; the others follow the plate's roller route.
    <Fact>
    Public Sub NextWorkshopComesFromRollersOwnRouteElsePlateRoute()
        Dim bh As String = NewPlate("0110")
        ' Roller 2's own route sends it from 0110 to 014.
        Exec("insert into 生产_流程(版号,类别,序号,车间,流程,State) values('" & bh & "','辊流程','2','','0110,014,015,016,017',0)")
        InTx(g_Data, Sub(cmd) Call New ClsBan().CjgunWc(bh, "1,2", "0110", "", cmd))
        Assert.Equal("013", RollerAt(bh, "1"))
        Assert.Equal("014", RollerAt(bh, "2"))
        ' 辊位信息 lists each workshop with its rollers, separated by commas.
        Assert.Equal("013:1,014:2", Progress(bh, "辊位信息"))
    End Sub

    ' Rule: finishing after the planned time records the late hours (误时 > 0).
    <Fact>
    Public Sub LateCompletionRecordsLateHours()
        Dim bh As String = NewPlate("015")
        Dim b As New ClsBan
        Dim s As struBan = b.queryBan(bh)
        ' Start 08:00, planned 12:00, finish 14:30. 累计时间 is 6.5 hours, and 误时 is 14:30 − 12:00 =
        ' 2.5 hours.
        InTx(g_Data, Sub(cmd) b.Cjscrecord(cmd, bh, 2, "1,2", "015", "2024-03-01 08:00", "2024-03-01 12:00", "2024-03-01 14:30", "李四", s, "二组", 0, Nothing))
        Dim r As DataRow = g_Data.GetDataTable("select 累计时间,误时,计划时间 from 生产_车间完成记录表 where 版号='" & bh & "'").Rows(0)
        Assert.Equal(6.5D, CDec(r("累计时间")))
        Assert.Equal(2.5D, CDec(r("误时")))
    End Sub

    ' Rule: with in-order completion set for the unit and the workshop, the plate that reached the
    ' workshop first has to be completed first.
    <Fact>
    Public Sub CompletingOutOfOrderNamesThePlateToCompleteFirst()
        Dim first As String = NewPlate("013"), second As String = NewPlate("013")
        ' Plates an earlier run of this test left in the workshop (arrived in 2000) are taken out of it.
        Exec("update 生产_产品资料表 set 状态='入库' where 版号 in (select 版号 from 生产_生产记录表 where 接活部门='013' and 日期<'2000-01-03')")
        Dim unit As Integer = New Random().Next(100000, 999999)
        ' A random unit with in-order completion enabled, and 013 set to complete in order.
        Exec("insert into sa_PRD_UnitSProSet(UnitID,Enabled,CompeleteInOrder) values(" & unit & ",1,1)")
        Exec("update sb_Department set IsFinishOrder=1 where cDeptCode='013'")
        Exec("update 生产_产品资料表 set 状态='在制' where 版号 in ('" & first & "','" & second & "')")
        ' The first plate reaches 013 one day before the second.
        Exec("insert into 生产_生产记录表(版号,出活部门,接活部门,日期) values('" & first & "','0110','013','2000-01-01 08:00')")
        Exec("insert into 生产_生产记录表(版号,出活部门,接活部门,日期) values('" & second & "','0110','013','2000-01-02 08:00')")
        Dim b As New ClsBan
        ' Completing the second plate names the first; completing the first names none; another
        ' unit, with no in-order setting, names none.
        Assert.Equal(first, b.PreNotCompleteBan(CStr(unit), "013", second))
        Assert.Equal("", b.PreNotCompleteBan(CStr(unit), "013", first))
        Assert.Equal("", b.PreNotCompleteBan(CStr(unit + 1), "013", second))
    End Sub

    ' Rule: a plate stopped only for its rollers keeps its state and may still be completed; the stop
    ' counts against a workshop's time (GetTZTime) outside prepress, but not in a prepress sub-workshop.
    <Fact>
    Public Sub RollerStopIsListedForWorkshopTimeButDoesNotBlock()
        Dim bh As String = NewPlate("013")
        Exec("update 生产_产品资料表 set 状态='在制' where 版号='" & bh & "'")
        Exec("update 生产_产品资料主表 set 状态='在制' where 版号='" & bh & "'")
        ' The PRDIFD row for roller 1 is created so that the stop can be recorded against it.
        Exec("insert into PRDIFD(IFD02,IFD03) values('" & bh & "','1')")
        Exec("insert into MES_DC_EQUIPMENT(cbanhao,cxuhao,equipment_code,process_code,iJGStatus) values('" & bh & "','1','EQ-" & bh & "','013',1)")
        ' KTType 1 with only gflage set is a roller stop.
        Dim k As New ClsKaiTinZhi(New ClsBan) With {.banhao = bh, .rqi = "2024-03-01 10:00", .bumen = "013", .yyin = "缺料", .gflage = True, .KTType = 1}
        InTx(g_Data, Sub(cmd) k.tzhi(cmd))
        Assert.Equal("在制", One("select 状态 from 生产_产品资料主表 where 版号='" & bh & "'"))
        Assert.Equal("1", Progress(bh, "cast(辊停标志 as int)"))
        ' A roller stop is expected to set IFO13 to 3 and log itype 5, where J16's full stop gives
        ' IFO13 9.
        Assert.Equal("3", One("select IFO13 from PRDIFO where IFO02='" & bh & "'"))
        Assert.Equal("5", One("select itype from MES_DC_XFLog where cbanhao='" & bh & "'"))
        Dim b As New ClsBan
        Assert.True(b.IsAllowComplete(bh))
        ' The stop is listed for 013 but not for 01011, the sub-workshop under 010.
        Assert.Equal(1, b.GetTZTime("013", bh, "2024-03-01 08:00").Rows.Count)
        Assert.Equal(0, b.GetTZTime("01011", bh, "2024-03-01 08:00").Rows.Count)
    End Sub

    ' Rule: a push that names no workshop gives every roller its next step and stamps no completion time.
    <Fact>
    Public Sub PushWithoutWorkshopSetsNextStepsOnly()
        Dim bh As String = NewPlate("0110")
        ' This overload names no workshop.
        InTx(g_Data, Sub(cmd) Call New ClsBan().PushCjgunWc(bh, "1,2", cmd))
        Assert.Equal("013", One("select 辊下工序 from 生产_辊位置表 where 版号='" & bh & "' and 序号='2'"))
        Assert.Equal("", Progress(bh, "机加工完成时间"))
    End Sub

    ' Rule: a stop closed on completion is recorded with its length in hours (fractions kept).
    <Fact>
    Public Sub StopOnCompletionRecordsItsHours()
        Dim bh As String = NewPlate("013")
        ' 08:00 to 10:30 is expected to give HPD10 2.5, in the row with HPD07 "2".
        InTx(g_Data, Sub(cmd) Call New ClsBan().InsertHPD_KTZ(cmd, bh, "1", "013", "2024-03-01 08:00", "2024-03-01 10:30", 0))
        Assert.Equal(2.5D, CDec(One("select HPD10 from PRDHPD where HPD04='" & bh & "' and HPD07='2'")))
    End Sub

    ' Rule: the grinding record's finished sizes are read back as the text written ("a,b,c"); none gives ",,".
    <Fact>
    Public Sub GrindingSizesAreReadAsText()
        ' 0122 is used only as the roller position.
        Dim bh As String = NewPlate("0122")
        Exec("insert into 电子档案_研磨操作(State,版号,序号,加工后尺寸) values(0,'" & bh & "','1','118.5,119,119.5')")
        Dim cc As String = ""
        Dim jg As New Clsjigong
        ' The finished sizes come back through the ByRef argument cc.
        jg.ShowMcwcCc(bh, "1", cc)
        Assert.Equal("118.5,119,119.5", cc)
        ' Roller 2 has no grinding record, so cc reads ",,".
        jg.ShowMcwcCc(bh, "2", cc)
        Assert.Equal(",,", cc)
    End Sub
End Class
