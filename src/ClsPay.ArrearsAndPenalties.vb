' Builds salary-related finance figures from the database. It finds which customers a salesperson
' has commission or penalty rules for, computes per-salesperson and per-customer balances over a
' date range, and lists quality rework records. Each balance function runs three grouped queries
' through g_Data: billed totals, payments received and approved discounts. It merges the payment
' and discount sums into the billed table by matching the grouping key, then a final pass fills
' blanks with zero and computes the outstanding amount. getPenalty calls the per-salesperson
' Searchywy once for each name it receives.
Imports TELLEVAN.DataBase

Partial Public Class ClsPay
    ''' <summary>
    ''' Returns the distinct customer names linked to a salesperson, from the commission rule table
    ''' when theState is 0 or the arrears-penalty rule table when it is 1. Names come from a
    ''' subquery on the customer table keyed by the rule's customer id. When no rule row matches it
    ''' returns Nothing, not an empty list, so callers must test for Nothing.
    ''' </summary>
    Public Shared Function getCustomers(ByVal theName As String, Optional ByVal theState As Integer = 0) As ArrayList
        Dim sql As String = ""
        Dim list As New ArrayList
        Select Case theState
            Case 0 '业务提成
                ' Single quotes in the name are doubled so the value stays inside the SQL string
                ' literal.
                sql = "select (select 客户名称 from 权限_客户管理表 where [id]=客户编号) as 客户名称 from 工资业务提成规则表 where 业务员='" & Replace(theName, "'", "''") & "'"
            Case 1 '罚款
                sql = "select (select 客户名称 from 权限_客户管理表 where [id]=客户编号) as 客户名称 from 工资业务欠款罚款规则表 where 业务员='" & Replace(theName, "'", "''") & "'"
        End Select
        Dim dtt As DataTable = g_Data.GetDataTable(sql)
        If dtt.Rows.Count > 0 Then
            For i As Integer = 0 To dtt.Rows.Count - 1
                ' Several rules can point at the same customer; the Contains check keeps only the
                ' first occurrence and preserves query order.
                If list.Contains(Tools.GetTxt(dtt.Rows(i).Item("客户名称"))) = False Then
                    list.Add(Tools.GetTxt(dtt.Rows(i).Item("客户名称")))
                End If
            Next
            Return list
        Else
            Return Nothing
        End If

    End Function
    ''' <summary>
    ''' Produces one row per entry of personList, in list order. Each row holds an empty person id,
    ''' the salesperson name and that person's arrears for the period from Searchywy. Each entry
    ''' costs three database queries.
    ''' </summary>
    Function getPenalty(ByVal personList As ArrayList, ByVal startDate As DateTime, ByVal endDate As DateTime) As DataTable
        Dim dt_Temp As New DataTable

        dt_Temp.Columns.Add("人员编号", Type.GetType("System.String"))
        dt_Temp.Columns.Add("业务员", Type.GetType("System.String"))
        dt_Temp.Columns.Add("欠款", Type.GetType("System.Double"))
        Dim dt As DataTable
        For i As Integer = 0 To personList.Count - 1
            Dim dr_Temp As DataRow = dt_Temp.NewRow()
            dr_Temp("人员编号") = "" '行赋值
            dr_Temp("业务员") = personList(i) '行赋值
            dt = Searchywy(CStr(personList(i)), startDate, endDate)
            ' When the salesperson has no billed or paid amounts in the range, the arrears cell
            ' stays DBNull instead of zero.
            If dt.Rows.Count > 0 Then
                ' Only the first row is read; the single-salesperson overload returns at most one
                ' row.
                dr_Temp("欠款") = Tools.GetNum(dt.Rows(0).Item("欠款"))
            End If
            dt_Temp.Rows.Add(dr_Temp)
        Next

        Return dt_Temp
    End Function
    ''' <summary>
    ''' Computes, for each salesperson with activity after stime and up to etime inclusive, the
    ''' billed amount, payments, discounts and arrears = billed - payments - discounts. Example:
    ''' billed 1000, paid 600 and discount 100 give arrears 300.
    ''' </summary>
    Function Searchywy(ByVal stime As DateTime, ByVal etime As DateTime) As DataTable
        Dim n As Integer
        Dim BaoFei As DataTable
        Dim HuiKuan As DataTable
        Dim YouHui As DataTable
        Dim iniBaoFeiSQL As String
        Dim iniHuiKuanSQL As String
        Dim iniYouHuiSQL As String
        Dim drn As DataRow

        Dim row As Integer
        Dim lihe As Boolean
        Dim num As Integer
        Dim hangshu As Integer
        Dim hel As Integer

        ' Only salespeople whose billed sum is non-zero appear here; people who only received
        ' payments are added later by the merge loop.
        iniBaoFeiSQL = "SELECT 业务员, SUM(总价) AS 本月版费 FROM 财务表 WHERE (输入日期 > '" & stime & "' AND 输入日期 <= '" & etime & "') " & _
                        " GROUP BY 业务员 HAVING (SUM(总价) <> 0) AND (SUM(总价) IS NOT NULL) ORDER BY 业务员"

        iniHuiKuanSQL = "SELECT 业务员, SUM(回款金额) AS 回款金额 FROM 回款表 WHERE (回款日期 > '" & stime & "' AND 回款日期 <= '" & etime & "')" & _
                        " AND 回款金额<>0 AND (回款金额 IS NOT NULL) AND (回款金额 <> 0) GROUP BY 业务员 ORDER BY 业务员"

        ' Discounts count only when State is 0 or NULL; any other State value is excluded.
        iniYouHuiSQL = "SELECT 业务员, SUM(优惠金额) as 优惠金额 FROM 优惠表 WHERE (dbo.[优惠表].[State] =0 or dbo.[优惠表].[State] is null) and  (优惠日期 > '" & stime & "' AND 优惠日期 <= '" & etime & "')" & _
                        " GROUP BY 业务员 HAVING (SUM(优惠金额) IS NOT NULL) AND (SUM(优惠金额) <> 0) ORDER BY 业务员"
        BaoFei = g_Data.GetDataTable(iniBaoFeiSQL)
        HuiKuan = g_Data.GetDataTable(iniHuiKuanSQL)
        YouHui = g_Data.GetDataTable(iniYouHuiSQL)
        ' Columns added by name alone are String-typed, so the merged amounts are stored as text.
        ' They are read back through Tools.GetNum before any arithmetic.
        BaoFei.Columns.Add("回款金额")
        BaoFei.Columns.Add("优惠金额")
        BaoFei.Columns.Add("欠款")
        ' Merges payments into the billed table by salesperson. lihe records whether the inner
        ' loop found a match, and an unmatched payer gets a new row with only name and payment
        ' filled.
        For n = 0 To HuiKuan.Rows.Count - 1
            For row = 0 To BaoFei.Rows.Count - 1
                If Tools.GetTxt(HuiKuan.Rows(n).Item("业务员")) = Tools.GetTxt(BaoFei.Rows(row).Item("业务员")) Then
                    BaoFei.Rows(row).Item("回款金额") = CDec(Tools.GetNum(BaoFei.Rows(row).Item("回款金额"))) + CDec(Tools.GetNum(HuiKuan.Rows(n).Item("回款金额")))
                    lihe = True
                    Exit For
                Else
                    lihe = False
                End If
            Next
            If lihe = False Then
                drn = BaoFei.NewRow
                drn.Item("业务员") = HuiKuan.Rows(n).Item("业务员")
                drn.Item("回款金额") = Tools.GetNum(HuiKuan.Rows(n).Item("回款金额"))
                BaoFei.Rows.Add(drn)
            End If
        Next
        ' Discounts are written only onto existing rows, so a salesperson with a discount but
        ' neither a billed amount nor a payment is absent from the result.
        For num = 0 To YouHui.Rows.Count - 1
            For hangshu = 0 To BaoFei.Rows.Count - 1
                If Tools.GetTxt(YouHui.Rows(num).Item("业务员")) = Tools.GetTxt(BaoFei.Rows(hangshu).Item("业务员")) Then
                    BaoFei.Rows(hangshu).Item("优惠金额") = CDec(Tools.GetNum(BaoFei.Rows(hangshu).Item("优惠金额"))) + CDec(Tools.GetNum(YouHui.Rows(num).Item("优惠金额")))
                    Exit For
                End If
            Next
        Next
        ' Blank payment and discount cells become zero so the table shows 0. Arrears is computed
        ' for every row, including rows created for payers with no billed amount, which gives a
        ' negative value.
        For hel = 0 To BaoFei.Rows.Count - 1
            If Tools.GetNum(BaoFei.Rows(hel).Item("优惠金额")) = 0 Then BaoFei.Rows(hel).Item("优惠金额") = 0D
            If Tools.GetNum(BaoFei.Rows(hel).Item("回款金额")) = 0 Then BaoFei.Rows(hel).Item("回款金额") = 0D
            BaoFei.Rows(hel).Item("欠款") = CDec(Tools.GetNum(BaoFei.Rows(hel).Item("本月版费"))) - CDec(Tools.GetNum(BaoFei.Rows(hel).Item("回款金额"))) - CDec(Tools.GetNum(BaoFei.Rows(hel).Item("优惠金额")))
        Next

        Return BaoFei

    End Function
    ''' <summary>
    ''' Same computation as the range-only overload but limited to one salesperson, so the result
    ''' has at most one row; getPenalty reads that row.
    ''' </summary>
    Function Searchywy(ByVal ywy As String, ByVal stime As DateTime, ByVal etime As DateTime) As DataTable
        Dim n As Integer
        Dim BaoFei As DataTable
        Dim HuiKuan As DataTable
        Dim YouHui As DataTable
        Dim iniBaoFeiSQL As String
        Dim iniHuiKuanSQL As String
        Dim iniYouHuiSQL As String
        Dim drn As DataRow

        Dim row As Integer
        Dim lihe As Boolean
        Dim num As Integer
        Dim hangshu As Integer
        Dim hel As Integer

        ' The salesperson filter sits in HAVING after grouping, which keeps the same single group
        ' that a WHERE filter would.
        iniBaoFeiSQL = "SELECT 业务员, SUM(总价) AS 本月版费 FROM 财务表 WHERE (输入日期 > '" & stime & "' AND 输入日期 <= '" & etime & "')" & _
                        " GROUP BY 业务员 HAVING (SUM(总价) <> 0) AND (SUM(总价) IS NOT NULL) AND 业务员 = '" & Replace(ywy, "'", "''") & "' ORDER BY 业务员"

        iniHuiKuanSQL = "SELECT 业务员, SUM(回款金额) AS 回款金额 FROM 回款表 WHERE (回款日期 > '" & stime & "' AND 回款日期 <= '" & etime & "')" & _
                        " AND 回款金额<>0 AND (回款金额 IS NOT NULL) AND (回款金额 <> 0) AND 业务员 = '" & Replace(ywy, "'", "''") & "' GROUP BY 业务员 ORDER BY 业务员"

        iniYouHuiSQL = "SELECT 业务员, SUM(优惠金额) as 优惠金额 FROM 优惠表 WHERE (dbo.[优惠表].[State] =0 or dbo.[优惠表].[State] is null) and  (优惠日期 > '" & stime & "' AND 优惠日期 <= '" & etime & "')" & _
                        " GROUP BY 业务员 HAVING (SUM(优惠金额) IS NOT NULL) AND (SUM(优惠金额) <> 0) AND 业务员 = '" & Replace(ywy, "'", "''") & "' ORDER BY 业务员"
        BaoFei = g_Data.GetDataTable(iniBaoFeiSQL)
        HuiKuan = g_Data.GetDataTable(iniHuiKuanSQL)
        YouHui = g_Data.GetDataTable(iniYouHuiSQL)
        BaoFei.Columns.Add("回款金额")
        BaoFei.Columns.Add("优惠金额")
        BaoFei.Columns.Add("欠款")
        ' Matching still goes by name, but with one salesperson there is at most one billed row
        ' and one payment row to pair.
        For n = 0 To HuiKuan.Rows.Count - 1
            For row = 0 To BaoFei.Rows.Count - 1
                If Tools.GetTxt(HuiKuan.Rows(n).Item("业务员")) = Tools.GetTxt(BaoFei.Rows(row).Item("业务员")) Then
                    BaoFei.Rows(row).Item("回款金额") = CDec(Tools.GetNum(BaoFei.Rows(row).Item("回款金额"))) + CDec(Tools.GetNum(HuiKuan.Rows(n).Item("回款金额")))
                    lihe = True
                    Exit For
                Else
                    lihe = False
                End If
            Next
            If lihe = False Then
                drn = BaoFei.NewRow
                drn.Item("业务员") = HuiKuan.Rows(n).Item("业务员")
                drn.Item("回款金额") = Tools.GetNum(HuiKuan.Rows(n).Item("回款金额"))
                BaoFei.Rows.Add(drn)
            End If
        Next
        For num = 0 To YouHui.Rows.Count - 1
            For hangshu = 0 To BaoFei.Rows.Count - 1
                If Tools.GetTxt(YouHui.Rows(num).Item("业务员")) = Tools.GetTxt(BaoFei.Rows(hangshu).Item("业务员")) Then
                    BaoFei.Rows(hangshu).Item("优惠金额") = CDec(Tools.GetNum(BaoFei.Rows(hangshu).Item("优惠金额"))) + CDec(Tools.GetNum(YouHui.Rows(num).Item("优惠金额")))
                    Exit For
                End If
            Next
        Next
        ' Same zero-filling and arrears formula as the range-only overload, so both give identical
        ' figures for the same salesperson.
        For hel = 0 To BaoFei.Rows.Count - 1
            If Tools.GetNum(BaoFei.Rows(hel).Item("优惠金额")) = 0 Then BaoFei.Rows(hel).Item("优惠金额") = 0D
            If Tools.GetNum(BaoFei.Rows(hel).Item("回款金额")) = 0 Then BaoFei.Rows(hel).Item("回款金额") = 0D
            BaoFei.Rows(hel).Item("欠款") = CDec(Tools.GetNum(BaoFei.Rows(hel).Item("本月版费"))) - CDec(Tools.GetNum(BaoFei.Rows(hel).Item("回款金额"))) - CDec(Tools.GetNum(BaoFei.Rows(hel).Item("优惠金额")))

        Next


        Return BaoFei
    End Function
    ''' <summary>
    ''' Per-customer version that also returns the summed processed count and keeps customers whose
    ''' billed sum is zero. It rewrites 本月版费 to the amount net of discount before computing arrears
    ''' = net billed - payments.
    ''' </summary>
    Function Searchkh(ByVal stime As DateTime, ByVal etime As DateTime) As DataTable
        Dim n As Integer
        Dim BaoFei As DataTable
        Dim HuiKuan As DataTable
        Dim YouHui As DataTable
        Dim iniBaoFeiSQL As String
        Dim iniHuiKuanSQL As String
        Dim iniYouHuiSQL As String
        Dim drn As DataRow
        Dim row As Integer
        Dim lihe As Boolean    '（检察是否累加）
        Dim num As Integer
        Dim hangshu As Integer
        Dim hel As Integer
        ' Unlike the salesperson queries there is no HAVING filter, so customers with a zero or
        ' NULL billed total are still listed.
        iniBaoFeiSQL = "SELECT 客户名称, SUM(加工支数) AS 加工支数, SUM(总价) AS 本月版费 FROM 财务表 WHERE (输入日期 > '" & stime & "' AND 输入日期 <= '" & etime & "')" & _
                        " GROUP BY 客户名称 ORDER BY 客户名称"

        iniHuiKuanSQL = "SELECT 客户名称, SUM(回款金额) AS 回款金额 FROM 回款表 WHERE (回款日期 > '" & stime & "' AND 回款日期 <= '" & etime & "')" & _
                        " AND 回款金额<>0 GROUP BY 客户名称 ORDER BY 客户名称"

        iniYouHuiSQL = "SELECT 客户名称, SUM(优惠金额) as 优惠金额 FROM 优惠表 WHERE (dbo.[优惠表].[State] =0 or dbo.[优惠表].[State] is null) and  (优惠日期 > '" & stime & "' AND 优惠日期 <= '" & etime & "')" & _
                        " GROUP BY 客户名称"
        BaoFei = g_Data.GetDataTable(iniBaoFeiSQL)
        HuiKuan = g_Data.GetDataTable(iniHuiKuanSQL)
        YouHui = g_Data.GetDataTable(iniYouHuiSQL)
        BaoFei.Columns.Add("回款金额")
        BaoFei.Columns.Add("优惠金额")
        BaoFei.Columns.Add("欠款")
        For n = 0 To HuiKuan.Rows.Count - 1
            For row = 0 To BaoFei.Rows.Count - 1
                If Tools.GetTxt(HuiKuan.Rows(n).Item("客户名称")) = Tools.GetTxt(BaoFei.Rows(row).Item("客户名称")) Then
                    ' Payment is assigned, not added; grouping by customer gives one payment row
                    ' per name, so one assignment per customer is enough.
                    BaoFei.Rows(row).Item("回款金额") = Tools.GetNum(HuiKuan.Rows(n).Item("回款金额"))
                    lihe = True
                    Exit For
                Else
                    lihe = False
                End If
            Next
            If lihe = False Then
                drn = BaoFei.NewRow
                drn.Item("客户名称") = HuiKuan.Rows(n).Item("客户名称")
                drn.Item("回款金额") = Tools.GetNum(HuiKuan.Rows(n).Item("回款金额"))
                ' A customer who paid but was not billed starts with arrears equal to minus the
                ' payment; the final loop recomputes the same value.
                drn.Item("欠款") = 0 - Tools.GetNum(HuiKuan.Rows(n).Item("回款金额"))
                BaoFei.Rows.Add(drn)
            End If
        Next
        For num = 0 To YouHui.Rows.Count - 1
            For hangshu = 0 To BaoFei.Rows.Count - 1
                If Tools.GetTxt(YouHui.Rows(num).Item("客户名称")) = Tools.GetTxt(BaoFei.Rows(hangshu).Item("客户名称")) Then
                    ' The discount sum overwrites the cell, since grouping yields one discount row
                    ' per customer; discounts for customers not yet in the table are dropped.
                    BaoFei.Rows(hangshu).Item("优惠金额") = YouHui.Rows(num).Item("优惠金额")
                    Exit For
                End If
            Next
        Next
        For hel = 0 To BaoFei.Rows.Count - 1
            If Tools.GetNum(BaoFei.Rows(hel).Item("优惠金额")) = 0 Then BaoFei.Rows(hel).Item("优惠金额") = 0D
            If Tools.GetNum(BaoFei.Rows(hel).Item("回款金额")) = 0 Then BaoFei.Rows(hel).Item("回款金额") = 0D
            ' 本月版费 in the returned table is overwritten with billed minus discount, and arrears
            ' then uses that value. Example: billed 1000, discount 100 and paid 600 give 本月版费 900
            ' and arrears 300, the same arrears Searchywy would give.
            BaoFei.Rows(hel).Item("本月版费") = CDec(Tools.GetNum(BaoFei.Rows(hel).Item("本月版费"))) - CDec(Tools.GetNum(BaoFei.Rows(hel).Item("优惠金额")))
            BaoFei.Rows(hel).Item("欠款") = CDec(Tools.GetNum(BaoFei.Rows(hel).Item("本月版费"))) - CDec(Tools.GetNum(BaoFei.Rows(hel).Item("回款金额")))
        Next

        Return BaoFei
    End Function
    ''' <summary>
    ''' Single-customer version of Searchkh with the customer name added to each query's WHERE, so
    ''' at most one row comes back. The merge and net-of-discount steps are identical.
    ''' </summary>
    Function Searchkh(ByVal khmc As String, ByVal stime As DateTime, ByVal etime As DateTime) As DataTable
        Dim n As Integer
        Dim BaoFei As DataTable
        Dim HuiKuan As DataTable
        Dim YouHui As DataTable
        Dim iniBaoFeiSQL As String
        Dim iniHuiKuanSQL As String
        Dim iniYouHuiSQL As String
        Dim drn As DataRow
        Dim row As Integer
        Dim lihe As Boolean    '（检察是否累加）
        Dim num As Integer
        Dim hangshu As Integer
        Dim hel As Integer
        ' The processed-count sum rides along unchanged; none of the later steps touch it.
        iniBaoFeiSQL = "SELECT 客户名称, SUM(加工支数) AS 加工支数, SUM(总价) AS 本月版费 FROM 财务表 WHERE (输入日期 > '" & stime & "' AND 输入日期 <= '" & etime & "')" & _
                        " AND 客户名称 = '" & Replace(khmc, "'", "''") & "' GROUP BY 客户名称 ORDER BY 客户名称"

        iniHuiKuanSQL = "SELECT 客户名称, SUM(回款金额) AS 回款金额 FROM 回款表 WHERE (回款日期 > '" & stime & "' AND 回款日期 <= '" & etime & "')" & _
                        " AND 回款金额<>0 AND 客户名称 = '" & Replace(khmc, "'", "''") & "' GROUP BY 客户名称 ORDER BY 客户名称"

        iniYouHuiSQL = "SELECT 客户名称, SUM(优惠金额) as 优惠金额 FROM 优惠表 WHERE (dbo.[优惠表].[State] =0 or dbo.[优惠表].[State] is null) and  (优惠日期 > '" & stime & "' AND 优惠日期 <= '" & etime & "')" & _
                        " AND 客户名称 = '" & Replace(khmc, "'", "''") & "' GROUP BY 客户名称"
        BaoFei = g_Data.GetDataTable(iniBaoFeiSQL)
        HuiKuan = g_Data.GetDataTable(iniHuiKuanSQL)
        YouHui = g_Data.GetDataTable(iniYouHuiSQL)
        BaoFei.Columns.Add("回款金额")
        BaoFei.Columns.Add("优惠金额")
        BaoFei.Columns.Add("欠款")
        For n = 0 To HuiKuan.Rows.Count - 1
            For row = 0 To BaoFei.Rows.Count - 1
                If Tools.GetTxt(HuiKuan.Rows(n).Item("客户名称")) = Tools.GetTxt(BaoFei.Rows(row).Item("客户名称")) Then
                    BaoFei.Rows(row).Item("回款金额") = Tools.GetNum(HuiKuan.Rows(n).Item("回款金额"))
                    lihe = True
                    Exit For
                Else
                    lihe = False
                End If
            Next
            If lihe = False Then
                drn = BaoFei.NewRow
                drn.Item("客户名称") = HuiKuan.Rows(n).Item("客户名称")
                drn.Item("回款金额") = Tools.GetNum(HuiKuan.Rows(n).Item("回款金额"))
                drn.Item("欠款") = 0 - Tools.GetNum(HuiKuan.Rows(n).Item("回款金额"))
                BaoFei.Rows.Add(drn)
            End If
        Next
        For num = 0 To YouHui.Rows.Count - 1
            For hangshu = 0 To BaoFei.Rows.Count - 1
                If Tools.GetTxt(YouHui.Rows(num).Item("客户名称")) = Tools.GetTxt(BaoFei.Rows(hangshu).Item("客户名称")) Then
                    BaoFei.Rows(hangshu).Item("优惠金额") = YouHui.Rows(num).Item("优惠金额")
                    Exit For
                End If
            Next
        Next
        For hel = 0 To BaoFei.Rows.Count - 1
            If Tools.GetNum(BaoFei.Rows(hel).Item("优惠金额")) = 0 Then BaoFei.Rows(hel).Item("优惠金额") = 0D
            If Tools.GetNum(BaoFei.Rows(hel).Item("回款金额")) = 0 Then BaoFei.Rows(hel).Item("回款金额") = 0D
            BaoFei.Rows(hel).Item("本月版费") = CDec(Tools.GetNum(BaoFei.Rows(hel).Item("本月版费"))) - CDec(Tools.GetNum(BaoFei.Rows(hel).Item("优惠金额")))
            BaoFei.Rows(hel).Item("欠款") = CDec(Tools.GetNum(BaoFei.Rows(hel).Item("本月版费"))) - CDec(Tools.GetNum(BaoFei.Rows(hel).Item("回款金额")))
        Next

        Return BaoFei
    End Function
    '_____________________________________质量报表
    Public Function queryQuanlity(ByVal chejian As String, ByVal startDate As DateTime, ByVal endDate As DateTime, Optional ByVal name As String = "", Optional ByVal banhao As String = "") As DataTable

        ' Lists quality rework records dated from startDate to endDate, both inclusive through
        ' BETWEEN. It keeps records whose responsible workshop or input department is in the set
        ' built from chejian, and skips records whose State is anything but 0 or NULL. The string
        ' from getallChejians goes inside SQL IN (...) lists, so it must be a comma-separated list
        ' of values.
        Dim chejians As String = getallChejians(chejian)

        Dim sql As String

        ' Codes are turned into names with correlated subqueries: department codes through
        ' sb_Department and person codes through sb_person, while the raw code columns are also
        ' returned under separate 编号 names. 责任工序 takes the station of the first sb_person row
        ' matching the record's department and responsible-person value. It falls back to the
        ' record's own 责任工序 when no row matches or the station is blank.
        sql = "select  [wtlxing] as [制单人工序],[版长],[版号],[版类],[部门编号],[车间出错支数],[出错支数],[递增],[电雕机号],[罚款],[返工方式],[返工类别],[返工类型],[返工日期],[返工性质],[返工原因],[奖励],[客户名称],[品名],(select cDeptName from dbo.sb_Department where cDeptCode=市场部 and cFeeType = 'LB0005') as [市场部],(select cDeptName from dbo.sb_Department where cDeptCode=输入部门 and cFeeType = 'LB0005') as [输入部门],[输入部门] as [输入部门编号],[序号],(select cDeptName from dbo.sb_Department where cDeptCode=责任车间 and cFeeType = 'LB0005') as [责任车间],[责任车间] as [责任车间编号],isnull((select top 1 case when T.[Station] is null or rtrim(T.[Station])='' then [责任工序] else T.[Station] end from (select [cPerFeature2] as [EmpName],[cPerFeature28] as [Dept],[cPerFeature26] as [Station] from sb_person) T where T.[Dept]=[部门编号] and T.[EmpName]=[责任人]),[责任工序])  as [责任工序],[责任人] as [责任人编号],(select cPerFeature2 from sb_person where cPerFeature1 = 责任人) as [责任人],[支数],[直径],[制单人] as [制单人编号],(select cPerFeature2 from sb_person where cPerFeature1 = 制单人) as [制单人],[周长],(select cPerFeature2 from sb_person where cPerFeature1 = 总检责任人) as [总检责任人]  from 质管 where (dbo.[质管].[State] =0 or dbo.[质管].[State] is null) and  (责任车间 in  (" & chejians & ") or 输入部门 in (" & chejians & "))and 返工日期 between '" & startDate & "' and '" & endDate & "'"

        Return g_Data.GetDataTable(sql)

    End Function

End Class
