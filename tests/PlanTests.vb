' Jobs J21-J26: promised delivery time, workshop plan times, plan load and plan-versus-done,
' production and business targets, the work-in-progress board, orders received/finished/late.
Public Class PlanTests

    Private Shared Function Uid() As String
        Return Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    Private Shared Function One(ByVal sql As String) As String
        Return ModCommonVariable.g_Data.GetOneResult(sql)
    End Function

    Private Shared Sub Exec(ByVal sql As String)
        ModCommonVariable.g_Data.ExecuteNonQuery(sql)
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
