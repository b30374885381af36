' J33-J40: monthly wage sheets (create, fill, submit/approve/reopen), commission and arrears penalty,
' appraisals, departments, employees and customers. Each test works in a month of a random year and
' in departments and people of its own (codes with a random suffix).
Public Class PayTests

    Private Shared Function One(ByVal sql As String, ByVal ParamArray values() As Object) As String
        Using cn As New SqlConnection(g_Data.ConnectionString), cmd As New SqlCommand(sql, cn)
            ' Parameter names are "@p" plus the argument's index, so the SQL must refer to them in
            ' the same order as the arguments are passed. One name may appear several times in the
            ' text, as AddTree relies on.
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            cn.Open()
            Return Tools.GetTxt(cmd.ExecuteScalar())
        End Using
    End Function

    ' A month of a random year (2100-2899) as "yyyy-M", and the finance period that runs from the 26th of
    ' the month before (08:00) to the 25th (23:59:59), as ReadConfig would set it.
    Private Shared Function Month() As String
        ' These are shared module settings read by the ClsPay methods. Tests that work in a month
        ' call Month first, so the period follows these values whatever earlier tests set.
        ModCommon.strFinanceBeginDate = "26 08:00:00" : ModCommon.strFinanceEndDate = "25 23:59:59" : ModCommon.DayValue = 20
        ' Seeding from a fresh Guid's hash gives each call its own sequence, even for tests
        ' started together. For example, Next(800)=137 and Next(12)=4 give "2237-5", with no
        ' leading zero on the month.
        Dim r As New Random(Guid.NewGuid().GetHashCode())
        Return (2100 + r.Next(800)) & "-" & (1 + r.Next(12))
    End Function

    ' Workshop W+u with sub-departments W+u+1 (and its child W+u+11) and W+u+2, named 车间/工段.
    Private Shared Sub AddTree(ByVal u As String)
        ' One statement inserts four rows. With u = "x1", they are Wx1 (no parent), Wx11 and Wx12
        ' under Wx1, and Wx111 under Wx11. Later tests read some of these values back. J38 reads
        ' the top row's 3, 2, 10 and 50 as jiagongAge, fangongAge, solidNum and workAbility.
        ' zzbType 2, set only on the first sub-department, is what GetDelegateDept picks by type.
        Exec("insert into sb_Department (cDeptCode,cDeptName,cFeeType,cFaCode,iZhQA,iZhQB,iEmployeeQty,iLimit,zzbType) values " &
             "(@p0,@p1,'LB0001','',3,2,10,50,1),(@p0+'1',@p1+'1','LB0001',@p0,1,1,5,20,2),(@p0+'11',@p1+'11','LB0001',@p0+'1',1,1,2,9,1),(@p0+'2',@p1+'2','LB0001',@p0,1,1,3,9,1)",
             "W" & u, "车间" & u)
    End Sub

    ' Person code, name, department, duty, state (cPerFeature26), company and personal insurance base.
    Private Shared Sub AddPerson(ByVal code As String, ByVal name As String, ByVal dept As String, ByVal duty As String, ByVal state As Integer,
                                 Optional ByVal companyBase As Decimal = 0, Optional ByVal ownBase As Decimal = 0)
        ' cPerFeature27 stores "部门" plus the department code, which J39 reads back as bumenName.
        ' The fixed '139' comes back as employeeTelephone. The two bases go into cPerFeature38 and
        ' cPerFeature37, read back as 公司基数, companyJishu and employeeJishu.
        Exec("insert into sb_Person (cPerFeature1,cPerFeature2,cPerFeature28,cPerFeature27,cPerFeature29,cPerFeature26,cPerFeature49,cPerFeature13,cPerFeature38,cPerFeature37) " &
             "values (@p0,@p1,@p2,@p3,@p4,@p5,0,'139',@p6,@p7)", code, name, dept, "部门" & dept, duty, state, companyBase, ownBase)
    End Sub

    Private Shared Function Sheet(ByVal where As String, ByVal ParamArray values() As Object) As DataTable
        Dim dt As New DataTable
        Using da As New SqlDataAdapter("select * from 工资_辊线 where " & where & " order by 员工编号", g_Data.ConnectionString)
            For i As Integer = 0 To values.Length - 1
                da.SelectCommand.Parameters.AddWithValue("@p" & i, values(i))
            Next
            da.Fill(dt)
        End Using
        Return dt
    End Function

    <Fact>
    Public Sub J33_WorkshopAndManagerSheetsAreCreatedAndDeleted()
        ' Each test prepares the database through TestDb.Init before adding its own uniquely coded
        ' rows.
        TestDb.Init()
        ' u tags every code and name this test creates, and m picks the month. day1 is the first
        ' of that month, parsed from "yyyy-M-1". The sheets store 月 as that date, so the lookups
        ' below compare with day1.
        Dim u As String = Uniq(), w As String = "W" & u, m As String = Month(), day1 As Date = CDate(m & "-1")
        AddTree(u)
        AddPerson("A" & u, "甲" & u, w, "1", 1, 3000, 2000)
        ' B has state 0 and sits in a sub-department, yet still gets a workshop row. So the
        ' workshop sheet takes staff of state 0 as well as 1, from the whole tree under w.
        AddPerson("B" & u, "乙" & u, w & "1", "2", 0)
        AddPerson("C" & u, "丙" & u, w, "经理", 1)     ' a 主任/部长/经理 duty has no workshop sheet
        AddPerson("D" & u, "丁" & u, w, "1", 2)        ' state 2 (left) neither
        ' E is on no roster of W but booked work in W's sub-department within the period.
        Exec("insert into 记工表 (时间,车间,工序,员工编号,姓名,记工合计) values (@p0,@p1,@p1,@p2,@p3,2)", day1.AddDays(5), w & "1", "E" & u, "戊" & u)
        ' F's work is dated the first of the next month. With m = 2237-5, the period runs from 26
        ' April 08:00 to 25 May 23:59:59. 1 June is past its end, so F gets no row, while E's
        ' entry on 6 May falls inside.
        Exec("insert into 记工表 (时间,车间,工序,员工编号,姓名,记工合计) values (@p0,@p1,@p1,@p2,@p3,2)", day1.AddMonths(1), w & "1", "F" & u, "己" & u)

        ' creatGzBB returns the rows it created. A and B come from the roster and E from the work
        ' record, which gives 3.
        Dim created As DataTable = New ClsPay().creatGzBB(w, m)
        Assert.Equal(3, created.Rows.Count)
        Dim rows As DataTable = Sheet("车间=@p0 and 月=@p1", w, day1)
        ' For roster staff, 工序 is their own department. For E, it is the department the work was
        ' booked in. The expected order follows Sheet's ordering by 员工编号.
        Assert.Equal("A" & u & ":" & w & ":1|B" & u & ":" & w & "1:2|E" & u & ":" & w & "1:4",
                     String.Join("|", rows.Rows.Cast(Of DataRow).Select(Function(r) r("员工编号") & ":" & r("工序") & ":" & r("职务"))))
        ' Row 0 is A (ordered by code), whose company base of 3000 was stored through AddPerson.
        Assert.Equal(3000D, CDec(rows.Rows(0)("公司基数")))
        ' 满勤 is compared with the day count of the month of ModCommon.ShouldShowFinanceBeginDate,
        ' read after creatGzBB has run.
        Assert.Equal(CDec(Date.DaysInMonth(ModCommon.ShouldShowFinanceBeginDate.Year, ModCommon.ShouldShowFinanceBeginDate.Month)), CDec(rows.Rows(0)("满勤")))
        Assert.Equal(0D, CDec(rows.Rows(0)("生产工资")))
        ' Creating the sheet also writes one 工资_绩效表 row per sheet row.
        Assert.Equal("3", One("select count(*) from 工资_绩效表 where 车间=@p0 and 月=@p1", w, day1))

        Using cn As New SqlConnection(g_Data.ConnectionString)
            cn.Open()
            ' deleteGzBB works on the caller's command and transaction. Its deletions persist only
            ' because of the Commit below; disposing the transaction uncommitted would roll them
            ' back.
            Using tr As SqlTransaction = cn.BeginTransaction(), cmd As New SqlCommand("", cn, tr)
                Assert.True(New ClsPay().deleteGzBB(cmd, w, m & "-1"))
                tr.Commit()
            End Using
        End Using
        ' Both tables are empty for the workshop afterwards, so deleteGzBB clears the 工资_绩效表 rows
        ' too.
        Assert.Equal("0|0", One("select count(*) from 工资_辊线 where 车间=@p0", w) & "|" & One("select count(*) from 工资_绩效表 where 车间=@p0", w))

        ' Managers: everyone whose duty holds the code, in their own department; 005 staff only in 工资_绩效表.
        Dim duty As String = "Y" & u
        ' M's duty equals the code exactly. M gets a managers' sheet row in its own department w2
        ' rather than the workshop.
        AddPerson("M" & u, "经" & u, w & "2", duty, 1)
        ' N's duty holds the code among several entries, and N's department starts with 005.
        AddPerson("N" & u, "纪" & u, "005" & u, duty & ",3", 1)
        ' O has state 0, which the managers' sheet leaves out even though the workshop sheet took
        ' state 0 above.
        AddPerson("O" & u, "庚" & u, w, duty, 0)
        ' creatSuperGzBB takes the date as text plus the duty code, and returns the rows it put
        ' into 工资_辊线.
        Dim super As DataTable = New ClsPay().creatSuperGzBB(m & "-1", duty)
        Assert.Equal("M" & u, super.Rows.Cast(Of DataRow).Single()("员工编号"))
        Assert.Equal(w & "2", One("select 车间 from 工资_辊线 where 员工编号=@p0 and 月=@p1", "M" & u, day1))
        ' Both M and N are in 工资_绩效表, though only M reached 工资_辊线.
        Assert.Equal("2", One("select count(*) from 工资_绩效表 where 员工编号 in (@p0,@p1) and 月=@p2", "M" & u, "N" & u, day1))
        InTx(g_Data, Sub(cmd) Call New ClsPay().deleteSuperGzBB(cmd, m & "-1", duty))
        ' deleteSuperGzBB removes the same people from both tables.
        Assert.Equal("0|0", One("select count(*) from 工资_辊线 where 员工编号 in (@p0,@p1)", "M" & u, "N" & u) & "|" & One("select count(*) from 工资_绩效表 where 员工编号 in (@p0,@p1)", "M" & u, "N" & u))
    End Sub

    <Fact>
    Public Sub J34_WorkshopSheetIsFilledFromWorkQualityAndAppraisals()
        TestDb.Init()
        Dim u As String = Uniq(), w As String = "W" & u, m As String = Month(), day1 As Date = CDate(m & "-1")
        AddTree(u)
        AddPerson("A" & u, "甲" & u, w, "1", 1)
        AddPerson("B" & u, "乙" & u, w, "1", 1)
        ' A booked 12.5 work units and 3 pieces inside the period. These become 记工数 and 生产支数.
        Exec("insert into 记工表 (时间,车间,工序,员工编号,姓名,记工合计,支数) values (@p0,@p1,@p1,@p2,@p3,12.5,3)", day1.AddDays(3), w, "A" & u, "甲" & u)
        ' A quality record blames A for 2 reworked pieces with a fine of 30. It becomes 返工支数 2 and
        ' 返工罚款 30.
        Exec("insert into 质管 (版号,责任车间,输入部门,部门编号,责任人,出错支数,罚款,返工类别,返工日期,State) values (@p0,@p1,@p1,@p1,@p2,2,30,'1',@p3,0)", "B" & u, w, "A" & u, day1.AddDays(4))
        ' Three appraisals of A are added, of types 罚 (-50), 奖 (30) and 外 (99).
        For Each k As Object() In {New Object() {"罚" & u, -50}, New Object() {"奖" & u, 30}, New Object() {"外" & u, 99}}
            Exec("insert into 考核 (日期,考核类型,被考核人,被考核人编号,被考核人部门,奖罚) values (@p0,@p1,@p2,@p3,@p4,@p5)", day1.AddDays(4), k(0), "甲" & u, "A" & u, w, k(1))
        Next
        ' The setting lists item=type+type pairs separated by semicolons. 车间奖罚 sums the 罚 and 奖
        ' appraisals: -50 + 30 = -20. 工资系数 names a type with no appraisal, so it stays 1.
        Exec("insert into 工资考核对应表 (车间,工资考核对应项) values (@p0,@p1)", w, "车间奖罚=罚" & u & "+奖" & u & ";工资系数=无" & u)
        Dim pay As New ClsPay
        pay.creatGzBB(w, m)
        ' The sheet rows must exist first, so creatGzBB runs before showGzBB_ZhiBiao.
        ' importParameter returns the filled table.
        Dim tbl As DataTable = pay.importParameter(pay.showGzBB_ZhiBiao(w, m & "-1"), w, m)
        Dim a As DataRow = tbl.Select("员工编号='A" & u & "'").Single(), b As DataRow = tbl.Select("员工编号='B" & u & "'").Single()
        ' work, quality, appraisals mapped by the workshop's setting (type 外 is not mapped); with no appraisal
        ' of its types the coefficient is 1, any other item 0
        Assert.Equal("12.5|3|2|30|-20|1", String.Join("|", {"记工数", "生产支数", "返工支数", "返工罚款", "车间奖罚", "工资系数"}.Select(Function(c) CDec(a(c)).ToString("0.##"))))
        ' B has no work, quality or appraisal rows, so B shows the defaults: zeros and a
        ' coefficient of 1.
        Assert.Equal("0|0|0|1", String.Join("|", {"记工数", "返工支数", "车间奖罚", "工资系数"}.Select(Function(c) CDec(b(c)).ToString("0.##"))))
    End Sub

    <Fact>
    Public Sub J34_ManagersSheetIsFilledFromBonusAppraisalsAndFormulas()
        TestDb.Init()
        Dim u As String = Uniq(), w As String = "W" & u, m As String = Month(), riqi As String = m & "-1", day1 As Date = CDate(riqi)
        ' The managers' sheet reads the settings of 工资考核对应表 '管理干部' and the formulas of '车间主任' (the same for every run).
        If One("select count(*) from 工资考核对应表 where 车间='管理干部'") = "0" Then Exec("insert into 工资考核对应表 (车间,工资考核对应项) values ('管理干部','车间奖罚=管理罚+管理奖')")
        ' For 车间主任, 非生产工资 is 车间奖罚 + 补助, and 补助 is the constant 100. The expected 70 in the
        ' assertion comes from these.
        For Each f As String() In {New String() {"非生产工资", "车间奖罚+补助"}, New String() {"补助", "100"}}
            If One("select count(*) from 工资项目公式表 where 车间='车间主任' and 工资项目=@p0", f(0)) = "0" Then Exec("insert into 工资项目公式表 (车间,工资项目,项目公式) values ('车间主任',@p0,@p1)", f(0), f(1))
        Next
        ' The bonus rows below match this department by its name 机加, not by its code.
        Exec("insert into sb_Department (cDeptCode,cDeptName,cFeeType,cFaCode) values (@p0,'机加','LB0001','')", w)
        AddPerson("M" & u, "经" & u, w, "3" & u, 1)
        ' daily output bonus of the workshop (by name) within the pay period (26th 08:30 to 26th 08:29:59)
        Exec("insert into 生产_车间存活表 (日期,车间,存活数,目标,目标完成率) values (@p0,'机加',250,160,1),(@p1,'机加',250,170,1),(@p2,'机加',250,999,1)", day1.AddDays(2), day1.AddDays(3), day1.AddDays(26))
        ' 管理罚 and 管理奖 are mapped into 车间奖罚 (-50 + 20 = -30). 其他 is not mapped, so its 99 is
        ' ignored.
        For Each k As Object() In {New Object() {"管理罚", -50}, New Object() {"管理奖", 20}, New Object() {"其他", 99}}
            Exec("insert into 考核 (日期,考核类型,被考核人,被考核人编号,被考核人部门,奖罚) values (@p0,@p1,@p2,@p3,@p4,@p5)", day1.AddDays(4), k(0), "经" & u, "M" & u, w, k(1))
        Next
        Dim pay As New ClsPay
        pay.creatSuperGzBB(riqi, "3" & u)
        Dim tbl As DataTable = pay.showSuperGzBB(riqi, "3" & u)
        ' This overload takes only the date. The test reads tbl afterwards, so importParameter
        ' fills the table it is given in place.
        pay.importParameter(tbl, riqi)
        Dim r As DataRow = tbl.Rows.Cast(Of DataRow).Single()
        ' 生产工资 (160-150)*2+40 + (170-150)*2+40 = 140; 车间奖罚 -50+20; 非生产工资 -30+100; 应发工资 140+70
        Assert.Equal("140|-30|100|70|210", String.Join("|", {"生产工资", "车间奖罚", "补助", "非生产工资", "应发工资"}.Select(Function(c) CDec(r(c)).ToString("0"))))
    End Sub

    <Fact>
    Public Sub J34_FormulasRunInDependencyOrder()
        TestDb.Init()
        Dim u As String = Uniq(), w As String = "W" & u, m As String = Month()
        AddTree(u)
        AddPerson("A" & u, "甲" & u, w, "1", 1)
        AddPerson("B" & u, "乙" & u, w & "1", "1", 1)
        ' The workshop and its sub-department w1 each get their own 工资定额 formula (300*2 and
        ' 100+5). The other formulas are set on the workshop only. 应发工资 has the formula "1", and
        ' 其它工资 refers to itself.
        For Each f As String() In {New String() {w, "工资定额", "300*2"}, New String() {w & "1", "工资定额", "100+5"}, New String() {w, "非生产工资", "车间奖罚+补助"},
                                   New String() {w, "补助", "200"}, New String() {w, "生产工资", "记工数*80"}, New String() {w, "应发工资", "1"}, New String() {w, "其它工资", "其它工资+1"}}
            Exec("insert into 工资项目公式表 (车间,工资项目,项目公式) values (@p0,@p1,@p2)", f(0), f(1), f(2))
        Next
        Dim pay As New ClsPay
        pay.creatGzBB(w, m)
        Dim tbl As DataTable = pay.showGzBB_ZhiBiao(w, m & "-1")
        Dim a As DataRow = tbl.Select("员工编号='A" & u & "'").Single(), b As DataRow = tbl.Select("员工编号='B" & u & "'").Single()
        ' Only A gets inputs. B keeps the values the sheet was shown with.
        a("记工数") = 12.5 : a("车间奖罚") = -20 : a("其它工资") = 5
        pay.useFormula(tbl, w)
        ' 工资定额 through the calculator, a sub-department's own formula for its rows; then 生产工资 12.5*80,
        ' 非生产工资 -20+200 and 应发工资, always 生产工资+非生产工资 whatever its own formula says
        Assert.Equal("600|105", CDec(a("工资定额")).ToString("0") & "|" & CDec(b("工资定额")).ToString("0"))
        Assert.Equal("1000|180|1180", String.Join("|", {"生产工资", "非生产工资", "应发工资"}.Select(Function(c) CDec(a(c)).ToString("0"))))
        ' B sits in w1, which has a formula only for 工资定额. B still gets 补助 200 and 非生产工资 200, so
        ' the workshop's formulas apply to the sub-department's rows where it has none of its own.
        Assert.Equal("0|200|200", String.Join("|", {"生产工资", "非生产工资", "应发工资"}.Select(Function(c) CDec(b(c)).ToString("0"))))
        ' an item in its own formula is no dependency: it is worked out once from the value it had
        Assert.Equal("6|1", CDec(a("其它工资")).ToString("0") & "|" & CDec(b("其它工资")).ToString("0"))
        ' useFormula removes its helper column 临时应发工资 before returning.
        Assert.False(tbl.Columns.Contains("临时应发工资"))
    End Sub

    <Fact>
    Public Sub J34_MachiningBonusFollowsTheHeadcountTiers()
        TestDb.Init()
        ' d0 is a random date from 1990 onward, in steps of three days. This keeps these rows
        ' apart from rows left by other runs.
        Dim d0 As Date = New Date(1990, 1, 1).AddDays(New Random(Guid.NewGuid().GetHashCode()).Next(9000) * 3)
        ' (车间, 存活数, 目标 with 目标完成率 1, expected 当日生产工资)
        Dim cases As Object(,) = {{"机加", 250, 160, 60}, {"机加", 250, 149, 0}, {"机加", 160, 150, 60}, {"机加", 120, 135, 50},
                                  {"片线", 350, 160, 70}, {"生产", 450, 150, 70}, {"生产", 450, 130, 60}, {"生产", 450, 110, 0}, {"其他", 999, 999, 0}}
        ' Each case is stored one second after the previous one. Sorting by 日期 then returns the
        ' results in case order, all within the one-minute window.
        For i As Integer = 0 To cases.GetLength(0) - 1
            Exec("insert into 生产_车间存活表 (日期,车间,存活数,目标,目标完成率) values (@p0,@p1,@p2,@p3,1)", d0.AddSeconds(i), cases(i, 0), cases(i, 1), cases(i, 2))
        Next
        Dim t As DataTable = New ClsPay().queryGZ_GLSC(d0.ToString("yyyy-MM-dd HH:mm:ss"), d0.AddMinutes(1).ToString("yyyy-MM-dd HH:mm:ss"))
        Dim got As String = String.Join(",", t.Select("", "日期").Select(Function(r) CStr(r("当日生产工资"))))
        ' Each result sits in the same position as its case. A target of 149 gives 0, as does a
        ' workshop outside the listed kinds.
        Assert.Equal("60,0,60,50,70,70,60,0,0", got)

        ' 电镀 compares with the day before: the first date with the day before the range, and a day after a day without a row gets nothing
        For Each k As Integer() In {New Integer() {1, 100}, New Integer() {2, 130}, New Integer() {4, 120}}
            Exec("insert into 生产_车间存活表 (日期,车间,存活数,目标,目标完成率) values (@p0,'电镀',100,@p1,1)", d0.AddDays(k(0)), k(1))
        Next
        ' The range covers days 2 to 4. Day 2 is compared with day 1 (130 against 100), and day 4
        ' has no day-3 row. That gives the "100,0" below.
        t = New ClsPay().queryGZ_GLSC(d0.AddDays(2).ToString("yyyy-MM-dd HH:mm:ss"), d0.AddDays(4).ToString("yyyy-MM-dd HH:mm:ss"))
        Assert.Equal("100,0", String.Join(",", t.Select("", "日期").Select(Function(r) CStr(r("当日生产工资")))))
    End Sub

    <Fact>
    Public Sub J35_SheetIsSubmittedApprovedAndReopened()
        TestDb.Init()
        Dim u As String = Uniq(), w As String = "W" & u, m As String = Month(), riqi As String = m & "-1"
        AddTree(u)
        AddPerson("A" & u, "甲" & u, w, "1" & u, 1)
        AddPerson("M" & u, "经" & u, w, "3" & u, 1)
        ' EmpDuty entries map the two duty codes to names, which showGzBB and showSuperGzBB show
        ' in place of the codes.
        Exec("insert into sb_NormalType (cType,cCode,cText) values ('EmpDuty',@p0,@p1),('EmpDuty',@p2,@p3)", "1" & u, "工人" & u, "3" & u, "经理" & u)
        Dim pay As New ClsPay
        pay.creatGzBB(w, m)
        ' showGzBB lists submitted rows only, so it is empty right after creation.
        Assert.Equal(0, pay.showGzBB(w, riqi).Rows.Count)        ' nothing submitted yet

        ' The workshop sheet holds A only (a duty with 3 or 9 is a manager's); submitting marks its rows.
        Dim ws As DataTable = pay.showGzBB_ZhiBiao(w, riqi)
        Assert.Equal("A" & u, ws.Rows.Cast(Of DataRow).Single()("员工编号"))
        ' referGzBB marks the workshop rows as submitted. After this, showGzBB returns A.
        Assert.True(pay.referGzBB(ws, w, riqi))
        Dim shown As DataRow = pay.showGzBB(w, riqi).Rows.Cast(Of DataRow).Single()
        ' The shown row carries the duty name and the workshop's name rather than their codes.
        Assert.Equal("工人" & u & "|车间" & u, shown("职务") & "|" & shown("车间"))
        ' auditingGzBB sets 经理审核 on the rows it is given.
        Assert.True(pay.auditingGzBB(ws, w, riqi))
        Assert.Equal("1|1", One("select 提交 from 工资_辊线 where 员工编号=@p0", "A" & u) & "|" & One("select 经理审核 from 工资_辊线 where 员工编号=@p0", "A" & u))
        ' Finance approves the sheet as shown (names looked up): saved by the row's key.
        Assert.True(pay.auditingGzBB_F(pay.showGzBB(w, riqi), New ArrayList From {w}, riqi))
        Assert.Equal("1", One("select 财务审核 from 工资_辊线 where 员工编号=@p0", "A" & u))

        ' Managers' sheet: duty names through HD_fn_GetDutyNames; submit and approve by month.
        Dim sup As DataTable = pay.showSuperGzBB(riqi, "3" & u)
        Assert.Equal("经理" & u, sup.Rows.Cast(Of DataRow).Single()("职务"))
        ' The overload without a workshop submits the managers' rows by month.
        Assert.True(pay.referGzBB(sup, riqi))
        ' The managers' rows are approved with "高层管理" in the workshop argument.
        Assert.True(pay.auditingGzBB(sup, "高层管理", riqi))
        Assert.Equal("1|1", One("select 提交 from 工资_辊线 where 员工编号=@p0", "M" & u) & "|" & One("select 经理审核 from 工资_辊线 where 员工编号=@p0", "M" & u))

        ' Reopen: the workshop rows as shown are written back through updateDataset, the managers' by id.
        Assert.True(pay.rereferGzBb(pay.showGzBB(w, riqi), w, riqi))
        Assert.True(pay.rereferGzBb(pay.showSuperGzBB(riqi, "3" & u), New ArrayList From {w}, riqi))
        ' Both rows of w (A, and M, who is in w) are back to unsubmitted and unapproved, with 提交时间
        ' empty.
        Assert.Equal("0|0||0|0|", String.Join("|", Sheet("车间=@p0", w).Rows.Cast(Of DataRow).Select(Function(r) r("提交") & "|" & r("经理审核") & "|" & r("提交时间"))))

        ' Supervisors of workshops
        Using cn As New SqlConnection(g_Data.ConnectionString)
            cn.Open()
            ' setChejians takes a command on an open connection with no transaction.
            Dim cmd As New SqlCommand("", cn)
            Assert.True(pay.setChejians(cmd, "R" & u, "主管" & u, w))
            ' The second call for the same code replaces the workshop list. The lookup below still
            ' reads the first 负责人 name.
            Assert.True(pay.setChejians(cmd, "R" & u, "别人", w & "," & w & "1"))
        End Using
        Assert.Equal(w & "," & w & "1", pay.getChejians("R" & u))
        Assert.Equal("主管" & u, One("select 负责人 from 工资车间设定表 where 负责人编号=@p0", "R" & u))
        ' An unknown code gives an empty string.
        Assert.Equal("", pay.getChejians("X" & u))
    End Sub
    <Fact>
    Public Sub J36_CommissionAndArrears()
        TestDb.Init()
        Dim u As String = Uniq(), li As String = "李" & u, wang As String = "王" & u, r As New Random(Guid.NewGuid().GetHashCode())
        ' s is the first of a random month. e is 20 days later at 23:00, so times on that last day
        ' up to 23:00 are inside the range.
        Dim s As Date = New Date(2100 + r.Next(800), 1 + r.Next(12), 1), e As Date = s.AddDays(20).AddHours(23)
        ' 回款表.客户名称 holds the customer's id: the customer ruled here is named by a number too.
        Dim kh As String = CStr(100000000 + r.Next(800000000)), other As Integer = r.Next(100000000)
        Exec("insert into 权限_客户管理表 (客户名称) values (@p0)", kh)
        Dim khId As String = One("select max(id) from 权限_客户管理表 where 客户名称=@p0", kh)
        ' This is li's rule for this one customer: 2% on amounts from 0 to 5000.
        Exec("insert into 工资业务提成规则表 (业务员,客户名称,客户编号,下限,上限,百分比) values (@p0,@p1,@p2,0,5000,2)", li, kh, khId)
        ' wang gets a general commission band of 0 to 20000 at 1%. The next row adds a penalty
        ' band of 0 to 1000 at 5%.
        Exec("insert into 工资业务提成规则表 (业务员,客户名称,下限,上限,百分比) values (@p0,'',0,20000,1)", wang)
        Exec("insert into 工资业务欠款罚款规则表 (业务员,客户名称,下限,上限,百分比) values (@p0,'',0,1000,5)", wang)
        ' li's collections are 3000 from kh, 7000 and 100 from another customer, and 9 dated
        ' exactly at s. The 9 is left out of every total below, and the 100 at 01:00 on the last
        ' day is kept.
        For Each h As Object() In {New Object() {li, kh, 3000, s.AddDays(2)}, New Object() {li, other, 7000, s.AddDays(3)}, New Object() {li, other, 100, e.Date.AddHours(1)},
                                   New Object() {wang, other, 200, s.AddDays(4)}, New Object() {li, other, 9, s}}
            Exec("insert into 回款表 (业务员,客户名称,回款金额,回款日期) values (@p0,@p1,@p2,@p3)", h)
        Next
        Exec("insert into 财务表 (版号,业务员,总价,输入日期) values (@p0,@p1,1000,@p2)", "B" & u, li, s.AddDays(1))
        ' 赵 has only a discount, and no fees or collections.
        Exec("insert into 优惠表 (业务员,优惠金额,优惠日期,State) values (@p0,50,@p1,0),(@p2,30,@p1,0)", li, s.AddDays(1), "赵" & u)
        Dim pay As New ClsPay

        ' Customer first: 3000 at the customer's 2%; the other 7100 at the general rate, none here: 1.
        Dim funds As DataTable = pay.SearchReturnFunds(s, e)
        ' The 3000 from kh at 2% gives 60. The other 7000 + 100 have no general rule for li, so
        ' they are counted at rate 1.
        Assert.Equal(60 + 7100, pay.getMoney(funds, li), 3)
        Assert.Equal(0.0, pay.getMoney(funds, "无" & u))
        ' a value on the top band's upper bound is in no band and gives rate 1; state 1 reads the penalty rules
        Assert.Equal("0.01|1|0.05|1", ClsPay.executeRegular(wang, 500) & "|" & ClsPay.executeRegular(wang, 20000) & "|" &
                     ClsPay.executeRegular(wang, 500, 1) & "|" & ClsPay.executeRegular(wang, 1500, 1))
        ' This overload takes a customer and returns that customer's rate for li.
        Assert.Equal(0.02F, ClsPay.executeRegular(li, kh, 3000))

        ' Arrears = fees - collections - discounts; collections only of a salesperson still get a row.
        Dim all As DataTable = pay.Searchywy(s, e)
        Dim rowLi As DataRow = all.Select("业务员='" & li & "'").Single()
        ' Arrears are 1000 - 10100 - 50 = -9150.
        Assert.Equal("1000|10100|50|-9150", CDec(rowLi("本月版费")).ToString("0") & "|" & rowLi("回款金额") & "|" & rowLi("优惠金额") & "|" & rowLi("欠款"))
        ' wang has no fees and no discounts: 0 - 200 - 0 = -200.
        Assert.Equal("-200", CStr(all.Select("业务员='" & wang & "'").Single()("欠款")))
        ' 赵, with only a discount, gets no row.
        Assert.Empty(all.Select("业务员='赵" & u & "'"))
        ' for one salesperson too, collections run to the end time
        Assert.Equal("10100", CStr(pay.Searchywy(li, s, e).Rows(0)("回款金额")))

        ' mergeTbl makes one row per listed salesperson, filling each column from whichever table
        ' holds that person. li's commission is 60 + 7100 = 7160. 欠款 comes only from the penalty
        ' table, which was asked for wang alone.
        Dim merged As DataTable = ClsPay.mergeTbl(New ArrayList From {li, wang}, pay.getBanFee(New ArrayList From {li}, s, e), pay.getYouHui(New ArrayList From {li}, s, e),
                                                  pay.getFunds(New ArrayList From {li}, s, e), pay.getPenalty(New ArrayList From {wang}, s, e))
        Assert.Equal("1000|50|10100|7160|", String.Join("|", {"版费", "优惠", "回款金额", "回款提成", "欠款"}.Select(Function(c) If(IsDBNull(merged.Rows(0)(c)), "", Math.Round(CDbl(merged.Rows(0)(c)), 2).ToString()))))
        Assert.Equal("||||-200", String.Join("|", {"版费", "优惠", "回款金额", "回款提成", "欠款"}.Select(Function(c) CStr(If(IsDBNull(merged.Rows(1)(c)), "", merged.Rows(1)(c))))))
        ' An empty list of salespeople gives Nothing.
        Assert.Null(ClsPay.mergeTbl(New ArrayList, funds, funds, funds, funds))
    End Sub

    <Fact>
    Public Sub J36_SalesSheetTakesTheArrearsPenaltyOfTheSalesperson()
        TestDb.Init()
        ' The department code starts with 005, like the one that held N in J33.
        Dim u As String = Uniq(), s As String = "005" & u, m As String = Month(), sun As String = "孙" & u
        Exec("insert into sb_Department (cDeptCode,cDeptName,cFeeType,cFaCode) values (@p0,@p1,'LB0001','')", s, "销售" & u)
        AddPerson("S" & u, sun, s, "1", 1)
        ' The salesperson's penalty band is 0 to 5000 at 2%.
        Exec("insert into 工资业务欠款罚款规则表 (业务员,客户名称,下限,上限,百分比) values (@p0,'',0,5000,2)", sun)
        ' The finance record is dated the 10th, inside the period, and has a total of 1950.
        InTx(g_Data, Sub(cmd) Call New ClsFinance().AddCW(cmd, New ClsFinance.CW With {.bh = Key("FS"), .djrq = CDate(m & "-10"), .srrq = CDate(m & "-10"), .khmc = "1", .ywy = sun, .jgzs = 1, .bc = 50, .zc = 30, .zj = 1950}))
        Dim pay As New ClsPay
        pay.creatGzBB(s, m)
        Dim row As DataRow = pay.importParameter(pay.showGzBB_ZhiBiao(s, m & "-1"), s, m).Rows.Cast(Of DataRow).Single()
        ' 1950 owed, at the salesperson's 2 %
        Assert.Equal("1950|39", CDec(row("欠款")).ToString("0.##") & "|" & CDec(row("欠款罚款")).ToString("0.##"))
    End Sub

    <Fact>
    Public Sub J36_GeneralRuleTakesTheBandOfAllCollections()
        TestDb.Init()
        Dim u As String = Uniq(), zhou As String = "周" & u, r As New Random(Guid.NewGuid().GetHashCode())
        Dim s As Date = New Date(2100 + r.Next(800), 1 + r.Next(12), 1), e As Date = s.AddDays(20)
        Exec("insert into 权限_客户管理表 (客户名称) values (@p0)", "客户" & u)
        Dim khId As String = One("select max(id) from 权限_客户管理表 where 客户名称=@p0", "客户" & u)
        ' Two general bands are set: 0 to 5000 at 1%, and 5000 to 50000 at 3%.
        Exec("insert into 工资业务提成规则表 (业务员,客户名称,下限,上限,百分比) values (@p0,'',0,5000,1),(@p0,'',5000,50000,3)", zhou)
        ' The second collection names khId + 1, a different customer id, so the money comes from
        ' two customers.
        Exec("insert into 回款表 (业务员,客户名称,回款金额,回款日期) values (@p0,@p1,4000,@p2),(@p0,@p3,2000,@p2)", zhou, khId, s.AddDays(2), CStr(CInt(khId) + 1))
        ' Rules with no customer only: 4000 + 2000 from two customers fall together in the 5000-50000 band, at 3%.
        Dim funds As DataTable = New ClsPay().getFunds(New ArrayList From {zhou}, s, e)
        Assert.Equal(6000.0, funds.Rows(0)("回款金额"))
        ' 6000 × 0.03 = 180. The band is chosen on the combined sum, not per customer at 1%.
        Assert.Equal(180.0, CDbl(funds.Rows(0)("回款提成")), 3)
        ' A band includes its lower bound: 5000 is at 3%, not the whole amount.
        Assert.Equal(0.03F, ClsPay.executeRegular(zhou, 5000))
    End Sub

    <Fact>
    Public Sub J37_AppraisalsAreRecordedSummedAndFoundBySupervisor()
        TestDb.Init()
        Dim u As String = Uniq(), w As String = "W" & u, m As String = Month(), d As Date = CDate(m & "-1").AddDays(3)
        AddTree(u)
        Dim f As New ClsFileMannage
        ' Five appraisals fall on day d, all with the number K plus u. 甲 gets -50 and 20, and 乙
        ' gets 10, all in w. 丙 is in w2 and 丁 in w1.
        For Each k As Object() In {New Object() {"罚", "甲", -50, w}, New Object() {"奖", "甲", 20, w}, New Object() {"奖", "乙", 10, w}, New Object() {"奖", "丙", 5, w & "2"}, New Object() {"奖", "丁", 7, w & "1"}}
            f.AddKH(New ClsFileMannage.kh With {.rq = d, .khlx = k(0) & u, .khzy = "摘要", .bkhren = k(1) & u, .jf = CStr(k(2)), .khNumber = k(1) & "号" & u, .khDept = k(3), .khGx = k(3), .khRol = "工", .number = "K" & u})
        Next
        Dim sums As DataTable = f.SearchKaoHeGBperson(d.AddDays(-1), d.AddDays(1), w)
        ' The sums cover w itself only, not its sub-departments: 甲 -50 + 20 = -30, and 乙 10.
        Assert.Equal("乙" & u & ":10|甲" & u & ":-30", String.Join("|", sums.Select().OrderBy(Function(r) CStr(r("被考核人")), StringComparer.Ordinal).Select(Function(r) r("被考核人") & ":" & CDec(r("奖罚")).ToString("0"))))
        Assert.Empty(f.SearchKaoHeGBperson(d, d.AddDays(1), w).Rows.Cast(Of DataRow))   ' the start is excluded
        Assert.Equal(5, f.SearchKH(d, "总经理").Select("被考核人 like '%" & u & "'").Length)   ' the whole day

        ' computePerformance keeps one row per type and person, so 甲's 奖 and 罚 stay apart.
        Dim perf As DataTable = New ClsPerformance().computePerformance(d.AddDays(-1), d.AddDays(1), w)
        Assert.Equal("奖" & u & "/乙" & u & "/10|奖" & u & "/甲" & u & "/20|罚" & u & "/甲" & u & "/-50",
                     String.Join("|", perf.Select().OrderBy(Function(r) r("考核类型") & "/" & r("被考核人"), StringComparer.Ordinal).Select(Function(r) r("考核类型") & "/" & r("被考核人") & "/" & r("奖罚汇总"))))
        ' Every appraisal it returned is in w, so the first row shows w.
        Assert.Equal(w, perf.Rows(0)("被考核人部门"))
        Assert.Empty(f.khR("员工").Rows.Cast(Of DataRow))   ' a role that appraises no one is offered no one

        ' A supervisor sees the appraisals of the workshops set for him in 工资车间设定表.
        Dim keep As String = ModCommonVariable.g_CurrentPersonID
        Try
            ModCommonVariable.g_CurrentPersonID = "主管" & u
            ' The supervisor looks after w and w2. 丙 in w2 shows up, but 丁 in w1 does not.
            Exec("insert into 工资车间设定表 (负责人编号,负责人,负责车间) values (@p0,@p1,@p2)", "R" & u, "主管" & u, w & "," & w & "2")
            Dim seen As DataTable = f.SearchKH(d.AddDays(-1), d.AddDays(1), "车间主任")
            Assert.Equal("丙" & u & ",乙" & u & ",甲" & u & ",甲" & u, String.Join(",", seen.Select().OrderBy(Function(r) CStr(r("被考核人")), StringComparer.Ordinal).Select(Function(r) CStr(r("被考核人")))))
            Dim id As String = CStr(seen.Select("被考核人='丙" & u & "'")(0)("id"))
            ' khdelev takes the record id and a number. The test expects True with K plus u, and
            ' then False with another number.
            Assert.True(f.khdelev(id, "K" & u))
            Assert.False(f.khdelev(id, "X" & u))
        Finally
            ModCommonVariable.g_CurrentPersonID = keep
        End Try
    End Sub

    <Fact>
    Public Sub J38_DepartmentTreeAndNames()
        TestDb.Init()
        Dim u As String = Uniq(), w As String = "W" & u
        AddTree(u)
        ' The workshop itself is not in the list. iLevel counts the depth below it: 1 for w1 and
        ' w2, and 2 for w11.
        Dim subs As DataTable = ClsEmployee.getAllSubBumenByNum(w)
        Assert.Equal(w & "1:1|" & w & "11:2|" & w & "2:1", String.Join("|", subs.Select("", "cDeptCode").Select(Function(r) r("cDeptCode") & ":" & r("iLevel"))))
        ' The codes come back quoted, joined by commas, and include the workshop itself.
        Assert.Equal({"'" & w & "'", "'" & w & "1'", "'" & w & "11'", "'" & w & "2'"}, New ClsPay().getallChejians(w).Split(","c).OrderBy(Function(x) x, StringComparer.Ordinal).ToArray())
        ' This version leaves the workshop out and returns each sub-department once.
        Assert.Equal({w & "1", w & "11", w & "2"}, New ClsPay().getAllChejiansByNum(w).Select(Function(x) x.departmentNum).OrderBy(Function(x) x, StringComparer.Ordinal).ToArray())   ' each once
        Assert.Empty(ClsEmployee.getAllSubBumenByNum(w & "11").Rows.Cast(Of DataRow))
        ' a department listed as its own parent is not its own child
        Exec("insert into sb_Department (cDeptCode,cDeptName,cFeeType,cFaCode) values (@p0,'环','LB0001',@p0)", "Q" & u)
        ' A department whose parent is itself does not appear among its own children.
        Assert.Empty(ClsEmployee.getAllSubBumenByNum("Q" & u).Rows.Cast(Of DataRow))

        Dim dep As ClsEmployee = ClsEmployee.getBumenByNumI(w)
        ' The top department has an empty cFaCode, so departmentParentNum is empty.
        Assert.Equal("车间" & u & "|3|2|10|50|", dep.departmentName & "|" & dep.jiagongAge & "|" & dep.fangongAge & "|" & dep.solidNum & "|" & dep.workAbility & "|" & dep.departmentParentNum)
        Using cn As New SqlConnection(g_Data.ConnectionString)
            cn.Open()
            Assert.Equal(w, ClsEmployee.getBumenByNumI(New SqlCommand("", cn), w & "1").departmentParentNum)
        End Using
        Assert.Equal("车间" & u & "1", ClsEmployee.getBumenNameByNum(w & "1"))
        Exec("insert into sb_Department (cDeptCode,cDeptName,cFeeType,cFaCode) values (@p0,'费用','LB0005',@p1)", w & "9", w)
        ' A department of fee type LB0005 gives an empty name.
        Assert.Equal("", ClsEmployee.getBumenNameByNum(w & "9"))          ' fee type LB0005 is no workshop

        Dim names As String = "车间" & u & ",车间" & u & "2"
        ' Three classes turn the same code list into the same comma-joined names, in the order the
        ' codes were given.
        Assert.Equal(names, ClsBan.getDefInstance().getDepCNName(w & "," & w & "2"))
        Assert.Equal(names, New ClsBanGunWei().getDepCNName(w & "," & w & "2"))
        Assert.Equal(names, New ClsJiHua().getDepCNName(w & "," & w & "2"))

        ' departments looked after: all below, or those of one type
        Assert.Equal("车间" & u & "1,车间" & u & "11,车间" & u & "2,费用", ClsEmployee.GetDelegateDept(w, ""))
        ' Type "2" matches only w1, the one sub-department AddTree gives zzbType 2.
        Assert.Equal("车间" & u & "1", ClsEmployee.GetDelegateDept(w, "2"))
        ' w2 has no children, so the list is empty.
        Assert.Equal("", ClsEmployee.GetDelegateDept(w & "2", ""))
    End Sub

    <Fact>
    Public Sub J39_EmployeesOfADepartment()
        TestDb.Init()
        Dim u As String = Uniq(), w As String = "W" & u
        AddTree(u)
        AddPerson("A" & u, "甲" & u, w, "1", 1, 3000, 2000)
        ' B has state 1 in w11, C has state 0 in w1, and D has state 2 (left) in w.
        AddPerson("B" & u, "乙" & u, w & "11", "2", 1)
        AddPerson("C" & u, "丙" & u, w & "1", "2", 0)
        AddPerson("D" & u, "丁" & u, w, "1", 2)
        Assert.Equal("甲" & u, ClsEmployee.getRenByNum("A" & u))
        ' everyone of the department and below, once; the numbers of those serving
        Assert.Equal("A,B,C,D", String.Join(",", New ClsPay().getAllRenYuans(w).Select(Function(x) x.employeeNum.Substring(0, 1)).OrderBy(Function(x) x)))
        ' Only serving staff are returned: A and B. C (state 0) and D (state 2) are left out.
        Assert.Equal({"A" & u, "B" & u}, New ClsPayRenYuan().getRenYuansNum(w).OrderBy(Function(x) x, StringComparer.Ordinal).ToArray())
        Assert.Equal("A" & u, ClsEmployee.getNumByRen("甲" & u))
        Assert.Equal("", ClsEmployee.getRenByNum("X" & u))

        ' serving staff (state 1) of the department and everything below it
        Dim staff As ClsRenInformation() = ClsEmployee.getEmployeeInforBychejianName(w)
        ' B, two levels down in w11, is included with its own department name.
        Assert.Equal("A" & u & ":甲" & u & ":" & w & ":部门" & w & ":1:1|B" & u & ":乙" & u & ":" & w & "11:部门" & w & "11:2:1",
                     String.Join("|", staff.OrderBy(Function(x) x.employeeNum).Select(Function(x) x.employeeNum & ":" & x.employeeName & ":" & x.bumenNum & ":" & x.bumenName & ":" & x.employeeZhiWu & ":" & x.employeeState)))

        ' the listed departments only; ClsPayRenYuan keeps states 0 and 1, ClsPay every state
        Dim pay As ClsRenInformation() = New ClsPay().getEmployeeInforByCheJianBianH(w & "," & w & "1")
        Assert.Equal("A,C,D", String.Join(",", pay.Select(Function(x) x.employeeNum.Substring(0, 1)).OrderBy(Function(x) x)))
        Dim a As ClsRenInformation = pay.Single(Function(x) x.employeeNum = "A" & u)
        ' The bases and telephone come from the person fields AddPerson filled.
        Assert.Equal("3000|2000|139", a.companyJishu & "|" & a.employeeJishu & "|" & a.employeeTelephone)
        ' ClsPayRenYuan drops D, whose state is 2.
        Assert.Equal("A,C", String.Join(",", New ClsPayRenYuan().getEmployeeInforByCheJianBianH(w & "," & w & "1").Select(Function(x) x.employeeNum.Substring(0, 1)).OrderBy(Function(x) x)))
        ' The two getEmployeeS versions differ in the same way: 3 rows against 2.
        Assert.Equal(3, New ClsPay().getEmployeeS(w & "," & w & "1").Rows.Count)
        Assert.Equal(2, New ClsPayRenYuan().getEmployeeS(w & "," & w & "1").Rows.Count)
    End Sub

    <Fact>
    Public Sub J40_CustomerIsAddedEditedListedAndDeleted()
        TestDb.Init()
        Dim u As String = Uniq(), cm As ClsClientManage = ClsClientManage.getDefInstance()
        Exec("insert into sb_Department (cDeptCode,cDeptName,cFeeType,cFaCode) values (@p0,'市场部','LB0001','')", "S" & u)
        ' The shipping times are stored as one string with "/" between days. GetFHTime later
        ' splits it.
        Dim c As New ClsClientManage.StructClientManageType With {.cName = "客户" & u, .cAddress = "地址", .firstTime = "2020-01-02", .dept = "S" & u, .man = "李四",
            .ywyid = "Y" & u, .fhTime = "周一/周四", .clientType = "1", .banfei = "5000", .wj = "150", .clientZzbType = "zzb"}
        ' Called with "lq", AppendUserAndEditUser adds a new customer. The id is then found by
        ' name.
        Assert.True(cm.AppendUserAndEditUser(c, "lq"))
        Dim id As String = ClsEmployee.getKehuNumByName("客户" & u)
        Assert.Equal("客户" & u, ClsEmployee.getKehuNameByNum(id))

        cm.ClientManageGetOne(id)
        Assert.Equal("地址|李四|Y" & u & "|5000|150|zzb", cm.type1.cAddress & "|" & cm.type1.man & "|" & cm.type1.ywyid & "|" & cm.type1.banfei & "|" & cm.type1.wj & "|" & cm.type1.clientZzbType)
        ' The stored "周一/周四" comes back split on "/".
        Assert.Equal({"周一", "周四"}, cm.GetFHTime(id))

        ' Setting c.id to the found id makes the "xg" call below update that customer rather than
        ' add another.
        c.id = CInt(id) : c.cAddress = "新地址" : c.banfei = "8000"
        Assert.True(cm.AppendUserAndEditUser(c, "xg"))
        ' The salesperson's list holds a single row, so the edit did not add a second customer.
        ' 隶属部门 shows the department's name rather than its code.
        Dim listed As DataRow = cm.ClientManageList("Y" & u).Tables(0).Rows.Cast(Of DataRow).Single()
        Assert.Equal("市场部|新地址|8000", listed("隶属部门") & "|" & listed("公司地址") & "|" & listed("版费额度"))
        ' Deleting returns -1 when the customer was removed, and 0 when there was nothing left to
        ' delete.
        Assert.Equal(-1, cm.ClientManageDelete(id))
        Assert.Equal("", ClsEmployee.getKehuNameByNum(id))
        Assert.Equal(0, cm.ClientManageDelete(id))
    End Sub
End Class
