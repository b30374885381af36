' Builds a work-in-progress statistics table for one product category (分类). It runs a series of
' SQL queries through g_Data.GetDataTable and folds each result into entries of a fixed
' ClsBan.StruscTj array. Each entry carries a label in xiangmu and counts split by 版类: rows whose
' 版类 is "BZ00001" go to xiaozs, every other 版类 goes to dazs, and the 折合支数5500 column is summed
' into zhzs5500. One running index m walks the array, so entries come out in the order the queries
' run. strSql, dt and drow are overwritten by each query in turn, and a last pass derives zhzs for
' every entry before the array is returned.
Imports TELLEVAN.DataBase

Partial Public Class ClsJiHua

    '查询车间产能
    Function tjQueryChejian(ByVal banlei As String) As ClsBan.StruscTj()
        ' i indexes query rows and m is the last filled entry of result. m starts at 0 and is
        ' raised before every new entry is written, so result(0) never receives counts and the
        ' first real entry is index 1.
        Dim i, m As Integer
        ' bz holds the last grouping key that opened an entry. A matching row whose key differs
        ' from bz opens a new entry; a row with the same key adds to the current one.
        Dim bz As String
        Dim result() As ClsBan.StruscTj
        ' ReDim(50) gives indices 0 to 50. Counting every entry the method can open gives at most
        ' 30: up to 3 from each of the first three passes, 8 from the 凹样辊 through 镀铬退镀 sections,
        ' and 13 fixed ones through 结束. Adding a section means rechecking this bound.
        ReDim result(50)
        ' Doubling single quotes keeps a quote inside banlei from ending the SQL string literal.
        ' The escaped value is concatenated into every query below.
        banlei = Replace(banlei, "'", "''")
        ' Counts active roll rows (State 0 or null) per 版号 and 辊位置2 and joins them to
        ' in-production products (状态 '在制', 归类 '0' or '1') of this 分类. 折合支数5500 scales each plate
        ' by 版长*周长/5500 times its roll count; for example 版长 1100, 周长 500 and 2 rolls give
        ' 1100*500*2/5500 = 200.
        strSql = "select sum(a.版长*a.周长*b.生产支数/5500) as 折合支数5500,sum(a.支数) as 支数,sum(b.生产支数) as 生产支数, b.辊位置2 as 工序,a.版类 from 生产_产品资料表 a left  outer join (select 版号, count(*) as 生产支数,辊位置2 from  生产_辊位置表 where (dbo.[生产_辊位置表].[State] =0 or dbo.[生产_辊位置表].[State] is null) group by 版号,辊位置2) b on a.版号=b.版号 COLLATE Chinese_PRC_CI_AS  where (a.[State] =0 or a.[State] is null) and  a.状态='在制' and (a.归类='0' or a.归类='1') and a.分类 = '" & banlei & "'  "
        ' Ordering by 辊位置2 then 版类 keeps all rows of one 工序 together. The bz test in the loop
        ' relies on this; an unordered result could open two entries for the same code.
        strSql = strSql & " group by b.辊位置2,版类  order by b.辊位置2,版类"
        dt = g_Data.GetDataTable(strSql)
        ' Slot 0 only receives an empty label and is left otherwise unfilled.
        result(0).xiangmu = ""
        bz = ""
        For i = 0 To dt.Rows.Count - 1
            drow = dt.Rows(i)
            ' Only the three listed 工序 codes produce entries, and rows with any other value are
            ' skipped.
            Select Case Tools.GetTxt(drow("工序"))
                Case "01212", "01313", "01221"
                    ' Worked case: rows (01212, BZ00001, 3 rolls, 1.2), (01212, other 版类, 5, 2.0)
                    ' and (01313, other, 4, 1.5) give entry 1 = 01212 with xiaozs 3, dazs 5 and
                    ' zhzs5500 3.2. They give entry 2 = 01313 with dazs 4 and zhzs5500 1.5.
                    If bz <> Tools.GetTxt(drow("工序")) Then
                        m = m + 1
                        result(m).xiangmu = Tools.GetTxt(drow("工序"))
                        If Tools.GetTxt(drow("版类")) = "BZ00001" Then
                            result(m).xiaozs = result(m).xiaozs + Tools.GetNum(drow("生产支数"))
                        Else
                            result(m).dazs = result(m).dazs + Tools.GetNum(drow("生产支数"))
                        End If
                        result(m).zhzs5500 = result(m).zhzs5500 + Tools.GetNum(drow("折合支数5500"))
                        bz = Tools.GetTxt(drow("工序"))
                    Else

                        ' A matching row with the same key as the previous one adds into the entry
                        ' already opened. Because of the ordering, this is another 版类 of the same
                        ' 工序.
                        If Tools.GetTxt(drow("版类")) = "BZ00001" Then
                            result(m).xiaozs = result(m).xiaozs + Tools.GetNum(drow("生产支数"))
                        Else
                            result(m).dazs = result(m).dazs + Tools.GetNum(drow("生产支数"))
                        End If
                        result(m).zhzs5500 = result(m).zhzs5500 + Tools.GetNum(drow("折合支数5500"))
                    End If
            End Select
        Next
        ' The second pass repeats the first query but groups the roll rows by 辊位置 instead of 辊位置2
        ' and exposes it as 车间.
        strSql = "select sum(a.版长*a.周长*b.生产支数/5500) as 折合支数5500,sum(a.支数) as 支数,sum(b.生产支数) as 生产支数, b.辊位置 as 车间,a.版类 from 生产_产品资料表 a left  outer join (select 版号, count(*) as 生产支数,辊位置 from  生产_辊位置表 where (dbo.[生产_辊位置表].[State] =0 or dbo.[生产_辊位置表].[State] is null) group by 版号,辊位置) b on a.版号=b.版号 COLLATE Chinese_PRC_CI_AS  where (a.[State] =0 or a.[State] is null) and  a.状态='在制' and (a.归类='0' or a.归类='1') and a.分类 = '" & banlei & "' "
        strSql = strSql & " group by b.辊位置,版类  order by b.辊位置,版类"
        dt = g_Data.GetDataTable(strSql)
        ' bz is cleared so the first matching 车间 row opens a fresh entry instead of being compared
        ' with a 工序 code from the first pass.
        result(0).xiangmu = ""
        bz = ""
        For i = 0 To dt.Rows.Count - 1
            drow = dt.Rows(i)
            ' Only 车间 codes 011, 0116 and 0171 take entries, following the same open-or-accumulate
            ' rule as the first pass.
            Select Case Tools.GetTxt(drow("车间"))
                Case "011", "0116", "0171"
                    If bz <> Tools.GetTxt(drow("车间")) Then
                        m = m + 1
                        result(m).xiangmu = Tools.GetTxt(drow("车间"))
                        If Tools.GetTxt(drow("版类")) = "BZ00001" Then
                            result(m).xiaozs = result(m).xiaozs + Tools.GetNum(drow("生产支数"))
                        Else
                            result(m).dazs = result(m).dazs + Tools.GetNum(drow("生产支数"))
                        End If
                        result(m).zhzs5500 = result(m).zhzs5500 + Tools.GetNum(drow("折合支数5500"))
                        bz = Tools.GetTxt(drow("车间"))
                    Else
                        If Tools.GetTxt(drow("版类")) = "BZ00001" Then
                            result(m).xiaozs = result(m).xiaozs + Tools.GetNum(drow("生产支数"))
                        Else
                            result(m).dazs = result(m).dazs + Tools.GetNum(drow("生产支数"))
                        End If
                        result(m).zhzs5500 = result(m).zhzs5500 + Tools.GetNum(drow("折合支数5500"))
                    End If
            End Select
        Next
        ' The third pass reads positions from 生产_生产进度表 instead of counting roll rows. It leaves
        ' out progress rows whose 辊位置 is '入库' or '0172', and it sums the product's own 支数, both in
        ' 折合支数5500 and in the counts below.
        strSql = "select sum(a.版长*a.周长*a.支数/5500) as 折合支数5500,sum(支数) as 支数,b.片位置 as 车间,版类 from 生产_产品资料表 a left  outer join (select 版号,片位置 from  生产_生产进度表 where (dbo.[生产_生产进度表].[State] =0 or dbo.[生产_生产进度表].[State] is null) and  (辊位置<>'入库' and 辊位置<>'0172')) b on a.版号=b.版号 COLLATE Chinese_PRC_CI_AS  where (a.[State] =0 or a.[State] is null) and  a.状态='在制' and (a.归类='0' or a.归类='1') and a.分类 = '" & banlei & "'"
        strSql = strSql & " group by b.片位置,版类  order by b.片位置,版类"
        dt = g_Data.GetDataTable(strSql)
        ' bz is not cleared here. It still holds "" or one of 011, 0116 and 0171, none of which
        ' equals 009, 010 or 016, so the first matching row still opens a new entry.
        For i = 0 To dt.Rows.Count - 1
            drow = dt.Rows(i)
            Select Case Tools.GetTxt(drow("车间"))
                Case "009", "010", "016"
                    If bz <> Tools.GetTxt(drow("车间")) Then
                        m = m + 1
                        result(m).xiangmu = Tools.GetTxt(drow("车间"))
                        If Tools.GetTxt(drow("版类")) = "BZ00001" Then
                            ' This pass adds the product 支数 column rather than a 生产支数 roll count.
                            result(m).xiaozs = result(m).xiaozs + Tools.GetNum(drow("支数"))
                        Else
                            result(m).dazs = result(m).dazs + Tools.GetNum(drow("支数"))
                        End If
                        result(m).zhzs5500 = result(m).zhzs5500 + Tools.GetNum(drow("折合支数5500"))
                        bz = Tools.GetTxt(drow("车间"))
                    Else
                        If Tools.GetTxt(drow("版类")) = "BZ00001" Then
                            result(m).xiaozs = result(m).xiaozs + Tools.GetNum(drow("支数"))
                        Else
                            result(m).dazs = result(m).dazs + Tools.GetNum(drow("支数"))
                        End If
                        result(m).zhzs5500 = result(m).zhzs5500 + Tools.GetNum(drow("折合支数5500"))
                    End If
            End Select
        Next
        ' Counts roll rows at 辊位置 '015' only. The inner join drops products without such rows, and
        ' grouping by 版类 alone gives at most one row per 版类.
        strSql = "select sum(a.版长*a.周长*b.生产支数/5500) as 折合支数5500,sum(支数) as 支数,sum(b.生产支数) as 生产支数,版类 from 生产_产品资料表 a inner join (select 版号, count(*) as 生产支数,辊位置 from  生产_辊位置表 where (dbo.[生产_辊位置表].[State] =0 or dbo.[生产_辊位置表].[State] is null) and  (辊位置='015') group by 版号,辊位置) b on a.版号=b.版号  where (a.[State] =0 or a.[State] is null) and  a.状态='在制'  and (归类='0' or 归类='1')  and a.分类 = '" & banlei & "' "
        strSql = strSql & " group by 版类  order by 版类"
        dt = g_Data.GetDataTable(strSql)
        ' The 凹样辊 entry is opened before the loop, so it appears even when the query returns no
        ' rows.
        m = m + 1
        result(m).xiangmu = "凹样辊"
        For i = 0 To dt.Rows.Count - 1
            drow = dt.Rows(i)
            If Tools.GetTxt(drow("版类")) = "BZ00001" Then
                result(m).xiaozs = result(m).xiaozs + Tools.GetNum(drow("生产支数"))
            Else
                result(m).dazs = result(m).dazs + Tools.GetNum(drow("生产支数"))
            End If
            result(m).zhzs5500 = result(m).zhzs5500 + Tools.GetNum(drow("折合支数5500"))
        Next
        ' Joins progress rows at 片位置 '015' to in-production products and sums product 支数 per 片位置
        ' and 版类.
        strSql = "select sum(a.版长*a.周长*a.支数/5500) as 折合支数5500,sum(支数) as 支数,b.片位置 as 车间,版类 from 生产_产品资料表 a inner join (select 版号,片位置 from  生产_生产进度表 where (dbo.[生产_生产进度表].[State] =0 or dbo.[生产_生产进度表].[State] is null) and  ( 片位置='015')) b on a.版号=b.版号 COLLATE Chinese_PRC_CI_AS where (a.[State] =0 or a.[State] is null) and  状态='在制'and (归类='0' or 归类='1') and a.分类 = '" & banlei & "'"
        strSql = strSql & " group by b.片位置,版类  order by b.片位置,版类"
        dt = g_Data.GetDataTable(strSql)
        For i = 0 To dt.Rows.Count - 1
            drow = dt.Rows(i)
            Select Case Tools.GetTxt(drow("车间"))
                Case "015"
                    ' bz holds "" or a code from the earlier passes, none equal to 015, so the
                    ' first row opens the 凹样片 entry and later rows add to it. With no rows, no
                    ' entry is opened.
                    If bz <> Tools.GetTxt(drow("车间")) Then
                        m = m + 1
                        result(m).xiangmu = "凹样片"
                        If Tools.GetTxt(drow("版类")) = "BZ00001" Then
                            result(m).xiaozs = result(m).xiaozs + Tools.GetNum(drow("支数"))
                        Else
                            result(m).dazs = result(m).dazs + Tools.GetNum(drow("支数"))
                        End If
                        result(m).zhzs5500 = result(m).zhzs5500 + Tools.GetNum(drow("折合支数5500"))
                        bz = Tools.GetTxt(drow("车间"))
                    Else
                        If Tools.GetTxt(drow("版类")) = "BZ00001" Then
                            result(m).xiaozs = result(m).xiaozs + Tools.GetNum(drow("支数"))
                        Else
                            result(m).dazs = result(m).dazs + Tools.GetNum(drow("支数"))
                        End If
                        result(m).zhzs5500 = result(m).zhzs5500 + Tools.GetNum(drow("折合支数5500"))
                    End If
            End Select
        Next


        ' Joins three sets on 版号. a gives each plate's 折合 value for one piece (sum of 版长*周长/5500)
        ' and its 支数, b keeps plates with a progress row at 片位置 '015', and c counts their roll
        ' rows at 辊位置 '015'. 折合支数5500 is a's per-piece value times that roll count, and with no
        ' GROUP BY the loop sums the joined rows one by one.
        strSql = "select a.版类,a.支数,c.生产支数,a.折合支数5500*c.生产支数 as 折合支数5500 from (select 版号,版类,sum(版长*周长/5500) as 折合支数5500,sum(支数)as 支数 from dbo.生产_产品资料表 where (dbo.[生产_产品资料表].[State] =0 or dbo.[生产_产品资料表].[State] is null) and  状态='在制' and (归类='1' or 归类='0') and 分类 = '" & banlei & "' group by 版号,版类) a inner join (select 版号,片位置 from  生产_生产进度表 where (生产_生产进度表.[State] =0 or 生产_生产进度表.[State] is null) and  ( 片位置='015')) b on a.版号=b.版号 inner join (select 版号, count(*) as 生产支数,辊位置 from  生产_辊位置表 where (dbo.[生产_辊位置表].[State] =0 or dbo.[生产_辊位置表].[State] is null) and (辊位置='015') group by 版号,辊位置) c on a.版号=b.版号 and a.版号=c.版号"
        dt = g_Data.GetDataTable(strSql)
        ' Like 凹样辊, the 015 entry is opened whether or not any row comes back.
        m = m + 1
        result(m).xiangmu = "015"
        For i = 0 To dt.Rows.Count - 1
            drow = dt.Rows(i)
            If Tools.GetTxt(drow("版类")) = "BZ00001" Then
                result(m).xiaozs = result(m).xiaozs + Tools.GetNum(drow("生产支数"))
            Else
                result(m).dazs = result(m).dazs + Tools.GetNum(drow("生产支数"))
            End If
            result(m).zhzs5500 = result(m).zhzs5500 + Tools.GetNum(drow("折合支数5500"))
        Next
        ' Counts roll rows at 辊位置 '013', but only for plates that have an active progress row at
        ' 片位置 '013' or '014'. EXISTS filters on those rows without multiplying the roll counts
        ' when a plate has several of them.
        strSql = "select sum(a.版长*a.周长*b.生产支数/5500) as 折合支数5500,sum(支数) as 支数,sum(b.生产支数) as 生产支数,版类 from 生产_产品资料表 a inner join (select 版号, count(*) as 生产支数,辊位置 from  生产_辊位置表 where (dbo.[生产_辊位置表].[State] =0 or dbo.[生产_辊位置表].[State] is null) and  (辊位置='013' ) group by 版号,辊位置) b on a.版号=b.版号 where exists (select 1 from 生产_生产进度表 c where (c.[State] =0 or c.[State] is null) and  a.版号=c.版号 and (c.片位置='013' or c.片位置='014')) and  (a.[State] =0 or a.[State] is null) and a.状态='在制'  and (归类='0' or 归类='1') and a.分类 = '" & banlei & "'"
        strSql = strSql & " group by 版类  order by 版类"
        dt = g_Data.GetDataTable(strSql)
        ' This entry and the next four open only when the query returns rows. With an empty
        ' result, m stays put and the loop does not run, so the previous entry is left unchanged.
        If dt.Rows.Count > 0 Then
            m = m + 1
            result(m).xiangmu = "013"
            bz = "013"
        End If
        For i = 0 To dt.Rows.Count - 1
            drow = dt.Rows(i)
            If Tools.GetTxt(drow("版类")) = "BZ00001" Then
                result(m).xiaozs = result(m).xiaozs + Tools.GetNum(drow("生产支数"))
            Else
                result(m).dazs = result(m).dazs + Tools.GetNum(drow("生产支数"))
            End If
            result(m).zhzs5500 = result(m).zhzs5500 + Tools.GetNum(drow("折合支数5500"))
        Next

        ' Sums product 支数 for progress rows at 片位置 '013' or '014'. Both positions fall into the
        ' single 电雕片 entry even though the rows are grouped by 片位置 as well as 版类.
        strSql = "select sum(a.版长*a.周长*a.支数/5500) as 折合支数5500,sum(支数) as 支数,b.片位置 as 车间,版类 from 生产_产品资料表 a inner join (select 版号,片位置 from  生产_生产进度表 where (dbo.[生产_生产进度表].[State] =0 or dbo.[生产_生产进度表].[State] is null) and  (片位置='013' or 片位置='014')) b on a.版号=b.版号 COLLATE Chinese_PRC_CI_AS where (a.[State] =0 or a.[State] is null) and  状态='在制'and (归类='0' or 归类='1') and a.分类 = '" & banlei & "'"
        strSql = strSql & " group by b.片位置 ,版类  order by b.片位置 ,版类"
        dt = g_Data.GetDataTable(strSql)
        If dt.Rows.Count > 0 Then
            m = m + 1
            result(m).xiangmu = "电雕片"
            bz = "电雕片"
        End If
        For i = 0 To dt.Rows.Count - 1
            drow = dt.Rows(i)
            If Tools.GetTxt(drow("版类")) = "BZ00001" Then
                result(m).xiaozs = result(m).xiaozs + Tools.GetNum(drow("支数"))
            Else
                result(m).dazs = result(m).dazs + Tools.GetNum(drow("支数"))
            End If
            result(m).zhzs5500 = result(m).zhzs5500 + Tools.GetNum(drow("折合支数5500"))
        Next
        '0103非本色
        strSql = "select sum(a.版长*a.周长*a.支数/5500) as 折合支数5500,sum(支数) as 支数,b.片位置 as 车间,版类 from 生产_产品资料表 a inner join (select 版号,片位置 from  生产_生产进度表 where ( 生产_生产进度表.[State] =0 or  生产_生产进度表.[State] is null) and  (片位置='0103' and 辊位置='013')) b on a.版号=b.版号 COLLATE Chinese_PRC_CI_AS where (a.[State] =0 or a.[State] is null) and  状态='在制'and (归类='0' or 归类='1') and a.分类 = '" & banlei & "'"
        strSql = strSql & " group by b.片位置 ,版类  order by b.片位置 ,版类"
        dt = g_Data.GetDataTable(strSql)
        If dt.Rows.Count > 0 Then
            m = m + 1
            result(m).xiangmu = "拼版片"
            bz = "拼版片"
        End If
        For i = 0 To dt.Rows.Count - 1
            drow = dt.Rows(i)
            If Tools.GetTxt(drow("版类")) = "BZ00001" Then
                result(m).xiaozs = result(m).xiaozs + Tools.GetNum(drow("支数"))
            Else
                result(m).dazs = result(m).dazs + Tools.GetNum(drow("支数"))
            End If
            result(m).zhzs5500 = result(m).zhzs5500 + Tools.GetNum(drow("折合支数5500"))
        Next

        ' Roll rows at 辊位置 '014' are counted per 版类 into the 014 entry.
        strSql = "select sum(a.版长*a.周长*b.生产支数/5500) as 折合支数5500,sum(支数) as 支数,sum(b.生产支数) as 生产支数,版类 from 生产_产品资料表 a inner join (select 版号, count(*) as 生产支数,辊位置 from  生产_辊位置表 where (dbo.[生产_辊位置表].[State] =0 or dbo.[生产_辊位置表].[State] is null) and  ( 辊位置='014' ) group by 版号,辊位置) b on a.版号=b.版号  where (a.[State] =0 or a.[State] is null) and  a.状态='在制'  and (归类='0' or 归类='1') and a.分类 = '" & banlei & "'"
        strSql = strSql & " group by 版类  order by 版类"
        dt = g_Data.GetDataTable(strSql)
        If dt.Rows.Count > 0 Then
            m = m + 1
            result(m).xiangmu = "014"
            bz = "014"
        End If
        For i = 0 To dt.Rows.Count - 1
            drow = dt.Rows(i)
            If Tools.GetTxt(drow("版类")) = "BZ00001" Then
                result(m).xiaozs = result(m).xiaozs + Tools.GetNum(drow("生产支数"))
            Else
                result(m).dazs = result(m).dazs + Tools.GetNum(drow("生产支数"))
            End If
            result(m).zhzs5500 = result(m).zhzs5500 + Tools.GetNum(drow("折合支数5500"))
        Next
        ' Unlike the other roll queries, this one takes 归类 '3' rather than '0' or '1'. It aliases
        ' the summed roll count as 支数, which is why the loop reads 支数 here.
        strSql = "select sum(a.版长*a.周长*b.生产支数/5500) as 折合支数5500,sum(b.生产支数) as 支数,版类 from 生产_产品资料表 a inner join (select 版号, count(*) as 生产支数,辊位置 from  生产_辊位置表 where (dbo.[生产_辊位置表].[State] =0 or dbo.[生产_辊位置表].[State] is null) and  (辊位置='01221' ) group by 版号,辊位置) b on a.版号=b.版号  where (a.[State] =0 or a.[State] is null) and  a.状态='在制'  and (归类='3' )  and a.分类 = '" & banlei & "'"
        strSql = strSql & " group by 版类  order by 版类"
        dt = g_Data.GetDataTable(strSql)
        If dt.Rows.Count > 0 Then
            m = m + 1
            result(m).xiangmu = "镀铬退镀"
            bz = "镀铬退镀"
        End If
        For i = 0 To dt.Rows.Count - 1
            drow = dt.Rows(i)
            If Tools.GetTxt(drow("版类")) = "BZ00001" Then
                result(m).xiaozs = result(m).xiaozs + Tools.GetNum(drow("支数"))
            Else
                result(m).dazs = result(m).dazs + Tools.GetNum(drow("支数"))
            End If
            result(m).zhzs5500 = result(m).zhzs5500 + Tools.GetNum(drow("折合支数5500"))
        Next
        ' From here on each entry is opened unconditionally before its query, so these labels
        ' always appear, in this order.
        m = m + 1
        result(m).xiangmu = "雕前"
        ' Sums roll counts over five 辊位置 codes at once. The subquery groups by 版号 and 辊位置, so a
        ' plate with rolls at two of these positions adds both counts.
        strSql = "select sum(a.版长*a.周长*b.生产支数/5500) as 折合支数5500,sum(b.生产支数) as 支数,版类 from 生产_产品资料表 a inner join (select 版号, count(*) as 生产支数,辊位置 from  生产_辊位置表 where (dbo.[生产_辊位置表].[State] =0 or dbo.[生产_辊位置表].[State] is null) and  (辊位置='0116' or 辊位置='011'  or 辊位置='009'  or 辊位置='01212' or 辊位置='01313') group by 版号,辊位置) b on a.版号=b.版号  where (a.[State] =0 or a.[State] is null) and  a.状态='在制'  and (归类='0' or 归类='1') and a.分类 = '" & banlei & "' "
        strSql = strSql & " group by 版类 "
        dt = g_Data.GetDataTable(strSql)
        Dim banlei1 As String
        For i = 0 To dt.Rows.Count - 1
            drow = dt.Rows(i)
            banlei1 = drow("版类").ToString
            ' Grouping by 版类 alone yields at most one row per 版类 here and in the blocks below.
            ' Assigning xiaozs directly therefore gives the same value as adding it, while dazs
            ' adds up every other 版类.
            If banlei1 = "BZ00001" Then
                result(m).xiaozs = drow("支数")
            Else
                result(m).dazs += drow("支数")
            End If
            result(m).zhzs5500 = result(m).zhzs5500 + Tools.GetNum(drow("折合支数5500"))

        Next

        m = m + 1
        result(m).xiangmu = "电雕辊"
        ' 电雕辊 covers roll rows at '013' and '014' together and reads the 生产支数 roll count, not the
        ' product 支数.
        strSql = "select sum(a.版长*a.周长*b.生产支数/5500) as 折合支数5500,sum(支数) as 支数,sum(b.生产支数) as 生产支数,版类 from 生产_产品资料表 a inner join (select 版号, count(*) as 生产支数,辊位置 from  生产_辊位置表 where (dbo.[生产_辊位置表].[State] =0 or dbo.[生产_辊位置表].[State] is null) and  (辊位置='013' or 辊位置='014' ) group by 版号,辊位置) b on a.版号=b.版号  where (a.[State] =0 or a.[State] is null) and  a.状态='在制'  and (归类='0' or 归类='1') and a.分类 = '" & banlei & "'"
        strSql = strSql & " group by 版类 "
        dt = g_Data.GetDataTable(strSql)
        For i = 0 To dt.Rows.Count - 1
            drow = dt.Rows(i)
            banlei1 = drow("版类").ToString
            If banlei1 = "BZ00001" Then
                result(m).xiaozs = drow("生产支数")
            Else
                result(m).dazs += drow("生产支数")
            End If
            result(m).zhzs5500 = result(m).zhzs5500 + Tools.GetNum(drow("折合支数5500"))

        Next

        m = m + 1
        result(m).xiangmu = "雕后"
        ' 雕后 combines roll positions 01221, 015, 016 and 007, counted the same way as 雕前.
        strSql = "select sum(a.版长*a.周长*b.生产支数/5500) as 折合支数5500,sum(b.生产支数) as 支数,版类 from 生产_产品资料表 a inner join (select 版号, count(*) as 生产支数,辊位置 from  生产_辊位置表 where (dbo.[生产_辊位置表].[State] =0 or dbo.[生产_辊位置表].[State] is null) and  (辊位置='01221' or 辊位置='015' or 辊位置='016' or 辊位置='007' )  group by 版号,辊位置) b on a.版号=b.版号  where (a.[State] =0 or a.[State] is null) and  a.状态='在制'  and (归类='0' or 归类='1') and a.分类 = '" & banlei & "'"
        strSql = strSql & " group by 版类 "
        dt = g_Data.GetDataTable(strSql)
        For i = 0 To dt.Rows.Count - 1
            drow = dt.Rows(i)
            banlei1 = drow("版类").ToString
            If banlei1 = "BZ00001" Then
                result(m).xiaozs = drow("支数")
            Else
                result(m).dazs += drow("支数")
            End If
            result(m).zhzs5500 = result(m).zhzs5500 + Tools.GetNum(drow("折合支数5500"))

        Next


        m = m + 1
        result(m).xiangmu = "合计"
        ' 合计 reads the product table alone, so it counts every in-production product of this 分类 by
        ' its own 支数, whatever its position.
        strSql = "select sum(版长*周长*支数/5500) as 折合支数5500,sum(支数) as 支数,版类 from 生产_产品资料表 where (dbo.[生产_产品资料表].[State] =0 or dbo.[生产_产品资料表].[State] is null) and  状态='在制' and (归类='0' or 归类='1') and 分类 = '" & banlei & "'"
        strSql = strSql & " group by 版类 "
        dt = g_Data.GetDataTable(strSql)
        For i = 0 To dt.Rows.Count - 1
            drow = dt.Rows(i)
            banlei1 = drow("版类").ToString
            If banlei1 = "BZ00001" Then
                result(m).xiaozs = drow("支数")
            Else
                result(m).dazs += drow("支数")
            End If
            result(m).zhzs5500 = result(m).zhzs5500 + Tools.GetNum(drow("折合支数5500"))

        Next
        m = m + 1
        result(m).xiangmu = "停制"
        ' getdate()-30 subtracts 30 days in SQL Server, so 停制 only covers stopped products whose
        ' 接稿日期 falls within the last 30 days. 停制累计 below drops that limit.
        strSql = "select sum(版长*周长*支数/5500) as 折合支数5500,sum(支数) as 支数,版类 from 生产_产品资料表 where (dbo.[生产_产品资料表].[State] =0 or dbo.[生产_产品资料表].[State] is null) and  状态='停制' and 接稿日期>getdate()-30 and (归类='0' or 归类='1') and 分类 = '" & banlei & "' "
        strSql = strSql & " group by 版类 "
        dt = g_Data.GetDataTable(strSql)
        For i = 0 To dt.Rows.Count - 1
            drow = dt.Rows(i)
            banlei1 = drow("版类").ToString
            If banlei1 = "BZ00001" Then
                result(m).xiaozs = drow("支数")
            Else
                result(m).dazs += drow("支数")
            End If
            result(m).zhzs5500 = result(m).zhzs5500 + Tools.GetNum(drow("折合支数5500"))

        Next
        m = m + 1
        result(m).xiangmu = "停制累计"
        strSql = "select sum(版长*周长*支数/5500) as 折合支数5500,sum(支数) as 支数,版类 from 生产_产品资料表 where (dbo.[生产_产品资料表].[State] =0 or dbo.[生产_产品资料表].[State] is null) and  状态='停制' and (归类='0' or 归类='1') and 分类 = '" & banlei & "' "
        strSql = strSql & " group by 版类 "
        dt = g_Data.GetDataTable(strSql)
        For i = 0 To dt.Rows.Count - 1
            drow = dt.Rows(i)
            banlei1 = drow("版类").ToString
            If banlei1 = "BZ00001" Then
                result(m).xiaozs = drow("支数")
            Else
                result(m).dazs += drow("支数")
            End If
            result(m).zhzs5500 = result(m).zhzs5500 + Tools.GetNum(drow("折合支数5500"))

        Next
        m = m + 1
        result(m).xiangmu = "超期"
        ' 超期 takes in-production products whose 预付日期 is already earlier than the server's current
        ' time.
        strSql = "select sum(版长*周长*支数/5500) as 折合支数5500,sum(支数) as 支数,版类 from  生产_产品资料表 where (dbo.[生产_产品资料表].[State] =0 or dbo.[生产_产品资料表].[State] is null) and  状态='在制' and (归类='0' or 归类='1') and 预付日期<getdate() and 分类 = '" & banlei & "'"
        strSql = strSql & " group by 版类 "
        dt = g_Data.GetDataTable(strSql)
        For i = 0 To dt.Rows.Count - 1
            drow = dt.Rows(i)
            banlei1 = drow("版类").ToString
            If banlei1 = "BZ00001" Then
                result(m).xiaozs = drow("支数")
            Else
                result(m).dazs += drow("支数")
            End If
            result(m).zhzs5500 = result(m).zhzs5500 + Tools.GetNum(drow("折合支数5500"))

        Next
        m = m + 1
        result(m).xiangmu = "停制套"
        ' The 套 entries set hjzs only and leave xiaozs, dazs and zhzs5500 of these entries
        ' unwritten. count(支数) counts the rows whose 支数 is not null.
        strSql = "select count(支数) as 套数 from 生产_产品资料表 where (dbo.[生产_产品资料表].[State] =0 or dbo.[生产_产品资料表].[State] is null) and  状态='停制' and 接稿日期>getdate()-30 and (归类='0' or 归类='1') and 分类 = '" & banlei & "' "
        dt = g_Data.GetDataTable(strSql)
        ' An aggregate without GROUP BY returns exactly one row even when nothing matches, with a
        ' count of 0, so this check always passes.
        If dt.Rows.Count > 0 Then result(m).hjzs = dt.Rows(0).Item("套数")

        m = m + 1
        result(m).xiangmu = "停制累计套"
        strSql = "select count(支数) as 套数  from 生产_产品资料表 where (dbo.[生产_产品资料表].[State] =0 or dbo.[生产_产品资料表].[State] is null) and  状态='停制' and (归类='0' or 归类='1') and 分类 = '" & banlei & "' "
        dt = g_Data.GetDataTable(strSql)
        If dt.Rows.Count > 0 Then result(m).hjzs = dt.Rows(0).Item("套数")

        m = m + 1
        result(m).xiangmu = "超期套"
        strSql = "select count(支数) as 套数 from  生产_产品资料表 where (dbo.[生产_产品资料表].[State] =0 or dbo.[生产_产品资料表].[State] is null) and  状态='在制' and (归类='0' or 归类='1') and 预付日期<getdate() and 分类 = '" & banlei & "'"
        dt = g_Data.GetDataTable(strSql)
        If dt.Rows.Count > 0 Then result(m).hjzs = dt.Rows(0).Item("套数")


        m = m + 1
        result(m).xiangmu = "特急套"
        ' 特急 values '1' and '0' both count. The join runs over progress rows, so a product with
        ' several active progress rows is counted once per such row.
        strSql = "select count(*) as 套数  from 生产_生产进度表 a inner join 生产_产品资料表 b on a.版号=b.版号  where (a.[State] =0 or a.[State] is null) and  (b.[State] =0 or b.[State] is null) and  (a.特急='1'or a.特急='0') and b.状态='在制' and b.分类 = '" & banlei & "'"
        dt = g_Data.GetDataTable(strSql)
        If dt.Rows.Count > 0 Then result(m).hjzs = dt.Rows(0).Item("套数")

        m = m + 1
        result(m).xiangmu = "特急"
        ' Uses the same join and filter as 特急套, summing the product 支数 and its 折合 value per 版类.
        strSql = "select sum(b.版长*b.周长*b.支数/5500) as 折合支数5500,sum(支数) as 支数,版类  from 生产_生产进度表 a inner join 生产_产品资料表 b on a.版号=b.版号  where (a.[State] =0 or a.[State] is null) and  (b.[State] =0 or b.[State] is null) and  (a.特急='1' or a.特急='0')  and b.状态='在制' and b.分类 = '" & banlei & "'"
        strSql = strSql & " group by 版类 "
        dt = g_Data.GetDataTable(strSql)
        For i = 0 To dt.Rows.Count - 1
            drow = dt.Rows(i)
            banlei1 = drow("版类").ToString
            If banlei1 = "BZ00001" Then
                result(m).xiaozs = drow("支数")
            Else
                result(m).dazs += drow("支数")
            End If
            result(m).zhzs5500 = result(m).zhzs5500 + Tools.GetNum(drow("折合支数5500"))

        Next
        m = m + 1
        ' 结束 is the last entry written; every index after it is never assigned.
        result(m).xiangmu = "结束"

        For i = 0 To result.Length - 1
            ' Small cylinders count as half a standard one: 4 large plus 6 small give 4 + 6/2 = 7,
            ' and 5 small alone give 2.5. The loop runs over all 51 entries,
            ' so unused ones end with zhzs 0.
            result(i).zhzs = result(i).dazs + result(i).xiaozs / 2
        Next
        ' The whole 51-entry array is returned, including the empty slot 0 and the entries after
        ' 结束.
        tjQueryChejian = result

    End Function

End Class
