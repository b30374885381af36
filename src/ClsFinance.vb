Imports System.Data.SqlClient
Imports TELLEVAN.DataBase

Partial Public Class ClsFinance

    ''' <summary>
    ''' Single shared instance, created on the first call to getDefInstance and returned on every
    ''' later call.
    ''' </summary>
    Private Shared DefInstance As ClsFinance
    Public Shared Function getDefInstance() As ClsFinance
        If (DefInstance Is Nothing) Then
            DefInstance = New ClsFinance()
        End If

        Return DefInstance
    End Function

    Public type1 As StructClientManageType
    Dim strSql As String

    ''' <summary>
    ''' Upserts one 财务表 row keyed by 版号. Tools.InitcomposeStr clears the shared column/value list,
    ''' each Set call adds a pair, and ComposetoStr turns that list into SQL. If g_Data reports the
    ''' update as unsuccessful, the same pairs are composed again as an insert.
    ''' </summary>
    Public Sub AddCW(ByVal cmd As SqlClient.SqlCommand, ByVal cw As CW)
        Tools.InitcomposeStr()
        Tools.SetTxtValue("版号", cw.bh)
        ' Year 1 (the .NET default date) and year 1900 both mean "no date", so the column gets SQL
        ' null rather than a quoted date.
        If Not cw.djrq.Year = 1 And Not cw.djrq.Year = "1900" Then
            Tools.SetTxtValue("登记日期", cw.djrq)
        Else
            Tools.SetValue("登记日期", "null")
        End If

        If Not cw.srrq.Year = "1900" And Not cw.srrq.Year = "1" Then
            Tools.SetTxtValue("输入日期", cw.srrq)
        Else
            Tools.SetValue("输入日期", "null")
        End If

        Tools.SetTxtValue("客户名称", cw.khmc)
        Tools.SetTxtValueN("品名", cw.pm)
        Tools.SetTxtValue("加工支数", cw.jgzs)
        Tools.SetTxtValue("激光支数", cw.jiguangzs)
        Tools.SetTxtValue("自带料支数", cw.zidailiaozs)
        Tools.SetTxtValue("版长", cw.bc)
        Tools.SetTxtValue("周长", cw.zc)
        Tools.SetTxtValue("类别", cw.lb)
        Tools.SetTxtValue("版类", cw.bl)
        Tools.SetTxtValue("加工材料", cw.jgcl)
        Tools.SetTxtValue("总价", cw.zj)
        Tools.SetTxtValue("优惠", cw.yh)
        Tools.SetTxtValueN("备注", cw.bz)
        Tools.SetTxtValue("业务员", cw.ywy)
        Tools.SetTxtValue("办事处", cw.bsc)
        Tools.SetTxtValue("发版号", cw.fbh)
        Tools.SetTxtValue("议定价", cw.ydj)
        Tools.SetTxtValue("保价金额", cw.bjje)
        Tools.SetTxtValue("运费", cw.yf)
        Tools.SetTxtValue("合同号", cw.pact)
        ' Every add or update resets 审核 to "0", whatever value the row held before.
        Tools.SetTxtValue("审核", "0")
        Tools.SetTxtValue("市场部", cw.scb)
        Tools.SetTxtValue("印刷品种", cw.yspz)
        ' LLBF gets the same total as 总价.
        Tools.SetTxtValue("LLBF", cw.zj)
        ' dModify follows the register date and uses the same null rule.
        If Not cw.djrq.Year = 1 And Not cw.djrq.Year = "1900" Then
            Tools.SetTxtValue("dModify", cw.djrq)
        Else
            Tools.SetValue("dModify", "null")
        End If

        ' Apostrophes in the key are doubled so it stays one quoted literal, for example O'K
        ' becomes O''K.
        strSql = Tools.ComposetoStr("update", "财务表", "版号='" & Replace(cw.bh, "'", "''") & "'")
        ' When a command is supplied, both statements run through it, so they share its connection
        ' and any transaction on it. Otherwise g_Data's own overload is used.
        If Not cmd Is Nothing Then
            If Not g_Data.ExecuteNonQuery(cmd, strSql) Then
                strSql = Tools.ComposetoStr("insert", "财务表", "")
                g_Data.ExecuteNonQuery(cmd, strSql)
            End If
        Else
            If Not g_Data.ExecuteNonQuery(strSql) Then
                strSql = Tools.ComposetoStr("insert", "财务表", "")
                g_Data.ExecuteNonQuery(strSql)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Update-only counterpart of AddCW: it never inserts, and it writes a narrower column set plus
    ''' invoice and calculation fields. 总价, 审核 and the laser and own-material counts are left as
    ''' they are.
    ''' </summary>
    Public Sub EditCW(ByVal cmd As SqlClient.SqlCommand, ByVal cw As CW)
        Tools.InitcomposeStr()
        If Not cw.srrq.Year = "1900" And Not cw.srrq.Year = "1" Then
            Tools.SetTxtValue("输入日期", cw.srrq)
        Else
            Tools.SetValue("输入日期", "null")
        End If

        Tools.SetTxtValue("客户名称", cw.khmc)
        Tools.SetTxtValueN("品名", cw.pm)
        Tools.SetTxtValue("加工支数", cw.jgzs)
        Tools.SetTxtValue("版长", cw.bc)
        Tools.SetTxtValue("周长", cw.zc)
        Tools.SetTxtValue("类别", cw.lb)
        Tools.SetTxtValue("版类", cw.bl)
        Tools.SetTxtValue("加工材料", cw.jgcl)
        Tools.SetTxtValue("优惠", cw.yh)
        Tools.SetTxtValueN("备注", cw.bz)
        Tools.SetTxtValue("业务员", cw.ywy)
        Tools.SetTxtValue("办事处", cw.bsc)
        Tools.SetTxtValue("市场部", cw.scb)
        Tools.SetTxtValue("发票号", cw.fphao)
        Tools.SetTxtValue("计算类别", cw.jslb)
        Tools.SetTxtValue("计算单价", cw.jsdj)
        ' In this method dModify follows the input date, not the register date.
        If Not cw.srrq.Year = "1900" And Not cw.srrq.Year = "1" Then
            Tools.SetTxtValue("dModify", cw.srrq)
        Else
            Tools.SetValue("dModify", "null")
        End If

        strSql = Tools.ComposetoStr("update", "财务表", "版号 = '" & Replace(cw.bh, "'", "''") & "'")
        If Not cmd Is Nothing Then
            g_Data.ExecuteNonQuery(cmd, strSql)
        Else
            g_Data.ExecuteNonQuery(strSql)
        End If
    End Sub

    '根据版号更新激光支数和盐城自带料支数
    Public Sub updateJiganginfo(ByVal banhao As String, ByVal jgzs As Integer, ByVal ygzs As Integer, ByVal cmd As SqlCommand)
        ' Only the 版号 key is escaped, and both counts are written as quoted text. The caller must
        ' supply an open, ready command, because it is used directly.
        strSql = "update 财务表 set 激光支数='" & jgzs & "',自带料支数='" & ygzs & "' where 版号='" & Replace(banhao, "'", "''") & "'"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
    End Sub

End Class
