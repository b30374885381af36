' Builds a table of in-progress plate counts for one plate-class pattern, with one slot per
' position or process. A single function runs seven SQL queries in turn against the production
' tables. It keeps only a fixed set of position codes from the grouped rows and adds them into
' consecutive slots of one result array, using a shared counter j. In each section the rows are
' ordered by position, so a change in the tracked key biaozhi opens a new slot. Rows of class
' BZ00001 add to xiaozs and all others add to dazs; a final pass derives zhzs for every slot.
Option Strict Off
Option Explicit On
Imports C1.Win.C1FlexGrid
Imports TELLEVAN.DataBase

Partial Public Class ClsJiHua
#Region "变量定义"
#End Region
    ''' <summary>
    ''' Uses the class-level strSql, dt and drow, which it overwrites for each query, and runs each
    ''' query through g_Data.GetDataTable. The slot order in the returned array follows the order of
    ''' the sections below.
    ''' </summary>
    Public Function tjQueryChejianWF(ByVal banlei As String) As ClsBan.StruscTj()
        Dim i, j As Integer
        Dim biaozhi As String
        Dim chejian As String

        ' Indexes run from 0 to 50. The sections below open at most 13 slots (3+2+3+1+1+1+1+1), so
        ' j stays well within range, and slots after the 结束 marker keep their default values.
        Dim result(50) As ClsBan.StruscTj

        ' Doubling single quotes keeps banlei inside the LIKE '%...%' literal that every query
        ' uses. An empty banlei gives the pattern '%%', which matches any non-null 分类.
        banlei = Replace(banlei, "'", "''")
        ' Counts roller records per plate and 辊位置2, skipping rows whose State is non-zero. It then
        ' totals them per position and plate class for plates that are 在制 with 归类 '2'. The COLLATE
        ' clause makes the 版号 comparison use one collation.
        strSql = "select sum(a.版长*a.周长*b.生产支数/5500) as 折合支数5500,sum(a.支数) as 支数,sum(b.生产支数) as 生产支数, b.辊位置2 as 工序,a.版类 from 生产_产品资料表 a left  outer join (select 版号, count(*) as 生产支数,辊位置2 from  生产_辊位置表 where (dbo.[生产_辊位置表].[State] =0 or dbo.[生产_辊位置表].[State] is null) group by 版号,辊位置2) b on a.版号=b.版号 COLLATE Chinese_PRC_CI_AS " _
                    & " where (a.[State] =0 or a.[State] is null) and  a.状态='在制' and (a.归类='2') and a.分类 like '%" & banlei & "%'  "
        strSql = strSql & " group by b.辊位置2,版类  order by b.辊位置2,版类"
        dt = g_Data.GetDataTable(strSql)
        ' Slot 0 keeps an empty label and never gets counts. Because j starts at 0, the first slot
        ' opened is 1.
        result(0).xiangmu = ""
        biaozhi = ""
        For i = 0 To dt.Rows.Count - 1 Step 1
            drow = dt.Rows(i)
            ' Only these three process codes are kept. The empty case body lets a matching row
            ' fall through to the code below.
            Select Case GetTxt(drow.Item("工序"))
                Case "01212", "01213", "01221"
                Case Else
                    Continue For
            End Select
            ' Rows arrive ordered by position and then class, so all rows for one position sit
            ' together. The first row of a new position opens slot j+1, and later rows add to that
            ' same slot. Example: rows (01212, BZ00001, 4) and (01212, other, 6) produce one slot
            ' with xiaozs 4 and dazs 6.
            If biaozhi <> GetTxt(drow.Item("工序")) Then
                j = j + 1
                result(j).xiangmu = GetTxt(drow.Item("工序"))
                If GetTxt(drow.Item("版类")) = "BZ00001" Then
                    result(j).xiaozs = result(j).xiaozs + GetNum(drow.Item("生产支数"))
                Else
                    result(j).dazs = result(j).dazs + GetNum(drow.Item("生产支数"))
                End If
                result(j).zhzs5500 = result(j).zhzs5500 + GetNum(drow.Item("折合支数5500"))
                biaozhi = GetTxt(drow.Item("工序"))
            Else
                If GetTxt(drow.Item("版类")) = "BZ00001" Then
                    result(j).xiaozs = result(j).xiaozs + GetNum(drow.Item("生产支数"))
                Else
                    result(j).dazs = result(j).dazs + GetNum(drow.Item("生产支数"))
                End If
                result(j).zhzs5500 = result(j).zhzs5500 + GetNum(drow.Item("折合支数5500"))
            End If
        Next i

        ' Same aggregation, but keyed by 辊位置 instead of 辊位置2, and kept below only for 011 and
        ' 0110.
        strSql = "select sum(a.版长*a.周长*b.生产支数/5500) as 折合支数5500,sum(a.支数) as 支数,sum(b.生产支数) as 生产支数, b.辊位置 as 车间,a.版类 from 生产_产品资料表 a left  outer join (select 版号, count(*) as 生产支数,辊位置 from  生产_辊位置表 where (dbo.[生产_辊位置表].[State] =0 or dbo.[生产_辊位置表].[State] is null) group by 版号,辊位置) b on a.版号=b.版号 COLLATE Chinese_PRC_CI_AS " _
                    & " where (a.[State] =0 or a.[State] is null) and  a.状态='在制' and (a.归类='2') and a.分类 like '%" & banlei & "%' "
        strSql = strSql & " group by b.辊位置,版类  order by b.辊位置,版类"
        dt = g_Data.GetDataTable(strSql)
        result(0).xiangmu = ""
        ' Resetting biaozhi makes sure the first kept row of this section opens its own slot.
        biaozhi = ""
        For i = 0 To dt.Rows.Count - 1 Step 1
            drow = dt.Rows(i)
            chejian = GetTxt(drow.Item("车间"))
            If chejian <> "011" AndAlso chejian <> "0110" Then Continue For
            If biaozhi <> GetTxt(drow.Item("车间")) Then
                j = j + 1
                result(j).xiangmu = GetTxt(drow.Item("车间"))
                If GetTxt(drow.Item("版类")) = "BZ00001" Then
                    result(j).xiaozs = result(j).xiaozs + GetNum(drow.Item("生产支数"))
                Else
                    result(j).dazs = result(j).dazs + GetNum(drow.Item("生产支数"))
                End If
                result(j).zhzs5500 = result(j).zhzs5500 + GetNum(drow.Item("折合支数5500"))
                biaozhi = GetTxt(drow.Item("车间"))
            Else
                If GetTxt(drow.Item("版类")) = "BZ00001" Then
                    result(j).xiaozs = result(j).xiaozs + GetNum(drow.Item("生产支数"))
                Else
                    result(j).dazs = result(j).dazs + GetNum(drow.Item("生产支数"))
                End If
                result(j).zhzs5500 = result(j).zhzs5500 + GetNum(drow.Item("折合支数5500"))
            End If
        Next i

        ' Takes the position from 片位置 in the progress table and sums the plate's own 支数 rather
        ' than counting roller records. So this section adds the 支数 column into xiaozs and dazs.
        strSql = "select sum(a.版长*a.周长*a.支数/5500) as 折合支数5500,sum(支数) as 支数,b.片位置 as 车间,版类 from 生产_产品资料表 a left  outer join (select 版号,片位置 from  生产_生产进度表 where (dbo.[生产_生产进度表].[State] =0 or dbo.[生产_生产进度表].[State] is null) ) b on a.版号=b.版号 COLLATE Chinese_PRC_CI_AS  where (a.[State] =0 or a.[State] is null) and  a.状态='在制' and (a.归类='2') and a.分类 like '%" & banlei & "%'"
        strSql = strSql & " group by b.片位置,版类  order by b.片位置,版类"
        dt = g_Data.GetDataTable(strSql)
        ' biaozhi is not reset here and still holds the last 011 or 0110 value. Since the codes
        ' kept here differ from those, the first kept row still opens a new slot.
        For i = 0 To dt.Rows.Count - 1 Step 1
            drow = dt.Rows(i)
            Select Case GetTxt(drow.Item("车间"))
                Case "009", "010", "016"
                Case Else
                    Continue For
            End Select

            If biaozhi <> GetTxt(drow.Item("车间")) Then
                j = j + 1
                result(j).xiangmu = GetTxt(drow.Item("车间"))
                If GetTxt(drow.Item("版类")) = "BZ00001" Then
                    result(j).xiaozs = result(j).xiaozs + GetNum(drow.Item("支数"))
                Else
                    result(j).dazs = result(j).dazs + GetNum(drow.Item("支数"))
                End If
                result(j).zhzs5500 = result(j).zhzs5500 + GetNum(drow.Item("折合支数5500"))
                biaozhi = GetTxt(drow.Item("车间"))
            Else
                If GetTxt(drow.Item("版类")) = "BZ00001" Then
                    result(j).xiaozs = result(j).xiaozs + GetNum(drow.Item("支数"))
                Else
                    result(j).dazs = result(j).dazs + GetNum(drow.Item("支数"))
                End If
                result(j).zhzs5500 = result(j).zhzs5500 + GetNum(drow.Item("折合支数5500"))
            End If
        Next i

        '查出待排版进度信息（刻辊未出库）
        '查出待排版进度信息（补充只需维护工序或车间的信息，没有数量信息的）
        strSql = "select sum(a.版长*a.周长*b.生产支数/5500) as 折合支数5500,sum(支数) as 支数,sum(b.生产支数) as 生产支数,版类 from 生产_产品资料表 a inner join (select 版号, count(*) as 生产支数,辊位置 from  生产_辊位置表 where (dbo.[生产_辊位置表].[State] =0 or dbo.[生产_辊位置表].[State] is null) and  (辊位置='015' ) group by 版号,辊位置) b on a.版号=b.版号 " _
                    & " where (a.[State] =0 or a.[State] is null) and  a.状态='在制' " _
                    & " and (a.归类='2') " _
                    & " and a.分类 like '%" & banlei & "%' "
        strSql = strSql & " group by 版类  order by 版类"
        dt = g_Data.GetDataTable(strSql)
        ' The 凹样辊 slot is opened in every case, so it shows zero counts when no plate has a roller
        ' at 015. The inner join leaves out plates without such a roller.
        j = j + 1
        result(j).xiangmu = "凹样辊"
        For i = 0 To dt.Rows.Count - 1 Step 1
            drow = dt.Rows(i)
            If GetTxt(drow.Item("版类")) = "BZ00001" Then
                result(j).xiaozs = result(j).xiaozs + GetNum(drow.Item("生产支数"))
            Else
                result(j).dazs = result(j).dazs + GetNum(drow.Item("生产支数"))
            End If
            result(j).zhzs5500 = result(j).zhzs5500 + GetNum(drow.Item("折合支数5500"))
        Next i

        ' Counts plates whose progress record has both 辊位置 and 片位置 equal to 015, again summing 支数.
        strSql = "select sum(a.版长*a.周长*a.支数/5500) as 折合支数5500,sum(支数) as 支数,b.片位置 as 车间,版类 from 生产_产品资料表 a inner join (select 版号,片位置 from  生产_生产进度表 where (dbo.[生产_生产进度表].[State] =0 or dbo.[生产_生产进度表].[State] is null) and  (辊位置='015' and 片位置='015')) b on a.版号=b.版号 COLLATE Chinese_PRC_CI_AS where (a.[State] =0 or a.[State] is null) and  状态='在制'and (a.归类='2') and a.分类 like '%" & banlei & "%'"
        strSql = strSql & " group by b.片位置,版类  order by b.片位置,版类"
        dt = g_Data.GetDataTable(strSql)
        For i = 0 To dt.Rows.Count - 1 Step 1
            drow = dt.Rows(i)
            chejian = GetTxt(drow.Item("车间"))
            ' biaozhi only holds codes from earlier sections at this point, so the first 015 row
            ' opens one new slot and any later 015 rows add to it.
            If chejian = "015" Then
                If biaozhi <> GetTxt(drow.Item("车间")) Then
                    j = j + 1
                    result(j).xiangmu = GetTxt(drow.Item("车间"))
                    If GetTxt(drow.Item("版类")) = "BZ00001" Then
                        result(j).xiaozs = result(j).xiaozs + GetNum(drow.Item("支数"))
                    Else
                        result(j).dazs = result(j).dazs + GetNum(drow.Item("支数"))
                    End If
                    result(j).zhzs5500 = result(j).zhzs5500 + GetNum(drow.Item("折合支数5500"))
                    biaozhi = GetTxt(drow.Item("车间"))
                Else
                    If GetTxt(drow.Item("版类")) = "BZ00001" Then
                        result(j).xiaozs = result(j).xiaozs + GetNum(drow.Item("支数"))
                    Else
                        result(j).dazs = result(j).dazs + GetNum(drow.Item("支数"))
                    End If
                    result(j).zhzs5500 = result(j).zhzs5500 + GetNum(drow.Item("折合支数5500"))
                End If
            End If
        Next i

        '雕刻下版
        strSql = "select sum(a.版长*a.周长*b.生产支数/5500) as 折合支数5500,sum(支数) as 支数,sum(b.生产支数) as 生产支数,版类 from 生产_产品资料表 a inner join (select 版号, count(*) as 生产支数,辊位置 from  生产_辊位置表 where (dbo.[生产_辊位置表].[State] =0 or dbo.[生产_辊位置表].[State] is null) and  (辊位置='013' ) group by 版号,辊位置) b on a.版号=b.版号 where exists (select 1 from 生产_生产进度表 c where (c.[State] =0 or c.[State] is null) and  a.版号=c.版号 and (c.片位置='013' or c.片位置='014')) and  (a.[State] =0 or a.[State] is null) and a.状态='在制'  and (a.归类='2') and a.分类 like '%" & banlei & "%'"
        strSql = strSql & " group by 版类  order by 版类"
        dt = g_Data.GetDataTable(strSql)
        ' Unlike 凹样辊, the 电雕 slot opens only when some plate has a roller at 013 and a progress
        ' record at 片位置 013 or 014. With no rows, j does not advance and the loop below does
        ' nothing.
        If dt.Rows.Count > 0 Then j = j + 1 : result(j).xiangmu = "电雕" : biaozhi = "电雕"
        For i = 0 To dt.Rows.Count - 1 Step 1
            drow = dt.Rows(i)
            If GetTxt(drow.Item("版类")) = "BZ00001" Then
                result(j).xiaozs = result(j).xiaozs + GetNum(drow.Item("生产支数"))
            Else
                result(j).dazs = result(j).dazs + GetNum(drow.Item("生产支数"))
            End If
            result(j).zhzs5500 = result(j).zhzs5500 + GetNum(drow.Item("折合支数5500"))
        Next i

        ' Counts roller records at 014 the same way, but without the progress-table condition used
        ' for 电雕.
        strSql = "select sum(a.版长*a.周长*b.生产支数/5500) as 折合支数5500,sum(支数) as 支数,sum(b.生产支数) as 生产支数,版类 from 生产_产品资料表 a inner join (select 版号, count(*) as 生产支数,辊位置 from  生产_辊位置表 where (dbo.[生产_辊位置表].[State] =0 or dbo.[生产_辊位置表].[State] is null) and  ( 辊位置='014' ) group by 版号,辊位置) b on a.版号=b.版号 " _
                    & " where (a.[State] =0 or a.[State] is null) and  a.状态='在制' " _
                    & " and (a.归类='2')" _
                    & " and a.分类 like '%" & banlei & "%'"
        strSql = strSql & " group by 版类  order by 版类"
        dt = g_Data.GetDataTable(strSql)
        ' As with 电雕, this slot is opened only when the query returns rows.
        If dt.Rows.Count > 0 Then j = j + 1 : result(j).xiangmu = "光雕" : biaozhi = "光雕"
        For i = 0 To dt.Rows.Count - 1 Step 1
            drow = dt.Rows(i)
            If GetTxt(drow.Item("版类")) = "BZ00001" Then
                result(j).xiaozs = result(j).xiaozs + GetNum(drow.Item("生产支数"))
            Else
                result(j).dazs = result(j).dazs + GetNum(drow.Item("生产支数"))
            End If
            result(j).zhzs5500 = result(j).zhzs5500 + GetNum(drow.Item("折合支数5500"))
        Next i

        ' The 结束 slot follows the last used entry; every slot after it stays at its default
        ' values.
        j = j + 1
        result(j).xiangmu = "结束"
        For i = 0 To result.Length - 1
            ' Runs over all 51 slots, including slot 0 and unused slots, whose dazs and xiaozs are
            ' zero. Example: dazs 10 and xiaozs 6 give zhzs = 10 + 6/2 = 13.
            result(i).zhzs = result(i).dazs + result(i).xiaozs / 2
        Next

        ' Returns the whole array, so callers receive all 51 slots, not just the ones in use.
        tjQueryChejianWF = result
    End Function

End Class
