Imports System.IO

' Jobs J53-J59: equipment register, repair tasks, archive bags and artwork, borrowing bags, stored
' documents and summaries, consumption quotas and plating formulas, users' FTP settings.
Public Class EquipmentArchiveTests

    Private Shared Function One(ByVal sql As String, ByVal key As String) As Object
        Using cn As New SqlConnection(g_Data.ConnectionString), cmd As New SqlCommand(sql, cn)
            cmd.Parameters.AddWithValue("@p0", key)
            cn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>Two people (codes R/H & u, names 档/稿 & u), a customer and a bag of plate "DA" & u filed at rdsj.</summary>
    Private Shared Function NewBag(ByVal u As String, ByVal rdsj As Date) As struArchives
        ' Codes go into the bag and names come out of the listings: R+u resolves to 档+u, which the
        ' tests read as 入档人 and 存档人, and H+u resolves to 稿+u, which they read as 画稿人.
        Exec("insert into sb_Person (cPerFeature1,cPerFeature2) values (@p0,@p1),(@p2,@p3)", "R" & u, "档" & u, "H" & u, "稿" & u)
        Exec("insert into 权限_客户管理表 (客户名称) values (@p0)", "客户" & u)
        ' khmc holds the id of the customer just inserted, as text, but the listings return the
        ' customer's name. rksj is set one day before rdsj.
        Dim s As New struArchives With {.bh = "DA" & u, .zhshu = "8", .pming = "茶叶袋", .khmc = CStr(One("select max(id) from 权限_客户管理表 where 客户名称=@p0", "客户" & u)),
            .rksj = rdsj.AddDays(-1), .rdzl = "菲林,样张", .rdsj = rdsj, .rdren = "R" & u, .cfwz = "柜1", .hgren = "H" & u, .ypbh = "HD7", .bz = "首版"}
        ' AddDad files the bag, and the bag starts out in the archive: 是否在档 reads True in J55.
        Call New ClsArchives().AddDad(s)
        Return s
    End Function

    ''' <summary>A filing time later than any earlier run's, so the rows are among the latest 100.</summary>
    Private Shared Function Later() As Date
        ' Sixty years ahead puts this run's filings first under "order by 入档时间 desc", so the
        ' top-100 load in J55 includes them.
        Dim t As Date = Now.AddYears(60)
        ' Drops the fraction of a second so the time read back can equal t exactly; for example,
        ' 10:20:30.4567 becomes 10:20:30.
        Return t.AddTicks(-(t.Ticks Mod TimeSpan.TicksPerSecond))
    End Function

    <Fact>
    Public Sub J53_EquipmentIsUpdatedSearchedAndNumbered()
        TestDb.Init()
        ' Every code and name below carries u, and the assertions find this run's rows only
        ' through those values.
        Dim u As String = Uniq(), e As New ClsEqu, no As String = "EQ" & u, name As String = "车床" & u
        Exec("insert into 设备表 (厂内编号,设备名称) values (@p0,@p1)", no, name)
        ' yuanzhi is later read back from 原值 as 52000, and sbnow "1" is given as text.
        Dim sb As New ClsEqu.SheBei With {.cnbh = no, .name = name, .xh = "CK6140", .rctime = #3/5/2024#, .ksjtsj = #4/1/2024#,
            .usedcj = "C" & u, .sbnow = "1", .yuanzhi = 52000D, .czl = 0.05D}
        ' UpDateSB writes onto the row inserted just above; every read below finds it by 厂内编号 no
        ' or by name.
        InTx(g_Data, Sub(cmd) e.UpDateSB(cmd, sb))
        ' With "车间", the search takes the equipment name and the workshop, and exactly one row
        ' comes back with 型号 and 入厂时间 filled from sb.
        Dim row As DataRow = e.SearchSB("车间", name, "C" & u).Rows.Cast(Of DataRow).Single()
        Assert.Equal("CK6140", row("型号"))
        Assert.Equal(#3/5/2024#, row("入厂时间"))
        Assert.Equal(52000, CInt(One("select 原值 from 设备表 where 厂内编号=@p0", no)))
        ' With "设备", the result counts rows per equipment name in 台数, which is 1 for this name.
        Assert.Equal(1, CInt(e.SearchSB("设备", name, "").Rows.Cast(Of DataRow).Single()("台数")))
        ' The date overload with "车间" finds the equipment for March because 入厂时间 is March 5.
        Assert.Single(e.SearchSB("车间", "C" & u, #3/1/2024#, #3/31/2024#).Rows)
        ' April finds nothing even though ksjtsj is April 1, so this range is not checked against
        ' that date.
        Assert.Empty(e.SearchSB("设备", name, #4/1/2024#, #4/30/2024#).Rows)
        ' GetBianHao builds the prefix followed by five digits, and the next check confirms that
        ' number is not yet in 厂内编号.
        Dim fresh As String = e.GetBianHao("Q" & u, "设备表", "厂内编号")
        Assert.Matches("^Q" & u & "[0-9]{5}$", fresh)
        ' Test returns False when the query yields no row.
        Assert.False(e.Test("select 1 from 设备表 where 厂内编号='" & fresh & "'"))
        ' A ComboBox outside any form gets no items from a data source until it has a
        ' BindingContext.
        Using drp As New System.Windows.Forms.ComboBox With {.BindingContext = New System.Windows.Forms.BindingContext()}
            ' The first selected column, 设备名称, becomes the item text.
            e.BindDrp("select 设备名称,厂内编号 from 设备表 where 厂内编号='" & no & "'", drp)
            Assert.Equal(name, drp.GetItemText(drp.Items(0)))
        End Using
    End Sub

    <Fact>
    Public Sub J54_RepairTaskIsReportedCompletedAndAccepted()
        TestDb.Init()
        ' mine is a DataTable.Select filter that keeps only this run's task out of the shared
        ' lists.
        Dim u As String = Uniq(), e As New ClsEqu, no As String = "EQ" & u, mine As String = "厂内编号='EQ" & u & "'"
        Exec("insert into sb_Person (cPerFeature1,cPerFeature2) values (@p0,@p1)", "W" & u, "修" & u)
        ' wc "0" and ys "0" create the task as not completed and not accepted.
        Dim wx As New ClsEqu.WX With {.name = "车床", .cnbh = no, .usedcj = "C" & u, .wxtime = #3/10/2031 9:00:00 AM#, .rwlx = "1",
            .gzxx = "主轴异响", .bzren = "B" & u, .wxren = "修" & u, .rwapren = "A" & u, .wc = "0", .ys = "0"}
        InTx(g_Data, Sub(cmd) e.AddWX(cmd, wx))
        ' SearchWX with no arguments lists open tasks, and this one is among them.
        Dim open As DataRow = e.SearchWX().Select(mine).Single()
        Assert.Equal("修" & u, open("维修人"))
        ' Before completion the workshop's list from SearchCJWXWC is empty.
        Assert.Empty(e.SearchCJWXWC("C" & u).Rows)
        ' WXWC needs the task's ID, which is taken from the listed row.
        wx.ID = CStr(open("ID")) : wx.wc = "1" : wx.wctime = #3/11/2031 3:00:00 PM# : wx.wxjl = "换轴承"
        ' Mode "1" records completion: wc, wctime and the repair note wxjl.
        InTx(g_Data, Sub(cmd) e.WXWC(cmd, wx, "1"))
        ' A completed task drops out of the open list.
        Assert.Empty(e.SearchWX().Select(mine))
        ' A March 20 date lists the task completed on March 11. An April 1 date does not.
        Assert.Equal("换轴承", e.SearchWX(#3/20/2031#).Select(mine).Single()("维修记录"))
        Assert.Empty(e.SearchWX(#4/1/2031#).Select(mine))
        ' Date range, task type "1" and workshop together find the task; the next line finds it by
        ' the state text 已完成.
        Assert.Single(e.SearchWX(#3/1/2031#, #3/31/2031#, "1", "C" & u).Rows)
        Assert.Single(e.SearchWX(#3/1/2031#, #3/31/2031#, "已完成").Select(mine))
        ' Completed but not accepted: the workshop's list shows it until 验收 is written.
        Assert.Single(e.SearchCJWXWC("C" & u).Rows)
        ' ystime is passed as text.
        wx.ys = "1" : wx.ysjg = "合格" : wx.ystime = "2031-03-12 08:00"
        ' Mode "2" records acceptance, and the task then leaves the workshop's list while 维修记录
        ' keeps the text written in mode "1".
        InTx(g_Data, Sub(cmd) e.WXWC(cmd, wx, "2"))
        Assert.Empty(e.SearchCJWXWC("C" & u).Rows)
        Assert.Equal("合格", One("select 验收结果 from 维修 where 厂内编号=@p0", no))
        Assert.Equal("换轴承", One("select 维修记录 from 维修 where 厂内编号=@p0", no))
    End Sub

    <Fact>
    Public Sub J55_BagAndArtworkAreFiledListedQueriedAndWrittenBack()
        TestDb.Init()
        ' Later() keeps the bag among the newest 100 rows loaded further down.
        Dim u As String = Uniq(), a As New ClsArchives, t As Date = Later()
        Dim s As struArchives = NewBag(u, t), mine As String = "版号='DA" & u & "'"
        ' AddHg files the same struArchives into the artwork table.
        a.AddHg(s)
        ' ListDangAn takes the table name. The bag shows the customer's name for the stored id,
        ' the name of the filer code, and 是否在档 True.
        Dim bag As DataRow = a.ListDangAn("档案_档案袋").Select(mine).Single()
        Assert.Equal("客户" & u, bag("客户名称"))
        Assert.Equal("档" & u, bag("入档人"))
        Assert.True(CBool(bag("是否在档")))
        ' In the artwork row, hgren resolves to 画稿人 稿+u and rdren resolves to 存档人 档+u.
        Dim hg As DataRow = a.ListDangAn("档案_画稿").Select(mine).Single()
        Assert.Equal("稿" & u, hg("画稿人"))
        Assert.Equal("档" & u, hg("存档人"))
        ' A range of one day either side of t, the plate, the fragment "茶叶" of "茶叶袋" and the
        ' customer's name match exactly one row.
        Dim found As DataRow = a.QueryDad(True, t.AddDays(-1), t.AddDays(1), s.bh, "茶叶", "客户" & u).Rows.Cast(Of DataRow).Single()
        ' The whole-second t from Later compares equal, and 还档时间 stays NULL because the bag was
        ' never lent.
        Assert.Equal(t, found("入档时间"))
        Assert.True(IsDBNull(found("还档时间")))
        ' A range that starts after t excludes the bag.
        Assert.Empty(a.QueryDad(True, t.AddDays(1), t.AddDays(2), s.bh, "", "").Rows)
        ' Loaded newest first; UpdateDangAn then writes the edited 存放位置 back to the table named in
        ' its second argument.
        Dim dt As DataTable = g_Data.GetDataTable("select top 100 * from 档案_档案袋 order by 入档时间 desc")
        dt.Select(mine).Single()("存放位置") = "柜9"
        a.UpdateDangAn(dt, "档案_档案袋")
        Assert.Equal("柜9", One("select 存放位置 from 档案_档案袋 where 版号=@p0", s.bh))
    End Sub

    <Fact>
    Public Sub J55_QueryDadAddsTheBagsOfEachArchiveDatabaseInBKODD()
        TestDb.Init()
        ' Filed at t exactly, so the range t to t below still matches it.
        Dim u As String = Uniq(), a As New ClsArchives, t As Date = Later()
        Dim s As struArchives = NewBag(u, t)
        ' The current database listed as an archive too: its bag comes once from each.
        Exec("insert into BKODD (BDD07) values (@p0)", "dbZhiBan")
        Try
            Assert.Equal(2, a.QueryDad(False, t, t, s.bh, "", "").Rows.Count)
        Finally
            ' The archive entry is removed even if the count fails, so other QueryDad calls see
            ' only the current database.
            Exec("delete from BKODD where BDD07=@p0", "dbZhiBan")
        End Try
        ' With the BKODD entry gone, the bag comes back once.
        Assert.Single(a.QueryDad(False, t, t, s.bh, "", "").Rows)
    End Sub

    <Fact>
    Public Sub J55_ArtworkWorkstationAndCigaretteFilesAreQueriedByPlateNameAndCustomer()
        TestDb.Init()
        Dim u As String = Uniq(), a As New ClsArchives, t As Date = Later()
        Dim s As struArchives = NewBag(u, t)
        ' The same struct is filed into three tables, and each is queried by its table name,
        ' passed last.
        a.AddHg(s) : a.AddGzz(s) : a.AddYb(s)
        For Each tn As String In {"档案_画稿", "档案_工作站", "档案_烟版"}
            Dim r As DataRow = a.QueryDangAn(True, t.AddDays(-1), t.AddDays(1), s.bh, "茶叶", "客户" & u, tn).Rows.Cast(Of DataRow).Single()
            ' All three tables resolve the same codes: hgren to 稿+u and rdren to 档+u.
            Assert.Equal("稿" & u & "|档" & u, r("画稿人") & "|" & r("存档人"))
        Next
        Assert.Empty(a.QueryDangAn(True, t.AddDays(1), t.AddDays(2), s.bh, "", "", "档案_画稿").Rows)
    End Sub

    <Fact>
    Public Sub J56_BagIsBorrowedAndReturned()
        TestDb.Init()
        Dim u As String = Uniq(), a As New ClsArchives, t As Date = Later()
        Dim s As struArchives = NewBag(u, t)
        ' AddDiaoDang takes the plate, the reason, the time and the borrower code, and it marks
        ' the bag as out (是否在档 False).
        a.AddDiaoDang(s.bh, "客户改稿", t.AddDays(1), "R" & u)
        Assert.False(CBool(One("select 是否在档 from 档案_档案袋 where 版号=@p0", s.bh)))
        ' The borrow record shows R+u's name, 档+u, as 调档人.
        Dim lent As DataRow = a.ShowDiaoDangByBh(s.bh).Rows.Cast(Of DataRow).Single()
        Assert.Equal("档" & u, lent("调档人"))
        Assert.Equal("客户改稿", lent("调档原因"))
        ' HuanDiaoDang takes the borrow record's id, the plate, the return time, the returner code
        ' H+u and a new shelf. The bag then reads as in, with 还档人 稿+u and 存放位置 柜3.
        a.HuanDiaoDang(CInt(lent("id")), s.bh, t.AddDays(2), "H" & u, "柜3")
        Dim back As DataRow = a.ShowDiaoDangByBh(s.bh).Rows(0)
        Assert.Equal("稿" & u, back("还档人"))
        Assert.True(CBool(back("是否在档")))
        Assert.Equal("柜3", back("存放位置"))
        ' The trailing 1 adds the borrow columns: 还档时间 t+2 days, and the 调档人 of the record.
        Dim q As DataRow = a.QueryDad(True, t, t.AddDays(1), s.bh, "", "", 1).Rows.Cast(Of DataRow).Single()
        Assert.Equal(t.AddDays(2), q("还档时间"))
        Assert.Equal("档" & u, q("调档人"))
    End Sub

    <Fact>
    Public Sub J56_ASecondBorrowOfALentBagIsRecordedAndTheNewestBorrowIsShown()
        TestDb.Init()
        Dim u As String = Uniq(), a As New ClsArchives, t As Date = Later()
        Dim s As struArchives = NewBag(u, t)
        ' The bag is out after this first borrow.
        a.AddDiaoDang(s.bh, "改稿", t.AddDays(1), "R" & u)
        ' A second borrow of a bag already out is recorded too; the history lists the newest first.
        a.AddDiaoDang(s.bh, "打样", t.AddDays(2), "H" & u)
        ' Both borrows are listed, even though the bag was already out for the second.
        Dim hist As DataTable = a.ShowDiaoDangByBh(s.bh)
        Assert.Equal({"打样", "改稿"}, hist.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("调档原因"))).ToArray())
        ' With borrow columns, QueryDad shows the newest borrower, H+u, whose name is 稿+u.
        Assert.Equal("稿" & u, a.QueryDad(False, t, t, s.bh, "", "", 1).Rows(0)("调档人"))
    End Sub

    <Fact>
    Public Sub J57_DocumentIsStoredAndWrittenBackByteForByte()
        TestDb.Init()
        ' data(70000) holds 70001 bytes, because the bound is the last index. A seed of 57 makes
        ' the content repeatable.
        Dim u As String = Uniq(), fm As New ClsFileMannage, data(70000) As Byte
        Call New Random(57).NextBytes(data)
        Dim src As String = Path.Combine(Path.GetTempPath(), "doc" & u & ".bin")
        File.WriteAllBytes(src, data)
        ' FileStream reads the file into the byte array kept in filecon. The extension is kept
        ' apart in hz and is added back when the file is written out.
        Dim sf As New ClsFileMannage.SturctFile With {.fileType = "制度", .fileName = "文件" & u, .filecon = fm.FileStream(src), .filetime = "2024-03-05",
            .filedep = "办公室", .zxdw = "一车间", .csdw = "", .bsdw = "", .spr = "王", .zt = "待审", .hz = ".bin", .userName = "u" & u, .qcr = "",
            .shr = "", .pzr = "", .endTime = "2025-03-05"}
        ' AddFile returns 1 for the one stored document.
        Assert.Equal(1, fm.AddFile(sf))
        ' SelectFile takes a where fragment. The N prefix keeps the Chinese name intact.
        Dim row As DataRow = fm.SelectFile("文件名称=N'文件" & u & "'").Rows.Cast(Of DataRow).Single()
        Assert.Equal(data, CType(row("文件内容"), Byte()))
        Dim base As String = AppDomain.CurrentDomain.BaseDirectory
        ' FileWrite puts the file in the temp folder under the base directory, so that folder must
        ' exist first.
        Directory.CreateDirectory(Path.Combine(base, "temp"))
        ' Process.Start then opens the file. Under Mono with no desktop opener (xdg-open, gnome-open,
        ' kfmclient) it tries to run the file itself, which is not executable: Win32Exception.
        Try
            fm.FileWrite(CStr(row("id")))
        Catch ex As ComponentModel.Win32Exception
        End Try
        ' Written back as name plus hz, with the stored bytes unchanged.
        Assert.Equal(data, File.ReadAllBytes(base & "\temp\文件" & u & ".bin"))
        File.Delete(base & "\temp\文件" & u & ".bin") : File.Delete(src)
        ' FileDele removes the document by id, and the next lookup finds nothing.
        fm.FileDele(CStr(row("id")))
        Assert.Empty(fm.SelectFile("文件名称=N'文件" & u & "'").Rows)
    End Sub

    <Fact>
    Public Sub J57_DocumentStatesSummariesAndStudyNotes()
        TestDb.Init()
        ' pm and fm are used side by side. Their document and summary methods work on the same
        ' tables, with one taking a command and the other not.
        Dim u As String = Uniq(), pm As New ClsPopedomManage, fm As New ClsFileMannage, mine As String = "文件名称=N'通知" & u & "'"
        Dim sf As New ClsPopedomManage.SturctFile With {.fileType = "通知", .fileName = "通知" & u, .filecon = {0, 255, 13, 10}, .filetime = "2024-03-05",
            .filedep = "办公室", .zxdw = "一车间", .csdw = "", .bsdw = "", .spr = "王", .zt = "待审", .hz = ".txt", .userName = "u", .qcr = "",
            .shr = "", .pzr = "", .endTime = "2025-03-05"}
        ' The command overload of AddFile also returns 1.
        InTx(g_Data, Sub(cmd) Assert.Equal(1, pm.AddFile(cmd, sf)))
        Dim doc As DataRow = pm.SelectFile(mine).Tables(0).Rows(0)
        ' The id read back lets UpdateFile and ModFile find this document.
        sf.id = CInt(doc("id")) : sf.zt = "已发布"
        ' UpdateFile writes the state 已发布.
        InTx(g_Data, Sub(cmd) pm.UpdateFile(cmd, sf))
        sf.zt = "作废" : sf.zxdw = "二车间" : sf.zxRol = "车间主任" : sf.endTime = "2026-01-01"
        ' ModFile changes 执行单位 and 终止日期 but leaves the state alone: the 作废 set here is not stored,
        ' and 已发布 remains.
        InTx(g_Data, Sub(cmd) pm.ModFile(cmd, sf))
        doc = pm.SelectFile(mine).Tables(0).Rows(0)
        Assert.Equal("已发布", doc("文件当前状态"))
        Assert.Equal("二车间", doc("执行单位"))
        Assert.Equal(#1/1/2026#, doc("终止日期"))
        ' The document is deleted inside a command as well.
        InTx(g_Data, Sub(cmd) pm.FileDele(cmd, CStr(sf.id)))
        Assert.Empty(pm.SelectFile(mine).Tables(0).Rows)

        ' The summary type code Z+u is shown through this zhongjieType row as 类型 月度总结.
        Exec("insert into sb_NormalType (cCode,cType,cText) values (@p0,'zhongjieType',N'月度总结')", "Z" & u)
        Dim ss As New ClsFileMannage.StructSum With {.Dtime = "2024-03-31", .sumType = "Z" & u, .sumNumber = "S" & u, .sumName = "张",
            .sumM = "三月" & u, .sumCon = {1, 0, 2, 254}, .sumHz = ".doc", .rol = "员工"}
        ' fm.AddSum stores the March summary without a command, and pm.AddSum stores the April one
        ' with a command. Both share 总结人编号 S+u, so SelectSum finds two rows.
        Assert.Equal(1, fm.AddSum(ss))
        InTx(g_Data, Sub(cmd) Assert.Equal(1, pm.AddSum(cmd, New ClsPopedomManage.StructSum With {.Dtime = "2024-04-30", .sumType = "Z" & u,
            .sumNumber = "S" & u, .sumName = "张", .sumM = "四月" & u, .sumCon = {9}, .sumHz = ".doc", .rol = "员工"})))
        ' Rows(0) is the March summary, whose content SumWrite writes out below.
        Dim sm As DataRow = pm.SelectSum("总结人编号='S" & u & "'").Tables(0).Rows(0)
        Assert.Equal("月度总结", sm("类型"))
        Dim base As String = AppDomain.CurrentDomain.BaseDirectory
        Directory.CreateDirectory(Path.Combine(base, "temp"))
        Try
            ' SumWrite writes sumCon to temp as sumM plus sumHz.
            pm.SumWrite(CStr(sm("ID")))
        Catch ex As ComponentModel.Win32Exception
        End Try
        Assert.Equal(ss.sumCon, File.ReadAllBytes(base & "\temp\三月" & u & ".doc"))
        File.Delete(base & "\temp\三月" & u & ".doc")
        Assert.Equal(2, pm.SelectSum("总结人编号='S" & u & "'").Tables(0).Rows.Count)
        ' Deleting the March summary by ID leaves only April's.
        InTx(g_Data, Sub(cmd) pm.DeleSum(cmd, CStr(sm("ID"))))
        Assert.Equal("四月" & u, pm.SelectSum("总结人编号='S" & u & "'").Tables(0).Rows.Cast(Of DataRow).Single()("总结名称"))

        ' A study note: date rq, course xm, note f, person name and number.
        Dim xd As New ClsPopedomManage.xd With {.rq = #3/15/2024 10:00:00 AM#, .xm = "安全培训" & u, .f = "先断电再检修", .name = "张", .number = "S" & u}
        InTx(g_Data, Sub(cmd) pm.AddXD(cmd, xd))
        ' The range overload finds the note for March 15 to 16. The single-date overload on the
        ' next line lists that day's notes.
        Assert.Equal("先断电再检修", pm.SearchXD(#3/15/2024#, #3/16/2024#).Select("培训项目='安全培训" & u & "'").Single()("学习心得"))
        Assert.Single(pm.SearchXD(#3/15/2024#).Select("培训项目='安全培训" & u & "'"))   ' the day's notes
    End Sub

    <Fact>
    Public Sub J58_QuotaIsKeptListedAndRead()
        TestDb.Init()
        ' cj is a department code, used as the workshop or process of the quota.
        Dim u As String = Uniq(), pm As New ClsPopedomManage, ban As New ClsBan, cj As String = "G" & u
        ' cFeeType LB0001 ties the department to the fee category that the fee name F+u also
        ' carries.
        Exec("insert into sb_Department (cDeptCode,cDeptName,cFeeType) values (@p0,@p1,'LB0001')", cj, "镀铬" & u)
        Exec("insert into 费用名称表 (费用名称,当前节点编号,费用类别编号) values (@p0,@p1,'LB0001')", "辅料" & u, "F" & u)
        ' The quota method code M+u is shown through this row as 按面积.
        Exec("insert into sb_NormalType (cCode,cType,cText) values (@p0,'dingeFangShi',N'按面积')", "M" & u)
        ' gx, type and fs hold codes. cldeList shows their names: 镀铬+u, 辅料+u and 按面积.
        Dim q As New ClsPopedomManage.StructCLDE With {.gx = cj, .lh = "L1", .name = "砂纸", .type = "F" & u, .value = 0.25, .dw = "张", .fs = "M" & u, .sm = "每平方米"}
        ' Addclde returns True through an Integer: -1.
        InTx(g_Data, Sub(cmd) Assert.Equal(-1, pm.Addclde(cmd, q)))
        Dim row As DataRow = pm.cldeList(cj).Rows.Cast(Of DataRow).Single()
        Assert.Equal("镀铬" & u, row("车间工序"))
        Assert.Equal("辅料" & u, row("材料类型"))
        Assert.Equal("按面积", row("方式"))
        ' clxx with a material returns that material's quota; with only the workshop, it returns
        ' the names of the materials.
        Assert.Equal(0.25, ban.clxx(cj, "砂纸"))
        Assert.Equal({"砂纸"}, ban.clxx(cj))
        ' Only the sizes and the workshop are passed, and 0.15 is the quota of 0.25 times 0.6, the
        ' 1000×600 passed divided by one million.
        Assert.Equal(0.15, ModFormular.getSandPaperUsing(1000, 600, cj), 5)
        ' A material without a quota reads 0. A workshop without quotas gives an empty list.
        Assert.Equal(0.0, ban.clxx(cj, "铜球"))
        Assert.Empty(ban.clxx("X" & u))
    End Sub

    <Fact>
    Public Sub J58_PlatingFormulasWithWorkedNumbers()
        ' Bizhong is shared module state that the copper formula reads, and the worked numbers
        ' below use 8.9.
        ModFormular.Bizhong = 8.9F
        ' Barrel 1000×600×0.1×8.9/1000 = 534; ends (100²−40²)×π×0.1×8.9×2×1.5/1000 ≈ 70.4596; in kg.
        Assert.Equal(0.60446, ModFormular.getTongUsing(1000, 600, 0.1F, 200, 60), 5)
        ' The expected 6.31579 is 100 × 12 × 2 / 380.
        Assert.Equal(6.31579, ModFormular.getElectricityUsing(100, 12, 380, 2), 5)
        Assert.Equal(1.0, ModFormular.getTjjUsing(5000, 200), 5)
    End Sub

    <Fact>
    Public Sub J58_PlatingParametersComeFromTheRollerTheMachiningAndTheTank()
        TestDb.Init()
        Dim u As String = Uniq(), bh As String = "PP" & u
        ' The roller's finished size is 100. Machining left '96,95', and the product row pairs 序号
        ' '1,2' with 堵头 '80,90'.
        Exec("insert into 生产_辊位置表 (版号,序号,成活尺寸,铬厚度) values (@p0,'1',100,8)", bh)
        Exec("insert into 电子档案_机加工 (版号,序号,日期,加工后尺寸) values (@p0,'1',getdate(),'96,95')", bh)
        Exec("insert into 生产_产品资料主表 (版号,序号,堵头) values (@p0,'1,2','80,90')", bh)
        ' The tank row for workshop 0121 and equipment C+u supplies 系数 1.2, 研磨余量 10, 镀镍厚度 5 and
        ' 电流密度 20.
        Exec("insert into 生产_槽号设置 (车间,设备号,系数,研磨余量,镀镍厚度,电流密度) values ('0121',@p0,1.2,10,5,20)", "C" & u)
        ' setParameter fills the shared theParameter, which is read next.
        ModFormular.setParameter(bh, "1", "0121", "C" & u)
        Dim p As ModFormular.basicInfo = ModFormular.theParameter
        ' copper on (100 - 96) / 2 + 10 / 100; nickel 5 / 100
        Assert.Equal("96|80|2.1|0.05|1.2|20", p.ganggun & "|" & p.dukongwaijing & "|" & p.duhou & "|" & p.duhou_nie & "|" & p.caoxishu & "|" & p.dianliumidu)
        ' zhouchang is the finished size 100 times the constant 3.1415925.
        Assert.Equal(100 * 3.1415925F, p.zhouchang)
    End Sub

    <Fact>
    Public Sub J59_FtpSettingsAreWrittenAndComposed()
        TestDb.Init()
        Dim u As String = Uniq(), pm As New ClsPopedomManage
        ' The user row must exist, or ModificationFTP writes nothing, as the unknown user below
        ' shows.
        Exec("insert into 权限_用户表 (用户名称,姓名) values (@p0,N'张')", "zhang" & u)
        Dim usr As New ClsPopedomManage.StructUsersType With {.uName = "zhang" & u, .FTPAddress = "127.0.0.1", .FTPUserName = "u1", .FTPUserPass = "p1"}
        ' The Boolean "rows affected" comes back through an Integer: -1, and 0 for an unknown user.
        InTx(g_Data, Sub(cmd) Assert.Equal(-1, pm.ModificationFTP(cmd, usr)))
        Assert.Equal("ftp://u1:p1@127.0.0.1", pm.SelectoneFtp("zhang" & u))
        ' SelectFTP takes a where fragment and returns the user name in the column ftp名称.
        Assert.Equal("u1", pm.SelectFTP("用户名称='zhang" & u & "'").Tables(0).Rows(0)("ftp名称"))
        usr.uName = "nobody" & u
        InTx(g_Data, Sub(cmd) Assert.Equal(0, pm.ModificationFTP(cmd, usr)))
        Assert.Equal("", pm.SelectoneFtp("nobody" & u))
    End Sub
End Class
