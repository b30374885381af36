' Builds two summary arrays of ClsBan.StruscTj from database queries, sharing the class-level
' fields strSql, dt and drow and the g_Data connection. tjQueryCjws runs three grouped queries
' over 生产_产品资料表 rows whose 预付日期 is before the current date, keeps only listed 车间 codes, and totals
' 支数 and 折合支数5500 per code. TjqueryScTao counts 生产_产品资料主表 rows in a date range for two date
' columns, filtered by 分类.
Imports TELLEVAN.DataBase
Partial Public Class ClsJiHua
    ''' <summary>
    ''' Slot 0 keeps an empty xiangmu, slots 1 to n hold one 车间 code each, and the slot after the
    ''' last code has xiangmu "结束"; callers should stop at that slot rather than at the array end.
    ''' </summary>
    Public Function tjQueryCjws(ByVal banlei As String) As ClsBan.StruscTj()
        ' Declaring the upper bound as 50 gives 51 slots, 0 to 50.
        Dim scTj(50) As ClsBan.StruscTj
        scTj(0).xiangmu = ""
        Dim i, j As Integer
        Dim strCj As String
        ' strCj holds the code of the slot being filled and is carried through all three loops;
        ' because the three code lists are disjoint, each code still gets its own slot.
        strCj = ""
        ' 折合支数5500 scales 版长*周长*支数 by 5500, e.g. 版长 100, 周长 55 and 支数 2 give 100*55*2/5500 = 2.
        ' COLLATE forces one collation for the 版号 comparison in the join.
        strSql = "select sum(a.版长*a.周长*a.支数/5500) as 折合支数5500,sum(支数) as 支数,版类,b.辊位置 as 车间 from 生产_产品资料表 a left  outer join (select 版号, count(*) as 生产支数,辊位置 from  生产_辊位置表 where (dbo.[生产_辊位置表].[State] =0 or dbo.[生产_辊位置表].[State] is null)  group by 版号,辊位置) b on a.版号=b.版号 COLLATE Chinese_PRC_CI_AS  where (a.[State] =0 or a.[State] is null) and  a.状态='在制' and (a.归类='0' or a.归类='1') and a.预付日期<getdate() group by b.辊位置,版类 order by b.辊位置 "
        dt = g_Data.GetDataTable(strSql)
        For i = 0 To dt.Rows.Count - 1
            drow = dt.Rows(i)
            ' Rows for any 车间 outside these four codes are skipped.
            Select Case Tools.GetTxt(drow("车间"))
                Case "0121", "01213", "0122", "011"
                Case Else
                    Continue For
            End Select
            ' Rows are ordered by 车间, so rows for one code are adjacent and a change of code opens
            ' the next slot. For example, rows (0121, BZ00001, 支数 3) and (0121, another 版类, 支数 5)
            ' give one slot with xiaozs 3 and dazs 5.
            If strCj <> Tools.GetTxt(drow("车间")) Then
                ' j starts at 0, so the first kept code lands in slot 1.
                j = j + 1
                strCj = Tools.GetTxt(drow("车间"))
                scTj(j).xiangmu = strCj
                If Tools.GetTxt(drow("版类")) = "BZ00001" Then
                    scTj(j).xiaozs = scTj(j).xiaozs + Tools.GetNum(drow("支数"))
                Else
                    scTj(j).dazs = scTj(j).dazs + Tools.GetNum(drow("支数"))
                End If
                scTj(j).zhzs5500 = scTj(j).zhzs5500 + Tools.GetNum(drow("折合支数5500"))

            Else
                If Tools.GetTxt(drow("版类")) = "BZ00001" Then
                    scTj(j).xiaozs = scTj(j).xiaozs + Tools.GetNum(drow("支数"))
                Else
                    scTj(j).dazs = scTj(j).dazs + Tools.GetNum(drow("支数"))
                End If
                scTj(j).zhzs5500 = scTj(j).zhzs5500 + Tools.GetNum(drow("折合支数5500"))
            End If
        Next
        ' This query takes the code from 片位置 in 生产_生产进度表 instead of 辊位置, keeping codes 010, 016
        ' and 009.
        strSql = "select sum(a.版长*a.周长*a.支数/5500) as 折合支数5500,sum(支数) as 支数,b.片位置 as 车间,版类 from 生产_产品资料表 a left  outer join (select 版号,片位置 from  生产_生产进度表 where (dbo.[生产_生产进度表].[State] =0 or dbo.[生产_生产进度表].[State] is null) ) b on a.版号=b.版号 COLLATE Chinese_PRC_CI_AS  where (a.[State] =0 or a.[State] is null) and  a.状态='在制' and (a.归类='0' or a.归类='1') and a.预付日期<getdate() group by b.片位置,版类 order by b.片位置"
        dt = g_Data.GetDataTable(strSql)
        For i = 0 To dt.Rows.Count - 1
            drow = dt.Rows(i)
            Select Case Tools.GetTxt(drow("车间"))
                Case "010", "016", "009"
                Case Else
                    Continue For
            End Select
            If strCj <> Tools.GetTxt(drow("车间")) Then
                j = j + 1
                strCj = Tools.GetTxt(drow("车间"))
                scTj(j).xiangmu = strCj
                If Tools.GetTxt(drow("版类")) = "BZ00001" Then
                    scTj(j).xiaozs = scTj(j).xiaozs + Tools.GetNum(drow("支数"))
                Else
                    scTj(j).dazs = scTj(j).dazs + Tools.GetNum(drow("支数"))
                End If
                scTj(j).zhzs5500 = scTj(j).zhzs5500 + Tools.GetNum(drow("折合支数5500"))

            Else
                If Tools.GetTxt(drow("版类")) = "BZ00001" Then
                    scTj(j).xiaozs = scTj(j).xiaozs + Tools.GetNum(drow("支数"))
                Else
                    scTj(j).dazs = scTj(j).dazs + Tools.GetNum(drow("支数"))
                End If
                scTj(j).zhzs5500 = scTj(j).zhzs5500 + Tools.GetNum(drow("折合支数5500"))
            End If
        Next
        ' This query keeps only progress rows where 辊位置 equals 片位置, for codes 013 and 015.
        strSql = "select sum(a.版长*a.周长*a.支数/5500) as 折合支数5500,sum(支数) as 支数,b.片位置 as 车间,版类 from 生产_产品资料表 a left  outer join (select 版号,片位置 from  生产_生产进度表 where (dbo.[生产_生产进度表].[State] =0 or dbo.[生产_生产进度表].[State] is null) and  (辊位置=片位置)) b on a.版号=b.版号 COLLATE Chinese_PRC_CI_AS where (a.[State] =0 or a.[State] is null) and  状态='在制'and (归类='0' or 归类='1') and a.预付日期<getdate() group by b.片位置,版类 order by b.片位置"
        dt = g_Data.GetDataTable(strSql)
        For i = 0 To dt.Rows.Count - 1
            drow = dt.Rows(i)
            Select Case Tools.GetTxt(drow("车间"))
                Case "013", "015"
                Case Else
                    Continue For
            End Select
            If strCj <> Tools.GetTxt(drow("车间")) Then
                j = j + 1
                strCj = Tools.GetTxt(drow("车间"))
                scTj(j).xiangmu = strCj
                If Tools.GetTxt(drow("版类")) = "BZ00001" Then
                    scTj(j).xiaozs = scTj(j).xiaozs + Tools.GetNum(drow("支数"))
                Else
                    scTj(j).dazs = scTj(j).dazs + Tools.GetNum(drow("支数"))
                End If
                scTj(j).zhzs5500 = scTj(j).zhzs5500 + Tools.GetNum(drow("折合支数5500"))
            Else
                If Tools.GetTxt(drow("版类")) = "BZ00001" Then
                    scTj(j).xiaozs = scTj(j).xiaozs + Tools.GetNum(drow("支数"))
                Else
                    scTj(j).dazs = scTj(j).dazs + Tools.GetNum(drow("支数"))
                End If
                scTj(j).zhzs5500 = scTj(j).zhzs5500 + Tools.GetNum(drow("折合支数5500"))
            End If
        Next
        ' The slot after the last filled one marks the end of the data.
        j = j + 1
        scTj(j).xiangmu = "结束"
        Return scTj
    End Function
    ''' <summary>
    ''' Slot 0 counts rows by 接稿日期 and slot 1 counts rows by 入库时间 whose 状态 is 入库 or 发版. Slot 2 is
    ''' never assigned.
    ''' </summary>
    Public Function TjqueryScTao(ByVal strq As Date, ByVal edrq As Date, ByVal banlei As String) As ClsBan.StruscTj()
        Dim sctj(2) As ClsBan.StruscTj
        With Me
            ' BETWEEN includes both end dates. Single quotes in banlei are doubled before it is
            ' placed inside the LIKE pattern.
            strSql = "select count(*) as 套数 from 生产_产品资料主表 where 接稿日期 between '" + strq.ToString + "' and '" + edrq.ToString + "' and (归类='0' or 归类='1')  And (dbo.[生产_产品资料主表].[State] =0 or dbo.[生产_产品资料主表].[State] is null) " + " and 分类 like '%" + Replace(banlei, "'", "''") + "%'"
        End With
        dt = g_Data.GetDataTable(strSql)
        ' count(*) without GROUP BY returns one row, so this branch runs whenever the query
        ' succeeds.
        If dt.Rows.Count > 0 Then
            sctj(0).xiangmu = "接活"
            sctj(0).hjzs = dt.Rows(0)("套数")
        End If
        With Me
            strSql = "select count(*) as 套数 from 生产_产品资料主表 where 入库时间 between '" + strq.ToString + "'  and '" + edrq.ToString + "' and (归类='0' or 归类='1')  And (dbo.[生产_产品资料主表].[State] =0 or dbo.[生产_产品资料主表].[State] is null) " + " and 分类 like '%" + Replace(banlei, "'", "''") + "%'" + "  and (状态='入库' or 状态='发版') "
        End With
        dt = g_Data.GetDataTable(strSql)
        If dt.Rows.Count > 0 Then
            sctj(1).xiangmu = "入库"
            sctj(1).hjzs = dt.Rows(0)("套数")
        End If

        Return sctj
    End Function
End Class
