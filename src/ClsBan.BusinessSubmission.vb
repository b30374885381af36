' Handles the business submission of a plate number. ywtj reads the plate's basic record, marks it
' in production and resaves its plan dates from the server clock. It then moves the plate's piece
' and roller positions to the requested targets, logging each move through procGw.Addrecord. The
' three helper methods each update rows keyed on 版号, and ywtj calls them with its own SqlCommand.
' changState and danzhiShow build their SQL through Tools in a fixed order: InitcomposeStr, then
' the values, then ComposetoStr.
Imports TELLEVAN.DataBase

Partial Public Class ClsBan


    Public Sub ywtj(ByVal cmd As SqlClient.SqlCommand, ByVal banhao As String, ByVal xiagun As String, ByVal xiapian As String)
        Dim t As New ClsBan
        Dim rs As struBan
        rs = t.queryBanBasicInfo(banhao, Nothing)
        rs.sysTime = ClsCommon.GetServerTime

        ' Like with * on both sides matches any category that contains the word, and the category
        ' is reduced to the bare term.
        If rs.banleibie Like "*空心*" Then
            rs.banleibie = "空心"
        End If

        If rs.banleibie Like "*带轴*" Then
            rs.banleibie = "带轴"
        End If
        changState(cmd, banhao, "在制")
        danzhiShow(cmd, banhao, True)

        ' The new due date keeps the old gap. If yfrqi was 172800 seconds after jgrqi, it becomes
        ' the server time plus 172800 seconds, and jgrqi becomes the server time. Single quotes in
        ' the plate number are doubled for the SQL literal.
        strSql = "dbo.[TELLEVAN_sp_SaveJiHua] @banhao='" & Replace(rs.banhao, "'", "''") & "',@jgrqi='" & rs.sysTime & "',@yfrqi='" & Convert.ToDateTime(rs.sysTime).AddSeconds(DateDiff(DateInterval.Second, Convert.ToDateTime(rs.jgrqi), Convert.ToDateTime(rs.yfrqi))).ToString & "'"
        g_Data.ExecuteNonQuery(cmd, strSql)

        ' The piece target is handled before the roller target, and each branch writes a log row
        ' typed WP, WR or WG.
        If xiapian = "009" Then
            procGw.pianWc(banhao, "业务", "009", rs.sysTime, cmd)
            procGw.Addrecord(cmd, banhao, rs.zhshu, rs.xh, "", "009", rs.sysTime, "WP")

        ElseIf xiapian = "010" Then

            procGw.pianWc(banhao, "009", "", rs.sysTime, cmd)
            procGw.Addrecord(cmd, banhao, rs.zhshu, rs.xh, "", "010", rs.sysTime, "WR")
        ElseIf xiapian = "019" Then
            strSql = "update 生产_生产进度表 set 片位置='019' where 版号='" & Replace(banhao, "'", "''") & "' "
            g_Data.ExecuteNonQuery(cmd, strSql)
            procGw.Addrecord(cmd, banhao, rs.zhshu, rs.xh, "", "019", rs.sysTime, "WP")

        Else
            ' Any other piece target is handled like 010. The actual target is stored in 片位置2 and
            ' added to the log label after 010：.
            procGw.pianWc(banhao, "009", "", rs.sysTime, cmd)
            procGw.Addrecord(cmd, banhao, rs.zhshu, rs.xh, "", "010：" & xiapian, rs.sysTime, "WR")
            Dim strSql As String = "update 生产_生产进度表 set 片位置2='" & Replace(xiapian, "'", "''") & "' where 版号='" & Replace(banhao, "'", "''") & "'"
            g_Data.ExecuteNonQuery(cmd, strSql)
        End If
        ' Roller targets other than 0110, 009 and 019 leave the roller data unchanged.
        If xiagun = "0110" Then
            Dim Io As ClsBan.GunWei
            Io = procGw.querygw(banhao, "", "", cmd, "0")
            gunwc(cmd, banhao, rs.zhshu, rs.xh, "0110")
            changeJJprint(cmd, rs.banhao, False)
            procGw.Addrecord(cmd, banhao, rs.zhshu, rs.xh, "", "0110", rs.sysTime, "WR")
        ElseIf xiagun = "009" Then
            changState(cmd, banhao, "在制")
            gunwc(cmd, banhao, rs.zhshu, rs.xh, "009")
            changeJJprint(cmd, rs.banhao, False)
            procGw.Addrecord(cmd, banhao, rs.zhshu, rs.xh, "", "009", rs.sysTime, "WG")
        ElseIf xiagun = "019" Then

            changState(cmd, banhao, "在制")
            strSql = "update 生产_生产进度表 set 辊位置='019' where 版号='" & Replace(banhao, "'", "''") & "' "
            g_Data.ExecuteNonQuery(cmd, strSql)
            strSql = "update 生产_辊位置表 set 辊位置='019' where 版号='" & Replace(banhao, "'", "''") & "' "
            g_Data.ExecuteNonQuery(cmd, strSql)
            changeJJprint(cmd, rs.banhao, False)

            procGw.Addrecord(cmd, banhao, rs.zhshu, rs.xh, "", "019", rs.sysTime, "WG")
        End If
        ' 入库 and 财务 first go through the fallback piece branch above, and then both positions are
        ' overwritten here.
        If xiapian = "入库" Or xiapian = "财务" Then '下入库片之后，说明已经下完全部都工序了
            g_Data.ExecuteNonQuery(cmd, "update 生产_生产进度表 set 片位置='财务',辊位置='财务' where 版号='" & Replace(banhao, "'", "''") & "' ")

        End If

    End Sub

    Public Sub changState(ByVal cmd As SqlClient.SqlCommand, ByVal banhao As String, ByVal state As String)
        Tools.InitcomposeStr()
        Tools.SetTxtValue("状态", state)
        ' The same composed SET is applied to both the detail table and the master table, so their
        ' 状态 values stay equal.
        Dim strSql As String = Tools.ComposetoStr("update", "生产_产品资料表", "版号='" & Replace(banhao, "'", "''") & "'")
        g_Data.ExecuteNonQuery(cmd, strSql)
        strSql = Tools.ComposetoStr("update", "生产_产品资料主表", "版号='" & Replace(banhao, "'", "''") & "'")
        g_Data.ExecuteNonQuery(cmd, strSql)
    End Sub

    Public Sub changeJJprint(ByVal cmd As SqlClient.SqlCommand, ByVal banhao As String, ByVal bzhi As Boolean)
        ' CInt on a Boolean gives -1 for True and 0 for False, so those are the values written to
        ' 机加是否打印.
        Dim bval As Integer = CInt(bzhi)
        strSql = "update 生产_生产进度表 set 机加是否打印=" & bval & " where 版号='" & Replace(banhao, "'", "''") & "' "
        g_Data.ExecuteNonQuery(cmd, strSql)
    End Sub

    Public Sub danzhiShow(ByVal cmd As SqlClient.SqlCommand, ByVal banhao As String, ByVal x As Boolean)
        Tools.InitcomposeStr()
        Tools.SetValue("单支显示标志", x)
        Dim strSql As String = Tools.ComposetoStr("update", "生产_产品资料表", "版号='" & Replace(banhao, "'", "''") & "'")
        g_Data.ExecuteNonQuery(cmd, strSql)
    End Sub

End Class
