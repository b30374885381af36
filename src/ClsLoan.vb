''' <summary>
''' Records loans in 借款表, marks them repaid and lists them over a date range, sending every
''' statement through g_Data. AddJK inserts a row with 是否归还 at 0, AddHK flips that flag to 1 once a
''' payment covers the stored amount, and SearchJK turns the flag into a display label.
''' </summary>
Public Class ClsLoan
    ''' <summary>
    ''' Scratch SQL text shared by all methods; each one overwrites it before use.
    ''' </summary>
    Dim strSql As String
    Public Structure money
        Dim rq As DateTime
        Dim xm As String
        Dim je As Decimal
        Dim yjhk As String
        Dim yy As String
        Dim yesno As String
        Dim hkrq As String
        Dim ID As String
    End Structure
    Public Sub AddJK(ByVal JK As money)
        ' The builder calls run in this order: reset, set each column, then compose.
        Call TELLEVAN.DataBase.Tools.InitcomposeStr()
        Call TELLEVAN.DataBase.Tools.SetTxtValue("日期", JK.rq)
        Call TELLEVAN.DataBase.Tools.SetTxtValue("姓名", JK.xm)
        Call TELLEVAN.DataBase.Tools.SetTxtValue("金额", JK.je)
        Call TELLEVAN.DataBase.Tools.SetTxtValue("预计还款日期", JK.yjhk)
        Call TELLEVAN.DataBase.Tools.SetTxtValueN("借款原因", JK.yy)
        Call TELLEVAN.DataBase.Tools.SetTxtValue("是否归还", "0")
        strSql = TELLEVAN.DataBase.Tools.ComposetoStr("insert", "借款表", "")
        g_Data.ExecuteNonQuery(strSql)
    End Sub
    Public Sub AddHK(ByVal JK As money)
        Dim dt As New DataTable
        Dim loanAmount As Double
        strSql = "SELECT 金额 FROM 借款表 WHERE ID='" & Replace(JK.ID, "'", "''") & "'"
        dt = g_Data.GetDataTable(strSql)
        ' JK.ID must match an existing loan, since Rows(0) needs at least one row.
        loanAmount = dt.Rows(0)(0)
        ' All or nothing: for a 500 loan, a 300 payment changes nothing, while 500 or more marks
        ' the loan repaid with JK.hkrq.
        If Convert.ToDouble(JK.je) >= loanAmount Then
            Call TELLEVAN.DataBase.Tools.InitcomposeStr()
            Call TELLEVAN.DataBase.Tools.SetTxtValue("是否归还", "1")
            Call TELLEVAN.DataBase.Tools.SetTxtValue("还款日期", JK.hkrq)
            strSql = TELLEVAN.DataBase.Tools.ComposetoStr("update", "借款表", "ID = '" & Replace(JK.ID, "'", "''") & "'")
            g_Data.ExecuteNonQuery(strSql)
        End If
    End Sub
    Public Function SearchJK(ByVal atime As DateTime, ByVal btime As DateTime) As DataTable
        Dim sqlUnit As String
        If g_CurrentCultureName = "zh-CN" Then
            sqlUnit = "cText"
        Else
            ' Other cultures read the label column named after the culture and fall back to cText
            ' when that column is null.
            sqlUnit = "isnull([" & g_CurrentCultureName & "],cText) "
        End If
        ' Both bounds are written as invariant ISO 8601 text, so any locale gives the same query;
        ' BETWEEN includes both ends.
        strSql = "SELECT ID, 日期, 姓名, 金额, 预计还款日期, 借款原因,( select " & sqlUnit & " from sb_NormalType where 是否归还=cCode and cType='sfgh'  ), 还款日期 FROM 借款表 WHERE (日期 BETWEEN '" & atime.ToString("yyyy-MM-dd'T'HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "' AND '" & btime.ToString("yyyy-MM-dd'T'HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "')"
        Return g_Data.GetDataTable(strSql)
    End Function
End Class
