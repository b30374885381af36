Option Explicit On

Imports Microsoft.VisualBasic
Imports TELLEVAN.DataBase
Imports System.Data.SqlClient
''' <summary>
''' Runs labour-record (记工) lookups and inserts by building SQL text through string concatenation
''' and passing it to g_Data, mostly without a command object. The strSql and dt fields are shared
''' by many methods, so each call overwrites what the previous call left there.
''' </summary>
Public Class Clsjigong
    ''' <summary>
    ''' Holds the most recent statement built by the methods that do not declare their own local
    ''' strSql, as PxValide and GxValide do.
    ''' </summary>
    Dim strSql As String
    ''' <summary>
    ''' Shared result table for the methods that do not declare a local dt. getHgpjxs and getTxpjxs
    ''' read it even when they did not refill it.
    ''' </summary>
    Dim dt As DataTable

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a '...' literal. For example, ab'c
    ''' becomes ab''c. Nothing becomes an empty string, so callers never concatenate Nothing.
    ''' </summary>
    Private Shared Function SqlStr(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Returns the distinct 小组 values of one 车间 by exact match. When leibie is given, rows whose 类别
    ''' equals it are kept, and so are rows whose 类别 is empty or null.
    ''' </summary>
    Function jigxz_queryBan(ByVal cj As String, Optional ByVal leibie As String = "") As DataTable
        strSql = "select distinct 小组 from 记工人员 where 车间 = N'" & SqlStr(cj) & "' "
        If Not leibie = "" Then
            strSql = "select distinct 小组 from 记工人员 where 车间 = N'" & SqlStr(cj) & "' and (类别='" & SqlStr(leibie) & "' or 类别='' or 类别 is null)"
        End If
        Return g_Data.GetDataTable(strSql)
    End Function

    Function jigxz_ZZbQueryBan(ByVal cj As String, ByVal lx As String) As DataTable
        ' 车间 is a substring match here. lx is placed inside in(...) exactly as passed, so the
        ' caller must supply an already quoted SQL list such as 'a','b'.
        strSql = "select distinct 小组 from 记工人员 where 车间 like N'%" & SqlStr(cj) & "%' and 类别 in (" & lx & ")"
        Return g_Data.GetDataTable(strSql)
    End Function

    ''' <summary>
    ''' An empty xiaozu returns every 小组 of the 车间. Otherwise both 车间 and 小组 must match exactly, and
    ''' rows are ordered by 车间 then 小组.
    ''' </summary>
    Function jigry_query(ByVal cj As String, ByVal xiaozu As String) As DataTable
        Dim str As String
        If xiaozu = "" Then
            str = "select 车间,小组,员工姓名,记工系数,员工编号,ID from 记工人员 where 车间 = N'" & SqlStr(cj) & "' order by 车间,小组"
        Else
            str = "select 车间,小组,员工姓名,记工系数,员工编号,ID from  记工人员 where 车间 = N'" & SqlStr(cj) & "' and 小组 = N'" & SqlStr(xiaozu) & "' order by 车间,小组"
        End If
        Return g_Data.GetDataTable(str)
    End Function

    ''' <summary>
    ''' Gives distinct name and number pairs for one 车间, optionally narrowed to one 小组 by exact
    ''' match, sorted by 员工姓名.
    ''' </summary>
    Function jgry_query(ByVal cj As String, ByVal xiaozu As String) As DataTable
        Dim str As String
        If xiaozu = "" Then
            str = "select distinct 员工姓名,员工编号 from 记工人员 where 车间 = N'" & SqlStr(cj) & "' order by 员工姓名 "
        Else
            str = "select distinct 员工姓名,员工编号 from  记工人员 where 车间 = N'" & SqlStr(cj) & "' and 小组 = '" & SqlStr(xiaozu) & "'  order by 员工姓名"
        End If
        Return g_Data.GetDataTable(str)
    End Function

    ''' <summary>
    ''' Same result shape as jgry_query, but the filter is on 类别 instead of 车间.
    ''' </summary>
    Function jgry_query2(ByVal lb As String, ByVal xiaozu As String) As DataTable
        Dim str As String
        If xiaozu = "" Then
            str = "select distinct 员工姓名,员工编号 from 记工人员 where 类别 = '" & SqlStr(lb) & "' order by 员工姓名"
        Else
            str = "select distinct 员工姓名,员工编号 from  记工人员 where 类别 = '" & SqlStr(lb) & "' and 小组 = N'" & SqlStr(xiaozu) & "'  order by 员工姓名"
        End If
        Return g_Data.GetDataTable(str)
    End Function

    ''' <summary>
    ''' Same columns as jigry_query, but filtered on 工序 instead of 车间.
    ''' </summary>
    Function jigry_queryByGx(ByVal gx As String, ByVal xiaozu As String) As DataTable
        Dim str As String
        If xiaozu = "" Then
            str = "select 车间,小组,员工姓名,记工系数,员工编号,ID from 记工人员 where 工序 = '" & SqlStr(gx) & "' order by 车间,小组"
        Else
            str = "select 车间,小组,员工姓名,记工系数,员工编号,ID from  记工人员 where 工序 = '" & SqlStr(gx) & "' and 小组 = '" & SqlStr(xiaozu) & "'  order by 车间,小组"
        End If
        Return g_Data.GetDataTable(str)
    End Function

    ''' <summary>
    ''' Fills sf from active (状态=1) rows of 记工_上浮设置表 whose 工序 equals chejian and whose 开始时间 and 结束时间
    ''' strictly enclose time. If there are none, it retries with cj. The time is turned into text
    ''' with CStr, so the comparison is made on that text as the server reads it.
    ''' </summary>
    Public Sub ShangfuQuery(ByVal cmd As SqlCommand, ByRef sf As struShangfu, ByVal chejian As String, ByVal time As Date, Optional ByVal cj As String = "")
        Dim dt As DataTable
        Dim i As Integer
        Dim str1 As String = "select * from 记工_上浮设置表 where 工序='" & SqlStr(chejian) & "' and 开始时间<'" & CStr(time) & "' and 结束时间>'" & CStr(time) & "' and 状态=1"
        dt = g_Data.GetDataTable(cmd, str1)
        ' When rows are found, sf.chejian is not written, and a category that has no row keeps
        ' whatever value sf already held.
        If dt.Rows.Count > 0 Then
            sf.flage = True
            ' 上浮类别 "1" fills the company fields and "2" fills the workshop fields. The stored
            ' percentage is divided by 100, so 15 becomes 0.15. If several rows share a category,
            ' the last one read wins.
            For i = 0 To dt.Rows.Count - 1
                If Tools.GetTxt(dt.Rows(i)("上浮类别")) = "1" Then
                    sf.gsshangfu = Tools.GetNum(dt.Rows(i)("上浮比例")) / 100
                    sf.gsid = Tools.GetNum(dt.Rows(i)("id"))
                ElseIf Tools.GetTxt(dt.Rows(i)("上浮类别")) = "2" Then
                    sf.cjshangfu = Tools.GetNum(dt.Rows(i)("上浮比例")) / 100
                    sf.cjid = Tools.GetNum(dt.Rows(i)("id"))
                End If
            Next
        Else
            ' Falls back to cj only when it was supplied. The loop below repeats the same category
            ' handling.
            If Not cj = "" Then
                str1 = "select * from 记工_上浮设置表 where 工序='" & SqlStr(cj) & "' and 开始时间<'" & CStr(time) & "' and 结束时间>'" & CStr(time) & "' and 状态=1"
                dt = g_Data.GetDataTable(cmd, str1)
                If dt.Rows.Count > 0 Then
                    sf.flage = True
                    For i = 0 To dt.Rows.Count - 1
                        If Tools.GetTxt(dt.Rows(i)("上浮类别")) = "1" Then
                            sf.gsshangfu = Tools.GetNum(dt.Rows(i)("上浮比例")) / 100
                            sf.gsid = Tools.GetNum(dt.Rows(i)("id"))
                        ElseIf Tools.GetTxt(dt.Rows(i)("上浮类别")) = "2" Then
                            sf.cjshangfu = Tools.GetNum(dt.Rows(i)("上浮比例")) / 100
                            sf.cjid = Tools.GetNum(dt.Rows(i)("id"))
                        End If
                    Next
                Else
                    ' Nothing matched under either key. All rates and ids are reset to zero so
                    ' stale values from an earlier call cannot leak into the result.
                    sf.flage = False
                    sf.chejian = chejian
                    sf.gsshangfu = 0.0
                    sf.cjshangfu = 0.0
                    sf.gsid = 0
                    sf.cjid = 0
                End If
            Else
                ' No fallback key was given. This applies the same full reset as above.
                sf.flage = False
                sf.chejian = chejian
                sf.gsshangfu = 0.0
                sf.cjshangfu = 0.0
                sf.gsid = 0
                sf.cjid = 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets xs to the rush uplift rate, as a fraction, only when the product has an active progress
    ''' row (State 0 or null) with 特急 not '0'. Unlike ShangfuQuery, the rate row is matched on 工序名称
    ''' with 上浮类别 '3' and has no time window. The first matching row is used; the lookup retries
    ''' with cj, and otherwise xs is 0.
    ''' </summary>
    Sub ShowTejiSFbh(ByVal cmd As SqlCommand, ByVal banhao As String, ByVal chejian As String, ByVal time As Date, ByRef xs As Double, _
    Optional ByVal cj As String = "")
        Dim dt1 As New DataTable
        strSql = "select * from 生产_生产进度表 where (dbo.[生产_生产进度表].[State] =0 or dbo.[生产_生产进度表].[State] is null) and  版号='" & SqlStr(banhao) & "' and 特急<>'0'"
        dt1 = g_Data.GetDataTable(cmd, strSql)
        If dt1.Rows.Count > 0 Then
            strSql = "select * from 记工_上浮设置表 where 上浮类别='3' and 工序名称=N'" & SqlStr(chejian) & "' and 状态=1"
            ' Writes to the shared dt field, replacing whatever another method left there.
            dt = g_Data.GetDataTable(cmd, strSql)
            If dt.Rows.Count > 0 Then
                xs = Tools.GetNum(dt.Rows(0)("上浮比例")) / 100
            Else
                If Not cj = "" Then
                    strSql = "select * from 记工_上浮设置表 where 上浮类别='3' and 工序名称=N'" & SqlStr(cj) & "' and 状态=1"
                    dt = g_Data.GetDataTable(cmd, strSql)
                    If dt.Rows.Count > 0 Then
                        xs = Tools.GetNum(dt.Rows(0)("上浮比例")) / 100
                    Else
                        xs = 0.0
                    End If
                Else
                    xs = 0.0
                End If
            End If
        Else
            xs = 0.0
        End If
    End Sub

    ''' <summary>
    ''' Carries one labour entry into creatJg or jg_save. zs, jghj, bchang and zhchang are Strings,
    ''' but they are handed to SetNumValue. jgxh may hold a comma list, which jg_save splits.
    ''' </summary>
    Public Structure struJg
        Dim banhao As String
        Dim cj As String
        Dim gongxu As String
        Dim zs As String
        Dim jgs As Double
        Dim jgzs As Double
        Dim jgbl As Double
        Dim jgxh As String
        Dim ry As String
        Dim rybh As String
        Dim wqyy As String
        Dim jgzhxs As Double
        Dim jgzhzs As Double
        Dim gssf As Decimal
        Dim cjsf As Decimal
        Dim tjsf As Decimal
        Dim gsid As Integer
        Dim cjid As Integer
        Dim jh_time As Date
        Dim jghj As String
        Dim bchang As String
        Dim zhchang As String
        Dim pming As String
        Dim khming As String
        Dim bianhao As String
        Dim xz As String
        Dim plx As String
        Dim rq As Date
        Dim fgbzhi As Boolean
        Dim duopinzhong As Double
        Dim bz As String
        Dim EqCode As String
        Dim caohao As String
    End Structure

    ''' <summary>
    ''' Inserts one row into 記工表 on the caller's command object. jg is passed ByVal, so the
    ''' coefficient override below changes only this copy, never the caller's structure.
    ''' </summary>
    Sub creatJg(ByVal jg As struJg, ByVal cmd As SqlCommand)
        ' When the database function TELLEVAN_fn_IsChildDept returns "1" for this 车间 and '010',
        ' 记工系数 is forced to 1 whatever the caller passed.
        If g_Data.GetOneResult(cmd, "select dbo.TELLEVAN_fn_IsChildDept('" & SqlStr(jg.cj) & "','010')") = "1" Then
            jg.jgbl = 1
        End If
        ' The Tools column builder is used in the order InitcomposeStr, then the Set calls, then
        ' ComposetoStr, the same order jg_save uses. The insert text comes from the values set in
        ' between.
        Tools.InitcomposeStr()
        Tools.SetTxtValue("版号", jg.banhao)
        Tools.SetTxtValue("车间", jg.cj)
        Tools.SetTxtValue("工序", Tools.GetTxt(jg.gongxu))
        Tools.SetTxtValue("序号", Tools.GetTxt(jg.jgxh))
        Tools.SetNumValue("记工系数", jg.jgbl)
        Tools.SetNumValue("折合系数", jg.jgzhxs)
        Tools.SetNumValue("折算支数", jg.jgzhzs)
        Tools.SetNumValue("记工数", jg.jgs)
        Tools.SetNumValue("记工合计", jg.jghj)
        Tools.SetNumValue("公司上浮", CDbl(jg.gssf))
        Tools.SetNumValue("车间上浮", CDbl(jg.cjsf))
        Tools.SetNumValue("特急上浮", CDbl(jg.tjsf))
        Tools.SetNumValue("ID1", jg.gsid)
        Tools.SetNumValue("ID2", jg.cjid)
        Tools.SetValue("返工", jg.fgbzhi)
        Tools.SetTxtValueN("小组", Tools.GetTxt(jg.xz))
        Tools.SetTxtValue("员工编号", jg.rybh)
        Tools.SetTxtValueN("姓名", jg.ry)
        Tools.SetNumValue("支数", jg.zs)
        Tools.SetTxtValue("票类型", Tools.GetTxt(jg.plx))
        Tools.SetTxtValue("计划时间", jg.jh_time)
        Tools.SetTxtValue("时间", jg.rq)
        Tools.SetTxtValueN("误期原因", Tools.GetTxt(jg.wqyy))
        Tools.SetTxtValueN("备注", Tools.GetTxt(jg.bz))
        Tools.SetNumValue("多品种", jg.duopinzhong)
        Tools.SetTxtValue("槽号", Tools.GetTxt(jg.caohao))
        Tools.SetTxtValue("EqCode", Tools.GetTxt(jg.EqCode))
        ' ComposetoStr turns the collected columns into an insert on 記工表. It runs through cmd
        ' directly rather than through g_Data.
        strSql = Tools.ComposetoStr("insert", "记工表")
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
    End Sub
    '产品是否属于车间
    Public Function valide(ByVal cmd As SqlCommand, ByVal banhao As String, ByVal xuhao As String, ByVal cj As String) As Boolean
        ' Reads the roller positions of banhao through ClsBan.procGw.querygw. The result is True
        ' only if the last entry whose xh equals xuhao has d equal to cj. No match, or a Nothing
        ' collection, returns the default False.
        Dim clsbanobj As New ClsBan
        Dim gw As ClsBan.GunWei
        gw = clsbanobj.procGw.querygw(banhao, "", "", cmd, "0")
        Dim i As Integer = 0
        If Not gw.gwcolle Is Nothing Then
            For i = 0 To gw.gwcolle.Length - 1
                If xuhao = gw.gwcolle(i).xh Then
                    If cj = gw.gwcolle(i).d Then
                        valide = True
                    Else
                        valide = False
                    End If
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Same scan as the overload above, but the matching entry must also have subgw equal to subcj.
    ''' </summary>
    Public Function valide(ByVal cmd As SqlCommand, ByVal banhao As String, ByVal xuhao As String, ByVal cj As String, _
ByVal subcj As String) As Boolean
        Dim clsbanobj As New ClsBan
        Dim gw As ClsBan.GunWei
        gw = clsbanobj.procGw.querygw(banhao, "", "", cmd, "0")
        Dim i As Integer
        If Not gw.gwcolle Is Nothing Then
            For i = 0 To gw.gwcolle.Length - 1
                If xuhao = gw.gwcolle(i).xh Then
                    If cj = gw.gwcolle(i).d And subcj = gw.gwcolle(i).subgw Then
                        valide = True
                    Else
                        valide = False
                    End If
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Returns a code that is checked in order, so the earliest failure wins. -1 means no row in
    ''' 生产_产品资料主表. -2 means the join yields exactly one row that is 停制 with 停制标志 1. -3 means no
    ''' progress row at 片位置 (and 片位置2 when strSubCj is given). 1 means all checks passed.
    ''' </summary>
    Function PxValide(ByVal strBanHao As String, ByVal strCj As String, ByVal strSubCj As String) As Integer
        Dim dt As DataTable
        Dim strSql As String = "select 1 from 生产_产品资料主表 where 版号='" & SqlStr(strBanHao) & "'"
        dt = g_Data.GetDataTable(strSql)
        If dt.Rows.Count = 0 Then Return -1
        strSql = "select 1 from 生产_产品资料主表 A left join 生产_生产进度表 B on A.版号=B.版号 where A.版号='" & SqlStr(strBanHao) & "' and A.状态 ='停制' and isnull(B.停制标志,0)=1"
        dt = g_Data.GetDataTable(strSql)
        ' The test is Count = 1, so a join producing two or more stopped rows does not return -2
        ' and goes on to the position check.
        If dt.Rows.Count = 1 Then Return -2
        strSql = "select 1 from 生产_生产进度表 where 版号='" & SqlStr(strBanHao) & "' and 片位置='" & SqlStr(strCj) & "'"
        ' An empty strSubCj leaves 片位置2 out of the filter entirely, rather than requiring it to be
        ' empty.
        If strSubCj <> "" Then
            strSql += " and 片位置2='" & SqlStr(strSubCj) & "'"
        End If
        dt = g_Data.GetDataTable(strSql)
        If dt.Rows.Count = 0 Then Return -3

        Return 1

    End Function

    ''' <summary>
    ''' Same -1 and -2 checks as PxValide. The position test runs against 生产_辊位置表 on 辊位置, with 序号
    ''' and 辊位置2 added only when they are non-empty.
    ''' </summary>
    Function GxValide(ByVal strBanHao As String, ByVal strXuhao As String, ByVal strCj As String, ByVal strSubCj As String) As Integer
        Dim dt As DataTable
        Dim strSql As String = "select 1 from 生产_产品资料主表 where 版号='" & SqlStr(strBanHao) & "'"
        dt = g_Data.GetDataTable(strSql)
        If dt.Rows.Count = 0 Then Return -1
        strSql = "select 1 from 生产_产品资料主表 A left join 生产_生产进度表 B on A.版号=B.版号 where A.版号='" & SqlStr(strBanHao) & "' and A.状态 ='停制' and isnull(B.停制标志,0)=1"
        dt = g_Data.GetDataTable(strSql)
        If dt.Rows.Count = 1 Then Return -2
        strSql = "select 1 from 生产_辊位置表 where 版号='" & SqlStr(strBanHao) & "' and 辊位置='" & SqlStr(strCj) & "'"
        If strXuhao <> "" Then
            strSql += " and 序号='" & SqlStr(strXuhao) & "'"
        End If
        If strSubCj <> "" Then
            strSql += " and 辊位置2='" & SqlStr(strSubCj) & "'"
        End If
        dt = g_Data.GetDataTable(strSql)

        If dt.Rows.Count = 0 Then Return -3

        Return 1

    End Function

    ''' <summary>
    ''' theItems, when non-empty, replaces the whole select list exactly as written. Both 车间 and 小组
    ''' are substring matches, and the result is also left in the shared dt field.
    ''' </summary>
    Function jigry_queryBan(ByVal cj As String, ByVal xiaozu As String, Optional ByVal theItems As String = "") As DataTable
        Dim strItems As String = "车间,小组,员工姓名,记工系数,员工编号,ID"
        If theItems <> "" Then strItems = theItems
        If xiaozu = "" Then
            strSql = "select " & strItems & " from 记工人员 where 车间 like N'%" & SqlStr(cj) & "%' order by 车间,小组"
        Else
            strSql = "select " & strItems & " from  记工人员 where 车间 like N'%" & SqlStr(cj) & "%' and 小组 like N'%" & SqlStr(xiaozu) & "%'  order by 车间,小组"
        End If
        dt = g_Data.GetDataTable(strSql)
        Return dt
    End Function
    ''' <summary>
    ''' A non-empty lb takes precedence: the filter is then on 类别 and cj is ignored. Only when lb is
    ''' empty is cj used. 小组 stays a substring match in both branches.
    ''' </summary>
    Function jigry_queryBan2(ByVal cj As String, ByVal xiaozu As String, ByVal lb As String, Optional ByVal theItems As String = "") As DataTable
        Dim strItems As String = "车间,小组,员工姓名,记工系数,员工编号,ID"
        If theItems <> "" Then strItems = theItems
        If lb <> "" Then
            If xiaozu = "" Then
                strSql = "select " & strItems & " from 记工人员 where 类别 like '%" & SqlStr(lb) & "%' order by 车间,小组"
            Else
                strSql = "select " & strItems & " from  记工人员 where 类别 like '%" & SqlStr(lb) & "%' and 小组 like '%" & SqlStr(xiaozu) & "%'  order by 车间,小组"
            End If
        Else
            If xiaozu = "" Then
                strSql = "select " & strItems & " from 记工人员 where 车间 like '%" & SqlStr(cj) & "%' order by 车间,小组"
            Else
                strSql = "select " & strItems & " from  记工人员 where 车间 like '%" & SqlStr(cj) & "%' and 小组 like '%" & SqlStr(xiaozu) & "%'  order by 车间,小组"
            End If
        End If
        dt = g_Data.GetDataTable(strSql)
        Return dt
    End Function

    Sub ShowRyJgxs(ByVal ygbh As String, ByVal chejian As String, ByRef jgxs As Double)
        ' Sets jgxs to the 记工系数 of the first row for this 员工编号 whose 车间 contains chejian, or to 0
        ' when there is none.
        strSql = "select * from 记工人员 where 员工编号='" & SqlStr(ygbh) & "' and 车间 like '%" & SqlStr(chejian) & "%'"
        dt = g_Data.GetDataTable(strSql)
        If dt.Rows.Count > 0 Then
            jgxs = Tools.GetNum(dt.Rows(0)("记工系数"))
        Else
            jgxs = 0.0
        End If
    End Sub
    '人员
    Structure struRenYuan
        ''' <summary>
        ''' Filled by getOnduty from one text parameter: the name, the number and the coefficient of
        ''' one person.
        ''' </summary>
        Dim pname As String
        Dim pbianhao As String
        Dim pjgxs As Double
    End Structure

    ''' <summary>
    ''' Builds a ClsRenYuan per row, carrying the name, number and 记工系数. A non-empty lb switches the
    ''' filter from 车间 to 类别. Here 小组 is a substring match, unlike jigry_query where it is exact.
    ''' </summary>
    Function jigry_query1(ByVal cj As String, ByVal xiaozu As String, Optional ByVal lb As String = "") As ClsRenYuan()
        Dim dt As DataTable
        Dim i As Integer
        Dim str As String
        If lb <> "" Then
            If xiaozu = "" Then
                str = "select 车间,小组,员工姓名,记工系数,员工编号,ID from 记工人员 where 类别 = '" & SqlStr(lb) & "' order by 车间,小组"
            Else
                str = "select 车间,小组,员工姓名,记工系数,员工编号,ID from  记工人员 where 类别 = '" & SqlStr(lb) & "' and 小组 like '%" & SqlStr(xiaozu) & "%'  order by 车间,小组"
            End If
        Else
            If xiaozu = "" Then
                str = "select 车间,小组,员工姓名,记工系数,员工编号,ID from 记工人员 where 车间 = '" & SqlStr(cj) & "' order by 车间,小组"
            Else
                str = "select 车间,小组,员工姓名,记工系数,员工编号,ID from  记工人员 where 车间 = '" & SqlStr(cj) & "' and 小组 like '%" & SqlStr(xiaozu) & "%'  order by 车间,小组"
            End If
        End If
        dt = g_Data.GetDataTable(str)
        ' With zero rows the upper bound is -1, which gives an empty array, so callers receive a
        ' zero-length array rather than Nothing.
        Dim rarry(dt.Rows.Count - 1) As ClsRenYuan
        If dt.Rows.Count > 0 Then
            For i = 0 To dt.Rows.Count - 1
                Dim clgongyuan As New ClsRenYuan
                clgongyuan.name = dt.Rows(i).Item("员工姓名")
                clgongyuan.bianhao = dt.Rows(i).Item("员工编号")
                clgongyuan.jgxs = Tools.GetNum(dt.Rows(i).Item("记工系数"))
                rarry(i) = clgongyuan
            Next i
        End If
        jigry_query1 = rarry
    End Function

    Function queryJg(ByVal banhao As String, ByVal xh As String, ByVal cj As String, ByVal gx As String) As Data.DataTable
        ' 车间 "011" reads 記工_机加工, the table jg_save writes; other 车间 read 記工表. Both branches alias
        ' 姓名 to 操作者 and the time column to 完成时间. The remaining names differ: 记工序号 and 合计 in one
        ' branch, 序号 and 记工合计 in the other.
        If cj = "011" Then
            ' Here like has no % added, so 车间 and 记工序号 match exactly unless the caller includes
            ' wildcards. The other branch wraps both in %.
            strSql = "select 版号,记工序号, 姓名 as 操作者 ,记工比例 as 记工系数,折合系数,记工数,公司上浮,车间上浮,特急上浮,记工合计 as  合计 ,计划时间,输入时间 as 完成时间,误期原因 ,备注 from 记工_机加工 where 版号='" & SqlStr(banhao) & "' and 车间 like '" & SqlStr(cj) & "' and 记工序号 like '" & SqlStr(xh) & "' order by 输入时间 "
        Else
            strSql = "select 版号,序号,姓名 as 操作者,记工系数,折合系数,记工数,公司上浮,车间上浮,特急上浮,记工合计,计划时间,时间 as 完成时间,误期原因,备注  from 记工表 where 版号='" & SqlStr(banhao) & "' and 序号 like '%" & SqlStr(xh) & "%' and 车间 like '%" & SqlStr(cj) & "%' order by 时间 "
        End If
        Return g_Data.GetDataTable(strSql)
    End Function

    ''' <summary>
    ''' The name parameter is compared with 员工编号. The dates become text through CType, and between
    ''' includes both ends of the range.
    ''' </summary>
    Function queryJg(ByVal starttime As Date, ByVal endtime As Date, ByVal name As String, ByVal chejian As String, ByVal gx As String) As Data.DataTable
        If chejian = "011" Then
            strSql = "select 版号,记工序号, 姓名 as 操作者 ,记工比例 as 记工系数,折合系数,记工数,公司上浮,车间上浮,特急上浮,记工合计 as  合计 ,计划时间,输入时间 as 完成时间,误期原因 ,备注 from 记工_机加工 where 员工编号='" & SqlStr(name) & "' and 输入时间 between '" & CType(starttime, String) & "' and '" & CType(endtime, String) & "' "
        Else
            strSql = "select 版号,序号,姓名 as 操作者,记工系数,折合系数,记工数,公司上浮,车间上浮,特急上浮,记工合计,计划时间,时间 as 完成时间,误期原因,备注  from 记工表 where 员工编号='" & SqlStr(name) & "' and 车间='" & SqlStr(chejian) & "' and 时间 between '" & CType(starttime, String) & "' and '" & CType(endtime, String) & "'"
        End If
        Return g_Data.GetDataTable(strSql)
    End Function

    ''' <summary>
    ''' Reads the 参数 value of the 参数表 row named chejian followed by 上班人员. Items are separated by
    ''' commas and fields by semicolons. For example, "A;001;1.2,B;002;0.8" yields two entries, the
    ''' second with pjgxs 0.8.
    ''' </summary>
    Function getOnduty(ByVal chejian As String) As struRenYuan()
        Dim rystr As String = ""
        strSql = "select * from 参数表 where 参数名称='" & SqlStr(chejian) & "上班人员' "
        dt = g_Data.GetDataTable(strSql)
        If dt.Rows.Count > 0 Then
            rystr = Tools.GetTxt(dt.Rows(0).Item("参数"))
        End If
        ' A missing row or an empty value yields an empty array, not Nothing.
        If rystr = "" Then Return New struRenYuan() {}
        Dim rarrray() As String = rystr.Split(CChar(","))
        Dim i As Integer
        Dim jgRy(rarrray.Length - 1) As struRenYuan
        Dim tempArray() As String
        For i = 0 To jgRy.Length - 1
            ' Each item must have at least three semicolon parts, and the third must convert with
            ' CDbl.
            tempArray = rarrray(i).Split(CChar(";"))
            jgRy(i).pname = tempArray(0)
            jgRy(i).pbianhao = tempArray(1)
            jgRy(i).pjgxs = CDbl(tempArray(2))
        Next
        Return jgRy
    End Function

    ''' <summary>
    ''' Writes one 记工_机加工 row per comma-separated 序号 in jg.jgxh. For example, "3,4" gives two rows
    ''' that differ only in 记工序号. An empty jgxh still yields one row with an empty 序号, because Split
    ''' returns one element.
    ''' </summary>
    Sub jg_save(ByVal cmd As SqlCommand, ByVal jg As struJg)
        Dim i As Integer
        Dim tmpJgxhs() As String = Split(jg.jgxh, ",")
        For i = 0 To tmpJgxhs.Length - 1
            Tools.InitcomposeStr()
            Tools.SetTxtValue("版号", jg.banhao)
            Tools.SetTxtValue("车间", jg.cj)
            Tools.SetTxtValue("工序", jg.gongxu)
            Tools.SetNumValue("支数", jg.zs)
            Tools.SetNumValue("记工数", jg.jgs)
            Tools.SetNumValue("记工合计", jg.jghj)
            Tools.SetNumValue("记工支数", jg.jgzs)
            Tools.SetNumValue("折合系数", jg.jgzhxs)
            Tools.SetNumValue("公司上浮", CDbl(jg.gssf))
            Tools.SetNumValue("车间上浮", CDbl(jg.cjsf))
            Tools.SetNumValue("特急上浮", CDbl(jg.tjsf))
            Tools.SetNumValue("ID1", jg.gsid)
            Tools.SetNumValue("ID2", jg.cjid)
            Tools.SetTxtValue("记工比例", jg.jgbl)
            Tools.SetTxtValue("输入时间", jg.rq)
            Tools.SetTxtValue("计划时间", jg.jh_time)
            Tools.SetTxtValue("员工编号", jg.rybh)
            Tools.SetTxtValueN("姓名", jg.ry)
            Tools.SetTxtValue("记工序号", tmpJgxhs(i))
            Tools.SetNumValue("版长", jg.bchang)
            Tools.SetNumValue("周长", jg.zhchang)
            Tools.SetTxtValueN("备注", jg.bz)
            Tools.SetTxtValueN("误期原因", jg.wqyy)
            ' The factor comes from a ClsRegular built for the 工序 and evaluated on the product
            ' read through ClsBan. Both are rebuilt on every loop pass.
            Dim regular As New ClsRegular(jg.gongxu)
            Dim clsbanobj As New ClsBan
            Dim banInfo As struBan = clsbanobj.queryBan(jg.banhao, cmd)
            Dim factor As Single = regular.executeSql(banInfo)
            ' 折算支数 is the factor times 记工数. For example, a factor of 1.5 and jgs of 4 store 6.
            Tools.SetNumValue("折算支数", factor * jg.jgs)
            Tools.SetNumValue("返工标志", jg.fgbzhi)
            Tools.SetTxtValue("EqCode", jg.EqCode)
            strSql = Tools.ComposetoStr("insert", "记工_机加工")
            ' Unlike creatJg, the insert goes through g_Data.ExecuteNonQuery with the caller's
            ' cmd.
            g_Data.ExecuteNonQuery(cmd, strSql)
        Next
    End Sub
    ''' <summary>
    ''' Returns the 套数 column, which is the row count, not the summed 支数. It counts active
    ''' completion rows for the product, the 车间 and a 序号 substring, excluding 重打样 rows and requiring
    ''' an empty 种类. An aggregate query always returns one row, so no matches give 0.
    ''' </summary>
    Function getZjwczs(ByVal banhao As String, ByVal cj As String, ByVal xh As String) As Double
        Dim rint As Double
        strSql = "select sum(支数) as 支数,count(*) as 套数 from 生产_车间完成记录表 where (dbo.[生产_车间完成记录表].[State] =0 or dbo.[生产_车间完成记录表].[State] is null) and  版号='" & SqlStr(banhao) & "' and 车间='" & SqlStr(cj) & "' and 序号 like '%" & SqlStr(xh) & "%'  and (重打样 is null or 重打样=0) and isnull(种类,'')=''"
        dt = g_Data.GetDataTable(strSql)
        If dt.Rows.Count > 0 Then
            rint = Tools.GetNum(dt.Rows(0).Item("套数"))
        End If
        Return rint
    End Function

    ''' <summary>
    ''' Same count as getZjwczs, but xh is matched as a substring of 种类, and there is no empty-种类
    ''' condition.
    ''' </summary>
    Function getZjwczs_PD(ByVal banhao As String, ByVal cj As String, ByVal xh As String) As Double
        Dim rint As Double
        strSql = "select sum(支数) as 支数,count(*) as 套数 from 生产_车间完成记录表 where (dbo.[生产_车间完成记录表].[State] =0 or dbo.[生产_车间完成记录表].[State] is null) and 版号='" & SqlStr(banhao) & "' and 车间='" & SqlStr(cj) & "' and 种类 like '%" & SqlStr(xh) & "%'  and (重打样 is null or 重打样=0) "
        dt = g_Data.GetDataTable(strSql)
        If dt.Rows.Count > 0 Then
            rint = Tools.GetNum(dt.Rows(0).Item("套数"))
        End If
        Return rint
    End Function
    '本工序输入支数
    Public Function getCjzzzs(ByVal banhao As String, ByVal xuhao As String, ByVal cj As String, ByVal gx As String) As Double
        ' Counts active 生产_辊位置表 rows for the product. Each of 序号, 辊位置 and 辊位置2 is added to the
        ' filter only when its argument is non-empty.
        strSql = "select count(*) as 支数 from 生产_辊位置表 where (dbo.[生产_辊位置表].[State] =0 or dbo.[生产_辊位置表].[State] is null) and  版号='" & SqlStr(banhao) & "' "
        If xuhao <> "" Then
            strSql = strSql & " and 序号='" & SqlStr(xuhao) & "'"
        End If
        If cj <> "" Then
            strSql = strSql & " and 辊位置='" & SqlStr(cj) & "'"
        End If
        If gx <> "" Then
            strSql = strSql & " and 辊位置2='" & SqlStr(gx) & "'"
        End If
        dt = g_Data.GetDataTable(strSql)
        Dim num As Double
        If dt.Rows.Count > 0 Then
            num = Tools.GetNum(dt.Rows(0).Item("支数"))
        End If
        Return num
    End Function
    '本工序记工支数
    Function getCjjgzs(ByVal banhao As String, ByVal xuhao As String, ByVal cj As String, ByVal gongxu As String) As Double
        ' Sums 記工系数 times 支数 over 記工表 rows with an empty 票类型. For example, rows (1, 10) and (0.5,
        ' 4) give 12. xuhao goes into like without %, so it matches exactly unless wildcards are
        ' passed. 工序 is optional.
        strSql = "select sum(记工系数*支数) as 支数 ,count(*) as 次数 from 记工表 where 版号='" & SqlStr(banhao) & "' and 序号 like '" & SqlStr(xuhao) & "'and 车间='" & SqlStr(cj) & "' and isnull(票类型,'')=''"
        If gongxu <> "" Then
            strSql = strSql & " and 工序='" & SqlStr(gongxu) & "' "
        End If
        dt = g_Data.GetDataTable(strSql)
        Dim num As Double
        If dt.Rows.Count > 0 Then
            num = Tools.GetNum(dt.Rows(0).Item("支数"))
        End If
        Return num
    End Function

    Function getCjjgzs_PD(ByVal banhao As String, ByVal xuhao As String, ByVal cj As String, ByVal gongxu As String) As Double
        ' Same sum as getCjjgzs, but xuhao is matched against 票类型 instead of 序号, and no empty-票类型
        ' condition is applied.
        strSql = "select sum(记工系数*支数) as 支数 ,count(*) as 次数 from 记工表 where 版号='" & SqlStr(banhao) & "' and 票类型 like '" & SqlStr(xuhao) & "'and 车间='" & SqlStr(cj) & "' "
        If gongxu <> "" Then
            strSql = strSql & " and 工序='" & SqlStr(gongxu) & "' "
        End If
        dt = g_Data.GetDataTable(strSql)
        Dim num As Double
        If dt.Rows.Count > 0 Then
            num = Tools.GetNum(dt.Rows(0).Item("支数"))
        End If
        Return num
    End Function
    '冲打尺寸
    Sub ShowDjChcc(ByVal banhao As String, ByVal xuhao As String, ByRef chcc As Double)
        ' Sets chcc to the 理论尺寸 of the first active roller row for this product and 序号, or to 0
        ' when there is none.
        strSql = "select * from 生产_辊位置表 where (dbo.[生产_辊位置表].[State] =0 or dbo.[生产_辊位置表].[State] is null) and  版号='" & SqlStr(banhao) & "' and 序号='" & SqlStr(xuhao) & "'"
        dt = g_Data.GetDataTable(strSql)
        If dt.Rows.Count > 0 Then
            chcc = Tools.GetNum(dt.Rows(0).Item("理论尺寸"))
        Else
            chcc = 0.0
        End If
    End Sub
    '磨床尺寸
    Sub ShowMcwcCc(ByVal banhao As String, ByVal xuhao As String, ByRef cc As String)
        ' Returns the first active 加工后尺寸 as text for this product and 序号.
        strSql = "select * from 电子档案_研磨操作 where (dbo.[电子档案_研磨操作].[State] =0 or dbo.[电子档案_研磨操作].[State] is null) and  版号='" & SqlStr(banhao) & "' and 序号='" & SqlStr(xuhao) & "'"
        dt = g_Data.GetDataTable(strSql)
        If dt.Rows.Count > 0 Then
            cc = Tools.GetTxt(dt.Rows(0).Item("加工后尺寸"))

        Else
            ' The fallback is the literal text ",," rather than an empty string, so callers always
            ' receive a non-empty value.
            cc = ",,"
        End If
    End Sub

    ''' <summary>
    ''' Sums labour quantity per 版类 and splits it into two totals. Rows whose 版类 resolves to 小版
    ''' through ClsEmployee.getBanGeWenNameByNum add to xiaozs, and all others add to dazs.
    ''' </summary>
    Function JigongTj(ByVal banhao As String, ByVal xh As String, ByVal cj As String, ByVal gx As String, ByVal renyuannumber As String, ByVal strq As String, ByVal edrq As String) As ClsBan.StruscTj
        Dim dt As DataTable
        Dim i As Integer
        Dim sql As String
        Dim tj As String = ""
        Dim rstruSc As New ClsBan.StruscTj
        If Trim(banhao) <> "" Then Tools.addTj(tj, "a.版号 like '%" & SqlStr(banhao) & "%' ")
        ' cj is inserted into in(...) as passed, so it must already be a SQL list.
        If Trim(cj) <> "" Then Tools.addTj(tj, " 车间 in (" & cj & ") ")
        If Trim(renyuannumber) <> "" Then Tools.addTj(tj, "员工编号 like '%" & SqlStr(renyuannumber) & "%' ")
        Dim dr As DataRow
        ' The 记工_机加工 branch is taken only when cj is exactly "011". That branch sums 记工支数 and
        ' filters on 记工序号, 工序 and 输入时间.
        If cj = "011" Then
            If Trim(xh) <> "" Then Tools.addTj(tj, "记工序号 like '%" & SqlStr(xh) & "%'")
            If Trim(gx) <> "" Then Tools.addTj(tj, "工序 like '%" & SqlStr(gx) & "%'")
            ' The date range is applied only when both strq and edrq are non-empty. A single bound
            ' is ignored.
            If strq <> "" And edrq <> "" Then Tools.addTj(tj, "输入时间 between '" & SqlStr(strq) & "' and '" & SqlStr(edrq) & "' ")
            sql = "select sum(a.记工支数) as 支数, b.版类 from 记工_机加工 a inner join ( select 版号,版类 from 生产_产品资料表 where dbo.[生产_产品资料表].[State] =0 or dbo.[生产_产品资料表].[State] is null) b on a.版号=b.版号"
            If tj <> "" Then
                sql = sql & " where " & tj
            End If
            sql = sql & " group by b.版类 "
            dt = g_Data.GetDataTable(sql)
        Else
            ' The 記工表 branch sums 記工数 instead of 記工支数, filters on 序号 and 时间, and gx plays no part.
            If Trim(xh) <> "" Then Tools.addTj(tj, "序号 like '%" & SqlStr(xh) & "%'")
            If strq <> "" And edrq <> "" Then Tools.addTj(tj, "时间 between '" & SqlStr(strq) & "' and '" & SqlStr(edrq) & "' ")
            sql = "select sum(a.记工数) as 支数, b.版类 from 记工表 a inner join ( select 版号,版类 from 生产_产品资料表 where dbo.[生产_产品资料表].[State] =0 or dbo.[生产_产品资料表].[State] is null) b on a.版号=b.版号"
            If tj <> "" Then
                sql = sql & " where " & tj
            End If
            sql = sql & " group by b.版类 "
            dt = g_Data.GetDataTable(sql)
        End If
        If dt.Rows.Count > 0 Then
            For i = 0 To dt.Rows.Count - 1
                dr = dt.Rows(i)
                Dim name As String = ClsEmployee.getBanGeWenNameByNum(Tools.GetTxt(dr("版类")), "类别名称", Nothing)
                If name = "小版" Then
                    rstruSc.xiaozs += Tools.GetNum(dr("支数"))
                Else
                    rstruSc.dazs += Tools.GetNum(dr("支数"))
                End If
            Next
        End If
        Return rstruSc
    End Function
    '获取画稿平均系数
    Sub getHgpjxs(ByVal lb As String, ByRef Psum As Integer, ByRef xs As Double, ByRef Pj As Double)
        ' lb "上班" lists 画稿 people with 出勤=1, joined to their in-process 系数 totals. lb "所有" groups
        ' every in-process product by 画稿. Any other lb leaves dt as the shared field already held
        ' it.
        If lb = "上班" Then
            dt = g_Data.GetDataTable(" select 姓名,系数合计,套数 from 生产_片线发活规则表 a left join " & _
            " (select  画稿,sum(画稿系数) as 系数合计,count(*) as 套数 from   生产_产品资料表 a left join 生产_生产进度表 b on" & _
            "  a.版号=b.版号 where 状态='在制' and b.片位置='片子线' group by b.画稿 ) c on a.姓名=c.画稿" & _
            " where 出勤=1 and 类别='画稿'  order by 系数合计 desc ")
        ElseIf lb = "所有" Then
            dt = g_Data.GetDataTable("select 画稿,sum(画稿系数) as 系数合计,count(*) as 套数 from 生产_产品资料表 a left join 生产_生产进度表 b on " & _
            " a.版号=b.版号 where 状态='在制' and b.片位置='制作部' " & _
            " group by 画稿 order by 系数合计 desc")
        End If
        Dim i As Integer
        Dim count As Double
        Dim pjValue As Double
        Dim total As Double
        ' count ends up as the number of rows. In the 上班 branch the left join keeps people with no
        ' work, so they add to count but contribute nothing to total.
        For i = 0 To dt.Rows.Count - 1
            count += 1
            total += Tools.GetNum(dt.Rows(i).Item("系数合计"))
        Next
        ' Int truncates the average to two decimals. For example, total 10 over 3 rows gives
        ' 3.333, stored as 3.33.
        pjValue = Int(total / count * 100) / 100
        Psum = count
        xs = total
        Pj = pjValue
    End Sub
    '获取图像平均系数
    Sub getTxpjxs(ByVal lb As String, ByRef Psum As Integer, ByRef xs As Double, ByRef Pj As Double)
        ' Same calculation as getHgpjxs for 图像, counting only 图像系数 > 0. The 上班 query filters 片位置
        ' on 制作部 and 所有 filters on 片子线, the reverse of getHgpjxs.
        If lb = "上班" Then
            dt = g_Data.GetDataTable(" select 姓名,系数合计,套数 from 片线发活规则表 a left join " & _
            " (select 图像,sum(图像系数) as 系数合计,count(*) as 套数 from   生产_产品资料表 a left join 生产_生产进度表 b on " & _
            " a.版号=b.版号 where 状态='在制' and b.片位置='制作部' and 图像系数>0   group by 图像 ) b on a.姓名=b.图像" & _
            " where 出勤=1 and 类别='图像'  order by 系数合计 desc ")
        ElseIf lb = "所有" Then
            dt = g_Data.GetDataTable("select  图像,sum(图像系数) as 系数合计,count(*) as 套数 from 生产_产品资料表 a left join 生产_生产进度表 b on " & _
             " a.版号=b.版号 where 状态='在制' and b.片位置='片子线' and 图像系数>0 group by 图像 order by 系数合计 desc")
        End If
        Dim i As Integer
        Dim count As Double
        Dim pjValue As Double
        Dim total As Double
        For i = 0 To dt.Rows.Count - 1
            count += 1
            total += Tools.GetNum(dt.Rows(i).Item("系数合计"))
        Next
        ' Same two-decimal truncation as in getHgpjxs. Psum gets the row count and xs the raw
        ' total.
        pjValue = Int(total / count * 100) / 100
        Psum = count
        xs = total
        Pj = pjValue
    End Sub

    ''' <summary>
    ''' Result of ShangfuQuery. The rates are fractions, already divided by 100. chejian is only
    ''' written when no uplift row matched.
    ''' </summary>
    Structure struShangfu
        Dim flage As Boolean
        Dim chejian As String   '车间
        Dim gsshangfu As Decimal '公司上浮比例
        Dim cjshangfu As Decimal '车间上浮比例
        Dim gsid As Integer      '公司ID
        Dim cjid As Integer     '车间ID
    End Structure
End Class
