' J01-J04: plate-numbering rules, pick-lists, new and derived plate numbers, the roller/colour check.
Public Class NumberingTests

    ' Product kind "P"+u with category "B"+u under it (named 类别+u) and, when mode >= 0, its rule:
    ' prefix u, length 10, 生成方式 mode (1 sequential, 0 random), cycles 72/96.
    Friend Shared Sub AddKind(ByVal u As String, ByVal mode As Integer)
        ' The kind row has an empty 上级类别编号 and the category row names "P"+u there, so the category
        ' can be reached from the kind code, as getBanlei(p) in J02 shows.
        Exec("insert into 生产_品种版类 (类别编号,类别名称,上级类别编号) values (@p0,@p1,'')", "P" & u, "品种" & u)
        Exec("insert into 生产_品种版类 (类别编号,类别名称,上级类别编号) values (@p0,@p1,@p2)", "B" & u, "类别" & u, "P" & u)
        ' Mode -1 adds no rule, which J03_KindWithoutRulesGivesNoNumber relies on: the category
        ' exists, yet getBanlei, getBanlei3 and both number builders come back empty.
        If mode >= 0 Then Assert.True(ClsBan.addRegular("P" & u, "B" & u, u, 10, "备注", mode, 72, 96, 0, 0))
    End Sub

    <Fact>
    Public Sub J01_RuleIsAddedChangedListedAndDeleted()
        TestDb.Init()
        Dim u As String = Uniq(), p As String = "P" & u, b As String = "B" & u
        AddKind(u, 1)
        ' Single() also checks that AddKind made exactly one rule row for the kind; the row
        ' carries the names of kind and category, not only their codes.
        Dim row As DataRow = ClsBan.regularTbl().Select("品种编号='" & p & "'").Single()
        Assert.Equal("品种" & u, row("产品品种"))
        Assert.Equal("类别" & u, row("版辊类别"))
        Dim ban As ClsBan = ClsBan.getDefInstance()
        ' The third argument picks the cycle: "0" gives the first cycle passed to addRegular (72),
        ' "1" the second (96).
        Assert.Equal(72D, ban.GetZhouqu(p, b, "0"))
        Assert.Equal(96D, ban.GetZhouqu(p, b, "1"))
        ' A category given with "_" and u appended still finds the same rule and its 72.
        Assert.Equal(72D, ban.GetZhouqu(p, b & "_" & u, "0"))   ' 类别_首字符
        ' getFangShi returns the 生成方式 as a string, "1" because AddKind was called with mode 1.
        Assert.Equal("1", ClsBan.getFangShi(p, b, u))

        ' updateRegular and deleteRegular address the rule by this id.
        Dim id As Integer = CInt(row("id"))
        ' A machine whose culture writes a decimal comma still stores 12.5 hours.
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' de-DE formats 12.5 as "12,5", so the update must not hand the database a
        ' culture-formatted decimal.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            ' Traced through the checks below: 48 replaces the first cycle 72, 2 becomes the 生成方式,
            ' 12.5 is read back by getYunShu and "30" lands in 配版周期.
            Assert.True(ClsBan.updateRegular(p, b, u, 10, "改", 1, 48, 96, id, 0, 0, 5, 12.5D, 2, "", "30", "", ""))
        Finally
            ' Restored in Finally so a failing update does not leave the thread in de-DE for the
            ' rest of the run.
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        Assert.Equal(48D, ban.GetZhouqu(p, b, "0"))
        Assert.Equal("2", ClsBan.getFangShi(p, b, u))
        Assert.Equal(12.5D, CDec(ClsBan.getYunShu(p, b, u)))
        Assert.Equal(30D, CDec(ClsBan.regularTbl().Select("id=" & id).Single()("配版周期")))

        Assert.True(ClsBan.deleteRegular(id))
        ' After deletion GetZhouqu returns 0, the same as for a kind that never had a rule.
        Assert.Equal(0D, ban.GetZhouqu(p, b, "0"))
    End Sub

    <Fact>
    Public Sub J02_PickListsOfKindsCategoriesAndCodes()
        TestDb.Init()
        Dim u As String = Uniq(), p As String = "P" & u, b As String = "B" & u
        AddKind(u, 1)
        ' Only categories that have a rule are listed; without one the list is empty, as
        ' J03_KindWithoutRulesGivesNoNumber shows.
        Assert.Equal({b}, ClsBan.getBanlei(p))
        Dim dt As DataTable = ClsBan.getBanlei2(p)
        Assert.Equal(b, dt.Rows.Cast(Of DataRow).Single()("版辊编号"))
        ' The display name is the category name followed by "_" and u, the prefix given to
        ' addRegular.
        Assert.Equal("类别" & u & "_" & u, dt.Rows(0)("版辊类别"))
        ' With an empty kind the table also holds the kind row itself, found here by its 类别编号.
        Assert.Single(ClsBan.getBanlei2("").Select("类别编号='" & p & "'"))
        Dim z As New ClsZalnovelzb
        ' getBanlei3 puts the display name first and the code after the comma; bglb at the end of
        ' this test uses the reverse order.
        Assert.Equal({"类别" & u & "_" & u & "," & b}, z.getBanlei3(p))
        Assert.Contains(p, z.getPinZhong())

        Exec("insert into sb_NormalType (cType,cCode,cText) values (@p0,'2','乙'),(@p0,'1','甲')", "T" & u)
        Dim codes As DataTable = ClsEmployee.getNormalTypeTableByType("T" & u)
        Assert.Equal("甲", codes.Select("cCode='1'").Single()("cText"))
        ' The rows were inserted as 2, 1 but come back as 1, 2, so GetNormalType returns them
        ' sorted by cCode.
        Assert.Equal({"1", "2"}, TBan2_0.GetNormalType("T" & u, "zh-CN").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("cCode"))))

        ' The plate form's lists: the plate's categories and the bag-making operators of departments under 008.
        Exec("insert into sb_Department (cDeptCode,cFaCode) select '008','' where not exists (select 1 from sb_Department where cDeptCode='008')")
        ' D is a child of 008 and E a child of D; the operator sits in E, so the list reaches
        ' departments two levels below 008.
        Exec("insert into sb_Department (cDeptCode,cFaCode) values (@p0,'008'),(@p1,@p0)", "D" & u, "E" & u)
        Exec("insert into sb_Person2_0 (sysPerID,cFeature3,cFeature28,cFeature30) values (@p0,@p1,'1',@p2)", "S" & u, "赵" & u, "E" & u)
        ' The PRDIFA row ties plate number u+"00001" to the kind and category that GetBanBase
        ' reads back.
        Exec("insert into PRDIFA (IFA02,IFA07,IFA09) values (@p0,@p1,@p2)", u & "00001", p, b)
        Dim bb As BanBase = TBan2_0.GetBanBase(u & "00001", "zh-CN", "无")
        Assert.Equal(b & ",类别" & u & "_" & u, bb.bglb)
        ' sjr holds "id,name" pairs separated by "|".
        Assert.Contains("S" & u & ",赵" & u, bb.sjr.Split("|"c))
    End Sub

    <Fact>
    Public Sub J03_NewAndDerivedPlateNumbers()
        TestDb.Init()
        Dim u As String = Uniq(), p As String = "P" & u, bl As String = "B" & u & "_" & u
        AddKind(u, 1)
        ' The highest existing number is u00012, so the sequential rule gives u00013.
        Exec("insert into 版号表 (版号) values (@p0)", u & "00012")
        Dim n1 As String = TBan2_0.BuildBanHao(bl, "0", "", p)
        Assert.Equal(u & "00013", n1)
        ' A number is counted once it is held in 版号临时表, so the next one differs.
        Exec("insert into 版号临时表 (版号) values (@p0)", n1)
        Dim ban As New ClsBan
        ' Both getbanhao and BuildBH skip u00013 now that it is held, and agree on u00014.
        Assert.Equal(u & "00014", ban.getbanhao(bl, "0", "", p))
        Assert.Equal(u & "00014", TBan2_0.BuildBH(bl, p))

        ' Derived numbers (no 参数表 rule): TBan2_0 counts the suffixes in 生产_产品资料主表, ClsBan in 版号表.
        Exec("insert into 生产_产品资料主表 (版号) values (@p0)", n1 & "G2")
        ' The existing "G2" counts although upper case, so mode "1" gives "g3"; modes "4" and "5"
        ' start their own series at f1 and t1, and the unknown mode "9" gives "".
        Assert.Equal(n1 & "g3", TBan2_0.BuildBanHao(bl, "1", n1, p))
        Assert.Equal(n1 & "f1", TBan2_0.BuildBanHao(bl, "4", n1, p))
        Assert.Equal(n1 & "t1", TBan2_0.BuildBanHao(bl, "5", n1, p))
        Assert.Equal("", TBan2_0.BuildBanHao(bl, "9", n1, p))
        ' The suffixes it writes itself (lower case) count too.
        Exec("insert into 生产_产品资料主表 (版号) values (@p0)", n1 & "t1")
        Assert.Equal(n1 & "t2", TBan2_0.BuildBanHao(bl, "5", n1, p))
        Exec("insert into 版号表 (版号) values (@p0)", n1 & "f1")
        ' ClsBan uses other mode codes ("1" g, "2" f, "3" t) and counts only 版号表: G2 and t1 live
        ' in 生产_产品资料主表 and are not seen, so g1 and t1 come out, while the f1 just added raises f
        ' to f2.
        Assert.Equal(n1 & "g1", ban.getbanhao(bl, "1", n1, p))
        Assert.Equal(n1 & "f2", ban.getbanhao(bl, "2", n1, p))
        Assert.Equal(n1 & "t1", ban.getbanhao(bl, "3", n1, p))
    End Sub

    <Fact>
    Public Sub J03_RuleInParameterTableSetsTheSuffix()
        TestDb.Init()
        ' A letter-prefixed original number: the rule's lookup compares it lower-cased with '=', which ignores case.
        Dim n As String = "A" & New Random(Guid.NewGuid().GetHashCode()).Next(10000000, 99999999).ToString(), p As String = "P" & Uniq(), bl As String = "B_A"
        Exec("insert into 生产_产品资料主表 (版号) values (@p0)", n)
        ' "G|0|1" sets the suffix letter G; its last field is the counting mode, 1 for digits here
        ' and 0 for letters further down.
        Exec("insert into 参数表 (参数名称,参数) values ('改版','G|0|1')")
        Try
            Dim ban As New ClsBan
            ' With the rule both builders write an upper-case G and start at 1, for TBan2_0's mode
            ' "2" as for ClsBan's mode "1".
            Assert.Equal(n & "G1", TBan2_0.BuildBanHao(bl, "2", n, p))
            Assert.Equal(n & "G1", ban.getbanhao(bl, "1", n, p))
            Exec("insert into 生产_产品资料主表 (版号) values (@p0)", n & "G1")
            Exec("insert into 版号表 (版号) values (@p0),(@p1)", n, n & "G1")
            ' Once G1 is in both tables, each builder moves on to G2.
            Assert.Equal(n & "G2", TBan2_0.BuildBanHao(bl, "1", n, p))
            Assert.Equal(n & "G2", ban.getbanhao(bl, "1", n, p))
            ' The lower-case original keeps its own case in the result yet still matches the G1
            ' row.
            Assert.Equal(n.ToLower() & "G2", ban.getbanhao(bl, "1", n.ToLower(), p))   ' the original typed in lower case
            ' Mode 0 counts with letters.
            Exec("update 参数表 set 参数='G|0|0' where 参数名称='改版' and 参数='G|0|1'")
            ' In letter mode the first suffix is A, and the next one, after GA is recorded, is B.
            Assert.Equal(n & "GA", TBan2_0.BuildBanHao(bl, "2", n, p))
            Assert.Equal(n & "GA", ban.getbanhao(bl, "1", n, p))
            Exec("insert into 生产_产品资料主表 (版号) values (@p0)", n & "GA")
            Exec("insert into 版号表 (版号) values (@p0)", n & "GA")
            Assert.Equal(n & "GB", TBan2_0.BuildBanHao(bl, "2", n, p))
            Assert.Equal(n & "GB", ban.getbanhao(bl, "1", n, p))
        Finally
            ' Runs even when an assertion fails, and deletes only the two values this test wrote,
            ' leaving other 改版 rows in place.
            Exec("delete from 参数表 where 参数名称='改版' and 参数 in ('G|0|1','G|0|0')")
        End Try
    End Sub

    <Fact>
    Public Sub J03_RandomModeGivesAFreeNumberOfTheRuleLength()
        TestDb.Init()
        Dim u As String = Uniq(), bl As String = "B" & u & "_" & u
        AddKind(u, 0)
        ' In random mode both generators give u followed by five digits.
        For Each n As String In {New ClsBan().getbanhao(bl, "0", "", "P" & u), TBan2_0.BuildBH(bl, "P" & u)}
            Assert.Matches("^" & u & "[0-9]{5}$", n)
        Next
    End Sub

    <Fact>
    Public Sub J03_KindWithoutRulesGivesNoNumber()
        TestDb.Init()
        Dim u As String = Uniq(), p As String = "P" & u
        AddKind(u, -1)
        Assert.Empty(ClsBan.getBanlei(p))
        Assert.Empty(New ClsZalnovelzb().getBanlei3(p))
        Assert.Equal("", TBan2_0.BuildBH("B" & u, p))
        Assert.Equal("", New ClsBan().getbanhao("B" & u, "0", "", p))
        Assert.Equal(0D, ClsBan.getDefInstance().GetZhouqu(p, "B" & u, "0"))
    End Sub

    <Fact>
    Public Sub J04_RollerNumbersAgainstColours()
        Dim ban As New ClsBan, gw As New ClsBanGunWei
        ' All three checks take the same roller string, colour string and count, so one set of
        ' cases covers them.
        Dim checks As Func(Of String, String, Integer, Boolean)() = {AddressOf ban.validXhColor, AddressOf gw.validXhColor, AddressOf TBan2_0.ValidXhColor}
        For Each check In checks
            ' With count 3, "1;2,3" passes against two colours but not one, and the separators may
            ' also be written full-width.
            Assert.True(check("1;2,3", "红,蓝", 3))
            Assert.True(check("1；2，3", "红，蓝", 3))
            Assert.False(check("1;2,3", "红", 3))
            ' Two roller numbers fail against count 3 even with two colours.
            Assert.False(check("1,2", "红,蓝", 3))
        Next
    End Sub

    ' Another g_CurrentCultureName names a column (tests run one at a time: TestDb).
    <Fact>
    Public Sub J02_OtherCultureReadsItsColumnAndFallsBackToChinese()
        TestDb.Init()
        Dim u As String = Uniq()
        AddKind(u, 1)
        ' Only the category gets an en-US name; the kind's en-US column stays null.
        Exec("update 生产_品种版类 set [en-US]=@p1 where 类别编号=@p0", "B" & u, "Cat" & u)
        Exec("insert into sb_NormalType (cType,cCode,cText,[en-US]) values (@p0,'1','甲','One'),(@p0,'2','乙',null)", "T" & u)
        g_CurrentCultureName = "en-US"
        Try
            Dim row As DataRow = ClsBan.regularTbl().Select("品种编号='P" & u & "'").Single()
            Assert.Equal("Cat" & u, row("版辊类别"))
            ' The kind name falls back to the Chinese column because its en-US value is null.
            Assert.Equal("品种" & u, row("产品品种"))
            Assert.Equal({"Cat" & u & "_" & u & ",B" & u}, New ClsZalnovelzb().getBanlei3("P" & u))
            Dim codes As DataTable = ClsEmployee.getNormalTypeTableByType("T" & u)
            Assert.Equal("One", codes.Select("cCode='1'").Single()("cText"))
            ' Code 2 has no en-US text, so the Chinese text is returned for it.
            Assert.Equal("乙", codes.Select("cCode='2'").Single()("cText"))
        Finally
            ' Restored in Finally so later tests read the Chinese columns again.
            g_CurrentCultureName = "zh-CN"
        End Try
    End Sub
End Class
