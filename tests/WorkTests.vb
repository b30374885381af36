' Jobs J27-J32: rework statistics and targets, rework reasons and fines, piece-work recording (incl. the
' machining grid), piece-work staff and prepress workload, piece-work queries and totals, wage conversion rules.
Public Class WorkTests

    ''' <summary>
    ''' Inserts the department only when its code is missing, so tests can call it again for codes
    ''' that already exist; the fee type is fixed, and parent names the owning workshop of a
    ''' section.
    ''' </summary>
    Private Shared Sub Dept(ByVal code As String, ByVal name As String, ByVal parent As String)
        If One("select count(*) from sb_Department where cDeptCode='" & code & "'") = "0" Then
            Exec("insert into sb_Department(cDeptCode,cDeptName,cFeeType,cFaCode) values('" & code & "',N'" & name & "','LB0004','" & parent & "')")
        End If
    End Sub

    ''' <summary>A plate in production (rollers 1 at gw1 and 2 at gw2, piece at 010), 版长 800, 周长 450.</summary>
    Private Shared Function NewPlate(Optional ByVal gw1 As String = "013", Optional ByVal gw2 As String = "013",
                                     Optional ByVal jiegou As String = "", Optional ByVal fenlei As String = "") As String
        ' TestDb.Init runs before any insert, so a test can call NewPlate first; the plate number
        ' is "JW" plus Uid, which keeps each plate's rows apart from other tests.
        TestDb.Init()
        Dim bh As String = "JW" & Uid()
        ' The same row goes into both the detail table and the master table, with two rollers
        ' whose serials and colours are comma lists.
        For Each t As String In New String() {"生产_产品资料表", "生产_产品资料主表"}
            Exec("insert into " & t & "(版号,支数,序号,颜色,版类,分类,状态,版长,周长,版辊结构,接稿日期,State) values('" &
                 bh & "',2,'1,2','红,蓝','BL','" & fenlei & "','在制',800,450,'" & jiegou & "',getdate(),0)")
        Next
        ' The progress row puts the piece at 010 and the plate at roller 1's position, with the
        ' stop flag cleared.
        Exec("insert into 生产_生产进度表(版号,片位置,辊位置,停制标志,State) values('" & bh & "','010','" & gw1 & "',0,0)")
        Exec("insert into 生产_辊位置表(版号,序号,颜色,顺序,辊位置,创建时间,State) values('" & bh & "','1','红',0,'" & gw1 & "',getdate(),0)")
        ' One position row per roller; NewPlate("013","014") places the two rollers in different
        ' workshops, which PxGxValide relies on.
        Exec("insert into 生产_辊位置表(版号,序号,颜色,顺序,辊位置,创建时间,State) values('" & bh & "','2','蓝',1,'" & gw2 & "',getdate(),0)")
        Return bh
    End Function

    ''' <summary>
    ''' A piece-work record for workshop cj, with the step equal to the workshop, roller serial 1, 2
    ''' pieces, a share of 0.5 and a fresh employee number on each call.
    ''' </summary>
    Private Shared Function Jg(ByVal bh As String, ByVal cj As String) As Clsjigong.struJg
        Dim r As New Clsjigong.struJg
        r.banhao = bh : r.cj = cj : r.gongxu = cj : r.jgxh = "1" : r.zs = "2" : r.jgs = 2 : r.jgbl = 0.5
        r.rybh = "E" & Uid() : r.ry = "张三" : r.rq = Now : r.jh_time = Now
        Return r
    End Function

    ' ---------------- J27 / J28 ----------------

    <Fact>
    Public Sub J27_ReworkIsTotalledPerDepartmentAndTypeAndTargetsAreRead()
        ' A unique category and department keep this test's totals apart from rows written by
        ' other tests.
        Dim fl As String = "FL" & Uid(), dept As String = "D" & Uid()
        Dim bh As String = NewPlate(fenlei:=fl)
        ' types 1, 2, 3 count; a 返修 row and a row outside the period do not
        For Each v As String In New String() {"'1',4,'重做','2024-03-05'", "'2',2,'重做','2024-03-10'", "'3',1,'重做','2024-03-31'",
                                              "'1',9,'返修','2024-03-10'", "'1',5,'重做','2024-04-02'"}
            ' Each value string is split on commas into type, count, rework method and date; the
            ' count fills both count columns, and the quotes stay in the pieces so they become SQL
            ' literals.
            Exec("insert into 质管(版号,部门编号,返工类别,支数,车间出错支数,返工方式,返工日期,State) values('" & bh & "','" & dept & "'," &
                 v.Split(","c)(0) & "," & v.Split(","c)(1) & "," & v.Split(","c)(1) & "," & v.Split(","c)(2) & "," & v.Split(","c)(3) & ",0)")
        Next
        Exec("insert into 返工率(车间名称,返工目标,年,月份) values('" & dept & "',3.5,'2024','3')")
        Dim q As New ClsQuality
        ' For March only 重做 rows of types 1, 2 and 3 count, 4 + 2 + 1 = 7; the 返修 row (9) and the
        ' April row (5) are left out.
        Dim res() As ClsQuality.StruQuality = q.queryQuality(#3/1/2024#, #3/31/2024#, fl)
        Dim zs As Double
        q.getCjfgzs(res, dept, zs)
        Assert.Equal(7.0, zs)
        ' The last four results are types 1, 2 and 3 plus a row with chejian "5" that carries the
        ' 7.0 total, so result order matters here.
        Assert.Equal({"1", "2", "3", "5"}, res.Skip(res.Length - 4).Select(Function(s) s.chejian).ToArray())
        Assert.Equal({4.0, 2.0, 1.0, 7.0}, res.Skip(res.Length - 4).Select(Function(s) s.zs).ToArray())
        Dim goal() As ClsQuality.StruQuality = q.queryFgl(fl, dept, "2024", "3")
        Assert.Equal(3.5, goal.Single().zs)
        ' April has no target row, so queryFgl returns Nothing rather than an empty array.
        Assert.Null(q.queryFgl(fl, dept, "2024", "4"))
    End Sub

    <Fact>
    Public Sub J28_FineStandardIsAddedOnceChangedAndDeleted()
        TestDb.Init()
        Dim bm As String = "B" & Uid()
        Dim q As New ClsQuality
        q.Addfkbz(bm, "色差", 50)
        ' A second add for the same department and type is ignored, so the listing still shows the
        ' first fine of 50.
        q.Addfkbz(bm, "色差", 60)
        Dim rows As DataTable = q.Listfkbz(bm, "色差")
        Assert.Equal(50D, CDec(rows.Rows.Cast(Of DataRow).Single()("罚款")))
        q.Updatefkbz(bm, "色差", 80)
        ' The update to 80 shows up through Listfglx for the department as well.
        Assert.Equal(80D, CDec(q.Listfglx(bm).Rows(0)("罚款")))
        ' The delete works by the row id read from the earlier listing.
        q.Delfkbz(CInt(rows.Rows(0)("id")))
        Assert.Equal(0, q.Listfkbz(bm, "色差").Rows.Count)
    End Sub

    ' ---------------- J29 ----------------

    <Fact>
    Public Sub J29_PieceWorkIsRecordedForAPlateAndForMachinedRollers()
        Dim bh As String = NewPlate()
        ' a conversion rule for machining step 0110 that only this plate matches: 1.5 per piece
        Exec("insert into 工资折算规则表(车间,首字符,折算表达式,折算方式) values('0110','" & bh & "','1.5','0')")
        Dim plate As Clsjigong.struJg = Jg(bh, "013")
        Dim mach As Clsjigong.struJg = Jg(bh, "011")
        ' The machining record covers rollers 1 and 2 under step 0110, which the conversion rule
        ' above applies to.
        mach.gongxu = "0110" : mach.jgxh = "1,2"
        Dim j As New Clsjigong
        InTx(g_Data, Sub(cmd)
                         j.creatJg(plate, cmd)
                         j.jg_save(cmd, mach)
                     End Sub)
        ' creatJg stores the plate record with coefficient 0.5 and 2 pieces.
        Assert.Equal("0.5000|2.0000", One("select cast(记工系数 as varchar(20))+'|'+cast(支数 as varchar(20)) from 记工表 where 版号='" & bh & "'"))
        ' jg_save writes one 记工_机加工 row per roller serial in jgxh, read back in serial order.
        Dim dt As DataTable = ModCommonVariable.g_Data.GetDataTable("select 记工序号,折算支数 from 记工_机加工 where 版号='" & bh & "' order by 记工序号")
        Assert.Equal({"1", "2"}, dt.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
        ' Each row expects 3 converted pieces, equal to the 2 pieces times the 1.5 rule.
        Assert.All(dt.Rows.Cast(Of DataRow), Sub(r) Assert.Equal(3D, CDec(r(1))))
        Assert.Equal("张三", j.queryJg(bh, "", "013", "").Rows.Cast(Of DataRow).Single()("操作者"))
        ' Roller 1 at 013 expects 1.0, equal to 2 pieces times the 0.5 coefficient.
        Assert.Equal(1.0, j.getCjjgzs(bh, "1", "013", ""), 6)
        ' Work for step 0110 from today to tomorrow includes both machining rows of this plate.
        Dim works As DataTable = New ClsWork().queryWorks("0110", Today, Today.AddDays(1))
        Assert.Equal(2, works.Select("版号='" & bh & "'").Length)
    End Sub

    <Fact>
    Public Sub CreatJg_PrepressWorkshopAndItsSectionsRecordAtFullCoefficient()
        TestDb.Init()
        ' Section 01011 is created under workshop 010, so this test covers both a workshop and one
        ' of its sections.
        Dept("010", "制作部", "") : Dept("01011", "画稿", "010")
        Dim bh As String = NewPlate()
        Dim j As New Clsjigong
        InTx(g_Data, Sub(cmd)
                         For Each cj As String In New String() {"010", "01011"}
                             j.creatJg(Jg(bh, cj), cmd)
                         Next
                     End Sub)
        Dim dt As DataTable = ModCommonVariable.g_Data.GetDataTable("select 车间,记工系数 from 记工表 where 版号='" & bh & "' order by 车间")
        ' Both records expect coefficient 1, even though Jg supplies a share of 0.5.
        Assert.Equal({1D, 1D}, dt.Rows.Cast(Of DataRow).Select(Function(r) CDec(r(1))).ToArray())
    End Sub

    <Fact>
    Public Sub Rises_CompanyWorkshopAndRushRatesInForceAreFoundForTheStepOrItsWorkshop()
        Dim bh As String = NewPlate()
        Dim gx As String = "G" & Uid()
        ' Three active rises for the step, valid from a day before now to a day after: category 1
        ' at 10, category 2 at 5, category 3 at 20.
        Exec("insert into 记工_上浮设置表(工序,工序名称,上浮类别,上浮比例,状态,开始时间,结束时间) values('" & gx & "','" & gx & "','1',10,1,dateadd(day,-1,getdate()),dateadd(day,1,getdate()))")
        Exec("insert into 记工_上浮设置表(工序,工序名称,上浮类别,上浮比例,状态,开始时间,结束时间) values('" & gx & "','" & gx & "','2',5,1,dateadd(day,-1,getdate()),dateadd(day,1,getdate()))")
        Exec("insert into 记工_上浮设置表(工序,工序名称,上浮类别,上浮比例,状态,开始时间,结束时间) values('" & gx & "','" & gx & "','3',20,1,dateadd(day,-1,getdate()),dateadd(day,1,getdate()))")
        Dim j As New Clsjigong
        Dim own, viaCj, none As Clsjigong.struShangfu, tj0, tj1 As Double
        InTx(g_Data, Sub(cmd)
                         ' own queries the step directly; viaCj passes an unknown step with gx as
                         ' the workshop, so the workshop's rates are used; none asks two days
                         ' later, past the end time.
                         j.ShangfuQuery(cmd, own, gx, Now)
                         j.ShangfuQuery(cmd, viaCj, "X" & gx, Now, gx)
                         j.ShangfuQuery(cmd, none, gx, Now.AddDays(2))
                         ' The rush rate is 0 while the plate has no 特急 flag; after the flag is
                         ' set, category 3's 20 comes back as 0.2, here found through the workshop
                         ' argument.
                         j.ShowTejiSFbh(cmd, bh, gx, Now, tj0)
                         cmd.CommandText = "update 生产_生产进度表 set 特急='1' where 版号='" & bh & "'" : cmd.ExecuteNonQuery()
                         j.ShowTejiSFbh(cmd, bh, "X" & gx, Now, tj1, gx)
                     End Sub)
        ' Percentages are divided by 100: 10 gives 0.1 for the company and 5 gives 0.05 for the
        ' workshop.
        Assert.Equal({0.1D, 0.05D}, {own.gsshangfu, own.cjshangfu})
        Assert.Equal({0.1D, 0.05D}, {viaCj.gsshangfu, viaCj.cjshangfu})
        Assert.False(none.flage)
        Assert.Equal({0.0, 0.2}, {tj0, tj1})
    End Sub

    <Fact>
    Public Sub PxGxValide_TellMissingStoppedMisplacedAndPresentPlates()
        Dim bh As String = NewPlate("013", "014")
        Dim j As New Clsjigong
        ' Result codes: -1 for an unknown plate, -3 when the piece is not at the given workshop, 1
        ' when it is there.
        Assert.Equal(-1, j.PxValide("NO" & Uid(), "010", ""))
        Assert.Equal(-3, j.PxValide(bh, "011", ""))
        Assert.Equal(1, j.PxValide(bh, "010", ""))
        ' GxValide checks the roller's serial: roller 2 is at 014 and gives 1; roller 1 is at 013
        ' and gives -3.
        Assert.Equal(1, j.GxValide(bh, "2", "014", ""))
        Assert.Equal(-3, j.GxValide(bh, "1", "014", ""))
        ' Both the master status and the progress stop flag are set before -2 is expected.
        Exec("update 生产_产品资料主表 set 状态='停制' where 版号='" & bh & "'")
        Exec("update 生产_生产进度表 set 停制标志=1 where 版号='" & bh & "'")
        Assert.Equal(-2, j.PxValide(bh, "010", ""))
    End Sub

    <Fact>
    Public Sub GetOnduty_SplitsTheStaffOnDutyParameter()
        TestDb.Init()
        Dim cj As String = "C" & Uid()
        ' The parameter named after the workshop plus 上班人员 holds comma-separated entries of the
        ' form name;number;coefficient.
        Exec("insert into 参数表(参数名称,参数) values(N'" & cj & "上班人员',N'张三;001;1.2,李四;002;0.8')")
        Dim ry() As Clsjigong.struRenYuan = New Clsjigong().getOnduty(cj)
        Assert.Equal({"张三|001|1.2", "李四|002|0.8"}, ry.Select(Function(r) r.pname & "|" & r.pbianhao & "|" & r.pjgxs).ToArray())
        ' A workshop with no such parameter gives an empty array, not Nothing.
        Assert.Empty(New Clsjigong().getOnduty("C" & Uid()))
    End Sub

    <Fact>
    Public Sub MachiningGrid_AllowsStepsOfTheRouteAndCountsRecordedShares()
        ' roller 1 is in machining (011), roller 2 already at 013; 011 ends with step 01134
        Dim jiegou As String = "JG" & Uid()
        Dim bh As String = NewPlate("011", "013", jiegou)
        ' The plate route runs 009, 011, 013, and inside 011 the roller route is 0110 then 01134.
        Exec("insert into 生产_流程(版号,类别,序号,车间,流程,State) values('" & bh & "','辊流程','','','009,011,013',0)")
        Exec("insert into 生产_流程(版号,类别,序号,车间,流程,State) values('" & bh & "','辊流程','','011','0110,01134',0)")
        Exec("insert into 生产_机加流程(版类别,材料,流程,工序) values('" & jiegou & "','1','车加工','0110')")
        ' Roller 1 already has a completion record of 3 pieces at 01134.
        Exec("insert into 生产_车间完成记录表(版号,车间,序号,支数,State) values('" & bh & "','01134','1',3,0)")
        For Each share As String In New String() {"0.5", "1.5"}
            ' Two shares, 0.5 and 1.5, are already recorded for roller 1 at step 0110.
            Exec("insert into 记工_机加工(版号,车间,工序,记工序号,记工比例) values('" & bh & "','011','0110','1'," & share & ")")
        Next
        Dim grid As New ClsJiJiaJiGong.机加记工信息
        Dim jj As New ClsJiJiaJiGong
        ' initJigongData lays out the grid for the two steps first; queryJigongData then fills it
        ' inside a transaction, so this order is required.
        jj.initJigongData(bh, "011", New String() {"0110", "01134"}, grid)
        InTx(g_Data, Sub(cmd) jj.queryJigongData(cmd, bh, grid))
        Dim r1 As ClsJiJiaJiGong.序号信息 = jj.getJigongRenyuan("0110", "1", grid)
        ' The recorded 2.0 is the sum of the two shares, 0.5 + 1.5.
        Assert.Equal({4.0, 2.0}, {r1.允许记工支数, r1.已记工支数})
        Assert.True(r1.已记工)
        Assert.False(jj.getJigongRenyuan("0110", "2", grid).已记工)
        ' With roller 1's completion record at 01134 present, that step is expected to be not
        ' allowed for it.
        Assert.False(jj.getJigongRenyuan("01134", "1", grid).允许记工)
        ' Roller 2 has no shares, yet step 0110 is still allowed for it.
        Assert.True(jj.getJigongRenyuan("0110", "2", grid).允许记工)
    End Sub

    ' ---------------- J30 ----------------

    <Fact>
    Public Sub J30_PieceWorkStaffAreListedByWorkshopAndGroup()
        TestDb.Init()
        Dim cj As String = "W" & Uid()
        Dept(cj, "车间" & cj, "")
        Exec("insert into 记工人员(车间,小组,员工姓名,员工编号,记工系数,类别) values('" & cj & "',N'一组',N'张三','001',1.2,'')")
        Exec("insert into 记工人员(车间,小组,员工姓名,员工编号,记工系数,类别) values('" & cj & "',N'二组',N'李四','002',0.8,'')")
        Dim j As New Clsjigong
        Assert.Equal("张三", j.jigry_query(cj, "一组").Rows.Cast(Of DataRow).Single()("员工姓名"))
        Assert.Equal({"一组", "二组"}, j.jigxz_queryBan(cj).Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).OrderBy(Function(s) s).ToArray())
        ' Passing "二" finds 李四 of group 二组, with name, number and coefficient filled in.
        Dim ry As ClsRenYuan = j.jigry_query1(cj, "二").Single()
        Assert.Equal("李四|002|0.8", ry.name & "|" & ry.bianhao & "|" & ry.jgxs)
        Dim all As DataTable = ClsEmployee.getAllJiGongRenYuan(cj, "")
        Assert.Equal(2, all.Rows.Count)
        ' With an empty second argument both staff are listed, and 车间 shows the department name
        ' rather than its code.
        Assert.Equal("车间" & cj, all.Rows(0)("车间"))
    End Sub

    <Fact>
    Public Sub DrafterAndImageLoad_AddAWorkerOnDutyWithTheCoefficientsOfHisPlates()
        TestDb.Init()
        Dim j As New Clsjigong
        ' 画稿: plates on the film line (片子线); 图像: plates at 制作部
        For Each k As String() In New String()() {New String() {"生产_片线发活规则表", "画稿", "片子线"}, New String() {"片线发活规则表", "图像", "制作部"}}
            Dim n0, n1 As Integer, xs0, xs1, pj As Double
            ' Baseline figures are read first, because rows from other tests may already be
            ' counted.
            If k(1) = "画稿" Then j.getHgpjxs("上班", n0, xs0, pj) Else j.getTxpjxs("上班", n0, xs0, pj)
            Dim name As String = "H" & Uid()
            Exec("insert into " & k(0) & "(姓名,出勤,类别) values('" & name & "',1,'" & k(1) & "')")
            For Each x As String In New String() {"1.5", "2"}
                Dim bh As String = NewPlate()
                ' The worker goes into the category column and the coefficient into the category
                ' column plus 系数.
                Exec("update 生产_生产进度表 set 片位置='" & k(2) & "'," & k(1) & "='" & name & "'," & k(1) & "系数=" & x & " where 版号='" & bh & "'")
            Next
            If k(1) = "画稿" Then j.getHgpjxs("上班", n1, xs1, pj) Else j.getTxpjxs("上班", n1, xs1, pj)
            Assert.Equal(n0 + 1, n1)
            Assert.Equal(3.5, xs1 - xs0, 6)
            ' The average is the total coefficient divided by the worker count, cut to two
            ' decimals, for example 7 / 3 gives 2.33.
            Assert.Equal(Int(xs1 / n1 * 100) / 100, pj)
        Next
    End Sub

    ' ---------------- J31 ----------------

    <Fact>
    Public Sub J31_DesignWorkIsTotalledPerDesigner()
        TestDb.Init()
        ' A random day in the 2090s keeps this test's designs apart from other tests' rows.
        Dim day As Date = #1/1/2090#.AddDays(New Random().Next(3650))
        Dim who As String = "S" & Uid()
        For Each zs As Integer In New Integer() {4, 6}
            Dim bh As String = NewPlate()
            ' Both plates credit their pieces to the same designer on that day: 4 + 6 = 10 for
            ' both production and work totals.
            Exec("update 生产_产品资料主表 set 支数=" & zs & ",设计人='" & who & "',接稿日期='" & day.ToString("yyyy-MM-dd") & " 10:00' where 版号='" & bh & "'")
        Next
        Dim sum As DataTable = New ClsWork().gatherWorks("008", day, day.AddDays(1))
        Dim row As DataRow = sum.Rows.Cast(Of DataRow).Single(Function(r) CStr(r("姓名")) = who)
        Assert.Equal({10.0, 10.0}, {CDbl(row("生产支数")), CDbl(row("记工合计"))})
        ' A period with no work returns Nothing.
        Assert.Null(New ClsWork().gatherWorks("008", #1/1/1901#, #1/2/1901#))
    End Sub

    <Fact>
    Public Sub GatherWorks_SumsEachWorkersShareAcrossTheWorkshopAndItsSections()
        TestDb.Init()
        Dim cj As String = "W" & Uid()
        Dept(cj, "车间" & cj, "") : Dept(cj & "1", "工段" & cj, cj)
        Dim a As String = "E" & Uid(), b As String = "E" & Uid()
        ' sb_Person supplies the name shown for each employee number.
        Exec("insert into sb_Person(cPerFeature1,cPerFeature2) values('" & a & "',N'甲" & a & "')")
        Exec("insert into sb_Person(cPerFeature1,cPerFeature2) values('" & b & "',N'乙" & b & "')")
        Dim bh As String = NewPlate()
        ' Each entry holds employee, workshop, pieces and work total; b's row is on the section,
        ' not the workshop.
        For Each v As String In New String() {a & "','" & cj & "',2,1.5", a & "','" & cj & "',4,3", b & "','" & cj & "1',1,0.5"}
            Exec("insert into 记工表(版号,员工编号,车间,支数,记工合计,时间) values('" & bh & "','" & v & ",'2089-06-01 10:00')")
        Next
        Dim sum As DataTable = New ClsWork().gatherWorks(cj, #6/1/2089#, #6/2/2089#)
        Dim got = sum.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("员工编号")) & "|" & CStr(r("姓名")) & "|" & CDbl(r("生产支数")) & "|" & CDbl(r("记工合计"))).OrderBy(Function(s) s).ToArray()
        ' a's rows sum to 2 + 4 = 6 pieces and 1.5 + 3 = 4.5 work; b's section row counts under
        ' the workshop.
        Assert.Equal({a & "|甲" & a & "|6|4.5", b & "|乙" & b & "|1|0.5"}.OrderBy(Function(s) s).ToArray(), got)
    End Sub

    <Fact>
    Public Sub GetZjwczs_CountsFinishedSetsOfARollerButNotReproofs()
        Dim bh As String = NewPlate()
        ' Each entry holds serial list, pieces and reproof flag; four 2-piece rows, the last a
        ' reproof, yet only 2 is expected for roller 1.
        For Each v As String In New String() {"'1',2,0", "'1,2',2,0", "'2',2,0", "'1',2,1"}
            Exec("insert into 生产_车间完成记录表(版号,车间,序号,支数,重打样,State) values('" & bh & "','013'," & v & ",0)")
        Next
        Assert.Equal(2.0, New Clsjigong().getZjwczs(bh, "013", "1"))
    End Sub

    ' Rule: a plate's work query takes the workshop's own rows, and its sections' rows when it has sections.
    <Fact>
    Public Sub WorkOfAPlateCoversTheWorkshopAndItsSections()
        Dim bh As String = NewPlate()
        Dim cj As String = "W" & Uid(), lone As String = "W" & Uid()
        Dept(cj, "车间" & cj, "") : Dept(cj & "1", "工段" & cj, cj) : Dept(lone, "车间" & lone, "")
        For Each c As String In New String() {cj, cj & "1", lone}
            Exec("insert into 记工表(版号,序号,车间,支数,时间) values('" & bh & "','1','" & c & "',1,getdate())")
        Next
        ' A workshop with a section returns its own row and the section's; a workshop without
        ' sections returns only its own.
        Assert.Equal(2, g_Data.GetDataTable(New ClsWork().getSql(cj, bh)).Rows.Count)
        Assert.Equal(1, g_Data.GetDataTable(New ClsWork().getSql(lone, bh)).Rows.Count)
    End Sub

    ' ---------------- J32 ----------------

    <Fact>
    Public Sub J32_ConversionRuleIsAddedAndConvertsAPlatesPieceCount()
        TestDb.Init()
        Dim cj As String = "R" & Uid()
        Dim r As New ClsRegular(cj)
        Dim rule As DataRow = r.theRegularTbl.NewRow()
        rule("车间") = cj : rule("首字符") = "A" : rule("周长下限") = "300" : rule("比较1") = "<"
        rule("周长上限") = "600" : rule("比较2") = "<=" : rule("折算表达式") = "1.5" : rule("折算方式") = ""
        ' addRegular accepts the row and writes it to 工资折算规则表, where exactly one matching rule
        ' then exists.
        Assert.True(r.addRegular(rule, r.theRegularTbl))
        Assert.Equal("1", One("select count(*) from 工资折算规则表 where 车间='" & cj & "' and 首字符='A'"))
        Dim conv As New ClsRegular(cj)
        ' The plate starts with A and its circumference 450 lies within the rule's range of 300 to
        ' 600.
        Dim ban As New struBan With {.banhao = "A00013", .zhchang = 450, .bchang = 800}
        ' The three modes give 1.5, 5400 and 0.54 for the same plate, so only the mode changes the
        ' result's scale.
        Assert.Equal(1.5!, conv.executeSql(ban))
        conv.theRegularTbl.Rows(0)("折算方式") = "1"
        Assert.Equal(5400.0!, conv.executeSql(ban))
        conv.theRegularTbl.Rows(0)("折算方式") = "2"
        Assert.Equal(0.54!, conv.executeSql(ban))
    End Sub

    <Fact>
    Public Sub EditAndDeleteRegular_WriteTheChangedRuleTableBack()
        TestDb.Init()
        Dim cj As String = "R" & Uid()
        Exec("insert into 工资折算规则表(车间,首字符,折算表达式) values('" & cj & "','A','1.5')")
        Exec("insert into 工资折算规则表(车间,首字符,折算表达式) values('" & cj & "','A','2')")
        Dim r As New ClsRegular(cj)
        ' getChildArray gathers the rules whose first character is A and returns their count, two
        ' here.
        Assert.Equal(2, r.getChildArray("A"))
        Dim first As DataRow = r.moveFirst(r.subRegularArray)
        first("折算表达式") = "x"
        ' A non-numeric expression such as "x" is rejected.
        Assert.False(r.editRegular(first, r.theRegularTbl))
        first("折算表达式") = "3"
        Assert.True(r.editRegular(first, r.theRegularTbl))
        ' Deleting the second rule leaves only the edited "3" in the table and one entry in
        ' subRegularArray.
        Assert.True(r.deleteRegular(r.nextRow(first, r.subRegularArray), r.subRegularArray, r.theRegularTbl))
        Assert.Equal("3", One("select string_agg(折算表达式,',') from 工资折算规则表 where 车间='" & cj & "'"))
        Assert.Equal(1, r.subRegularArray.Count)
    End Sub

    <Fact>
    Public Sub ExecuteSql_GivesOneWithoutAMatchingRuleAndZeroWithoutAPlate()
        TestDb.Init()
        Dim cj As String = "R" & Uid()
        Exec("insert into 工资折算规则表(车间,首字符,包含字符,周长下限,比较1,周长上限,比较2,折算表达式) values('" & cj & "','A','13','300','<','600','<=','1.5')")
        Dim r As New ClsRegular(cj)
        ' The lower bound is exclusive and the upper inclusive, so 600 matches and 300 does not;
        ' the plate must also start with A and contain 13.
        Assert.Equal(1.5!, r.executeSql(New struBan With {.banhao = "A0013", .zhchang = 600}))
        ' Without a matching rule the factor is 1; with no plate at all it is 0.
        Assert.Equal(1.0!, r.executeSql(New struBan With {.banhao = "A0013", .zhchang = 300}))
        Assert.Equal(1.0!, r.executeSql(New struBan With {.banhao = "A0012", .zhchang = 450}))
        Assert.Equal(1.0!, r.executeSql(New struBan With {.banhao = "B0013", .zhchang = 450}))
        Assert.Equal(0.0!, r.executeSql(Nothing))
    End Sub

    <Fact>
    Public Sub CheckValidity_NeedsAFirstCharacterAndNumericBoundsWhereAComparisonIsGiven()
        TestDb.Init()
        Dim r As New ClsRegular("R" & Uid())
        Dim row As DataRow = r.theRegularTbl.NewRow()
        row("首字符") = "A" : row("周长下限") = "abc" : row("折算表达式") = "2"
        ' The bounds need to be numeric only when a comparison is set, so "abc" passes until 比较1
        ' is filled in.
        Assert.True(r.checkValidity(row))
        row("比较1") = "<"
        Assert.False(r.checkValidity(row))
        row("周长下限") = "300"
        Assert.True(r.checkValidity(row))
        ' A first character that is only a space fails validation.
        row("首字符") = " "
        Assert.False(r.checkValidity(row))
    End Sub
End Class
