' Reads and writes routing strings in the 生产_流程 table, where each row keeps a comma-separated list
' of codes in its 流程 column, keyed by 版号, 序号, 类别 (片流程 or 辊流程) and 车间. Query methods return either
' raw routing rows or the codes expanded into department rows, and template lookups fall back from
' a '基本流程,,'-prefixed 版号 to the plain '基本流程' one. liucheng_save is the write path: it upserts
' routing rows, then derives flags and a 电雕工艺 code from the stored list and pushes them into
' related tables. ResetJijiaGx chains JjLcQuery, a roll lookup from ClsBan and liucheng_save to
' rebuild workshop 011 routings for the rolls of a board. Most statements run on the passed
' SqlCommand, and several query methods switch to a command-less overload when cmd is Nothing.
Imports TELLEVAN.DataBase.Tools

Public Class ClsLiuCheng

    ''' <summary>
    ''' Overwritten by each method that builds a statement into it; liucheng_query declares a local
    ''' of the same name and leaves this one alone.
    ''' </summary>
    Dim strSql As String

    ''' <summary>
    ''' Holds the first query result of liucheng_query_pian and liucheng_query_gun; getTHD, getGHD,
    ''' ResetJijiaGx and the template getters shadow it with locals.
    ''' </summary>
    Dim dt As DataTable

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a '...' literal in the concatenated
    ''' SQL, e.g. a'b becomes a''b; other characters, including LIKE wildcards, pass through
    ''' unchanged.
    ''' </summary>
    Private Function QuoteSql(ByVal value As String) As String
        Return Replace(value, "'", "''")
    End Function

    '以下是流程的操作
    Public Function liucheng_query_pian(ByVal cmd As SqlClient.SqlCommand, ByVal banhao As String) As DataTable

        ' Stays empty when the board has no board-level 片流程 row, so the split below then runs on
        ' an empty list.
        Dim lc As String = ""

        ' Only the board-level row counts here: 序号 and 车间 must both be empty, and rows whose State
        ' is 0 or null are treated as active.
        strSql = "select 流程 from 生产_流程 where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  版号='" & QuoteSql(banhao) & "' and 类别='片流程' and 序号='' and 车间=''"
        If Not cmd Is Nothing Then
            dt = g_Data.GetDataTable(cmd, strSql)
        Else
            dt = g_Data.GetDataTable(strSql)
        End If

        If dt.Rows.Count > 0 Then
            lc = TELLEVAN.DataBase.Tools.GetTxt(dt.Rows(0).Item("流程"))
        End If

        ' Expands the comma list into one row per code through the split function, then LEFT JOINs
        ' departments. Because the cFeeType filter sits in the ON clause, a code whose department
        ' has cFeeType 'LB0005', or has no department at all, still appears, just with a null
        ' cDeptName. For cultures other than zh-CN the name comes from a column named after the
        ' culture, falling back to cDeptName when that column is null.
        strSql = "select A.[SubString] as cDeptCode," & IIf(g_CurrentCultureName = "zh-CN", "B.[cDeptName]", "isnull([" & g_CurrentCultureName & "],B.[cDeptName])") & " as cDeptName from dbo.TELLEVAN_fn_Split('" & QuoteSql(lc) & "',',') A LEFT JOIN sb_Department B ON A.[SubString]=B.cDeptCode and B.cFeeType<>'LB0005'"
        If Not cmd Is Nothing Then
            Return g_Data.GetDataTable(cmd, strSql)
        Else
            Return g_Data.GetDataTable(strSql)
        End If

    End Function

    ''' <summary>
    ''' Same two-step lookup as liucheng_query_pian but for the board-level 辊流程 row, and the
    ''' department name is always cDeptName whatever the culture.
    ''' </summary>
    Public Function liucheng_query_gun(ByVal cmd As SqlClient.SqlCommand, ByVal banhao As String) As DataTable

        Dim lc As String = ""

        strSql = "select 流程 from 生产_流程 where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  版号='" & QuoteSql(banhao) & "' and 类别='辊流程' and 序号='' and 车间=''"
        If Not cmd Is Nothing Then
            dt = g_Data.GetDataTable(cmd, strSql)
        Else
            dt = g_Data.GetDataTable(strSql)
        End If

        If dt.Rows.Count > 0 Then
            lc = TELLEVAN.DataBase.Tools.GetTxt(dt.Rows(0).Item("流程"))
        End If

        strSql = "select A.[SubString] as cDeptCode,B.[cDeptName] from dbo.TELLEVAN_fn_Split('" & QuoteSql(lc) & "',',') A LEFT JOIN sb_Department B ON A.[SubString]=B.cDeptCode and B.cFeeType<>'LB0005'"
        If Not cmd Is Nothing Then
            Return g_Data.GetDataTable(cmd, strSql)
        Else
            Return g_Data.GetDataTable(strSql)
        End If

    End Function

    '************************************************
    '函数名：getTHD
    '参  数：
    '       cmd：
    '       banhao:版号
    '
    '************************************************
    Public Sub getTHD(ByVal cmd As SqlClient.SqlCommand, ByVal banhao As String, ByVal xh As String, ByRef thd As String)

        Dim dt As New DataTable

        ' An empty xh matches any active roll-position row of the board and the first returned row
        ' supplies the value; otherwise the row must match 序号 as well.
        If xh = "" Then
            strSql = "select * from 生产_辊位置表 where (dbo.[生产_辊位置表].[State] =0 or dbo.[生产_辊位置表].[State] is null) and  版号='" & QuoteSql(banhao) & "'"
        Else
            strSql = "select * from 生产_辊位置表 where (dbo.[生产_辊位置表].[State] =0 or dbo.[生产_辊位置表].[State] is null) and  版号='" & QuoteSql(banhao) & "' and 序号='" & QuoteSql(xh) & "'"
        End If

        dt = g_Data.GetDataTable(cmd, strSql)

        If dt.Rows.Count > 0 Then
            ' The thickness is rounded to two decimals and stored into the String ByRef argument,
            ' e.g. 12.3456 becomes "12.35"; with no matching row the caller receives 0.
            thd = Math.Round(TELLEVAN.DataBase.Tools.GetNum(dt.Rows(0).Item("铜厚度")), 2)
        Else
            thd = 0
        End If

    End Sub

    ''' <summary>
    ''' Mirrors getTHD step for step but reads the 铬厚度 column into ghd.
    ''' </summary>
    Public Sub getGHD(ByVal cmd As SqlClient.SqlCommand, ByVal banhao As String, ByVal xh As String, ByRef ghd As String)

        Dim dt As New DataTable

        If xh = "" Then
            strSql = "select * from 生产_辊位置表 where (dbo.[生产_辊位置表].[State] =0 or dbo.[生产_辊位置表].[State] is null) and  版号='" & QuoteSql(banhao) & "'"
        Else
            strSql = "select * from 生产_辊位置表 where (dbo.[生产_辊位置表].[State] =0 or dbo.[生产_辊位置表].[State] is null) and  版号='" & QuoteSql(banhao) & "' and 序号='" & QuoteSql(xh) & "'"
        End If

        dt = g_Data.GetDataTable(cmd, strSql)

        If dt.Rows.Count > 0 Then
            ghd = Math.Round(TELLEVAN.DataBase.Tools.GetNum(dt.Rows(0).Item("铬厚度")), 2)
        Else
            ghd = 0
        End If

    End Sub


    ''' <summary>
    ''' Rebuilds the workshop 011 routing of the rolls on a board. It reads the board-level 011 辊流程,
    ''' takes the 基本流程 operation lists for materials 1 to 5 of the board category, keeps only
    ''' operations also present in that routing, and writes the result to each roll whose material
    ''' matches.
    ''' </summary>
    Public Sub ResetJijiaGx(ByVal cmd As SqlClient.SqlCommand, ByVal banhao As String, ByVal banleibie As String)
        Dim ghclc As String = ""
        Dim ghclca() As String
        Dim jjgxa() As String

        Dim lc As String = ""
        Dim gx_all As String = ""

        Dim dt As DataTable
        ' Empty 序号 and workshop 011 select the board-level routing for that workshop; if no row
        ' exists, ghclc stays empty and splits to a single empty entry.
        dt = liucheng_query(cmd, banhao, "", "辊流程", "011")

        If dt.Rows.Count > 0 Then
            ghclc = dt.Rows(0).Item("流程")
        End If

        ghclca = ghclc.Split(",")

        lc = ""
        ' gx_all lands in JjLcQuery's Lc parameter and lc in its gx parameter, so lc collects the
        ' comma-joined 工序 values while gx_all only takes the 流程 name. lc is cleared before each
        ' call because JjLcQuery appends to it.
        JjLcQuery(cmd, banleibie, "1", "基本流程", gx_all, lc)

        jjgxa = New String(4) {}
        jjgxa(0) = lc
        lc = ""
        JjLcQuery(cmd, banleibie, "2", "基本流程", gx_all, lc)
        jjgxa(1) = lc
        lc = ""
        JjLcQuery(cmd, banleibie, "3", "基本流程", gx_all, lc)
        jjgxa(2) = lc
        lc = ""
        JjLcQuery(cmd, banleibie, "4", "基本流程", gx_all, lc)
        jjgxa(3) = lc
        lc = ""
        JjLcQuery(cmd, banleibie, "5", "基本流程", gx_all, lc)
        jjgxa(4) = lc

        Dim i, j As Integer
        Dim t As String
        Dim ta() As String

        ' Filters each material list against ghclca, keeping the material list's order. Example:
        ' ghclca = {A, C} and material list "A,B,C" give "A,C"; if nothing matches, the entry
        ' becomes empty.
        For i = 0 To jjgxa.Length - 1 '每个材料(加工工序)
            t = jjgxa(i)
            ta = t.Split(",")
            t = ""
            For j = 0 To ta.Length - 1
                If Array.IndexOf(ghclca, ta(j)) >= 0 Then
                    If t = "" Then
                        t = ta(j)
                    Else
                        t = t & "," & ta(j)
                    End If
                End If
            Next

            jjgxa(i) = t
        Next


        Dim jqry As New ClsBan
        Dim gwtab As ClsBan.GunWei
        '根据版号查询辊位
        gwtab = jqry.procGw.querygw(banhao, "", "", cmd, "0")

        Dim gxxhArr(4) As String
        Dim gw As String


        ' Groups roll 序号 values by the roll's material code 1 to 5 into comma lists; rolls with
        ' any other code are skipped. An unset array element compares equal to "" in VB, so the
        ' first 序号 starts the list without a leading comma.
        For i = 0 To gwtab.gwcolle.Length - 1
            gw = gwtab.gwcolle(i).cliao
            If gw = "1" Then
                If gxxhArr(0) = "" Then
                    gxxhArr(0) = gwtab.gwcolle(i).xh
                Else
                    gxxhArr(0) = gxxhArr(0) & "," & gwtab.gwcolle(i).xh
                End If
            ElseIf gw = "2" Then
                If gxxhArr(1) = "" Then
                    gxxhArr(1) = gwtab.gwcolle(i).xh
                Else
                    gxxhArr(1) = gxxhArr(1) & "," & gwtab.gwcolle(i).xh
                End If
            ElseIf gw = "3" Then
                If gxxhArr(2) = "" Then
                    gxxhArr(2) = gwtab.gwcolle(i).xh
                Else
                    gxxhArr(2) = gxxhArr(2) & "," & gwtab.gwcolle(i).xh
                End If
            ElseIf gw = "4" Then
                If gxxhArr(3) = "" Then
                    gxxhArr(3) = gwtab.gwcolle(i).xh
                Else
                    gxxhArr(3) = gxxhArr(3) & "," & gwtab.gwcolle(i).xh
                End If
            ElseIf gw = "5" Then
                If gxxhArr(4) = "" Then
                    gxxhArr(4) = gwtab.gwcolle(i).xh
                Else
                    gxxhArr(4) = gxxhArr(4) & "," & gwtab.gwcolle(i).xh
                End If
            End If
        Next

        Dim xha() As String

        '写入各辊的机加工序
        For i = 0 To gxxhArr.Length - 1
            ' Materials with no rolls are skipped. Each roll gets "011:" plus its filtered list;
            ' when that list is empty, liucheng_save first deletes the roll's workshop 011 rows
            ' and then writes the empty list through its update-or-insert step.
            If gxxhArr(i) <> "" Then
                xha = gxxhArr(i).Split(",")
                For j = 0 To xha.Length - 1
                    jqry.procLc.liucheng_save(cmd, banhao, xha(j), "", "011:" & jjgxa(i))
                Next
            End If
        Next


    End Sub

    ''' <summary>
    ''' Returns the raw 流程 rows matching all four keys exactly; an empty xh or cj matches only rows
    ''' whose column holds an empty string, not null.
    ''' </summary>
    Public Function liucheng_query(ByVal cmd As SqlClient.SqlCommand, ByVal banhao As String, ByVal xh As String, ByVal lb As String, ByVal cj As String) As DataTable
        Dim t As DataTable
        Dim strSql As String

        strSql = "select 流程 from 生产_流程 where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  版号='" & QuoteSql(banhao) & "' and 序号 = '" & QuoteSql(xh) & "' and 类别='" & QuoteSql(lb) & "' and 车间='" & QuoteSql(cj) & "'"
        If Not cmd Is Nothing Then
            t = g_Data.GetDataTable(cmd, strSql)
        Else
            t = g_Data.GetDataTable(strSql)
        End If


        Return t
    End Function

    ''' <summary>
    ''' For each matching row, appends its 工序 to gx with commas and overwrites Lc with the row's 流程,
    ''' so Lc ends as the last row's value and gx keeps whatever the caller passed in front. With no
    ''' rows both arguments are left untouched.
    ''' </summary>
    Public Sub JjLcQuery(ByVal cmd As SqlClient.SqlCommand, ByVal banleibie As String, ByVal cliao As String, ByVal Liucheng As String, ByRef Lc As String, ByRef gx As String)
        Dim jjlc_t As DataTable
        Dim queryPaiStr As String
        Dim i As Integer

        queryPaiStr = "select * from 生产_机加流程 where 版类别='" & QuoteSql(banleibie) & "' and 材料='" & QuoteSql(cliao) & "'and 流程 = '" & QuoteSql(Liucheng) & "'"

        jjlc_t = g_Data.GetDataTable(cmd, queryPaiStr)

        If jjlc_t.Rows.Count > 0 Then

            For i = 0 To jjlc_t.Rows.Count - 1
                Lc = jjlc_t.Rows(i).Item("流程")
                If gx = "" Then
                    gx = jjlc_t.Rows(i).Item("工序")
                Else
                    gx = gx & "," & jjlc_t.Rows(i).Item("工序")
                End If

            Next
        End If
    End Sub

    ''' <summary>
    ''' Collects each matching row's 流程 into Lc and all non-empty 工序 values into one comma list
    ''' split into gx. An empty Liucheng matches every 流程 except 基本流程; otherwise rows whose 流程
    ''' contains the text match. Lc is resized only when rows exist, while gx is always replaced,
    ''' holding a single empty element when nothing was found.
    ''' </summary>
    Public Sub JjLcQuery(ByVal cmd As SqlClient.SqlCommand, ByVal banleibie As String, ByVal cliao As String, ByVal Liucheng As String, ByRef Lc() As String, ByRef gx() As String)
        Dim jjlc_t As DataTable
        Dim queryPaiStr As String
        Dim i As Integer
        Dim j_gx As String = ""

        If Liucheng = "" Then
            queryPaiStr = "select * from 生产_机加流程 where 版类别='" & QuoteSql(banleibie) & "' and 材料='" & QuoteSql(cliao) & "'and 流程 <> '基本流程'"
        Else
            queryPaiStr = "select * from 生产_机加流程 where 版类别='" & QuoteSql(banleibie) & "' and 材料='" & QuoteSql(cliao) & "'and 流程 like '%" & QuoteSql(Liucheng) & "%'"
        End If

        jjlc_t = g_Data.GetDataTable(cmd, queryPaiStr)

        If jjlc_t.Rows.Count > 0 Then
            ReDim Lc(jjlc_t.Rows.Count - 1)

            For i = 0 To jjlc_t.Rows.Count - 1
                Lc(i) = jjlc_t.Rows(i).Item("流程")
                If jjlc_t.Rows(i).Item("工序") <> "" Then
                    If j_gx = "" Then
                        j_gx = jjlc_t.Rows(i).Item("工序")
                    Else
                        j_gx = j_gx & "," & jjlc_t.Rows(i).Item("工序")
                    End If
                End If
            Next
        End If

        gx = j_gx.Split(",")
    End Sub

    ''' <summary>
    ''' Saves routings for one board and 序号. glc is either a plain list "a,b" (workshop-less 辊流程) or
    ''' "车间:list"; plc is the 片流程 list, and an empty string skips its part. After writing, the
    ''' method recomputes the 电雕工艺 code from the stored workshop-less 辊流程.
    ''' </summary>
    Public Sub liucheng_save(ByVal cmd As SqlClient.SqlCommand, ByVal banhao As String, ByVal xh As String, ByVal plc As String, ByVal glc As String)
        Dim sqlstr As String
        Dim lca() As String
        Dim g_lca() As String

        Dim glc_t As DataTable
        Dim lca_t() As String
        Dim isguang As Boolean = False
        Dim pt As String

        g_lca = Split(glc, ":")

        If g_lca.Length > 1 Then
            ' A "车间:" value with nothing after the colon removes that workshop's active 辊流程 rows
            ' for the roll before the update-or-insert below runs.
            If g_lca(1) = "" Then '删除相应的车间工序
                sqlstr = "delete from 生产_流程 where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  版号='" & QuoteSql(banhao) & "' and 序号='" & QuoteSql(xh) & "' and 车间='" & QuoteSql(g_lca(0)) & "' and 类别='辊流程'"
                g_Data.ExecuteNonQuery(cmd, sqlstr)
            End If
        End If

        '    流程存在如下两种格式:
        '1        工序1,工序2                 基本流程
        '2        车间:工序1,工序2           车间的加工工序,如果只修改某车间工序,为工序1,工序2:车间 
        '第1种数据通常出现在保存机加初始化 (类似于基本流程)
        '如果glc为空则 不解析
        If glc <> "" Then
            ' The values set after InitcomposeStr feed ComposetoStr, which builds the update with
            ' the given where clause and, when ExecuteNonQuery returns False, the insert carrying
            ' the same values.
            InitcomposeStr()
            SetTxtValue("类别", "辊流程")
            SetTxtValue("版号", banhao) '此时序号 =='0'
            SetTxtValue("序号", xh)

            If g_lca.Length > 1 Then

                SetTxtValue("车间", g_lca(0))
                SetTxtValue("流程", g_lca(1))

                sqlstr = ComposetoStr("update", "生产_流程", "版号='" & QuoteSql(banhao) & "' and 序号='" & QuoteSql(xh) & "' and 车间='" & QuoteSql(g_lca(0)) & "' and 类别='辊流程'")
            Else
                ' Without a colon the whole glc is the list and is stored with an empty 车间.
                SetTxtValue("流程", glc)
                sqlstr = ComposetoStr("update", "生产_流程", "版号='" & QuoteSql(banhao) & "' and 序号='" & QuoteSql(xh) & "' and 车间='' and 类别='辊流程' ")
            End If

            If Not g_Data.ExecuteNonQuery(cmd, sqlstr) Then
                sqlstr = ComposetoStr("insert", "生产_流程", "")
                g_Data.ExecuteNonQuery(cmd, sqlstr)
            End If
        End If

        If plc <> "" Then
            InitcomposeStr()
            SetTxtValue("类别", "片流程")
            SetTxtValue("版号", banhao) '此时序号 =='0'
            SetTxtValue("序号", xh)
            SetTxtValue("流程", plc)
            ' The 片流程 update matches on 版号, 序号 and 类别 only, so the 车间 value of such rows does not
            ' narrow it.
            sqlstr = ComposetoStr("update", "生产_流程", "版号='" & QuoteSql(banhao) & "' and 序号='" & QuoteSql(xh) & "' and 类别='片流程'")


            If Not g_Data.ExecuteNonQuery(cmd, sqlstr) Then
                sqlstr = ComposetoStr("insert", "生产_流程", "")
                g_Data.ExecuteNonQuery(cmd, sqlstr)
            End If
        End If


        ' isguang is raised when the workshop part is 014 with a non-empty list, or when 014 is a
        ' whole comma token of glc; a form such as "011:014" does not count, because the split
        ' leaves the single token "011:014".
        lca = glc.Split(",")
        isguang = False
        If g_lca.Length > 1 Then
            If g_lca(1) <> "" Then
                If g_lca(0) = "014" Then
                    isguang = True
                End If
            End If
        End If

        If Array.IndexOf(lca, "014") >= 0 Then
            isguang = True
        End If

        ' Sets 是否过光雕 to 1 on both product tables for the board; nothing here sets it back to 0.
        If isguang Then
            InitcomposeStr()
            SetNumValue("是否过光雕", 1)
            sqlstr = ComposetoStr("update", "生产_产品资料表", "版号='" & QuoteSql(banhao) & "'")
            g_Data.ExecuteNonQuery(cmd, sqlstr)
            sqlstr = ComposetoStr("update", "生产_产品资料主表", "版号='" & QuoteSql(banhao) & "'")
            g_Data.ExecuteNonQuery(cmd, sqlstr)
        End If

        '辊流程
        '如果保存是000,则不能把其他车间的工序考虑进来
        sqlstr = "select [流程] from dbo.[生产_流程] where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  [版号]='" & QuoteSql(banhao) & "' and [类别]='辊流程' and ([车间] is null or [车间]='') "
        ' Reads back the workshop-less 辊流程 for this 序号, or the board-level one when xh is blank,
        ' so workshop routings never influence 电雕工艺.
        If xh.Trim = "" Then
            sqlstr = sqlstr & " and ([序号] is null or [序号]='')"
        Else
            sqlstr = sqlstr & " and ([序号] ='" & QuoteSql(xh.Trim) & "')"
        End If

        glc_t = g_Data.GetDataTable(cmd, sqlstr)
        If glc_t.Rows.Count > 0 Then
            Dim t As String = GetTxt(glc_t.Rows(0).Item("流程"))
            lca_t = t.Split(",")
            ' Maps the order of 013 and 014 to a code: both with 014 later gives "4" (e.g.
            ' "013,014"), both with 014 first gives "3" (e.g. "014,013"), only 014 gives "2", only
            ' 013 gives "1", neither gives "0". Tokens must match exactly, so " 014" with a space
            ' is not found.
            If Array.IndexOf(lca_t, "014") >= 0 And Array.IndexOf(lca_t, "013") >= 0 Then
                If Array.IndexOf(lca_t, "014") > Array.IndexOf(lca_t, "013") Then
                    pt = "4"
                Else
                    pt = "3"
                End If
            ElseIf Array.IndexOf(lca_t, "014") >= 0 Then
                pt = "2"
            ElseIf Array.IndexOf(lca_t, "013") >= 0 Then
                pt = "1"
            Else
                pt = "0"
            End If
            '更新工艺参数及辊流程中电雕工艺
            If xh.Trim = "" Then
                sqlstr = "update 生产_辊位置表 set 电雕工艺='" & pt & "' where 版号='" & QuoteSql(banhao) & "' and [序号] not in (select distinct [序号] from dbo.[生产_流程] where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  [版号]='" & QuoteSql(banhao) & "' and [序号] is not null and rtrim([序号])<>'')"
            Else
                sqlstr = "update 生产_辊位置表 set 电雕工艺='" & pt & "' where 版号='" & QuoteSql(banhao) & "' and [序号]='" & QuoteSql(xh) & "'"
            End If

            g_Data.ExecuteNonQuery(cmd, sqlstr)

            '更新外购表 
            If g_lca.Length = 1 Then
                If pt = "2" Or pt = "3" Or pt = "4" Then
                    sqlstr = "update PRDIFD set IFD06='" & pt & "',IFD10=1 where IFD02='" & QuoteSql(banhao) & "' and IFD03='" & QuoteSql(xh) & "'"
                Else
                    sqlstr = "update PRDIFD set IFD06='" & pt & "',IFD10=0 where IFD02='" & QuoteSql(banhao) & "' and IFD03='" & QuoteSql(xh) & "'"
                End If

                g_Data.ExecuteNonQuery(cmd, sqlstr)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the 片流程 template for the board category, falling back to the generic 基本流程 row and
    ''' then to an empty string.
    ''' </summary>
    Public Function getPlc(ByVal cmd As SqlClient.SqlCommand, ByVal banlei As String, ByVal guilei As String) As String
        Dim dt As DataTable

        dt = g_Data.GetDataTable(cmd, "select * from 生产_流程 where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  类别='片流程' and 版号='基本流程,," & QuoteSql(banlei) & "'")
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0).Item("流程")
        End If
        dt = g_Data.GetDataTable(cmd, "select * from 生产_流程 where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  类别='片流程' and 版号='基本流程'")
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0).Item("流程")
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Same fallback order as getPlc for one workshop's 辊流程; cj "" selects the workshop-less
    ''' template.
    ''' </summary>
    Public Function getGlc(ByVal cmd As SqlClient.SqlCommand, ByVal banlei As String, ByVal guilei As String, ByVal cj As String) As String
        Dim dt As DataTable

        dt = g_Data.GetDataTable(cmd, "select * from 生产_流程 where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  车间='" & QuoteSql(cj) & "' and 类别='辊流程' and 版号='基本流程,," & QuoteSql(banlei) & "'")
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0).Item("流程")
        End If
        dt = g_Data.GetDataTable(cmd, "select * from 生产_流程 where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  车间='" & QuoteSql(cj) & "' and 类别='辊流程' and 版号='基本流程'")
        If dt.Rows.Count > 0 Then
            Return dt.Rows(0).Item("流程")
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Returns each workshop-specific 辊流程 template as "车间:流程", the same form liucheng_save accepts
    ''' for glc. The generic rows are used only when the category has none, and Nothing comes back
    ''' when neither exists.
    ''' </summary>
    Public Function getSubGlc(ByVal cmd As SqlClient.SqlCommand, ByVal banlei As String, ByVal guilei As String) As String()
        Dim dt As DataTable
        Dim i As Integer

        dt = g_Data.GetDataTable(cmd, "select * from 生产_流程 where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  车间<>'' and 类别='辊流程' and 版号='基本流程,," & QuoteSql(banlei) & "'")
        If dt.Rows.Count <= 0 Then
            dt = g_Data.GetDataTable(cmd, "select * from 生产_流程 where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  车间<>'' and  类别='辊流程' and 版号='基本流程'")
            If dt.Rows.Count <= 0 Then
                Return Nothing
            End If
        End If

        Dim sr(dt.Rows.Count - 1) As String
        For i = 0 To dt.Rows.Count - 1
            sr(i) = dt.Rows(i).Item("车间") & ":" & dt.Rows(i).Item("流程")
        Next

        Return sr
    End Function

    ''' <summary>
    ''' Prefers the 片流程 of the exact 序号 and falls back to any 片流程 row of the board when that lookup
    ''' yields an empty string.
    ''' </summary>
    Public Function getPlcBybh(ByVal cmd As SqlClient.SqlCommand, ByVal bh As String, ByVal xh As String) As String
        Dim str As String
        Dim sqlstr As String

        str = ""
        ''First 片流程
        sqlstr = "select 流程 from 生产_流程 where 类别='片流程' and 版号='" & QuoteSql(bh) & "' and 序号='" & QuoteSql(xh) & "'"
        str = g_Data.GetOneResult(cmd, sqlstr)
        If str = "" Then
            sqlstr = "select 流程 from 生产_流程 where 类别='片流程' and 版号='" & QuoteSql(bh) & "'"
            str = g_Data.GetOneResult(cmd, sqlstr)
        End If

        Return str

    End Function

    ''' <summary>
    ''' Same fallback as getPlcBybh, limited to one workshop's 辊流程.
    ''' </summary>
    Public Function getGlcBybh(ByVal cmd As SqlClient.SqlCommand, ByVal bh As String, ByVal xh As String, ByVal cj As String) As String
        Dim str As String
        Dim sqlstr As String

        str = ""
        ''First 辊流程
        sqlstr = "select 流程 from 生产_流程 where 类别='辊流程' and 车间='" & QuoteSql(cj) & "' and 版号='" & QuoteSql(bh) & "' and 序号='" & QuoteSql(xh) & "'"
        str = g_Data.GetOneResult(cmd, sqlstr)
        If str = "" Then
            sqlstr = "select 流程 from 生产_流程 where 类别='辊流程' and 车间='" & QuoteSql(cj) & "' and 版号='" & QuoteSql(bh) & "'"
            str = g_Data.GetOneResult(cmd, sqlstr)
        End If


        Return str
    End Function

    ''' <summary>
    ''' Returns the board's workshop rows as "车间:流程" strings, or Nothing when it has none; rows of
    ''' every 序号 are included.
    ''' </summary>
    Public Function getSubGlcBybh(ByVal cmd As SqlClient.SqlCommand, ByVal bh As String, ByVal xh As String) As String()
        Dim dt As DataTable
        Dim i As Integer
        Dim str As String

        str = "select * from 生产_流程 where 类别='辊流程' and 车间<>'' and 版号='" & QuoteSql(bh) & "' "
        dt = g_Data.GetDataTable(cmd, str)
        If dt.Rows.Count <= 0 Then
            Return Nothing
        End If

        Dim sr(dt.Rows.Count - 1) As String

        For i = 0 To dt.Rows.Count - 1
            sr(i) = dt.Rows(i).Item("车间") & ":" & dt.Rows(i).Item("流程")
        Next

        Return sr
    End Function


End Class
