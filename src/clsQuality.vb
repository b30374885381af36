' Reads rework and penalty data for the quality reports: two functions total rework per workshop
' and per rework category between two dates, queryFgl reads rework targets, and getCjfgzs looks up
' one value by key in the arrays those functions return. Penalty standards in 质量_返工原因表 are listed,
' added, updated and deleted through g_Data, and fangong marks a plate as reworked in the progress
' and roller-position tables. All methods reuse the class fields strSql, dt, dv and i, so each
' call overwrites what the previous one left there.
Imports TELLEVAN.DataBase

Public Class ClsQuality
#Region "结构定义"
    ''' <summary>
    ''' Key and value pair returned by the query functions: chejian holds a workshop name, a
    ''' category code such as "1" or "5", or a category label, and zs holds the summed, counted or
    ''' target number for that key.
    ''' </summary>
    Structure StruQuality
        Dim chejian As String
        Dim zs As Double
    End Structure
#End Region
    ''' <summary>
    ''' Shared working fields; every method overwrites them, and queryQuality relies on i keeping
    ''' the end value of its own loop.
    ''' </summary>
    Dim strSql As String
    Dim drow As DataRow
    Dim dt As DataTable
    Dim ds As DataSet
    Dim dv As New DataView
    Dim i As Int32

    ''' <summary>
    ''' 查询返工情况
    ''' </summary>
    ''' <param name="Strq"></param>
    ''' <param name="Edrq"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function queryQuality(ByVal strq As Date, ByVal edrq As Date, ByVal banlei As String) As StruQuality()
        Dim chejian As String
        Dim waifan As Double
        Dim zhongfan As Double
        Dim neifan As Double
        Dim j As Integer
        Dim fgType As String
        Dim struct() As StruQuality = Nothing
        ' Sums workshop error counts per department for the date range and class filter, then
        ' full-outer-joins the ordering table so workshops with no errors still appear with a null
        ' sum, and departments missing from the ordering table appear with a null 顺序. Dates are
        ' inserted through Date.ToString, so their text follows the current culture.
        strSql = "select a.*,b.顺序,b.项目 as 车间 from 设置_顺序表 b FULL OUTER JOIN ( SELECT 部门编号, Sum(质管.车间出错支数) AS zhshuOfSum" & _
               " FROM 质管,生产_产品资料主表   where  (dbo.[质管].[State] =0 or dbo.[质管].[State] is null) and  质管.版号=生产_产品资料主表.版号 " & _
               " And (dbo.[生产_产品资料主表].[State] =0 or dbo.[生产_产品资料主表].[State] is null) and (质管.返工类别='1' or 质管.返工类别='3' or 质管.返工类别='2') and " & _
               "质管.返工日期 between '" & strq.ToString & "' and '" & edrq.ToString & "' and 质管.返工方式<>'返修' and  生产_产品资料主表.分类 like '%" & Replace(banlei, "'", "''") & "%' and 质管.车间出错支数<>0 " & _
               " GROUP BY  部门编号) a  on a.部门编号=b.项目 "

        dt = g_Data.GetDataTable(strSql)

        If dt.Rows.Count > 0 Then
            ' Four extra slots are reserved after the department rows for the three category
            ' totals and the grand total; e.g. 6 rows give indices 0 to 9.
            ReDim struct(0 To dt.Rows.Count - 1 + 4)
            For i = 0 To dt.Rows.Count - 1
                ' Rows without an order value get 100, so the sort below orders them as 100
                ' instead of null.
                If IsDBNull(dt.Rows(i)("顺序")) Then
                    dt.Rows(i)("顺序") = 100
                End If
            Next
            dv.Table = dt
            dv.Sort = "顺序"

            For i = 0 To dv.Count - 1
                chejian = Tools.GetTxt(dv.Item(i).Item("部门编号"))
                ' Rows that exist only in the ordering table have no 部门编号, so the workshop name
                ' from the ordering table becomes the key.
                If chejian = "" Then chejian = Tools.GetTxt(dv.Item(i).Item("车间"))
                struct(i).chejian = chejian
                struct(i).zs = Tools.GetNum(dv.Item(i).Item("zhshuofsum"))
            Next
        End If


        ' This second pass totals 支数 per rework category over the same date, status, method and
        ' class filters, but without the workshop-error condition of the first query.
        strSql = " SELECT 返工类别, Sum(质管.支数) AS zhshuOfSum" & _
                   " FROM 质管,生产_产品资料主表    where (dbo.[质管].[State] =0 or dbo.[质管].[State] is null) and  质管.版号=生产_产品资料主表.版号 " & _
                   " And (dbo.[生产_产品资料主表].[State] =0 or dbo.[生产_产品资料主表].[State] is null) and 质管.返工日期 between '" & strq.ToString & "' and '" & edrq.ToString & "' and 质管.返工方式<>'返修' and  生产_产品资料主表.分类 like '%" & Replace(banlei, "'", "''") & "%' group by 返工类别  "


        dt = g_Data.GetDataTable(strSql)
        For j = 0 To dt.Rows.Count - 1
            fgType = Trim(Tools.GetTxt(dt.Rows(j)("返工类别")))
            ' Category codes 1, 2 and 3 map to the three totals; other codes are ignored, and a
            ' code that appears twice after trimming keeps the last row's value.
            Select Case fgType
                Case "3"
                    waifan = Tools.GetNum(dt.Rows(j)("zhshuOfSum"))
                Case "2"
                    zhongfan = Tools.GetNum(dt.Rows(j)("zhshuOfSum"))
                Case "1"
                    neifan = Tools.GetNum(dt.Rows(j)("zhshuOfSum"))

            End Select
        Next


        ' With no department rows, struct is still Nothing and the four summary entries go at 0 to
        ' 3; otherwise i equals dv.Count after the loop, so they land in the four reserved slots,
        ' e.g. 6 rows put them at 6 to 9.
        If struct Is Nothing Then
            ReDim struct(0 To 3)
            i = 0
        ElseIf struct.Length = 0 Then
            ReDim struct(0 To 3)
            i = 0
        End If
        struct(i).chejian = "1"
        struct(i).zs = neifan
        struct(i + 1).chejian = "2"
        struct(i + 1).zs = zhongfan
        struct(i + 2).chejian = "3"
        struct(i + 2).zs = waifan
        ' Key "5" carries the sum of the three categories, e.g. 4 + 2 + 1 = 7.
        struct(i + 3).chejian = "5"
        struct(i + 3).zs = waifan + zhongfan + neifan
        queryQuality = struct
    End Function


    Public Function queryQualityTao(ByVal strq As Date, ByVal edrq As Date, ByVal banlei As String) As StruQuality()
        Dim waifan As Double
        Dim zhongfan As Double
        Dim neifan As Double
        Dim j As Integer
        Dim fgType As String
        Dim struct() As StruQuality = Nothing

        ' Uses the same filters as the category query in queryQuality, but counts rows with a
        ' non-null 支数 instead of summing them.
        strSql = " SELECT count(质管.支数)AS zhshuOfSum,返工类别  FROM 质管,生产_产品资料主表    where  (dbo.[质管].[State] =0 or dbo.[质管].[State] is null) and  质管.版号=生产_产品资料主表.版号  " & _
                    " And (dbo.[生产_产品资料主表].[State] =0 or dbo.[生产_产品资料主表].[State] is null)  and 质管.返工日期 between '" & strq.ToString & "' and '" & edrq.ToString & "' and 质管.返工方式<>'返修' and  生产_产品资料主表.分类 like '%" & Replace(banlei, "'", "''") & "%' group by 返工类别  "

        dt = g_Data.GetDataTable(strSql)
        For j = 0 To dt.Rows.Count - 1
            fgType = Trim(Tools.GetTxt(dt.Rows(j)("返工类别")))
            Select Case fgType
                Case "3"
                    waifan = Tools.GetNum(dt.Rows(j)("zhshuOfSum"))
                Case "2"
                    zhongfan = Tools.GetNum(dt.Rows(j)("zhshuOfSum"))
                Case "1"
                    neifan = Tools.GetNum(dt.Rows(j)("zhshuOfSum"))
            End Select
        Next


        ' The result always has exactly four entries, keyed by the labels below instead of the
        ' numeric codes queryQuality uses.
        If struct Is Nothing Then
            ReDim struct(0 To 3)
            i = 0
        ElseIf struct.Length = 0 Then
            ReDim struct(0 To 3)
            i = 0
        End If
        struct(i).chejian = "内返"
        struct(i).zs = neifan
        struct(i + 1).chejian = "中返"
        struct(i + 1).zs = zhongfan
        struct(i + 2).chejian = "外返"
        struct(i + 2).zs = waifan
        struct(i + 3).chejian = "总返工"
        struct(i + 3).zs = waifan + zhongfan + neifan
        queryQualityTao = struct
    End Function


    Public Function queryFgl(ByVal banlei As String) As StruQuality()
        Dim chejian As String
        Dim struct() As StruQuality = Nothing
        ' Reads every row of the target table with no filter; the result is Nothing when the table
        ' is empty, which getCjfgzs treats as zero for every key.
        strSql = "SELECT 车间名称, 返工目标 FROM 返工率    "
        dt = g_Data.GetDataTable(strSql)
        If dt.Rows.Count > 0 Then
            ReDim struct(0 To dt.Rows.Count - 1)
            dv.Table = dt
            For i = 0 To dv.Count - 1
                chejian = Tools.GetTxt(dv.Item(i).Item("车间名称"))
                struct(i).chejian = chejian
                struct(i).zs = Tools.GetNum(dv.Item(i).Item("返工目标"))
            Next
        End If
        queryFgl = struct
    End Function
    ''' <summary>
    ''' 查询返工目标表,并放到数组中
    ''' </summary>
    ''' <param name="banlei"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function queryFgl(ByVal banlei As String, ByVal chejian As String, ByVal year As String, ByVal month As String) As StruQuality()
        Dim struct() As StruQuality = Nothing
        Dim strWhere As String
        strWhere = ""
        strSql = "SELECT 车间名称, 返工目标 FROM 返工率    "
        ' Without a workshop, the clause starts from an always-true condition, so a where clause
        ' is still built when only a year or month is given.
        If chejian <> "" Then
            Tools.addTj(strWhere, "车间名称='" & Replace(chejian, "'", "''") & "'")
        Else
            strWhere = " 1 = 1 "
        End If
        If year <> "" Then
            Tools.addTj(strWhere, "年='" & Replace(year, "'", "''") & "'")
        End If
        If month <> "" Then
            Tools.addTj(strWhere, "月份='" & Replace(month, "'", "''") & "'")
        End If
        If strWhere <> "" Then
            strSql = strSql & " where " & strWhere
        End If
        dt = g_Data.GetDataTable(strSql)
        If dt.Rows.Count > 0 Then
            ReDim struct(0 To dt.Rows.Count - 1)
            dv.Table = dt
            For i = 0 To dv.Count - 1
                ' Reusing the chejian parameter only changes the local copy, since it is passed
                ' ByVal.
                chejian = Tools.GetTxt(dv.Item(i).Item("车间名称"))
                struct(i).chejian = chejian
                struct(i).zs = Tools.GetNum(dv.Item(i).Item("返工目标"))
            Next
        End If
        queryFgl = struct
    End Function

    ''' <summary>
    ''' Linear search for the first entry whose key equals chejian exactly; zs stays 0 when the
    ''' array is Nothing or no key matches. For example, looking up "5" in queryQuality's result
    ''' gives the grand total.
    ''' </summary>
    Public Sub getCjfgzs(ByRef fgarray() As StruQuality, ByVal chejian As String, ByRef zs As Double)
        zs = 0
        If fgarray Is Nothing Then Exit Sub
        For i = 0 To fgarray.Length - 1
            If fgarray(i).chejian = chejian Then
                zs = fgarray(i).zs
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' 查询返罚表,修改罚分标准
    ''' </summary>
    ''' <param name="bmen">部门</param>
    ''' <param name="fglx">返工类型</param>
    ''' <param name="fkbz"></param>
    ''' <remarks></remarks>
    Public Sub Updatefkbz(ByVal bmen As String, ByVal fglx As String, ByVal fkbz As Integer)
        Dim strWhere As String
        ' The workshop and reason pair selects the rows to update; both values are also written
        ' back unchanged along with the new penalty.
        strWhere = " 车间 = '" & Replace(bmen, "'", "''") & "' and 返工原因='" & Replace(fglx, "'", "''") & "' "

        ' Compose calls follow a fixed order here and in the other writers: InitcomposeStr, then
        ' the Set calls, then ComposetoStr.
        Tools.InitcomposeStr()
        Tools.SetTxtValue("车间", bmen)
        Tools.SetTxtValue("返工原因", fglx)
        Tools.SetNumValue("罚款", fkbz)
        strSql = Tools.ComposetoStr("update", "质量_返工原因表", strWhere)
        g_Data.ExecuteNonQuery(strSql)
    End Sub

    ''' <summary>
    ''' 增加返罚表
    ''' </summary>
    ''' <param name="bmen">部门</param>
    ''' <param name="fglx">返工类型</param>
    ''' <param name="fkbz">罚款标准</param>
    ''' <remarks></remarks>
    Public Sub Addfkbz(ByVal bmen As String, ByVal fglx As String, ByVal fkbz As Integer)
        Dim strWhere As String
        strWhere = " 车间 = '" & Replace(bmen, "'", "''") & "' and 返工原因='" & Replace(fglx, "'", "''") & "' "

        ' Inserts only when no row with this workshop and reason exists, so this method never adds
        ' a second row for the same pair.
        strSql = "select * from 质量_返工原因表 where " & strWhere
        dt = g_Data.GetDataTable(strSql)
        If dt.Rows.Count <= 0 Then
            Tools.InitcomposeStr()
            Tools.SetTxtValue("车间", bmen)
            Tools.SetTxtValue("返工原因", fglx)
            Tools.SetNumValue("罚款", fkbz)
            strSql = Tools.ComposetoStr("insert", "质量_返工原因表", strWhere)
            g_Data.ExecuteNonQuery(strSql)
        End If

    End Sub

    ''' <summary>
    ''' 删除一条返工原因记录
    ''' </summary>
    ''' <param name="id"></param>
    ''' <remarks></remarks>
    Public Sub Delfkbz(ByVal id As Integer)
        ' id is an Integer, so direct concatenation yields a plain numeric condition; an id with
        ' no row deletes nothing.
        strSql = "delete from 质量_返工原因表 where id=" & id
        g_Data.ExecuteNonQuery(strSql)


    End Sub

    ''' <summary>
    ''' 显示返工原因列表
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Showfkbz(ByVal id As Integer) As DataTable
        ' Returns all columns for one id; the table is empty when no row matches.
        strSql = "select * from 质量_返工原因表 where id=" & id
        dt = g_Data.GetDataTable(strSql)
        Showfkbz = dt
    End Function


    ''' <summary>
    ''' 显示返工原因列表
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Listfkbz() As DataTable
        ' Column aliases give the display headers; id is kept so a selected row can be passed to
        ' Showfkbz or Delfkbz.
        strSql = "select id,车间 as 部门,返工原因 as 返工类型,罚款 as 罚款标准 from 质量_返工原因表 "
        dt = g_Data.GetDataTable(strSql)
        Listfkbz = dt
    End Function

    ''' <summary>
    ''' 显示返工原因列表
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Listfglx(ByVal bmen As String) As DataTable
        ' Lists every reason and penalty row for one workshop.
        strSql = "select * from 质量_返工原因表 where 车间='" & Replace(bmen, "'", "''") & "'"
        dt = g_Data.GetDataTable(strSql)
        Listfglx = dt
    End Function

    ''' <summary>
    ''' 显示返工原因列表
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Listfkbz(ByVal bmen As String, ByVal fglx As String) As DataTable
        ' Matches on the same workshop and reason pair that Addfkbz uses to detect an existing
        ' entry.
        strSql = "select * from 质量_返工原因表 where 车间='" & Replace(bmen, "'", "''") & "' and 返工原因='" & Replace(fglx, "'", "''") & "'"
        dt = g_Data.GetDataTable(strSql)
        Listfkbz = dt
    End Function


    ''' <summary>
    ''' Marks plate banhao as reworked. It sets the rework flag and any given plate and roller
    ''' positions in 生产_生产进度表, updates the roller row for 序号 xh when a roller position is given,
    ''' then refreshes roller information. Every statement goes through the caller's cmd, so all of
    ''' them run on that command's connection.
    ''' </summary>
    Public Sub fangong(ByVal cmd As SqlClient.SqlCommand, ByVal banhao As String, ByVal zs As Integer, ByVal xh As String, ByVal pw As String, ByVal pwsx As Integer, ByVal gw As String, ByVal gwsx As Integer, ByVal subgw As String, ByVal fgyy As String, ByVal subpw As String)
        Tools.InitcomposeStr()
        ' Position code "010" also zeroes the drawing and image coefficients.
        If pw = "010" Then
            Tools.SetNumValue("画稿系数", 0)
            Tools.SetNumValue("图像系数", 0)
        End If

        ' A blank position adds no position fields to the update, so the existing columns keep
        ' their values.
        If Trim(pw) <> "" Then
            Tools.SetTxtValue("片位置", pw)
            Tools.SetTxtValue("片位置2", subpw)
        End If

        Tools.SetValue("返工标志", 1)
        If Trim(gw) <> "" Then
            Tools.SetTxtValue("辊位置", gw)
            Tools.SetTxtValue("辊位顺序", gwsx)
        End If
        If Trim(subgw) <> "" Then
            Tools.SetTxtValue("辊位置2", subgw)
        End If

        strSql = Tools.ComposetoStr("update", "生产_生产进度表", "版号='" & Replace(banhao, "'", "''") & "'")
        g_Data.ExecuteNonQuery(cmd, strSql)

        ' Compose is restarted for the second update; unlike the first, this one writes 辊位置2 even
        ' when subgw is blank.
        Tools.InitcomposeStr()
        If Trim(gw) <> "" Then
            Tools.SetTxtValue("辊位置", gw)
            Tools.SetTxtValue("辊位置2", subgw)
            Tools.SetTxtValue("辊位顺序", gwsx)
            Tools.SetValue("返工标志", 1)
            strSql = Tools.ComposetoStr("update", "生产_辊位置表", "版号='" & Replace(banhao, "'", "''") & "' and 序号='" & Replace(xh, "'", "''") & "'")
            g_Data.ExecuteNonQuery(cmd, strSql)
        End If


        ' Called last, with the same command and plate number, after both updates.
        Dim procgw As New ClsBan
        procgw.procGw.updateGunInfo(cmd, banhao)


    End Sub

End Class
