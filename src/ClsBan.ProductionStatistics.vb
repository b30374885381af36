Imports TELLEVAN.DataBase
Imports TELLEVAN.DataBase.Tools
Imports C1.Win.C1FlexGrid
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions


Partial Public Class ClsBan
    ''' <summary>
    ''' Builds per-workshop, per-department and per-period plate statistics and handles a few
    ''' single-plate updates, all as SQL strings run through the shared g_Data helper. Query results
    ''' land in the shared dt field, and composed statements in strSql or a local string. The
    ''' tjQueryCjWc overloads fill StruscTj arrays, one entry per workshop, and getStruscTj looks an
    ''' entry up by name. TjquerySc and TjqueryScMj return a fixed three-row summary for intake,
    ''' stock-in and cycle time. The update routines run on the caller's SqlCommand, so they take
    ''' part in whatever transaction that command carries.
    ''' </summary>
    Public Function tjQueryCjWc(ByVal banlei As String, ByVal strq As Date, ByVal edrq As Date) As StruscTj()
        strSql = "select sum(a.版长*a.周长*b.支数/5500) as 折合支数5500,sum(b.支数) as 支数,b.版类,b.车间 from 生产_车间完成记录表 b inner join 生产_产品资料主表 a on a.版号=b.版号 where (b.[State] =0 or b.[State] is null) and  完成时间 between '" & strq.ToString & "' and '" & edrq.ToString & "' And (a.[State] =0 or a.[State] is null)"
        Select Case banlei
            Case "全部"
            Case "包装版", "烟版", "特版"
                strSql += " and b.分类='" & banlei & "' "
        End Select
        strSql += " group by b.车间,b.版类 order by b.车间 "
        dt = g_Data.GetDataTable(strSql)
        Dim chejian As String = ""
        Dim n As Integer
        ' The array has Rows.Count+1 slots and n is raised before its first use, so slot 0 and any
        ' unused trailing slots stay empty; workshops fill slots 1..n.
        Dim X(dt.Rows.Count) As StruscTj
        For i As Integer = 0 To dt.Rows.Count - 1
            ' The rows come ordered by 车间, so each workshop's rows are contiguous and a change of
            ' name starts a new slot.
            If chejian <> GetTxt(dt.Rows(i)("车间")) Then
                n = n + 1
                chejian = GetTxt(dt.Rows(i)("车间"))
                X(n).xiangmu = chejian
            End If
            ' The plate class code BZ00001 is counted as small plates; every other class counts as
            ' large.
            If GetTxt(dt.Rows(i)("版类")) = "BZ00001" Then
                X(n).xiaozs = X(n).xiaozs + GetNum(dt.Rows(i)("支数"))
            Else
                X(n).dazs = X(n).dazs + GetNum(dt.Rows(i)("支数"))
            End If
            X(n).zhzs5500 = X(n).zhzs5500 + GetNum(dt.Rows(i)("折合支数5500"))
        Next
        ' This runs over every slot, including the empty ones, which end up with zhzs 0. Small
        ' plates count as half: dazs 10 and xiaozs 6 give zhzs 13.
        For i As Integer = 0 To X.Length - 1
            X(i).zhzs = X(i).dazs + X(i).xiaozs / 2
        Next
        tjQueryCjWc = X
    End Function
    ''' <summary>
    ''' Same grouping as the overload above, but without the 5500-equivalent sum. The tj text is
    ''' appended verbatim as an extra AND condition when it is not blank.
    ''' </summary>
    Public Function tjQueryCjWc(ByVal banlei As String, ByVal strq As Date, ByVal edrq As Date, ByVal tj As String) As StruscTj()
        strSql = "select sum(支数) as 支数,版类,车间 from 生产_车间完成记录表 where (dbo.[生产_车间完成记录表].[State] =0 or dbo.[生产_车间完成记录表].[State] is null) and  完成时间 between '" & strq.ToString & "' and '" & edrq.ToString & "'"
        If Trim(tj) <> "" Then strSql += " and " & tj
        Select Case banlei
            Case "全部"
            Case "包装版", "烟版", "特版"
                strSql += " and 分类='" & banlei & "' "
        End Select
        strSql += " group by 车间,版类 order by 车间 "
        dt = g_Data.GetDataTable(strSql)
        Dim chejian As String = ""
        Dim n As Integer
        Dim X(dt.Rows.Count) As StruscTj
        For i As Integer = 0 To dt.Rows.Count - 1
            If chejian <> GetTxt(dt.Rows(i)("车间")) Then
                n = n + 1
                chejian = GetTxt(dt.Rows(i)("车间"))
                X(n).xiangmu = chejian
            End If
            ' Small or large is decided by the class name looked up for the 版类 code, not by a
            ' fixed code.
            If ClsEmployee.getBanGeWenNameByNum(GetTxt(dt.Rows(i)("版类")), "类别名称", Nothing) = "小版" Then
                X(n).xiaozs = X(n).xiaozs + GetNum(dt.Rows(i)("支数"))
            Else
                X(n).dazs = X(n).dazs + GetNum(dt.Rows(i)("支数"))
            End If
        Next
        For i As Integer = 0 To X.Length - 1
            X(i).zhzs = X(i).dazs + X(i).xiaozs / 2
        Next
        tjQueryCjWc = X
    End Function
    ''' <summary>
    ''' Linear search by xiangmu. If no entry matches, the function falls off the end and returns
    ''' the default StruscTj value. VB string equality treats Nothing as "", so an empty chejian
    ''' matches the unused slot 0.
    ''' </summary>
    Public Function getStruscTj(ByVal x() As StruscTj, ByVal chejian As String) As StruscTj
        For i As Integer = 0 To x.Length - 1
            If x(i).xiangmu = chejian Then
                Return x(i)
            End If
        Next
    End Function
    ''' <summary>
    ''' Returns three rows: 0 is plates received in the range by 接稿日期, 1 is plates stocked in by
    ''' 入库时间 with status 入库 or 发版, and 2 is the average receive-to-stock cycle. Each count row
    ''' reports large plates plus half of small plates in hjzs.
    ''' </summary>
    Public Function TjquerySc(ByVal strq As Date, ByVal edrq As Date, ByVal banlei As String) As StruscTj()
        Dim X(2) As StruscTj
        Dim xiaoshu, daishu, hjzs, zhdh, zhszh5500 As Double
        Dim strBanlei As String = ""
        ' Quotes are doubled so the category can be embedded in both queries below.
        If banlei <> "" Then strBanlei = " and 分类 = '" & Replace(banlei, "'", "''") & "' "
        strSql = "select sum(版长*周长*支数/5500) as 折合支数5500,版类,sum(支数) as 支数 from 生产_产品资料主表 where 接稿日期 between '" & strq.ToString & "' and '" & edrq.ToString & "' and (归类='0' or 归类='1') and 状态<>'业务' " & strBanlei & " And (dbo.[生产_产品资料主表].[State] =0 or dbo.[生产_产品资料主表].[State] is null)  group by 版类"
        dt = g_Data.GetDataTable(strSql)
        For i As Integer = 0 To dt.Rows.Count - 1
            Dim StrName As String = ClsEmployee.getBanGeWenNameByNum(GetTxt(dt.Rows(i)("版类")), "类别名称", Nothing)
            If StrName = "小版" Then
                xiaoshu += GetNum(dt.Rows(i)("支数"))
            Else
                daishu += GetNum(dt.Rows(i)("支数"))
            End If
            zhszh5500 += GetNum(dt.Rows(i)("折合支数5500"))
        Next
        hjzs = xiaoshu / 2 + daishu
        X(0).xiangmu = "接活"
        X(0).dazs = daishu
        X(0).xiaozs = xiaoshu
        X(0).hjzs = hjzs
        X(0).zhzs5500 = zhszh5500
        ' The accumulators are reset so that the stock-in pass does not add onto the intake
        ' totals.
        xiaoshu = 0
        daishu = 0
        hjzs = 0
        zhszh5500 = 0
        strSql = "select sum(版长*周长*支数/5500) as 折合支数5500,版类,sum(支数) as 支数 from 生产_产品资料主表 where 入库时间 between '" & strq.ToString & "' and '" & edrq.ToString & "' and (归类='0' or 归类='1') " & strBanlei & "  and (状态='入库' or 状态='发版') And (dbo.[生产_产品资料主表].[State] =0 or dbo.[生产_产品资料主表].[State] is null) group by 版类"
        dt = g_Data.GetDataTable(strSql)
        For i As Integer = 0 To dt.Rows.Count - 1
            Dim StrName As String = ClsEmployee.getBanGeWenNameByNum(GetTxt(dt.Rows(i)("版类")), "类别名称", Nothing)
            If StrName = "小版" Then
                xiaoshu += GetNum(dt.Rows(i)("支数"))
            Else
                daishu += GetNum(dt.Rows(i)("支数"))
            End If
            zhszh5500 += GetNum(dt.Rows(i)("折合支数5500"))
        Next
        hjzs = xiaoshu / 2 + daishu
        X(1).xiangmu = "入库"
        X(1).dazs = daishu
        X(1).xiaozs = xiaoshu
        X(1).hjzs = hjzs
        X(1).zhzs5500 = zhszh5500
        ' The average is in days, truncated to two decimals: an average of 3.456 becomes
        ' floor(345.6)/100 = 3.45. The window is fixed at the four days to one day before edrq,
        ' regardless of strq.
        strSql = "select floor(sum(convert(real,入库时间-接稿日期))/count(*)*100)/100 as 周期 from 生产_产品资料主表 where 状态='入库' and 入库时间  between '" & edrq.AddDays(-4).ToString & "' and '" & edrq.AddDays(-1).ToString & "'  And (dbo.[生产_产品资料主表].[State] =0 or dbo.[生产_产品资料主表].[State] is null) "
        dt = g_Data.GetDataTable(strSql)
        ' With no matching row, zhdh keeps its initial 0.
        If dt.Rows.Count > 0 Then
            zhdh = GetNum(dt.Rows(0)("周期"))
        End If
        X(2).xiangmu = "周期"
        X(2).hjzs = zhdh
        TjquerySc = X
    End Function
    ''' <summary>
    ''' InitcomposeStr clears the shared field list before the single SET value is added. The update
    ''' runs on the caller's command.
    ''' </summary>
    Public Sub AddTdyy(ByVal cmd As SqlCommand, ByVal banhao As String, ByVal tdyy As String)
        InitcomposeStr()
        SetTxtValueN("退镀库处理", tdyy)
        strSql = ComposetoStr("update", "生产_生产进度表", "版号='" & Replace(banhao, "'", "''") & "' ")
        g_Data.ExecuteNonQuery(cmd, strSql)
    End Sub
    ''' <summary>
    ''' tdyy becomes "" when the plate has no active progress row.
    ''' </summary>
    Public Sub ShowTdyy(ByVal banhao As String, ByRef tdyy As String)
        strSql = "select 退镀库处理 from 生产_生产进度表 where (dbo.[生产_生产进度表].[State] =0 or dbo.[生产_生产进度表].[State] is null) and  版号='" & Replace(banhao, "'", "''") & "'"
        dt = g_Data.GetDataTable(strSql)
        If dt.Rows.Count > 0 Then
            tdyy = GetTxt(dt.Rows(0)("退镀库处理"))
        Else
            tdyy = ""
        End If
    End Sub
    ''' <summary>
    ''' Builds a plate list with customer, department, office and person names resolved through left
    ''' joins, so plates lacking those links still appear.
    ''' </summary>
    Public Function queryData(ByVal banlei As String, ByVal zt As String, ByVal lb As String, ByVal strq As Date, ByVal edrq As Date) As DataTable
        strSql = "select a.版号,a.支数,a.品名,b.客户名称,c.cDeptName as 市场部,d.cDeptName as 办事处,e.cPerFeature2 as 接稿人,a.接稿日期,a.入库时间,a.发版时间,a.状态 from 生产_产品资料主表 a "
        strSql += " left join 权限_客户管理表 b on a.客户名称=b.id left join sb_Department c on a.市场部=c.cDeptCode left join sb_Department d on a.办事处=d.cDeptCode left join sb_Person e on a.接稿人=e.cPerFeature1 "
        Dim tj As String = ""
        If banlei <> "" Then
            addTj(tj, "a.版类='" & Replace(banlei, "'", "''") & "'")
        End If
        If zt <> "" Then
            ' Filtering by 入库 also includes plates already at 发版, since those have passed
            ' stock-in.
            If zt = "入库" Then
                addTj(tj, "(a.状态='" & zt & "' or a.状态='发版') ")
            Else
                addTj(tj, "a.状态='" & Replace(zt, "'", "''") & "'")
            End If
        End If
        ' A start date of 1900-1-1 means no date filter. The date column that is filtered, and
        ' later sorted on, is chosen by lb.
        If lb = "接版" AndAlso strq <> CDate("1900-1-1") Then
            addTj(tj, "a.接稿日期 between '" & strq & "' and '" & edrq & "' ")
        End If
        If lb = "入库" AndAlso strq <> CDate("1900-1-1") Then
            addTj(tj, "a.入库时间 between '" & strq & "' and '" & edrq & "' ")
        End If
        If lb = "发版" AndAlso strq <> CDate("1900-1-1") Then
            addTj(tj, "a.发版时间 between '" & strq & "' and '" & edrq & "' ")
        End If
        ' This condition is always added, so the WHERE clause is never empty even when no other
        ' filter is set.
        addTj(tj, "(a.[State] =0  or a.[State]  is null) ")
        strSql += "where " & tj
        Select Case lb
            Case "接版"
                strSql += " order by a.接稿日期 desc "
            Case "入库"
                strSql += " order by a.入库时间 desc "
            Case "发版"
                strSql += " order by a.发版时间 desc "
        End Select
        queryData = g_Data.GetDataTable(strSql)
    End Function
    ''' <summary>
    ''' The layout matches TjquerySc, but the figures are areas (支数×版长×周长) divided by 1,000,000
    ''' rather than plate counts. Row 1 also gets tui from 归类 3 and fan from 归类 2 plates.
    ''' </summary>
    Public Function TjqueryScMj(ByVal strq As Date, ByVal edrq As Date, ByVal banlei As String) As StruscTj()
        Dim X(2) As StruscTj
        Dim xiaoshu, daishu, zhdh As Double
        Dim strBanlei As String = ""
        ' Unlike TjquerySc, this filter ends without a trailing space; the queries below supply
        ' their own spacing.
        If banlei <> "" Then strBanlei = " and 分类 = '" & Replace(banlei, "'", "''") & "'"
        strSql = "select 版类,sum(支数*版长*周长) as 面积 from 生产_产品资料主表 where 接稿日期 between '" & strq.ToString & "' and '" & edrq.ToString & "' and (归类='0' or 归类='1') " & strBanlei & " And (dbo.[生产_产品资料主表].[State] =0 or dbo.[生产_产品资料主表].[State] is null) group by 版类"
        dt = g_Data.GetDataTable(strSql)
        For i As Integer = 0 To dt.Rows.Count - 1
            Dim StrName As String = GetTxt(dt.Rows(i)("版类"))
            If StrName = "BZ00001" Then
                xiaoshu += GetNum(dt.Rows(i)("面积"))
            Else
                daishu += GetNum(dt.Rows(i)("面积"))
            End If
        Next
        X(0).xiangmu = "接活"
        X(0).dazs = daishu / 1000000
        X(0).xiaozs = xiaoshu / 1000000
        ' hjzs here is the full sum of both areas; small plates are not halved as they are in the
        ' count version.
        X(0).hjzs = (daishu + xiaoshu) / 1000000
        xiaoshu = 0
        daishu = 0
        strSql = "select 版类,sum(支数*版长*周长) as 面积 from 生产_产品资料主表 where 入库时间 between '" & strq.ToString & "' and '" & edrq.ToString & "' and (归类='0' or 归类='1') " & strBanlei & "  and (状态='入库' or 状态='发版') And (dbo.[生产_产品资料主表].[State] =0 or dbo.[生产_产品资料主表].[State] is null) group by 版类 "
        dt = g_Data.GetDataTable(strSql)
        For i As Integer = 0 To dt.Rows.Count - 1
            Dim StrName As String = GetTxt(dt.Rows(i)("版类"))
            If StrName = "BZ00001" Then
                xiaoshu += GetNum(dt.Rows(i)("面积"))
            Else
                daishu += GetNum(dt.Rows(i)("面积"))
            End If
        Next
        X(1).xiangmu = "入库"
        X(1).dazs = daishu / 1000000
        X(1).xiaozs = xiaoshu / 1000000
        X(1).hjzs = (daishu + xiaoshu) / 1000000
        ' Only daishu is reset because the two passes below sum every row into it, whatever its
        ' class.
        daishu = 0
        strSql = "select 版类,sum(支数*版长*周长) as 面积 from 生产_产品资料主表 where 入库时间 between '" & strq.ToString & "' and '" & edrq.ToString & "' and (归类='3') " & strBanlei & "  and (状态='入库' or 状态='发版') And (dbo.[生产_产品资料主表].[State] =0 or dbo.[生产_产品资料主表].[State] is null) group by 版类 "
        dt = g_Data.GetDataTable(strSql)
        For i As Integer = 0 To dt.Rows.Count - 1
            daishu += GetNum(dt.Rows(i)("面积"))
        Next
        X(1).xiangmu = "入库"
        X(1).tui = daishu / 1000000
        daishu = 0
        strSql = "select 版类,sum(支数*版长*周长) as 面积 from 生产_产品资料主表 where 入库时间 between '" & strq.ToString & "' and '" & edrq.ToString & "' and (归类='2')  " & strBanlei & "  and (状态='入库' or 状态='发版') And (dbo.[生产_产品资料主表].[State] =0 or dbo.[生产_产品资料主表].[State] is null) group by 版类 "
        dt = g_Data.GetDataTable(strSql)
        For i As Integer = 0 To dt.Rows.Count - 1
            daishu += GetNum(dt.Rows(i)("面积"))
        Next
        X(1).xiangmu = "入库"
        X(1).fan = daishu / 1000000
        ' This cycle window runs from three days before strq up to strq, not relative to edrq as
        ' in TjquerySc.
        strSql = "select floor(sum(convert(real,入库时间-接稿日期))/count(*)*100)/100 as 周期 from 生产_产品资料主表 where 状态='入库' and 入库时间  between '" & strq.AddDays(-3).ToString & "' and '" & strq.ToString & "' And (dbo.[生产_产品资料主表].[State] =0 or dbo.[生产_产品资料主表].[State] is null)  "
        dt = g_Data.GetDataTable(strSql)
        If dt.Rows.Count > 0 Then
            zhdh = GetNum(dt.Rows(0)("周期"))
        End If
        X(2).xiangmu = "周期"
        X(2).hjzs = zhdh
        TjqueryScMj = X
    End Function
    ''' <summary>
    ''' For 基本流程 it updates the row whose 版号 is empty. Otherwise it deletes the existing setting
    ''' (matched by plate number, or by class if the number is blank), then inserts a fresh row.
    ''' Both statements run on the same command.
    ''' </summary>
    Public Sub TongHouDu_save(ByVal banhao As String, ByVal banlei As String, ByVal thd As Double, ByVal ghd As Double, ByVal cmd As SqlCommand)
        Dim str As String
        If banlei = "基本流程" Then
            InitcomposeStr()
            SetTxtValue("版号", banhao)
            SetNumValue("铜厚度", thd)
            SetNumValue("铬厚度", ghd)
            ' The 版号 value is part of the SET list, so the row keyed by an empty 版号 takes on
            ' banhao.
            str = ComposetoStr("update", "设置_铜厚度", "版号=''")
            g_Data.ExecuteNonQuery(cmd, str)
        Else
            str = "delete from 设置_铜厚度 where "
            If Trim(banhao) <> "" Then
                str += " 版号='" & Replace(banhao, "'", "''") & "'"
            ElseIf Trim(banlei) <> "" Then
                str += " 版类='" & Replace(banlei, "'", "''") & "'"
            End If
            g_Data.ExecuteNonQuery(cmd, str)
            ' The field list is reset only after the delete, because the delete was built by hand
            ' rather than by the composer.
            InitcomposeStr()
            SetTxtValue("版号", banhao)
            SetTxtValue("版类", banlei)
            SetNumValue("铜厚度", thd)
            SetNumValue("铬厚度", ghd)
            str = ComposetoStr("insert", "设置_铜厚度", "")
            g_Data.ExecuteNonQuery(cmd, str)
        End If
    End Sub
    ''' <summary>
    ''' The same status field, set once, is composed into updates for both the detail and master
    ''' product tables. The two tables stay in step only if both statements succeed on the caller's
    ''' command.
    ''' </summary>
    Public Sub changState(ByVal banhao As String, ByVal state As String, ByVal cmd As SqlCommand)
        Dim str As String
        InitcomposeStr()
        SetTxtValue("状态", state)
        str = ComposetoStr("update", "生产_产品资料表", "版号='" & Replace(banhao, "'", "''") & "'")
        g_Data.ExecuteNonQuery(cmd, str)
        str = ComposetoStr("update", "生产_产品资料主表", "版号='" & Replace(banhao, "'", "''") & "'")
        g_Data.ExecuteNonQuery(cmd, str)
    End Sub
End Class
