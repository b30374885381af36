Imports TELLEVAN.DataBase

Partial Public Class ClsFinance

    ''' <summary>
    ''' Builds one summary row per customer and salesperson for the window after begindate up to and
    ''' including enddate. Fees, payments and discounts come from three separate queries and are
    ''' merged in memory. 欠款 is then 本月版费 − 回款金额 − 优惠金额, so 1000 − 600 − 100 gives 300.
    ''' </summary>
    Public Function KH_HZ(ByVal begindate As Date, ByVal enddate As Date) As DataTable
        Dim ExsitFlag As Boolean
        Dim dtMain As DataTable
        Dim dtOther As DataTable
        Dim dtOther1 As DataTable
        Dim sSql As String
        Dim sSql1 As String
        Dim sSql2 As String

        ' True only when enddate falls before February 20 of its own year, so an end date in
        ' January takes this branch and one in March takes the other. In this branch all three
        ' queries keep only salespeople whose cPerFeature26 is '1'. They also drop the HAVING
        ' filters used in the other branch.
        If enddate < Date.Parse(enddate.Year & "-2-20") Then ' 比如选择2012-4-5  2013-1-7 时
            sSql = "SELECT C.[客户名称], B.cPerFeature2 as [业务员], isnull(SUM(A.[总价]),0.0) AS 本月版费 FROM " & _
                   " dbo.[财务表] A" & _
                   " LEFT JOIN dbo.[sb_Person] B ON A.[业务员]=B.[cPerFeature1] " & _
                   " LEFT JOIN dbo.[权限_客户管理表] C ON A.[客户名称]=C.[id] "
            ' A row counts when its State is 0 or null. The dates are joined into the SQL through
            ' the default Date-to-string conversion, and the range excludes the start and includes
            ' the end.
            sSql += " WHERE (a.[State] =0 or a.[State] is null) and  (A.[输入日期] > '" & begindate & "'" & _
                    " AND A.[输入日期] <= '" & enddate & "') AND B.[cPerFeature26]='1' " & _
                    " GROUP BY C.[客户名称], B.cPerFeature2 ORDER BY C.[客户名称]"
            ' Payments are summed per customer and salesperson. Null and zero amounts are excluded
            ' before grouping.
            sSql1 = "SELECT C.[客户名称], B.cPerFeature2 as [业务员], isnull(SUM(A.[回款金额]),0.0) AS 回款金额 FROM " & _
                    " dbo.[回款表] A " & _
                    " LEFT JOIN dbo.[sb_Person] B ON A.[业务员]=B.[cPerFeature1] " & _
                    " LEFT JOIN dbo.[权限_客户管理表] C ON A.[客户名称]=C.[id] "
            sSql1 += " WHERE (A.[回款日期] > '" & begindate & "'" & _
                     " AND A.[回款日期] <= '" & enddate & "') AND 回款金额<>0 AND (A.[回款金额] IS NOT NULL)" & _
                     " AND (A.[回款金额] <> 0) AND B.[cPerFeature26]='1'" & _
                     " GROUP BY C.[客户名称], B.cPerFeature2 ORDER BY C.[客户名称]"

            ' Discounts follow the same grouping and State rule as the fee query, dated by 优惠日期.
            sSql2 = "SELECT C.[客户名称], B.cPerFeature2 as [业务员], isnull(SUM(A.[优惠金额]),0.0) as 优惠金额 FROM " & _
                    " dbo.[优惠表] A " & _
                    " LEFT JOIN dbo.[sb_Person] B ON A.[业务员]=B.[cPerFeature1] " & _
                    " LEFT JOIN dbo.[权限_客户管理表] C ON A.[客户名称]=C.[id] "
            sSql2 += " WHERE (a.[State] =0 or a.[State] is null) and  (A.[优惠日期] > '" & begindate & "'" & _
                    " AND A.[优惠日期] <= '" & enddate & "') " & _
                     " AND B.[cPerFeature26]='1' " & _
                    " GROUP BY C.[客户名称], B.cPerFeature2 ORDER BY C.[客户名称]"
        Else
            ' This branch has no salesperson flag filter. HAVING drops any group whose fee total
            ' is zero or null, so such pairs reach the result only through payments or discounts.
            sSql = "SELECT C.[客户名称], B.cPerFeature2 as 业务员, SUM(a.总价) AS 本月版费 FROM dbo.[财务表] a " & _
                   " LEFT JOIN dbo.[sb_Person] B ON A.[业务员]=B.[cPerFeature1] " & _
                   " LEFT JOIN dbo.[权限_客户管理表] C ON A.[客户名称]=C.[id] "
            sSql += " WHERE (a.[State] =0 or a.[State] is null) and  (a.输入日期 > '" & begindate & "'" & _
                    " AND a.输入日期 <= '" & enddate & "') " & _
                    " GROUP BY C.[客户名称], B.cPerFeature2 HAVING (SUM(a.总价) <> 0) AND (SUM(a.总价) IS NOT NULL)" & _
                    " ORDER BY C.[客户名称]"
            sSql1 = "SELECT C.[客户名称], B.cPerFeature2 as 业务员, SUM(a.回款金额) AS 回款金额 FROM 回款表 a " & _
                    " LEFT JOIN dbo.[sb_Person] B ON A.[业务员]=B.[cPerFeature1] " & _
                   " LEFT JOIN dbo.[权限_客户管理表] C ON A.[客户名称]=C.[id] "
            sSql1 += " WHERE (a.回款日期 > '" & begindate & "'" & _
                     " AND a.回款日期 <= '" & enddate & "') AND a.回款金额<>0 AND (a.回款金额 IS NOT NULL)" & _
                     " AND (a.回款金额 <> 0) " & _
                   " GROUP BY C.[客户名称], B.cPerFeature2 ORDER BY C.[客户名称]"
            sSql2 = "SELECT C.[客户名称], B.cPerFeature2 as 业务员, SUM(a.优惠金额) as 优惠金额 FROM 优惠表 a " & _
                    " LEFT JOIN dbo.[sb_Person] B ON A.[业务员]=B.[cPerFeature1] " & _
                   " LEFT JOIN dbo.[权限_客户管理表] C ON A.[客户名称]=C.[id] "
            sSql2 += " WHERE (a.[State] =0 or a.[State] is null) and  (a.优惠日期 > '" & begindate & "'" & _
                    " AND a.优惠日期 <= '" & enddate & "') " & _
                    " GROUP BY C.[客户名称], B.cPerFeature2 HAVING (SUM(a.优惠金额) IS NOT NULL)" & _
                    " AND (SUM(a.优惠金额) <> 0) ORDER BY C.[客户名称]"
        End If

        ' The three queries run independently on g_Data's own connection, with no shared command
        ' or transaction.
        dtMain = g_Data.GetDataTable(sSql)
        dtOther = g_Data.GetDataTable(sSql1)
        dtOther1 = g_Data.GetDataTable(sSql2)


        ' Columns added by name alone are String columns. The sums written into them are stored as
        ' text and read back through GetNum.
        dtMain.Columns.Add("回款金额")
        dtMain.Columns.Add("优惠金额")
        dtMain.Columns.Add("欠款")

        ' Each payment row is matched to dtMain by the text of 客户名称 and 业务员, with a linear scan.
        ' The first match gets the amount added, and the scan stops there.
        For i As Integer = 0 To dtOther.Rows.Count - 1
            For j As Integer = 0 To dtMain.Rows.Count - 1
                If GetTxt(dtOther.Rows(i)("客户名称")) = GetTxt(dtMain.Rows(j)("客户名称")) And _
                    GetTxt(dtOther.Rows(i)("业务员")) = GetTxt(dtMain.Rows(j)("业务员")) Then
                    dtMain.Rows(j)("回款金额") = CDec(GetNum(dtMain.Rows(j)("回款金额"))) + CDec(GetNum(dtOther.Rows(i)("回款金额")))
                    ExsitFlag = True
                    Exit For
                Else
                    ExsitFlag = False
                End If
            Next

            ' A payment with no fee row becomes its own row, leaving 本月版费 unset.
            If ExsitFlag = False Then
                Dim newdr As DataRow
                newdr = dtMain.NewRow()
                newdr("客户名称") = dtOther.Rows(i)("客户名称")
                newdr("业务员") = dtOther.Rows(i)("业务员")
                newdr("回款金额") = GetNum(dtOther.Rows(i)("回款金额"))
                dtMain.Rows.Add(newdr)
            End If
        Next

        ' The flag is reset here, so a pair is added when no row matches. Rows added by the
        ' payment loop are also searched, so a discount can land on a payment-only row.
        For i As Integer = 0 To dtOther1.Rows.Count - 1
            ExsitFlag = False
            For j As Integer = 0 To dtMain.Rows.Count - 1
                If GetTxt(dtOther1.Rows(i)("客户名称")) = GetTxt(dtMain.Rows(j)("客户名称")) And _
                    GetTxt(dtOther1.Rows(i)("业务员")) = GetTxt(dtMain.Rows(j)("业务员")) Then
                    dtMain.Rows(j)("优惠金额") = CDec(GetNum(dtMain.Rows(j)("优惠金额"))) + CDec(GetNum(dtOther1.Rows(i)("优惠金额")))
                    ExsitFlag = True
                    Exit For
                End If
            Next

            If ExsitFlag = False Then
                Dim newdr1 As DataRow
                newdr1 = dtMain.NewRow()
                newdr1("客户名称") = dtOther1.Rows(i)("客户名称")
                newdr1("业务员") = dtOther1.Rows(i)("业务员")
                newdr1("优惠金额") = GetNum(dtOther1.Rows(i)("优惠金额"))
                dtMain.Rows.Add(newdr1)
            End If
        Next

        ' Zero-valued discount and payment cells are rewritten as the decimal 0 before the balance
        ' is taken.
        For k As Integer = 0 To dtMain.Rows.Count - 1
            If GetNum(dtMain.Rows(k)("优惠金额")) = 0.0 Then
                dtMain.Rows(k)("优惠金额") = 0D
            End If

            If GetNum(dtMain.Rows(k)("回款金额")) = 0.0 Then
                dtMain.Rows(k)("回款金额") = 0D
            End If

            dtMain.Rows(k)("欠款") = CDec(GetNum(dtMain.Rows(k)("本月版费"))) - CDec(GetNum(dtMain.Rows(k)("回款金额"))) - CDec(GetNum(dtMain.Rows(k)("优惠金额")))
        Next

        Return dtMain
    End Function

    ''' <summary>
    ''' Rolls the previous settlement forward. bt must carry 客户名称, 业务员, 本月版费, 回款金额, 优惠金额 and 欠款, as
    ''' KH_HZ returns. The result is returned and not saved here.
    ''' </summary>
    Public Function myTable(ByVal bt As DataTable, ByVal begindate As Date, ByVal enddate As Date) As DataTable
        Dim dt1 As DataTable
        Dim drArr() As DataRow
        Dim drTemp As DataRow
        Dim drTemp1 As DataRow
        Dim drArr1() As DataRow
        Dim ncount As Integer
        Dim nextdr As DataRow
        Dim sSql As String


        ' Same branch rule as KH_HZ. Before February 20 only salespeople with cPerFeature26 = '1'
        ' are read, which keeps both sides of the merge on the same set of people.
        If enddate < Date.Parse(enddate.Year & "-2-20") Then ' 比如选择2012-4-5  2013-1-7 时
            sSql = "SELECT C.[客户名称], B.cPerFeature2 as 业务员, 0.0 as 月初欠款, 0.0 as 本月版费," & _
                   " 0.0 as 本月回款, 0.0 as 优惠, sum(A.[累计欠款]) as 累计欠款, A.[结算日期] " & _
                   " FROM dbo.[月结算] A" & _
                   " LEFT JOIN dbo.[sb_Person] B ON A.[业务员]=B.[cPerFeature1] " & _
                   " LEFT JOIN dbo.[权限_客户管理表] C ON A.[客户名称]=C.[id] "
            ' Prior settlements are found by calendar day alone. begindate must therefore equal
            ' the day an earlier run stamped into 结算日期, and the time of day is ignored.
            sSql += " WHERE (DATEPART(year, A.结算日期) = '" & begindate.Year & "') AND" & _
                    " (DATEPART(month, A.结算日期) = '" & begindate.Month & "') AND" & _
                    " (DATEPART(day, A.结算日期) = '" & begindate.Day & "') AND " & _
                    " B.[cPerFeature26]='1' GROUP BY C.[客户名称], B.cPerFeature2,A.[结算日期]"
        Else
            sSql = "SELECT C.[客户名称], B.cPerFeature2 as 业务员, 0.0 as 月初欠款, 0.0 as 本月版费," & _
                   " 0.0 as 本月回款, 0.0 as 优惠, sum(a.累计欠款) as 累计欠款, a.结算日期 " & _
                   " FROM 月结算 a" & _
                   " LEFT JOIN dbo.[sb_Person] B ON A.[业务员]=B.[cPerFeature1] " & _
                   " LEFT JOIN dbo.[权限_客户管理表] C ON A.[客户名称]=C.[id] "
            sSql += " WHERE (DATEPART(year, a.结算日期) = '" & begindate.Year & "') AND" & _
                    " (DATEPART(month, a.结算日期) = '" & begindate.Month & "') AND" & _
                    " (DATEPART(day, a.结算日期) = '" & begindate.Day & "') GROUP BY C.[客户名称], B.cPerFeature2,a.结算日期"
        End If

        dt1 = g_Data.GetDataTable(sSql) '读取所有月结记录
        ncount = dt1.Rows.Count
        ' The opening balance is the stored cumulative balance. The period columns are cleared so
        ' that only bt supplies them.
        For i As Integer = 0 To ncount - 1
            dt1.Rows(i)("月初欠款") = GetNum(dt1.Rows(i)("累计欠款"))
            dt1.Rows(i)("本月版费") = 0.0
            dt1.Rows(i)("本月回款") = 0.0
            dt1.Rows(i)("优惠") = 0.0
        Next

        For i As Integer = 0 To ncount - 1

            ' The quotes are doubled so names containing an apostrophe still give a valid
            ' DataTable filter. Every matching bt row is summed in, so duplicates add up.
            drArr = bt.Select("客户名称='" & Replace(GetTxt(dt1.Rows(i)("客户名称")), "'", "''") & "' and 业务员='" & Replace(GetTxt(dt1.Rows(i)("业务员")), "'", "''") & "'")

            If drArr.Length > 0 Then
                For Each drTemp In drArr
                    dt1.Rows(i)("本月版费") = CDec(GetNum(dt1.Rows(i)("本月版费"))) + CDec(GetNum(drTemp("本月版费")))
                    dt1.Rows(i)("本月回款") = CDec(GetNum(dt1.Rows(i)("本月回款"))) + CDec(GetNum(drTemp("回款金额")))
                    dt1.Rows(i)("优惠") = CDec(GetNum(dt1.Rows(i)("优惠"))) + CDec(GetNum(drTemp("优惠金额")))
                Next
            End If
        Next

        ' Pairs that appear only in bt start with an opening balance of 0. Their 累计欠款 taken from
        ' bt is overwritten by the recomputation below.
        ncount = bt.Rows.Count
        For i As Integer = 0 To ncount - 1
            drTemp1 = bt.Rows(i)
            drArr1 = dt1.Select("客户名称='" & Replace(GetTxt(drTemp1("客户名称")), "'", "''") & "' and 业务员='" & Replace(GetTxt(drTemp1("业务员")), "'", "''") & "'")
            If drArr1.Length = 0 Then
                nextdr = dt1.NewRow
                nextdr("客户名称") = GetTxt(drTemp1("客户名称"))
                nextdr("业务员") = GetTxt(drTemp1("业务员"))
                nextdr("月初欠款") = 0.0
                nextdr("本月版费") = GetNum(drTemp1("本月版费"))
                nextdr("本月回款") = GetNum(drTemp1("回款金额"))
                nextdr("累计欠款") = GetNum(drTemp1("欠款"))
                nextdr("优惠") = GetNum(drTemp1("优惠金额"))
                dt1.Rows.Add(nextdr)
            End If
        Next

        ncount = dt1.Rows.Count
        For i As Integer = 0 To ncount - 1
            ' Every row, including carried-forward rows with no activity, is stamped with
            ' enddate's day at 08:00. A later run whose begindate is this enddate finds them by
            ' that day.
            dt1.Rows(i)("结算日期") = enddate.Date & " 08:00:00"

            ' Opening 500 + fees 1000 − payments 600 − discount 100 gives 800.
            dt1.Rows(i)("累计欠款") = CDec(GetNum(dt1.Rows(i)("月初欠款"))) + CDec(GetNum(dt1.Rows(i)("本月版费"))) - CDec(GetNum(dt1.Rows(i)("本月回款"))) - CDec(GetNum(dt1.Rows(i)("优惠")))
        Next

        Return dt1
    End Function

    ''' <summary>
    ''' Returns every settlement row dated in the given year and month. The text arguments are
    ''' compared against DATEPART numbers, and all amounts come back cast to nvarchar text.
    ''' </summary>
    Public Function SearchMonth(ByVal year As String, ByVal month As String) As DataTable
        Dim sSql As String

        sSql = "SELECT B.cPerFeature2 as 业务员, C.[客户名称], cast(a.月初欠款 as nvarchar) as 月初欠款, cast(a.本月版费 as nvarchar) as 本月版费," & _
        " cast(a.本月回款 as nvarchar) as 本月回款, cast(a.优惠 as nvarchar) as 优惠, cast(a.累计欠款 as nvarchar) as 累计欠款 , cast(a.结算日期 as nvarchar) as 结算日期  FROM 月结算 a" & _
                   " LEFT JOIN dbo.[sb_Person] B ON A.[业务员]=B.[cPerFeature1] " & _
                   " LEFT JOIN dbo.[权限_客户管理表] C ON A.[客户名称]=C.[id] "
        sSql += " WHERE (DATEPART(year, a.结算日期) = '" & Replace(year, "'", "''") & "') AND" & _
                " (DATEPART(month, a.结算日期) = '" & Replace(month, "'", "''") & "')"

        Return g_Data.GetDataTable(sSql)

    End Function

    ''' <summary>
    ''' The inner joins keep only rows whose salesperson and customer both exist and contain the
    ''' given text. An empty string matches any non-null name. The date range excludes atime and
    ''' includes btime.
    ''' </summary>
    Public Function SearchMonth(ByVal atime As Date, ByVal btime As Date, ByVal khname As String, ByVal ywy As String) As DataTable
        Dim sSql As String

        sSql = "SELECT B.cPerFeature2 as 业务员, C.[客户名称],a.年初欠款, a.月初欠款,a.月初欠款人民币, a.本月版费, a.本月回款, a.优惠,a.减免, a.累计欠款,a.累计欠款人民币,a.本年版费累计,a.本年回款累计, a.结算日期 FROM 月结算 a"
        sSql += " inner JOIN (select * from dbo.[sb_Person] where cPerFeature2 like '%" & Replace(ywy, "'", "''") & "%') B ON A.[业务员]=B.[cPerFeature1] " & _
                " inner JOIN (select * from dbo.[权限_客户管理表] where 客户名称 like '%" & Replace(khname, "'", "''") & "%') C ON A.[客户名称]=C.[id] "
        sSql += " WHERE (a.结算日期 > '" & atime & "'" & _
                " AND a.结算日期 <= '" & btime & "')"


        Return g_Data.GetDataTable(sSql)

    End Function

    ''' <summary>
    ''' Lists every settlement row for customers whose name contains khname, newest 结算日期 first.
    ''' </summary>
    Public Function SearchMonth(ByVal khname As String) As DataTable
        Dim sSql As String

        sSql = "SELECT B.cPerFeature2 as 业务员, C.[客户名称], a.月初欠款, a.本月版费, a.本月回款, a.优惠, a.累计欠款, a.结算日期 FROM 月结算 a"
        sSql += " inner JOIN (select * from dbo.[sb_Person] ) B ON A.[业务员]=B.[cPerFeature1] " & _
                " inner JOIN (select * from dbo.[权限_客户管理表] where 客户名称 like '%" & Replace(khname, "'", "''") & "%') C ON A.[客户名称]=C.[id] order by a.结算日期 desc"

        Return g_Data.GetDataTable(sSql)

    End Function

    ''' <summary>
    ''' Returns -2 when settlements exist from the first day of the following month onward, so only
    ''' the latest month can be removed. It returns -1 when the delete throws, 1 when
    ''' ExecuteNonQueryByQty reports true, and 0 otherwise.
    ''' </summary>
    Public Function delMonth(ByVal year As String, ByVal month As String) As Integer
        Dim sSql As String
        Dim nRes As Integer

        Dim dt As DataTable

        ' For month 4 the check counts rows dated on or after the first day of month 5 of the same
        ' year.
        sSql = "select count(1) from 月结算 where 结算日期>=dateadd(month,1,cast('" & Replace(year, "'", "''") & "-" & Replace(month, "'", "''") & "-1' as datetime))"
        dt = g_Data.GetDataTable(sSql)

        If dt IsNot Nothing And dt.Rows(0)(0) > 0 Then
            Return -2
        End If

        sSql = "DELETE FROM 月结算 WHERE (DATEPART(year, 结算日期) = '" & Replace(year, "'", "''") & "')" & _
               " AND (DATEPART(month, 结算日期) = '" & Replace(month, "'", "''") & "')"
        nRes = 0
        Try
            nRes = If(g_Data.ExecuteNonQueryByQty(sSql), 1, 0)
        Catch ex As Exception
            Return -1
        End Try

        If nRes > 0 Then
            Return 1
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' 查询欠款
    ''' </summary>
    Public Function SearchDK(ByVal stime As Date, ByVal etime As Date, ByVal khming As String, ByVal khjb As String, _
                             ByVal ywy As String, ByVal fapiaohao As String, Optional ByVal zz As Boolean = False, _
                             Optional ByVal js As Boolean = False) As DataTable
        ' Lists approved, active finance rows by plate. Optional filters cover customer,
        ' salesperson and invoice number, and the settled and date-window switches are described
        ' below.
        Dim strkhid As String
        Dim sSql As String
        Dim dtTemp As DataTable
        Dim strBanGongType As String
        Dim dzfsCol As String
        Dim yspzCol, khjbCol As String
        If g_CurrentCultureName = "zh-CN" Then
            ' The plate structure text is read from the dbZhiBan database through the product
            ' master row with the same 版号.
            strBanGongType = "(select cText from dbZhiBan.dbo.sb_NormalType where cType='BanGunType' and cCode in (select 版辊结构 from 生产_产品资料主表 where 版号=a.版号))"
            dzfsCol = "h.cText"
            yspzCol = "j.cText"
            khjbCol = "k.cText"
        Else
            strBanGongType = " (select isnull([" & g_CurrentCultureName & "],cText) from dbZhiBan.dbo.sb_NormalType where cType='BanGunType' and cCode in (select 版辊结构 from 生产_产品资料主表 where 版号=a.版号))"
            dzfsCol = "isnull(h.[" & g_CurrentCultureName & "],h.cText) "
            yspzCol = "isnull(j.[" & g_CurrentCultureName & "],j.cText) "
            khjbCol = "isnull(k.[" & g_CurrentCultureName & "],k.cText) "
        End If
        ' The text returned by HD_fn_GetAllKHid_BySyscompid is placed inside the IN list further
        ' down. It must therefore be a comma-separated id list, and it is fetched only when a
        ' customer is given.
        strkhid = ""
        If khming <> "" Then
            strkhid = g_Data.GetOneResult("select dbo.HD_fn_GetAllKHid_BySyscompid('" & Replace(khming, "'", "''") & "',0)")
        End If

        ' 选择 starts false on every row. 版费 is 总价 − 优惠, and the computed 尾款 subtracts 到帐金额 as well,
        ' so 1000 − 100 − 600 gives 300.
        sSql = "SELECT cast(0 as bit) 选择,a.版号,a.加工支数  as 支数,a.版长,a.周长,a.品名,b.客户名称, " & _
               khjbCol & " as 客户级别,f.cPerFeature2 as 业务员," & _
               yspzCol & " as 印版品种, " & strBanGongType & " as 版辊结构,convert(varchar(20),a.登记日期,20) as 接版日期," & _
               " convert(varchar(20),a.输入日期,20) as 发版日期,  " & _
               " (ISNULL(a.总价, 0) - ISNULL(a.优惠, 0)) as 版费, " & _
               " a.付款金额 as 预付金额, convert(varchar(20),a.付款日期,20) as 预付日期, a.付款方式  as 预付方式, " & _
               " a.到帐金额, " & dzfsCol & " as 到帐方式, convert(varchar(20),a.到帐日期,20) as 到帐日期," & _
               "(isnull(a.总价,0)-isnull(a.优惠,0)-isnull(a.到帐金额,0)) as 尾款" & _
               " FROM 财务表 a"
        sSql += " left join 权限_客户管理表 b on a.客户名称=b.id"
        sSql += " left join sb_Person f on a.业务员=f.cPerFeature1"
        sSql += " left join sb_NormalType h on a.到帐方式=h.cCode and h.cType='hkMode'"
        sSql += " left join sb_NormalType j on a.印刷品种=j.cCode and j.cType='YinShuaType'"
        sSql += " left join sb_NormalType k on a.客户级别=k.cCode and k.cType='CustomerType'"

        ' Only rows whose 审核 is '1' and whose State is 0 or null are listed.
        sSql += " WHERE (a.[State] =0 or a.[State] is null) and  a.审核='1' "

        ' Passing zz as True drops the 输入日期 window entirely.
        If zz = False Then
            sSql += " AND  (a.输入日期 > '" & stime & "'" & _
                    " AND a.输入日期 <= '" & etime & "')"
        End If
        ' These tests read the stored 尾款 column, not the computed one. js False lists rows with a
        ' balance; js True lists rows whose stored balance is zero or null.
        If js = False Then
            sSql += " AND  a.尾款 <> 0"
        Else
            sSql += " AND  (a.尾款 = 0 or a.尾款 is null )"
        End If

        If Trim(khming) <> "" Then
            sSql += " AND a.客户名称 in(" & strkhid & ")"
        End If
        If Trim(ywy) <> "" Then
            sSql += " AND a.业务员 = '" & Replace(Trim(ywy), "'", "''") & "'"
        End If
        ' The invoice number is matched anywhere in 发票号, so it also finds rows that hold several
        ' comma-joined numbers.
        If Trim(fapiaohao) <> "" Then
            sSql += " and a.发票号 like '%" & Replace(fapiaohao, "'", "''") & "%'"
        End If
        dtTemp = g_Data.GetDataTable(sSql)

        Return dtTemp
    End Function

End Class
