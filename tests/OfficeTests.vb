' J60-J68, J70: notices, message board, SMS queue, log, parameters, grid layouts and helpers,
' server time, licence check and the SOAP call. Grid and form tests need a display (xvfb-run).
Public Class OfficeTests

    Private Shared Function Rows(ByVal sql As String, ByVal key As String) As DataRow()
        Dim dt As New DataTable
        Using da As New System.Data.SqlClient.SqlDataAdapter(sql, g_Data.ConnectionString)
            da.SelectCommand.Parameters.AddWithValue("@p0", key)
            da.Fill(dt)
        End Using
        Return dt.Select()
    End Function

    <Fact>
    Public Sub J60_NoticesPerWorkshopAndPlate()
        TestDb.Init()
        ' s is filled through ShowNotice's ByRef argument, so it needs no value of its own.
        Dim u As String = Uniq(), n As New ClsNotice, s As String = Nothing
        n.AddNotice("C" & u, "明天停电")
        n.AddNotice("C" & u, "后天停电")
        ' Two notices for one workshop: ShowNotice returns the later one, while ListNotice keeps a
        ' single row for the workshop.
        n.ShowNotice("C" & u, s)
        Assert.Equal("后天停电", s)
        Assert.Single(n.ListNotice().Select("车间名称='C" & u & "'"))
        ' A workshop without notices sets s to "" rather than leaving the previous text in it.
        n.ShowNotice("X" & u, s)
        Assert.Equal("", s)
        ' Plate notices are kept apart from workshop notices and keyed by plate number.
        n.AddBhNotice("B" & u, "换版")
        n.ShowBhNotice("B" & u, s)
        Assert.Equal("换版", s)
        Assert.Equal(0, CInt(n.ListBhNotice().Select("版号='B" & u & "'").Single()(0)))
    End Sub

    <Fact>
    Public Sub J61_MessageIsPostedAndAnswered()
        TestDb.Init()
        Dim u As String = Uniq(), g As New ClsGuestBook
        ' before is read first because other messages may already exist; posting raises sumhf by
        ' one and answering lowers it again, so it counts messages still without a reply.
        Dim before As Integer = g.sumhf()
        Assert.True(g.AppendUser(New ClsGuestBook.StructGuestBook With {.username = "张三", .usernumber = "U" & u, .conent = "请回电", .writetime = "2024-03-05 10:00"}))
        Assert.Equal(before + 1, g.sumhf())
        ' oid is the key selectList returns for the posted message; InsertUser takes it as id to
        ' write the reply onto that message.
        Dim oid As Integer = CInt(g.selectList("U" & u, "").Rows(0)("oid"))
        Assert.True(g.InsertUser(New ClsGuestBook.StructGuestBook With {.id = oid, .hf = "已回", .hfr = "李四", .hftime = "2024-03-05 11:00"}))
        Assert.Equal(before, g.sumhf())
        Assert.Equal("已回", g.selectList("U" & u, "").Rows(0)("hf"))
    End Sub

    <Fact>
    Public Sub J62_SmsIsQueuedForARole()
        TestDb.Init()
        Dim u As String = Uniq(), zw As String = "角色" & u, sms As New ClsSms
        ' Two rows: the test role and 经理, each with one person and one mobile number.
        Exec("insert into 车间短信_权限表 (功能字段,姓名,手机号) values (@p0,@p1,'13800000000'),('经理',@p2,'13900000000')", zw, "王" & u, "经理" & u)
        Dim roles As Func(Of String, String()) = Function(lb) sms.dxlistzw(lb).Tables(0).Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray()
        ' The argument to dxlistzw splits the lists: "1" includes 经理, while "0" includes the test
        ' role but not 经理.
        Assert.Contains("经理", roles("1"))
        Assert.Contains(zw, roles("0"))
        Assert.DoesNotContain("经理", roles("0"))
        Assert.Equal("王" & u, sms.dxlistzwr(zw).Tables(0).Rows(0)("姓名"))
        ' The mobile is looked up by role and name, then saveData queues the text for that number.
        Dim mobile As String = CStr(sms.dxlistnum(zw, "王" & u).Tables(0).Rows(0)("手机号"))
        Assert.True(sms.saveData(mobile, "版" & u & "已发", "2024-03-05 10:00"))
        Dim queued As DataRow = Rows("select * from 短信_待发表 where 短信内容=@p0", "版" & u & "已发").Single()
        Assert.Equal("13800000000", queued("手机号"))
        ' A queued message starts with 发送标志 false.
        Assert.False(CBool(queued("发送标志")))
    End Sub

    <Fact>
    Public Sub J62_StaffListReadsThePersonnelDatabase()
        TestDb.Init()
        Dim before As Integer = New ClsSms().dxlistallinfo().Tables(0).Rows.Count
        ' One 在职 and one 离职 row are added in another database; the count grows by one, so only 在职
        ' staff are listed.
        Exec("insert into [人事管理].[dbo].[员工基本信息表] ([在职状态]) values ('在职'),('离职')")
        Assert.Equal(before + 1, New ClsSms().dxlistallinfo().Tables(0).Rows.Count)
    End Sub

    <Fact>
    Public Sub J63_LogIsWrittenAndSearched()
        TestDb.Init()
        Dim u As String = Uniq(), at As Date = New Date(2024, 3, 5, 10, 0, 0)
        ' sb_Person maps the code given as ren to the name SearchRZ shows under 人员.
        Exec("insert into sb_Person (cPerFeature1,cPerFeature2) values (@p0,@p1)", "R" & u, "钱" & u)
        Dim log As New ClsRiZhi
        log.AddRZ(New rz With {.rq = at, .bm = "D" & u, .ren = "R" & u, .g = "改计划" & u})
        Dim row As DataRow = log.SearchRZ("D" & u).Rows.Cast(Of DataRow).Single()
        Assert.Equal("钱" & u, row("人员"))
        Assert.Equal("改计划" & u, row("日志"))
        ' A row written at exactly at is found when at ends the range but not when it starts it.
        Assert.Single(log.SearchRZ(at.AddMinutes(-1), at).Select("部门='D" & u & "'"))
        Assert.Empty(log.SearchRZ(at, at.AddMinutes(1)).Select("部门='D" & u & "'"))
        ' A single date returns any row of that day, here five hours after the row, and nothing
        ' from the next day.
        Assert.Single(log.SearchRZ(at.AddHours(5)).Select("部门='D" & u & "'"))   ' the day's rows
        Assert.Empty(log.SearchRZ(at.AddDays(1)).Select("部门='D" & u & "'"))
    End Sub

    <Fact>
    Public Sub J63_LogJoinsTheCallersTransaction()
        TestDb.Init()
        Dim u As String = Uniq()
        Using cn As New System.Data.SqlClient.SqlConnection(g_Data.ConnectionString)
            cn.Open()
            Using tr As System.Data.SqlClient.SqlTransaction = cn.BeginTransaction(), cmd As New System.Data.SqlClient.SqlCommand("", cn, tr)
                ' Passing cmd makes AddRZ write on the caller's connection and transaction, so the
                ' row is visible through cmd before the rollback and gone after it.
                Call New ClsRiZhi().AddRZ(New rz With {.rq = Now, .bm = "D" & u, .ren = "R" & u, .g = "撤销"}, cmd)
                ' A log line that fails (a department too long for its column) is dropped; the caller's transaction goes on.
                Call New ClsRiZhi().AddRZ(New rz With {.rq = Now, .bm = New String("D"c, 101), .ren = "R" & u, .g = "撤销"}, cmd)
                ' Only the first log line exists, and the 101-character department did not raise
                ' out of AddRZ.
                Assert.Single(g_Data.GetDataTable(cmd, "select * from 日志表 where 部门='D" & u & "'").Rows)
                tr.Rollback()
            End Using
        End Using
        ' Read on a new connection after the rollback, the log line is gone.
        Assert.Empty(New ClsRiZhi().SearchRZ("D" & u).Rows)
    End Sub

    <Fact>
    Public Sub J64_NamedParameterIsWrittenReadAndChanged()
        TestDb.Init()
        Dim name As String = "参数" & Uniq()
        ' Each call adds a row, so the same name twice gives two rows.
        Assert.True(toolsfrm.AddParameters(name, "3"))
        Assert.True(toolsfrm.AddParameters(name, "4"))
        Assert.Equal("4", toolsfrm.ParametersString(name))   ' the newest row wins
        Assert.Equal("", toolsfrm.ParametersString(name & "无"))
        ' ModificationParameters changes every row with that name, so both read back as "2".
        Assert.True(toolsfrm.ModificationParameters(name, "2"))
        Assert.Equal({"2", "2"}, toolsfrm.ParametersList(name).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("参数"))))
    End Sub

    ' A form named Frm+u holding grid1 (Tag u) with columns a, b, c of widths 60, 70, 80.
    Private Shared Function GridOnForm(ByVal u As String) As C1.Win.C1FlexGrid.C1FlexGrid
        ' Layout rows are stored by form name (窗体名称) and control name, so the form must carry a
        ' name before anything is saved.
        Dim f As New System.Windows.Forms.Form With {.Name = "Frm" & u}
        Dim g As New C1.Win.C1FlexGrid.C1FlexGrid With {.Name = "grid1", .Tag = u}
        f.Controls.Add(g)
        For Each c As String In {"a", "b", "c"}
            Dim col As C1.Win.C1FlexGrid.Column = g.Cols.Add()
            col.Name = c
            ' Cols.Count - 2 is 0, 1 and 2 as a, b and c are added, giving widths 60, 70 and 80.
            col.Width = 60 + 10 * (g.Cols.Count - 2)
        Next
        Return g
    End Function

    Private Shared Function Layout(ByVal g As C1.Win.C1FlexGrid.C1FlexGrid) As String
        ' Column 0 is skipped; each remaining column is written as name then width, e.g. "a60".
        Return String.Join(" ", Enumerable.Range(1, g.Cols.Count - 1).Select(Function(j) g.Cols(j).Name & g.Cols(j).Width))
    End Function

    <Fact>
    Public Sub J65_ColumnWidthsAndOrderComeBack()
        TestDb.Init()
        Dim g As C1.Win.C1FlexGrid.C1FlexGrid = GridOnForm(Uniq())
        ' This first save is what getColwidth brings back below: it moves c back from position 1
        ' and resets the widths set to 20.
        toolsfrm.saveColwidth(g)
        g.Cols(3).Move(1)
        For j As Integer = 1 To 3
            g.Cols(j).Width = 20
        Next
        toolsfrm.getColwidth(g)
        Assert.Equal("a60 b70 c80", Layout(g))
        g.Parent.Dispose()
    End Sub

    <Fact>
    Public Sub J65_GridWithoutTagKeepsOneLayout()
        TestDb.Init()
        Dim u As String = Uniq(), g As C1.Win.C1FlexGrid.C1FlexGrid = GridOnForm(u)
        g.Tag = Nothing
        toolsfrm.saveColwidth(g)
        ' Saving twice leaves 4 rows, one per column including column 0, so the second save
        ' replaces the first instead of adding to it.
        toolsfrm.saveColwidth(g)
        Assert.Equal("4", One("select count(*) from 设置_列宽表 where 窗体名称='Frm" & u & "'"))
        g.Cols(1).Width = 20
        ' The one stored layout still restores a's width of 60.
        toolsfrm.getColwidth(g)
        Assert.Equal("a60 b70 c80", Layout(g))
        g.Parent.Dispose()
    End Sub

    <Fact>
    Public Sub J65_LayoutSavedUnderAnotherNameIsNotRestored()
        TestDb.Init()
        Dim g As C1.Win.C1FlexGrid.C1FlexGrid = GridOnForm(Uniq())
        ' Stored under grid2 only, so getColwidth on grid1 finds nothing and a keeps its width of
        ' 20.
        toolsfrm.saveColwidth_ctlName(g, "grid2")
        g.Cols(1).Width = 20
        g.Cols(2).DataType = GetType(DateTime)
        toolsfrm.getColwidth(g)
        Assert.Equal("a20 b70 c80", Layout(g))
        ' getColwidth still gives a DateTime column its date-time format even when no layout is
        ' found.
        Assert.Equal("yyyy-MM-dd HH:mm:ss", g.Cols(2).Format)
        g.Parent.Dispose()
    End Sub

    <Fact>
    Public Sub J66_GridIsFilledColouredAndCopied()
        TestDb.Init()
        Dim dt As New DataTable
        dt.Columns.Add("版号")
        dt.Columns.Add("天数", GetType(Integer))
        dt.Columns.Add("备注")
        dt.Rows.Add("A1", 3, "x")
        dt.Rows.Add("A2", -1, "y")
        Dim g As New C1.Win.C1FlexGrid.C1FlexGrid
        toolsfrm.rstogrid(dt, g)
        ' rstogrid adds one header row above the two data rows and keeps column 0 before the three
        ' data columns, so cell (2, 1) holds the second 版号.
        Assert.Equal(3, g.Rows.Count)
        Assert.Equal(4, g.Cols.Count)
        Assert.Equal("A2", g(2, 1))

        Dim t As toolsfrm = toolsfrm.getDefInstance()
        t.initCellStyle()
        ' Rows whose 天数 is below 0 take the "红" style: only A2 with -1, in grid row 2.
        t.setGridcolor(g, "天数", "<", 0, "红")
        Assert.Same(t.getCellStyle("红"), g.Rows(2).Style)
        Assert.NotSame(t.getCellStyle("红"), g.Rows(1).Style)

        ' The selection is given backwards, from row 2, column 2 to row 1, column 1, and
        ' gridToClip still copies rows 1-2 and columns 1-2.
        g.Row = 2 : g.Col = 2 : g.RowSel = 1 : g.ColSel = 1
        toolsfrm.gridToClip(g)
        ' The header row comes first; every cell is followed by a tab and every row ends with
        ' vbCr.
        Assert.Equal("版号" & vbTab & "天数" & vbTab & vbCr & "A1" & vbTab & "3" & vbTab & vbCr & "A2" & vbTab & "-1" & vbTab & vbCr, System.Windows.Forms.Clipboard.GetText())
    End Sub

    <Fact>
    Public Sub J66_TreeKeepsOrphansAsRootsAndFindersLookOneLevel()
        Dim nodes As New DataTable
        nodes.Columns.Add("NodeID")
        nodes.Columns.Add("ParentNodeID")
        nodes.Columns.Add("NodeText")
        nodes.Rows.Add("1", "", "根")
        nodes.Rows.Add("2", "1", "子")
        nodes.Rows.Add("3", "9", "孤")
        Dim tree As New System.Windows.Forms.TreeView
        ' Row 3 names parent 9, which is not in the table, so it becomes a root beside 根 instead
        ' of being dropped.
        ClsCommon.getDefInstance().FillTreeView(tree, nodes)
        Assert.Equal({"根", "孤"}, tree.Nodes.Cast(Of System.Windows.Forms.TreeNode).Select(Function(n) n.Text))
        ' Each node's Tag holds its NodeID.
        Assert.Equal("2", tree.Nodes(0).Nodes(0).Tag)

        Using f As New System.Windows.Forms.Form
            Dim p As New System.Windows.Forms.Panel, tb As New System.Windows.Forms.TextBox With {.Name = "tb", .Text = "x"}, cb As New System.Windows.Forms.CheckBox With {.Name = "cb"}
            p.Controls.Add(tb)
            f.Controls.AddRange(New System.Windows.Forms.Control() {p, cb, New System.Windows.Forms.ComboBox With {.Name = "co"}, New System.Windows.Forms.RadioButton With {.Name = "rb"}})
            ' The finders look only at the collection passed in: tb inside the panel is not found
            ' by getControl, while clearTxt still reaches it.
            Assert.Same(cb, toolsfrm.getCheckbox(f.Controls, "cb"))
            Assert.Equal("co", toolsfrm.getCombox(f.Controls, "co").Name)
            Assert.Equal("rb", toolsfrm.getRadioButton(f.Controls, "rb").Name)
            Assert.Null(toolsfrm.getControl(f.Controls, "tb"))
            toolsfrm.clearTxt(f)
            Assert.Equal("", tb.Text)
        End Using
    End Sub

    <Fact>
    Public Sub J67_ServerTime()
        TestDb.Init()
        ' Both readings must lie within five minutes of the local clock.
        Assert.InRange(ClsCommon.GetServerTime(), Now.AddMinutes(-5), Now.AddMinutes(5))
        Assert.InRange(toolsfrm.GetServerTime(), Now.AddMinutes(-5), Now.AddMinutes(5))
    End Sub

    <Fact>
    Public Sub J68_LicenceServerRefuses()
        If g_Data Is Nothing Then g_Data = New DataBase(TestDb.Conn)   ' only its Server (127.0.0.1) is used
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        ' Walks up from the test binaries until a folder holding stubs is found.
        While Not IO.Directory.Exists(IO.Path.Combine(dir, "stubs"))
            dir = IO.Path.GetDirectoryName(dir.TrimEnd(IO.Path.DirectorySeparatorChar))
        End While
        Dim exe As String = IO.Path.Combine(dir, "stubs", "LicenceServer", "bin", "Release", "net48", "LicenceServer.exe")
        ' The stub is built only when its executable is missing; WaitForExit holds the test until
        ' the build is done.
        If Not IO.File.Exists(exe) Then
            Process.Start(New ProcessStartInfo("dotnet", "build -c Release """ & IO.Path.Combine(dir, "stubs", "LicenceServer") & """") With {.UseShellExecute = False}).WaitForExit()
        End If
        ' Standard output is redirected so the next line can wait for the stub's ready line.
        Dim server As Process = Process.Start(New ProcessStartInfo("mono", """" & exe & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Try
            server.StandardOutput.ReadLine()   ' it prints one line once it listens
            Dim sn As New ClsSN
            Try
                ' With the stub refusing, client returns false and ServerSerial is "0000".
                Assert.False(sn.client())
                Assert.Equal("0000", sn.ServerSerial)
            Finally
                ' closetcpc runs in Finally so the connection is closed even when an assertion
                ' fails.
                sn.closetcpc()
            End Try
        Finally
            ' Kill then WaitForExit, so the stub has stopped before the no-server case below.
            server.Kill()
            server.WaitForExit()
        End Try
        ' With nothing listening, client also returns false but ServerSerial is "0", which tells
        ' the two failures apart.
        Dim none As New ClsSN
        Try
            Assert.False(none.client())
            Assert.Equal("0", none.ServerSerial)
        Finally
            none.closetcpc()
        End Try
    End Sub

    <Fact>
    Public Sub J70_SoapServiceIsCalledByUrl()
        Dim port As Integer = FreePort()
        Dim url As String = "http://127.0.0.1:" & port & "/calc.asmx"
        Using http As New System.Net.HttpListener
            http.Prefixes.Add("http://127.0.0.1:" & port & "/")
            http.Start()
            ' The worker answers requests while the test calls; IsBackground keeps it from holding
            ' the process open.
            Dim worker As New Threading.Thread(Sub() Serve(http, url))
            worker.IsBackground = True
            worker.Start()
            Assert.Equal(4, InvokeWebservice(url, "J70", "Calc", "Subtract", New Object() {7, 3}))
            ' The second call runs on its own task with a 20-second limit, so a call that hangs
            ' after the first fails the test instead of blocking it.
            Dim second As Threading.Tasks.Task(Of Object) = Threading.Tasks.Task.Run(Function() InvokeWebservice(url, "J70", "Calc", "Subtract", New Object() {9, 4}))
            Assert.True(second.Wait(20000), "the second call never returned")
            Assert.Equal(5, second.Result)
        End Using
        ' After Using closes the listener, a call to the same URL must throw.
        Assert.ThrowsAny(Of Exception)(Function() InvokeWebservice(url, "J70", "Calc", "Subtract", New Object() {7, 3}))
    End Sub

    Private Shared Function FreePort() As Integer
        ' Port 0 lets the system choose a free port; the listener is stopped again at once so
        ' HttpListener can bind that port.
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
    End Function

    ' The test's own SOAP 1.1 service "Calc" (urn:j70) with one operation Subtract(a, b) = a - b.
    Private Shared Sub Serve(ByVal http As System.Net.HttpListener, ByVal url As String)
        Const wsdl As String = "<?xml version=""1.0"" encoding=""utf-8""?>" &
            "<definitions xmlns=""http://schemas.xmlsoap.org/wsdl/"" xmlns:soap=""http://schemas.xmlsoap.org/wsdl/soap/"" xmlns:s=""http://www.w3.org/2001/XMLSchema"" xmlns:tns=""urn:j70"" targetNamespace=""urn:j70"">" &
            "<types><s:schema elementFormDefault=""qualified"" targetNamespace=""urn:j70"">" &
            "<s:element name=""Subtract""><s:complexType><s:sequence><s:element name=""a"" type=""s:int""/><s:element name=""b"" type=""s:int""/></s:sequence></s:complexType></s:element>" &
            "<s:element name=""SubtractResponse""><s:complexType><s:sequence><s:element name=""SubtractResult"" type=""s:int""/></s:sequence></s:complexType></s:element>" &
            "</s:schema></types>" &
            "<message name=""In""><part name=""parameters"" element=""tns:Subtract""/></message>" &
            "<message name=""Out""><part name=""parameters"" element=""tns:SubtractResponse""/></message>" &
            "<portType name=""CalcSoap""><operation name=""Subtract""><input message=""tns:In""/><output message=""tns:Out""/></operation></portType>" &
            "<binding name=""CalcSoap"" type=""tns:CalcSoap""><soap:binding transport=""http://schemas.xmlsoap.org/soap/http""/>" &
            "<operation name=""Subtract""><soap:operation soapAction=""urn:j70/Subtract"" style=""document""/><input><soap:body use=""literal""/></input><output><soap:body use=""literal""/></output></operation></binding>" &
            "<service name=""Calc""><port name=""CalcSoap"" binding=""tns:CalcSoap""><soap:address location=""{0}""/></port></service></definitions>"
        Try
            While http.IsListening
                ' GetContext throws once the listener is closed, which ends the loop through the
                ' Catch below.
                Dim ctx As System.Net.HttpListenerContext = http.GetContext()
                Dim body As String
                ' A GET is answered with the WSDL, its service address filled in with url through
                ' {0}.
                If ctx.Request.HttpMethod = "GET" Then
                    body = String.Format(wsdl, url)
                Else
                    Dim x As System.Xml.Linq.XElement = System.Xml.Linq.XElement.Load(ctx.Request.InputStream)
                    ' Arguments are found by local name, so the namespace the client puts on a and
                    ' b does not matter; Subtract(7, 3) answers 4.
                    Dim arg As Func(Of String, Integer) = Function(n) CInt(x.Descendants().First(Function(e) e.Name.LocalName = n).Value)
                    body = "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" &
                           "<SubtractResponse xmlns=""urn:j70""><SubtractResult>" & (arg("a") - arg("b")) & "</SubtractResult></SubtractResponse></soap:Body></soap:Envelope>"
                End If
                Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(body)
                ctx.Response.ContentType = "text/xml; charset=utf-8"
                ctx.Response.ContentLength64 = bytes.Length
                ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
                ' Closing the response sends it; the loop then waits for the next request.
                ctx.Response.Close()
            End While
        Catch ex As Exception   ' the listener was closed
        End Try
    End Sub
End Class
