Imports TELLEVAN.DataBase
''' <summary>
''' Reads and maintains the per-roll rows of 生产_辊位置表 for one plate (版号). It keeps the 序号 and 颜色
''' summary strings in 生产_产品资料表 and 生产_产品资料主表 in step with those rows, and writes roll-position
''' summaries into 生产_生产进度表. Methods that take a SqlCommand send every statement through g_Data with
''' that command.
''' </summary>
Public Class ClsBanGunWei
    ''' <summary>
    ''' Scratch fields shared by many methods. Each call overwrites strSql, dt, drow and ds, so
    ''' their values only hold what the most recent method put there. A DataTable returned earlier
    ''' is still the caller's reference even after the field is reassigned.
    ''' </summary>
    Dim strSql As String
    Dim drow As DataRow
    Dim dt As DataTable
    Dim ds As DataSet
    Public procJh As New ClsJiHua

    ''' <summary>
    ''' Returns the plate's active roll rows, ordered by 顺序, optionally limited to one roll
    ''' position.
    ''' </summary>
    Function queryGwtotable(ByVal banhao As String, ByVal cj As String) As DataTable
        ' A row counts as active when State is 0 or null, and every query in this class uses the
        ' same filter. Single quotes in values are doubled so they stay inside the quoted SQL
        ' literal.
        strSql = "select * from 生产_辊位置表 where (dbo.[生产_辊位置表].[State] =0 or dbo.[生产_辊位置表].[State] is null) and  版号='" & Replace(banhao, "'", "''") & "' "

        ' An empty cj means no position filter, so every active roll of the plate is returned.
        If cj <> "" Then
            strSql = strSql & " and 辊位置='" & Replace(cj, "'", "''") & "' "
        End If
        strSql = strSql & " order by 顺序"
        dt = g_Data.GetDataTable(strSql)
        Return dt
    End Function

    ''' <summary>
    ''' Same as queryGwtotable, but keeps only rows whose 辊下工序 is null or empty.
    ''' </summary>
    Function queryGwtotableZZ(ByVal banhao As String, ByVal cj As String) As DataTable
        strSql = "select * from 生产_辊位置表 where (dbo.[生产_辊位置表].[State] =0 or dbo.[生产_辊位置表].[State] is null) and isnull(辊下工序,'')='' and  版号='" & Replace(banhao, "'", "''") & "' "

        If cj <> "" Then
            strSql = strSql & " and 辊位置='" & Replace(cj, "'", "''") & "' "
        End If
        strSql = strSql & " order by 顺序"
        dt = g_Data.GetDataTable(strSql)
        Return dt
    End Function

    ''' <summary>
    ''' Returns display rows for the plate's rolls in which the position codes 辊位置, 辊位置2 and 辊下工序
    ''' are swapped for department names from sb_Department. The roll table is read from the
    ''' database named by ClsCommon.getHistoryDBName.
    ''' </summary>
    Function queryGwtotable_getname(ByVal banhao As String, ByVal cj As String) As DataTable
        Dim dbname = ClsCommon.getHistoryDBName(banhao)
        strSql = "SELECT A.版号, A.序号, A.颜色, ( select  cDeptName from sb_Department where cDeptCode= 辊位置 and cFeeType<>'LB0005') as 辊位置 ,( select cDeptName from sb_Department where cDeptCode= 辊位置2 and cFeeType<>'LB0005') as 辊位置2,  A.顺序, A.辊位顺序,  A.电雕工艺, A.创建时间,  A.镍编号, A.雕刻深度,  A.铜厚度, A.铬厚度,  A.理论尺寸, A.成活尺寸,  A.钢辊尺寸, A.返工标志,  A.报返工序,( select  cDeptName from sb_Department where cDeptCode= 辊下工序 and cFeeType<>'LB0005') as 辊下工序 FROM " & dbname & ".dbo.生产_辊位置表 A where (A.[State] =0 or A.[State] is null) and  版号='" & Replace(banhao, "'", "''") & "' "
        ' Outside zh-CN the name comes from the sb_Department column named after the current
        ' culture, falling back to cDeptName when that column is null.
        If (g_CurrentCultureName <> "zh-CN") Then
            ' This branch also INNER JOINs sb_Department on 辊位置, so rolls whose 辊位置 has no
            ' department row are dropped here but kept in the zh-CN query.
            strSql = "SELECT A.版号, A.序号, A.颜色, ( select isnull([" & g_CurrentCultureName & "],cDeptName) from sb_Department where cDeptCode= 辊位置 and cFeeType<>'LB0005') as 辊位置 ,( select isnull([" & g_CurrentCultureName & "],cDeptName) from sb_Department where cDeptCode= 辊位置2 and cFeeType<>'LB0005') as 辊位置2,  A.顺序, A.辊位顺序,  A.电雕工艺, A.创建时间,  A.镍编号, A.雕刻深度,  A.铜厚度, A.铬厚度,  A.理论尺寸, A.成活尺寸,  A.钢辊尺寸, A.返工标志,  A.报返工序,( select isnull([" & g_CurrentCultureName & "],cDeptName) from sb_Department where cDeptCode= 辊下工序 and cFeeType<>'LB0005') as 辊下工序 FROM dbo.sb_Department INNER JOIN  " & dbname & ".dbo.生产_辊位置表 A ON dbo.sb_Department.cDeptCode = A.辊位置 where (A.[State] =0 or A.[State] is null) and  版号='" & Replace(banhao, "'", "''") & "' "
        End If

        If cj <> "" Then
            strSql = strSql & " and 辊位置='" & Replace(cj, "'", "''") & "' "
        End If
        strSql = strSql & " order by 顺序"
        dt = g_Data.GetDataTable(strSql)
        Return dt
    End Function

    ''' <summary>
    ''' Moves each roll in x to its new 辊位置 (field d), matching rows by 版号 and 序号, then rebuilds the
    ''' progress-table summary.
    ''' </summary>
    Sub editGw(ByVal cmd As SqlClient.SqlCommand, ByVal x As ClsBan.GunWei)
        ' Iterates x.count, not gwcolle.Length, so only the first count entries of gwcolle are
        ' written.
        For i As Integer = 0 To x.count - 1
            strSql = "update 生产_辊位置表 set 辊位置='" & Replace(x.gwcolle(i).d, "'", "''") & "' where 版号='" & Replace(x.banhao, "'", "''") & "' and 序号='" & Replace(x.gwcolle(i).xh, "'", "''") & "' "
            g_Data.ExecuteNonQuery(cmd, strSql)
        Next
        ' Runs after all position updates so the summary in 生产_生产进度表 reflects the new positions.
        updateGunInfo(cmd, x.banhao)

    End Sub

    ''' <summary>
    ''' Rewrites one roll's 序号, 颜色, 顺序, 辊位置 and 电雕工艺. The row is found by its old 序号 xh, which lets
    ''' newxh rename the roll in the same statement.
    ''' </summary>
    Sub editGw(ByVal cmd As SqlClient.SqlCommand, ByVal banhao As String, ByVal xh As String, ByVal newxh As String, ByVal yanse As String, ByVal gw As String, ByVal sx As Int16, ByVal ddgy As String)
        Tools.InitcomposeStr()
        Tools.SetTxtValue("序号", newxh)
        Tools.SetTxtValue("颜色", yanse)
        Tools.SetNumValue("顺序", sx)
        Tools.SetTxtValue("辊位置", gw)
        Tools.SetTxtValue("电雕工艺", ddgy)
        strSql = Tools.ComposetoStr("update", "生产_辊位置表", "版号='" & Replace(banhao, "'", "''") & "' and 序号='" & Replace(xh, "'", "''") & "' ")
        g_Data.ExecuteNonQuery(cmd, strSql)

        ' The main-table 序号 and 颜色 strings are rebuilt from the roll table after the row update,
        ' so they already contain the renamed roll and new colour; the progress summary is
        ' refreshed last.
        updateMainYs(cmd, banhao, xh, newxh, yanse)
        updateGunInfo(cmd, banhao)
    End Sub

    ''' <summary>
    ''' Rebuilds the plate's 序号 and 颜色 summary strings from the active roll rows ordered by 顺序 and
    ''' writes them to both product tables. The roll numbers within one run of equal colour are
    ''' joined with ";", and the runs are joined with ",".
    ''' </summary>
    Sub updateMainYs(ByVal cmd As SqlClient.SqlCommand, ByVal banhao As String, ByVal xh As String, ByVal newxh As String, ByVal yanse As String)
        Dim mx As ClsBan.GunWei
        mx = querygw(banhao, "", "", cmd, "0")
        Dim sx2 As String = ""
        Dim yanse2 As String = ""
        Dim spliter As String = ""
        Dim lastyanse As String = ""
        ' Example: rows (1,A),(2,A),(3,B) give sx2 = "1;2,3" and yanse2 = "A,B". A colour that
        ' reappears after another colour starts a new group, so (1,A),(2,B),(3,A) gives "1,2,3"
        ' and "A,B,A".
        For i As Integer = 0 To mx.gwcolle.Length - 1
            If lastyanse = mx.gwcolle(i).yanse Then
                spliter = ";"
            Else
                spliter = ","
            End If
            If spliter = "," Then
                If yanse2 <> "" Then
                    yanse2 = yanse2 & "," & mx.gwcolle(i).yanse
                Else
                    yanse2 = mx.gwcolle(i).yanse
                End If
            End If
            If sx2 <> "" Then
                sx2 = sx2 & spliter & mx.gwcolle(i).xh
            Else
                sx2 = mx.gwcolle(i).xh
            End If
            lastyanse = mx.gwcolle(i).yanse
        Next

        ' Both product tables receive the identical strings, so they stay in step.
        g_Data.ExecuteNonQuery(cmd, "update 生产_产品资料表 set 序号='" & Replace(sx2, "'", "''") & "' ,颜色='" & Replace(yanse2, "'", "''") & "' where 版号='" & Replace(banhao, "'", "''") & "' ")
        g_Data.ExecuteNonQuery(cmd, "update 生产_产品资料主表 set 序号='" & Replace(sx2, "'", "''") & "' ,颜色='" & Replace(yanse2, "'", "''") & "' where 版号='" & Replace(banhao, "'", "''") & "' ")
    End Sub
    ''' <summary>
    ''' Same rebuilding of the 序号 and 颜色 summaries as updateMainYs, taking only the plate number.
    ''' </summary>
    Private Sub setMainxhYanse(ByVal cmd As SqlClient.SqlCommand, ByVal banhao As String)

        Dim sx As String = ""
        Dim yanse2 As String = ""
        Dim spliter As String = ""
        Dim lastyanse As String = ""
        Dim mx As ClsBan.GunWei
        mx = querygw(banhao, "", "", cmd, "0")
        For i As Integer = 0 To mx.gwcolle.Length - 1
            If lastyanse = mx.gwcolle(i).yanse Then
                spliter = ";"
            Else
                spliter = ","
            End If
            If spliter = "," Then
                If yanse2 <> "" Then
                    yanse2 = yanse2 & "," & mx.gwcolle(i).yanse
                Else
                    yanse2 = mx.gwcolle(i).yanse
                End If
            End If
            If sx <> "" Then
                sx = sx & spliter & mx.gwcolle(i).xh
            Else
                sx = mx.gwcolle(i).xh
            End If
            lastyanse = mx.gwcolle(i).yanse
        Next

        g_Data.ExecuteNonQuery(cmd, "update 生产_产品资料表 set 序号='" & Replace(sx, "'", "''") & "' ,颜色='" & Replace(yanse2, "'", "''") & "' where 版号='" & Replace(banhao, "'", "''") & "' ")
        g_Data.ExecuteNonQuery(cmd, "update 生产_产品资料主表 set 序号='" & Replace(sx, "'", "''") & "' ,颜色='" & Replace(yanse2, "'", "''") & "' where 版号='" & Replace(banhao, "'", "''") & "' ")
    End Sub

    ''' <summary>
    ''' Loads the plate's rolls into a ClsBan.GunWei. The result holds one gwcolle entry per active
    ''' roll row, colour groups parsed from the main table's 序号 and 颜色 strings, the plate-level and
    ''' per-roll roll flows with their sub-steps, and each roll's 版类 from 生产_下料表. A non-Nothing cmd
    ''' is used for every read so the data comes through the caller's command.
    ''' </summary>
    Function querygw(ByVal banhao As String, ByVal cj As String, Optional ByVal gx As String = "", Optional ByVal cmd As SqlClient.SqlCommand = Nothing, Optional ByVal zt As String = "0") As ClsBan.GunWei
        Dim mbj As New ClsBan.GunWei
        Dim dbname As String = ClsCommon.getHistoryDBName(banhao)
        ' The roll rows are read from whatever database name HasDBTable returns for the history
        ' database and table name.
        Dim dbName2 = ClsCommon.HasDBTable(dbname, "生产_辊位置表")
        strSql = "select * from " & dbName2 & ".dbo.生产_辊位置表 A where (A.[State] =0 or A.[State] is null) and  版号='" & Replace(banhao, "'", "''") & "'  "
        If (cj <> "") Then
            strSql = strSql & " and 辊位置='" & Replace(cj, "'", "''") & "' "
        End If
        If (gx <> "") Then
            strSql = strSql & " and 辊位置2='" & Replace(gx, "'", "''") & "' "
        End If
        ' zt = "1" adds the empty-辊下工序 filter; the default "0" returns all active rolls.
        If zt = "1" Then
            strSql = strSql & " and isnull(辊下工序,'')='' "
        End If
        strSql = strSql & " order by 顺序"


        If cmd IsNot Nothing Then
            ds = g_Data.GetDataSet(cmd, strSql)
        Else
            ds = g_Data.GetDataSet(strSql)
        End If
        dt = ds.Tables(0)
        ' banhao and count are set only when rows exist, so an empty result leaves them at their
        ' defaults.
        If dt.Rows.Count Then
            ReDim mbj.gwcolle(dt.Rows.Count - 1)
            mbj.banhao = banhao
            mbj.count = dt.Rows.Count
        End If
        ' With no roll rows the method returns at once with empty yanseColle and gwcolle, so
        ' callers looping to Length - 1 do nothing. No flow, colour or material data is loaded in
        ' that case.
        If dt.Rows.Count <= 0 Then
            ReDim mbj.yanseColle(-1)
            ReDim mbj.gwcolle(-1)
            Return mbj
        End If

        For i = 0 To dt.Rows.Count - 1
            drow = dt.Rows(i)
            mbj.gwcolle(i).xh = Tools.GetTxt(drow("序号"))
            mbj.gwcolle(i).yanse = Tools.GetTxt(drow("颜色"))
            mbj.gwcolle(i).sx = Tools.GetNum(drow("顺序"))
            mbj.gwcolle(i).d = Tools.GetTxt(drow("辊位置"))
            mbj.gwcolle(i).gwsx = Tools.GetNum(drow("辊位顺序"))
            mbj.gwcolle(i).creatTime = drow("创建时间")
            mbj.gwcolle(i).diaokeshendu = Tools.GetTxt(drow("雕刻深度"))
            mbj.gwcolle(i).ddgy = Tools.GetTxt(drow("电雕工艺"))
            mbj.gwcolle(i).subgw = Tools.GetTxt(drow("辊位置2"))
            mbj.gwcolle(i).thd = Tools.GetNum(drow("铜厚度"))
            mbj.gwcolle(i).ghd = Tools.GetNum(drow("铬厚度"))
            mbj.gwcolle(i).llcc = Tools.GetNum(drow("理论尺寸"))
            mbj.gwcolle(i).chcc = Tools.GetNum(drow("成活尺寸"))
            mbj.gwcolle(i).ggcc = Tools.GetNum(drow("钢辊尺寸"))
            mbj.gwcolle(i).gxgx = Tools.GetTxt(drow("辊下工序"))
        Next

        Dim yanse As String
        Dim diaokeStr As String
        ' The colour groups come from the main table's summary strings, not from the roll rows, so
        ' they follow whatever order updateMainYs, moveupXh or the creatGw overloads last wrote.
        strSql = "select 序号,颜色,辊流程,雕刻深度 from " & dbname & ".dbo.生产_产品资料主表 A where 版号='" & Replace(banhao, "'", "''") & "' And (A.[State] =0 or A.[State] is null)"
        If (Not cmd Is Nothing) Then
            dt = g_Data.GetDataTable(cmd, strSql)
        Else
            dt = g_Data.GetDataTable(strSql)
        End If
        If dt.Rows.Count > 0 Then
            drow = dt.Rows(0)
            yanse = Tools.GetTxt(drow("颜色"))
            mbj.xh = Tools.GetTxt(drow("序号"))
            diaokeStr = Tools.GetTxt(drow("雕刻深度"))
        Else
            yanse = ""
            mbj.xh = ""
            diaokeStr = ""
        End If


        Dim gxcj As String
        Dim a(100) As String
        Dim xh() As String
        Dim gongx As String
        Dim diaoke() As String
        Dim liucheng() As String
        Dim lc2() As String
        strSql = "select 流程 from 生产_流程 where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  版号='" & Replace(banhao, "'", "''") & "' and 车间='' "
        If (Not cmd Is Nothing) Then
            dt = g_Data.GetDataTable(cmd, strSql)
        Else
            dt = g_Data.GetDataTable(strSql)
        End If

        If dt.Rows.Count > 0 Then
            drow = dt.Rows(0)
            gongx = Tools.GetTxt(drow("流程"))
        End If


        ' Full-width commas are turned into "," before splitting, so either separator is accepted
        ' in stored text.
        yanse = yanse.Replace("，", ",")
        mbj.xh = mbj.xh.Replace("，", ",")
        diaokeStr = diaokeStr.Replace("，", ",")
        a = Split(yanse, ",")
        xh = Split(mbj.xh, ",")
        diaoke = Split(diaokeStr, ",")
        ReDim diaoke(a.Length - 1)
        mbj.yanse = yanse
        ReDim mbj.yanseColle(a.Length - 1)

        Dim xhs() As String
        ' One yanseColle entry per colour, paired by index with the ","-group of 序号. Example: 颜色
        ' "A,B" and 序号 "1;2,3" give {A,"1;2",banshu 2} and {B,"3",banshu 1}.
        For i = 0 To a.Length - 1
            mbj.yanseColle(i).a = a(i)
            mbj.yanseColle(i).xh = xh(i)
            mbj.yanseColle(i).diaoke = diaoke(i)
            Dim c As Integer = 0
            ' banshu counts the non-blank ";"-separated roll numbers in the group, so stray
            ' separators such as "1;;2" still count 2.
            xhs = Split(xh(i), ";")
            For j = 0 To xhs.Length - 1
                If Trim(xhs(j)) <> "" Then
                    c = c + 1
                End If
            Next
            mbj.yanseColle(i).banshu = c
        Next

        ' Roll-flow rows with an empty 车间 give the top-level step lists, read in 序号 order.
        If cmd IsNot Nothing Then
            dt = g_Data.GetDataTable(cmd, "select * from 生产_流程 where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  版号='" & Replace(banhao, "'", "''") & "' and 车间=''  and 类别='辊流程' order by 序号 ")
        Else
            dt = g_Data.GetDataTable("select * from 生产_流程 where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  版号='" & Replace(banhao, "'", "''") & "' and 车间=''  and 类别='辊流程' order by 序号 ")
        End If
        Dim zhshu As Integer
        For i = 0 To dt.Rows.Count - 1
            drow = dt.Rows(i)
            ' A row with an empty 序号 is the plate-wide flow and fills mbj.gunLc. A row with a 序号
            ' is one roll's own flow and fills that roll's gunLc.
            If Tools.GetTxt(drow("序号")) = "" Then
                gongx = Tools.GetTxt(drow("流程"))
                lc2 = Split(gongx, ",")
                ReDim mbj.gunLc(lc2.Length - 1)
                For k = 0 To lc2.Length - 1
                    mbj.gunLc(k).e = lc2(k)
                Next
            Else
                liucheng = Split(Tools.GetTxt(drow("流程")), ",")
                For j = 0 To mbj.gwcolle.Length - 1
                    ' Only the first roll with a matching 序号 receives the flow, and rolls with no
                    ' own row keep gunLc as Nothing for now.
                    If mbj.gwcolle(j).xh = Tools.GetTxt(drow("序号")) Then
                        ReDim mbj.gwcolle(j).gunLc(liucheng.Length - 1)
                        For k = 0 To liucheng.Length - 1
                            mbj.gwcolle(j).gunLc(k).e = liucheng(k)
                        Next
                        Exit For
                    End If

                Next
            End If

        Next

        ' Numbers repeated steps: each step's sx becomes its occurrence index among equal steps.
        ' Example: flow "A,B,A,C" gives sx 0,0,1,0. A step whose sx is still 0 is treated as a
        ' first occurrence, and later equal steps are numbered 1, 2, and so on.
        If (Not mbj.gunLc Is Nothing) Then
            For i = 0 To mbj.gunLc.Length - 1
                If (mbj.gunLc(i).sx = Nothing) Then
                    gongx = mbj.gunLc(i).e
                    zhshu = 0
                    mbj.gunLc(i).sx = zhshu
                    For j = i + 1 To mbj.gunLc.Length - 1
                        If mbj.gunLc(j).e = gongx Then
                            zhshu = zhshu + 1
                            mbj.gunLc(j).sx = zhshu
                        End If
                    Next
                End If
            Next
        End If


        ' The same occurrence numbering is applied to each roll's own flow.
        For i = 0 To mbj.gwcolle.Length - 1
            If Not mbj.gwcolle(i).gunLc Is Nothing Then
                For k = 0 To mbj.gwcolle(i).gunLc.Length - 1
                    If mbj.gwcolle(i).gunLc(k).sx = Nothing Then
                        gongx = mbj.gwcolle(i).gunLc(k).e
                        zhshu = 0
                        mbj.gwcolle(i).gunLc(k).sx = zhshu
                        For j = k + 1 To mbj.gwcolle(i).gunLc.Length - 1
                            If mbj.gwcolle(i).gunLc(j).e = gongx Then
                                zhshu = zhshu + 1
                                mbj.gwcolle(i).gunLc(j).sx = zhshu
                            End If
                        Next
                    End If
                Next
            End If
        Next

        Dim sqlstr As String
        Dim sqlstr2 As String
        ' Rows with a non-empty 车间 hold the sub-steps of the step whose code equals that 车间.
        If cmd IsNot Nothing Then
            sqlstr = "select * from 生产_流程 where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  版号='" & Replace(banhao, "'", "''") & "' and 车间<>'' and 类别='辊流程' order by 序号 "
            dt = g_Data.GetDataTable(cmd, sqlstr)
        Else
            sqlstr2 = "select * from 生产_流程 where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  版号='" & Replace(banhao, "'", "''") & "' and 车间<>'' and 类别='辊流程' order by 序号 "

            dt = g_Data.GetDataTable(sqlstr2)
        End If
        For i = 0 To dt.Rows.Count - 1
            drow = dt.Rows(i)
            ' Plate-level sub-steps attach to the first plate flow step matching 车间, and they are
            ' ignored when the plate has no flow.
            If Tools.GetTxt(drow("序号")) = "" Then
                gongx = Tools.GetTxt(drow("流程"))
                lc2 = Split(gongx, ",")
                gxcj = Tools.GetTxt(drow("车间"))
                If mbj.gunLc Is Nothing Then
                    Continue For
                End If
                For k = 0 To mbj.gunLc.Length - 1
                    If mbj.gunLc(k).e = gxcj Then
                        ReDim mbj.gunLc(k).subgongxu(lc2.Length - 1)
                        For j = 0 To lc2.Length - 1
                            mbj.gunLc(k).subgongxu(j).e = lc2(j)
                        Next
                        Exit For
                    End If
                Next
            Else
                liucheng = Split(Tools.GetTxt(drow("流程")), ",")
                gxcj = Tools.GetTxt(drow("车间"))
                ' Roll-level sub-steps attach to the first roll with that 序号. That roll first
                ' takes a copy of the plate flow when it has none of its own; the row is skipped
                ' when neither flow exists.
                For k = 0 To mbj.gwcolle.Length - 1
                    If mbj.gwcolle(k).xh = Tools.GetTxt(drow("序号")) Then
                        If Not mbj.gwcolle(k).gunLc Is Nothing Then

                        ElseIf Not mbj.gunLc Is Nothing Then
                            ' The clone gives the roll its own array, so the ReDim of a step's
                            ' subgongxu below replaces the field in the roll's copy rather than in
                            ' mbj.gunLc.
                            mbj.gwcolle(k).gunLc = mbj.gunLc.Clone
                        Else
                            Exit For
                        End If

                        For j = 0 To mbj.gwcolle(k).gunLc.Length - 1
                            ' Only the first step whose code equals 车间 gets the sub-steps, even if
                            ' the code repeats in the flow.
                            If gxcj = Tools.GetTxt(mbj.gwcolle(k).gunLc(j).e) Then

                                ReDim mbj.gwcolle(k).gunLc(j).subgongxu(liucheng.Length - 1)
                                For n = 0 To liucheng.Length - 1
                                    mbj.gwcolle(k).gunLc(j).subgongxu(n).e = liucheng(n)
                                Next
                                Exit For
                            End If

                        Next
                        Exit For
                    End If

                Next

            End If
        Next

        ' Material rows are read newest id first, so the first match per roll below is its most
        ' recent 版类.
        strSql = "select * from " & dbname & ".dbo.生产_下料表 A where 版号='" & Replace(banhao, "'", "''") & "' And (A.[State] =0 or A.[State] is null) order by id DESC"
        If (Not cmd Is Nothing) Then
            dt = g_Data.GetDataTable(cmd, strSql)
        Else
            dt = g_Data.GetDataTable(strSql)
        End If

        ' Each roll's cliao starts empty and takes 版类 from the first, that is newest, matching 下料
        ' row.
        For k = 0 To mbj.gwcolle.Length - 1
            mbj.gwcolle(k).cliao = ""
            For i = 0 To dt.Rows.Count - 1
                drow = dt.Rows(i)
                If mbj.gwcolle(k).xh = Tools.GetTxt(drow("序号")) Then
                    mbj.gwcolle(k).cliao = Tools.GetTxt(drow("版类"))
                    Exit For
                End If

            Next
        Next

        ' Rolls with no material row, or a blank 版类, default to "1".
        For k = 0 To mbj.gwcolle.Length - 1
            If Trim(Tools.GetTxt(mbj.gwcolle(k).cliao)) = "" Then
                mbj.gwcolle(k).cliao = "1"
            End If
        Next
        Return mbj

    End Function

    ''' <summary>
    ''' Returns the roll flow text for one 车间, preferring the row for the given roll 序号 and falling
    ''' back to any row for that 车间, or "" when neither exists. The flow table is read from the
    ''' database HasDBTable returns.
    ''' </summary>
    Function queryFileGw(ByVal banhao As String, ByVal cj As String, ByVal xh As String) As String
        Dim dbname = ClsCommon.getHistoryDBName(banhao)
        Dim BBNAME = ClsCommon.HasDBTable(dbname, "生产_流程")
        Dim lch As String
        Dim sql As String
        Dim dt As DataTable
        sql = "select * from " & BBNAME & ".dbo.生产_流程 where 类别='辊流程' and 版号='" & Replace(banhao, "'", "''") & "' and 车间='" & Replace(cj, "'", "''") & "' and 序号='" & Replace(xh, "'", "''") & "'"
        dt = g_Data.GetDataTable(sql)
        ' The fallback query drops the 序号 condition, so it may return another roll's or the
        ' plate-wide flow for that 车间.
        If dt.Rows.Count > 0 Then
            lch = Trim(dt.Rows(0)("流程"))
        Else
            sql = "select * from " & BBNAME & ".dbo.生产_流程 where 类别='辊流程' and 版号='" & Replace(banhao, "'", "''") & "' and 车间='" & Replace(cj, "'", "''") & "'"
            dt = g_Data.GetDataTable(sql)
            If dt.Rows.Count > 0 Then
                lch = Trim(dt.Rows(0)("流程"))
            Else
                lch = ""
            End If
        End If
        Return lch
    End Function

    ''' <summary>
    ''' Recomputes the roll-position summary of one plate and writes it to 生产_生产进度表. It runs
    ''' getGuninfo over three row sets: all active rolls, rolls without the rework flag, and rolls
    ''' with 返工标志 = 1. Handles cmd being Nothing by using g_Data's own connection.
    ''' </summary>
    Sub updateGunInfo(ByVal cmd As SqlClient.SqlCommand, ByVal banhao As String)
        Dim dt As DataTable
        Dim gunxh As String = ""
        Dim gwxx As String = ""
        Dim gworder As String = ""
        Dim gw As String = ""
        Dim gx As String = ""
        strSql = "select * from 生产_辊位置表 where (dbo.[生产_辊位置表].[State] =0 or dbo.[生产_辊位置表].[State] is null) and  版号='" & Replace(banhao, "'", "''") & "' order by 顺序"
        If (cmd Is Nothing) Then
            dt = g_Data.GetDataTable(strSql)
        Else
            dt = g_Data.GetDataTable(cmd, strSql)
        End If
        ' The first pass only yields gw and gx, the position and sub-position written to 辊位置 and
        ' 辊位置2; the literal "" passed for guninfo discards that text.
        getGuninfo(dt, "", gw, gx)

        strSql = "select * from 生产_辊位置表 where (dbo.[生产_辊位置表].[State] =0 or dbo.[生产_辊位置表].[State] is null) and  版号='" & Replace(banhao, "'", "''") & "' and (返工标志<>1 or 返工标志 is null) order by 顺序"
        If (cmd Is Nothing) Then
            dt = g_Data.GetDataTable(strSql)
        Else
            dt = g_Data.GetDataTable(cmd, strSql)
        End If
        ' The second pass builds gwxx from non-rework rolls only; its position outputs are
        ' discarded.
        getGuninfo(dt, gwxx, "", "")


        strSql = "select * from 生产_辊位置表 where (dbo.[生产_辊位置表].[State] =0 or dbo.[生产_辊位置表].[State] is null) and  版号='" & Replace(banhao, "'", "''") & "' and 返工标志=1 order by 顺序"
        If (cmd Is Nothing) Then
            dt = g_Data.GetDataTable(strSql)
        Else
            dt = g_Data.GetDataTable(cmd, strSql)
        End If
        ' The third pass builds gworder from rework rolls. dt stays the rework table, so the loop
        ' below lists their 序号 in 返工序号.
        getGuninfo(dt, gworder, "", "")

        For i As Integer = 0 To dt.Rows.Count - 1
            If gunxh = "" Then
                gunxh = Tools.GetTxt(dt.Rows(i)("序号"))
            Else
                gunxh = gunxh & "," & Tools.GetTxt(dt.Rows(i)("序号"))
            End If
        Next
        ' Example: gwxx "009:1,3" and gworder "0112:2" give 辊位信息 "009:1,3 返工:0112:2".
        If (gworder <> "") Then
            gwxx = gwxx & " 返工:" & gworder
        End If
        strSql = "update 生产_生产进度表 set 辊位信息='" & Replace(gwxx, "'", "''") & "' ,返工序号='" & Replace(gunxh, "'", "''") & "' where 版号='" & Replace(banhao, "'", "''") & "'  "
        If cmd Is Nothing Then
            g_Data.ExecuteNonQuery(strSql)
        Else
            g_Data.ExecuteNonQuery(cmd, strSql)
        End If

        ' 辊位置 and 辊位置2 are only written when some roll matched a known position. When gx is empty,
        ' 辊位置2 is cleared so a stale sub-position does not remain.
        If (gw <> "") Then
            If (gx <> "") Then
                strSql = "update 生产_生产进度表 set 辊位置='" & Replace(gw, "'", "''") & "',辊位置2='" & Replace(gx, "'", "''") & "'  where 版号='" & Replace(banhao, "'", "''") & "' "

            Else
                strSql = "update 生产_生产进度表 set 辊位置='" & Replace(gw, "'", "''") & "',辊位置2='' where 版号='" & Replace(banhao, "'", "''") & "' "

            End If
            If cmd Is Nothing Then
                g_Data.ExecuteNonQuery(strSql)
            Else
                g_Data.ExecuteNonQuery(cmd, strSql)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Groups roll numbers by position code, using two fixed code tables. g keys on 辊位置, except
    ''' that rows at "011" or "0121" key on 辊位置2. g2 keys on "辊位置:辊位置2", or on 辊位置 alone when 辊位置2
    ''' is empty. guninfo gets "code:numbers" pairs in g's table order, and gunwei and gungx come
    ''' from the first filled entry of g2.
    ''' </summary>
    Private Sub getGuninfo(ByVal dt As DataTable, ByRef guninfo As String, ByRef gunwei As String, ByRef gungx As String)
        ' Column 0 holds the fixed codes and column 1 collects comma-joined 序号. g has 17 codes and
        ' g2 has 19, and the remaining slots stay unfilled.
        Dim g(20, 2) As String
        Dim g2(30, 3) As String
        g(0, 0) = "009"
        g(1, 0) = "0116"
        g(2, 0) = "0111"
        g(3, 0) = "0112"
        g(4, 0) = "0113"
        g(5, 0) = "0114"
        g(6, 0) = "0115"
        g(7, 0) = "0117"
        g(8, 0) = "011"
        g(9, 0) = "01212"
        g(10, 0) = "01213"
        g(11, 0) = "01215"
        g(12, 0) = "013"
        g(13, 0) = "014"
        g(14, 0) = "0122"
        g(15, 0) = "015"
        g(16, 0) = "016"
        g2(0, 0) = "009"
        g2(1, 0) = "0116"
        g2(2, 0) = "011:0111"
        g2(3, 0) = "011:0112"
        g2(4, 0) = "011:0113"
        g2(5, 0) = "011:0114"
        g2(6, 0) = "011:0115"
        g2(7, 0) = "011:0117"
        g2(8, 0) = "0121:01212"
        g2(9, 0) = "0121:01213"
        g2(10, 0) = "0121:01215"
        g2(11, 0) = "013"
        g2(12, 0) = "014"
        g2(13, 0) = "0122:01221"
        g2(14, 0) = "0122:01223"
        g2(15, 0) = "015"
        g2(16, 0) = "016"
        g2(17, 0) = "017:0171"
        g2(18, 0) = "017:0172"


        Try


            For i = 0 To dt.Rows.Count - 1
                Dim click As Integer = 0

                Do While click <= 19
                    ' For rows at these two positions only 辊位置2 is compared with g, so a roll is
                    ' listed under its sub-position code there.
                    If dt.Rows(i)("辊位置") = "0121" Or dt.Rows(i)("辊位置") = "011" Then
                        If g(click, 0) = Tools.GetTxt(dt.Rows(i)("辊位置2")) Then

                            If g(click, 1) = "" Then
                                g(click, 1) = dt.Rows(i)("序号")
                            Else
                                g(click, 1) = g(click, 1) & "," & dt.Rows(i)("序号")

                            End If
                            Exit Do
                        End If
                    ElseIf g(click, 0) = dt.Rows(i)("辊位置") Then
                        If g(click, 1) = "" Then
                            g(click, 1) = dt.Rows(i)("序号")
                        Else
                            g(click, 1) = g(click, 1) & "," & dt.Rows(i)("序号")

                        End If
                        Exit Do
                    End If
                    click = click + 1
                Loop
                click = 0
                Dim gunwei2 As String
                Do While click <= 30
                    ' The g2 key is rebuilt for every slot but does not change inside the loop;
                    ' all 31 slots are scanned without an early exit.
                    If Tools.GetTxt(dt.Rows(i)("辊位置2")) <> "" Then
                        gunwei2 = Tools.GetTxt(dt.Rows(i)("辊位置")) & ":" & Tools.GetTxt(dt.Rows(i)("辊位置2"))
                    Else
                        gunwei2 = Tools.GetTxt(dt.Rows(i)("辊位置"))

                    End If
                    If g2(click, 0) = gunwei2 Then
                        If g2(click, 1) = "" Then
                            g2(click, 1) = dt.Rows(i)("序号")
                        Else
                            g2(click, 1) = g2(click, 1) & "," & dt.Rows(i)("序号")
                        End If
                    End If
                    click = click + 1
                Loop

            Next
            ' Example: rows (1,"009"), (2,"011" with 辊位置2 "0112"), (3,"009") give g "009" = "1,3"
            ' and "0112" = "2". guninfo becomes "009:1,3,0112:2".
            For i = 0 To 19
                If g(i, 1) <> "" Then
                    If gunwei = "" Then
                        If g(i, 1) = "0121" Then

                        End If
                        gunwei = g(i, 0)
                    End If
                    If guninfo = "" Then
                        guninfo = g(i, 0) & ":" & g(i, 1)
                    Else
                        guninfo = guninfo & "," & g(i, 0) & ":" & g(i, 1)
                    End If
                End If
            Next

            ' gunwei set by the loop above is discarded here. The reported position comes from the
            ' first g2 slot with any rolls, in table order, so in the example it is "009".
            Dim gw As String = ""
            gunwei = ""
            For i = 0 To 30
                If g2(i, 1) <> "" Then
                    gw = g2(i, 0)
                    Exit For
                End If
            Next
            Dim t() As String

            ' A key without ":" sets only gunwei and leaves gungx as passed in, which is "" from
            ' updateGunInfo.
            t = gw.Split(":")
            If t.Length > 0 Then
                gunwei = t(0)
            End If
            If t.Length > 1 Then
                gungx = t(1)
            End If
        Catch ex As Exception
            gunwei = ""
            gungx = ""
        End Try

    End Sub


    ''' <summary>
    ''' 更新铜铬厚度
    ''' </summary>
    Sub updateThick(ByVal cmd As SqlClient.SqlCommand, ByVal banhao As String, ByVal tongHD As Double, ByVal geHD As Double, ByVal xh As String, ByVal llcc As String, ByVal chcc As String)
        ' Sets copper and chrome thickness and the two sizes on the listed rolls. xh "1,3" becomes
        ' the condition ( 序号='1' or 序号='3' ); llcc and chcc are passed through Tools.GetNum.
        Dim xhs() As String = Split(xh, ",")
        Dim sqlWhr As String = ""
        sqlWhr = " ( "
        For i As Integer = 0 To xhs.Length - 1
            If (i = 0) Then
                sqlWhr = sqlWhr & " 序号='" & Replace(xhs(i), "'", "''") & "' "
            Else
                sqlWhr = sqlWhr & " or 序号='" & Replace(xhs(i), "'", "''") & "' "
            End If
        Next
        sqlWhr = sqlWhr & " ) "
        strSql = "update 生产_辊位置表 set 铜厚度=" & tongHD & ",铬厚度=" & geHD & " ,理论尺寸=" & Tools.GetNum(llcc) & " ,成活尺寸=" & Tools.GetNum(chcc) & " where 版号='" & Replace(banhao, "'", "''") & "' and  " & sqlWhr & " "
        g_Data.ExecuteNonQuery(cmd, strSql)
    End Sub
    ''' <summary>
    ''' Sets copper and chrome thickness on the listed rolls of the plate.
    ''' </summary>
    Sub updateThd(ByVal cmd As SqlClient.SqlCommand, ByVal banhao As String, ByVal tongHD As Double, ByVal geHD As Double, ByVal xh As String)
        Dim xhs() As String = Split(xh, ",")
        Dim sqlWhr As String = ""
        ' A blank xh adds no 序号 condition, so every roll row of the plate is updated.
        If Trim(xh) <> "" Then
            sqlWhr = " and ( "
            For i As Integer = 0 To xhs.Length - 1
                If (i = 0) Then
                    sqlWhr = sqlWhr & " 序号='" & Replace(xhs(i), "'", "''") & "' "
                Else
                    sqlWhr = sqlWhr & " or 序号='" & Replace(xhs(i), "'", "''") & "' "
                End If
            Next
            sqlWhr = sqlWhr & " ) "
        End If

        strSql = "update 生产_辊位置表 set 铜厚度=" & tongHD & ",铬厚度=" & geHD & " where 版号='" & Replace(banhao, "'", "''") & "' " & sqlWhr & " "
        g_Data.ExecuteNonQuery(cmd, strSql)
    End Sub
    ''' <summary>
    ''' Stores the plate's default thickness in 设置_铜厚度, inserting a row when the update call returns
    ''' False.
    ''' </summary>
    Sub updateThd2(ByVal cmd As SqlClient.SqlCommand, ByVal banhao As String, ByVal tongHD As Double, ByVal geHD As Double)

        strSql = "update 设置_铜厚度 set 铜厚度=" & tongHD & ",铬厚度=" & geHD & " where 版号='" & Replace(banhao, "'", "''") & "' "
        If Not g_Data.ExecuteNonQuery(cmd, strSql) Then
            strSql = "insert into 设置_铜厚度(铜厚度,铬厚度,版号)values('" & tongHD & "','" & geHD & "','" & Replace(banhao, "'", "''") & "')"
            g_Data.ExecuteNonQuery(cmd, strSql)
        End If
    End Sub

    ''' <summary>
    ''' Marks the plate as needing laser engraving in both product tables when any active roll has
    ''' 电雕工艺 2, 3 or 4. It records their 序号 as a comma list and their count.
    ''' </summary>
    Sub updateJigangInfo(ByVal cmd As SqlClient.SqlCommand, ByVal banhao As String)
        Dim dt As DataTable
        Dim i As Integer

        Dim guinxinxi As String = ""
        strSql = "select * from 生产_辊位置表 where (dbo.[生产_辊位置表].[State] =0 or dbo.[生产_辊位置表].[State] is null) and  版号='" & Replace(banhao, "'", "''") & "' and  电雕工艺 in ('2','3','4') "

        dt = g_Data.GetDataTable(cmd, strSql)
        For i = 0 To dt.Rows.Count - 1
            If guinxinxi = "" Then
                guinxinxi = Tools.GetTxt(dt.Rows(i)("序号"))
            Else
                guinxinxi = guinxinxi & "," & Tools.GetTxt(dt.Rows(i)("序号"))
            End If
        Next
        i = dt.Rows.Count
        ' With no matching rolls nothing is written, so earlier 是否过光雕 and 激光序号 values remain.
        If i <> 0 Then
            strSql = "update 生产_产品资料主表 set 是否过光雕=1, 激光序号='" & Replace(guinxinxi, "'", "''") & "',激光支数=" & i & " where 版号='" & Replace(banhao, "'", "''") & "' "
            g_Data.ExecuteNonQuery(cmd, strSql)
            strSql = "update 生产_产品资料表 set 是否过光雕=1, 激光序号='" & Replace(guinxinxi, "'", "''") & "',激光支数=" & i & " where 版号='" & Replace(banhao, "'", "''") & "' "
            g_Data.ExecuteNonQuery(cmd, strSql)
        End If
    End Sub


    ''' <summary>
    ''' Checks the given roll numbers against the plate's active rolls: it returns 1 when all are
    ''' found, -1 when only some are, and 0 when none are.
    ''' </summary>
    Function validXhExistent(ByVal banhao As String, ByVal xh As String) As Integer
        Dim existent As Boolean = True
        ' ";" and "," are treated alike, so "1;2,3" is checked as three numbers.
        xh = xh.Replace(";", ",")
        Dim xhArr() As String
        Dim gwCol As ClsBan.GunWei
        xhArr = Split(xh, ",")
        gwCol = querygw(banhao, "", "", Nothing)
        Dim tmpbool As Boolean
        Dim anyFound As Boolean
        For i = 0 To xhArr.Length - 1
            tmpbool = False

            If Not gwCol.gwcolle Is Nothing Then
                For j = 0 To gwCol.gwcolle.Length - 1
                    If xhArr(i) = gwCol.gwcolle(j).xh Then
                        tmpbool = True
                        Exit For
                    End If
                Next
            End If
            ' existent stays True only if every number matched, and anyFound becomes True once any
            ' number matched.
            existent = existent And tmpbool
            anyFound = anyFound Or tmpbool
        Next
        If existent Then
            Return 1
        ElseIf anyFound Then
            Return -1
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Builds roll rows from the summary strings and inserts them through creatGw(cmd, x).
    ''' Numbering is continuous: 顺序 is the running index over all rolls, and every roll gets the
    ''' same position gw and creation time.
    ''' </summary>
    Sub creatGw(ByVal cmd As SqlClient.SqlCommand, ByVal banhao As String, ByVal zhshu As Double, ByVal xh As String, ByVal yanse As String, ByVal llcc As String, ByVal chcc As String, ByVal gw As String, ByVal diaokeshendu As String, ByVal creatTime As Date)
        Dim a() As String
        Dim x As Integer
        Dim i As Integer
        Dim j As Integer
        Dim xh2() As String
        Dim tmpbj As ClsBan.GunWei
        Dim ddks2() As String = Nothing
        Dim ddks() As String
        Dim yanse2() As String
        Dim lcc() As String
        Dim ccc() As String
        ' ReDim with zhshu gives zhshu + 1 slots, and count = zhshu below limits how many are
        ' inserted.
        ReDim tmpbj.gwcolle(zhshu)
        xh = xh.Replace("，", ",")
        xh = xh.Replace("；", ";")
        yanse = yanse.Replace("，", ",")
        diaokeshendu = diaokeshendu.Replace("，", ",")
        a = Split(xh, ",")
        yanse2 = Split(yanse, ",")
        ddks = Split(diaokeshendu, ",")
        lcc = Split(llcc, ",")
        ccc = Split(chcc, ",")
        ' With no depth text, ddks holds one more empty entry than there are colours, so every
        ' group finds an entry.
        If diaokeshendu = "" Then
            ReDim ddks(yanse2.Length)
            For k = 0 To ddks.Length - 1
                ddks(k) = ""
            Next
        End If

        tmpbj.banhao = banhao
        tmpbj.count = zhshu
        x = 0
        Dim h As Integer = 0

        ' Example: xh "1;2,3", yanse "A,B", llcc "100,100,120" give rolls 1 (A, 顺序 0, 100), 2 (A,
        ' 顺序 1, 100) and 3 (B, 顺序 2, 120).
        For i = 0 To a.Length - 1
            xh2 = Split(a(i), ";")
            ' When there are more roll groups than depth groups, ddks2 keeps the previous group's
            ' depths.
            If ddks.Length - 1 >= i Then
                ddks2 = Split(ddks(i), ";")

            End If
            For j = 0 To xh2.Length - 1
                If Trim(xh2(j)) <> "" Then
                    tmpbj.gwcolle(x).xh = xh2(j)
                    tmpbj.gwcolle(x).yanse = yanse2(i)
                    tmpbj.gwcolle(x).sx = x
                    tmpbj.gwcolle(x).d = gw
                    tmpbj.gwcolle(x).creatTime = creatTime
                    If ddks2.Length - 1 >= j Then
                        tmpbj.gwcolle(x).diaokeshendu = ddks2(j)
                    Else
                        tmpbj.gwcolle(x).diaokeshendu = ""
                    End If

                    ' h counts every split position, blank ones included, while x counts only
                    ' written rolls. Sizes are therefore matched to positions in the 序号 text, not
                    ' to roll order.
                    If lcc.Length - 1 >= h Then
                        tmpbj.gwcolle(x).llcc = Tools.GetNum(lcc(h))
                        tmpbj.gwcolle(x).chcc = Tools.GetNum(ccc(h))
                    Else
                        tmpbj.gwcolle(x).llcc = 0
                        tmpbj.gwcolle(x).chcc = 0
                    End If
                    x = x + 1
                End If
                h = h + 1

            Next
        Next

        creatGw(cmd, tmpbj)

    End Sub

    ''' <summary>
    ''' Inserts one 生产_辊位置表 row for each of the first x.count rolls, with 优先级 0. Tools' compose
    ''' buffer is reset for each row so no field leaks into the next insert.
    ''' </summary>
    Sub creatGw(ByVal cmd As SqlClient.SqlCommand, ByVal x As ClsBan.GunWei)
        For i As Integer = 0 To x.count - 1
            Tools.InitcomposeStr()
            Tools.SetTxtValue("版号", x.banhao)
            Tools.SetTxtValue("序号", x.gwcolle(i).xh)
            Tools.SetTxtValue("颜色", x.gwcolle(i).yanse)
            Tools.SetNumValue("理论尺寸", x.gwcolle(i).llcc)
            Tools.SetNumValue("成活尺寸", x.gwcolle(i).chcc)
            ' 顺序 is set through SetTxtValue here, unlike the numeric sizes above.
            Tools.SetTxtValue("顺序", x.gwcolle(i).sx)
            Tools.SetTxtValue("电雕工艺", Tools.GetTxt(x.gwcolle(i).ddgy))
            Tools.SetTxtValue("辊位置", x.gwcolle(i).d)
            Tools.SetTxtValue("雕刻深度", x.gwcolle(i).diaokeshendu)
            Tools.SetTxtValue("创建时间", x.gwcolle(i).creatTime)
            Tools.SetTxtValue("优先级", 0)
            strSql = Tools.ComposetoStr("insert", "生产_辊位置表", "")
            g_Data.ExecuteNonQuery(cmd, strSql)
        Next
    End Sub

    ''' <summary>
    ''' Same as the other string-based creatGw, but also takes 电雕工艺 per colour group from the
    ''' ","-separated ddgy.
    ''' </summary>
    Sub creatGw(ByVal cmd As SqlClient.SqlCommand, ByVal banhao As String, ByVal zhshu As Double, ByVal xh As String, ByVal yanse As String, ByVal ddgy As String, ByVal llcc As String, ByVal chcc As String, ByVal gw As String, ByVal diaokeshendu As String, ByVal creatTime As Date)
        Dim a() As String
        Dim x As Integer
        Dim i As Integer
        Dim j As Integer
        Dim xh2() As String
        Dim tmpbj As ClsBan.GunWei
        Dim ddks2() As String = Nothing
        Dim ddks() As String
        Dim yanse2() As String
        Dim lcc() As String
        Dim ccc() As String
        Dim ddgy2() As String
        ReDim tmpbj.gwcolle(zhshu)
        xh = xh.Replace("，", ",")
        xh = xh.Replace("；", ";")
        yanse = yanse.Replace("，", ",")
        diaokeshendu = diaokeshendu.Replace("，", ",")
        a = Split(xh, ",")
        yanse2 = Split(yanse, ",")
        ddks = Split(diaokeshendu, ",")
        lcc = Split(llcc, ",")
        ccc = Split(chcc, ",")
        ddgy2 = Split(ddgy, ",")
        ' Pads ddgy2 to at least one entry per group, so ddgy2(i) exists even when fewer processes
        ' than groups are given; padded entries reach the insert through Tools.GetTxt.
        ReDim Preserve ddgy2(a.Length)
        If diaokeshendu = "" Then
            ReDim ddks(yanse2.Length)
            For k = 0 To ddks.Length - 1
                ddks(k) = ""
            Next
        End If

        tmpbj.banhao = banhao
        tmpbj.count = zhshu
        x = 0
        Dim h As Integer = 0

        For i = 0 To a.Length - 1
            xh2 = Split(a(i), ";")
            If ddks.Length - 1 >= i Then
                ddks2 = Split(ddks(i), ";")

            End If
            For j = 0 To xh2.Length - 1
                If Trim(xh2(j)) <> "" Then
                    tmpbj.gwcolle(x).xh = xh2(j)
                    tmpbj.gwcolle(x).yanse = yanse2(i)
                    tmpbj.gwcolle(x).ddgy = ddgy2(i)
                    tmpbj.gwcolle(x).sx = x
                    tmpbj.gwcolle(x).d = gw
                    tmpbj.gwcolle(x).creatTime = creatTime
                    If ddks2.Length - 1 >= j Then
                        tmpbj.gwcolle(x).diaokeshendu = ddks2(j)
                    Else
                        tmpbj.gwcolle(x).diaokeshendu = ""
                    End If

                    If lcc.Length - 1 >= h Then
                        tmpbj.gwcolle(x).llcc = Tools.GetNum(lcc(h))
                        tmpbj.gwcolle(x).chcc = Tools.GetNum(ccc(h))
                    Else
                        tmpbj.gwcolle(x).llcc = 0
                        tmpbj.gwcolle(x).chcc = 0
                    End If
                    x = x + 1
                End If
                h = h + 1

            Next
        Next

        creatGw(cmd, tmpbj)

    End Sub
    ''' <summary>
    ''' Builds rolls with one fixed 顺序 sx for all of them. Depth is taken per colour group, not per
    ''' roll, and no sizes are set.
    ''' </summary>
    Sub creatGw(ByVal cmd As SqlClient.SqlCommand, ByVal banhao As String, ByVal zhshu As Double, ByVal xh As String, ByVal yanse As String, ByVal gw As String, ByVal sx As Int32, ByVal diaokeshendu As String, ByVal creatTime As Date)
        Dim a() As String
        Dim x As Integer
        Dim i As Integer
        Dim j As Integer
        Dim xh2() As String
        Dim tmpbj As ClsBan.GunWei
        Dim ddks() As String
        Dim yanse2() As String

        ReDim tmpbj.gwcolle(zhshu)
        xh = xh.Replace("，", ",")
        xh = xh.Replace("；", ";")
        yanse = yanse.Replace("，", ",")
        diaokeshendu = diaokeshendu.Replace("，", ",")
        a = Split(xh, ",")
        yanse2 = Split(yanse, ",")
        ddks = Split(diaokeshendu, ",")
        If diaokeshendu = "" Then
            ReDim ddks(yanse2.Length)
            For k = 0 To ddks.Length - 1
                ddks(k) = ""
            Next
        End If

        tmpbj.banhao = banhao
        tmpbj.count = zhshu
        x = 0
        For i = 0 To a.Length - 1
            xh2 = Split(a(i), ";")
            For j = 0 To xh2.Length - 1
                If Trim(xh2(j)) <> "" Then
                    tmpbj.gwcolle(x).xh = xh2(j)
                    tmpbj.gwcolle(x).yanse = yanse2(i)
                    tmpbj.gwcolle(x).sx = sx
                    tmpbj.gwcolle(x).d = gw
                    tmpbj.gwcolle(x).creatTime = creatTime
                    tmpbj.gwcolle(x).diaokeshendu = ddks(i)
                    x = x + 1
                End If
            Next
        Next

        creatGw(cmd, tmpbj)

    End Sub
    ''' <summary>
    ''' Adds one roll number xh of colour yanse to the plate. It appends the number to that colour's
    ''' group in the summary, or adds a new group, then writes both product tables with 支数 raised by
    ''' one. It then inserts the roll at position "009" and renumbers 顺序 by group.
    ''' </summary>
    Sub creatGw(ByVal cmd As SqlClient.SqlCommand, ByVal banhao As String, ByVal yanse As String, ByVal xh As String)
        Dim i As Integer
        Dim gunsx As Integer
        Dim yanseList As String = ""
        Dim xhList As String = ""
        Dim yscol As ClsBan.GunWei
        Dim found As Boolean = False
        yscol = querygw(banhao, "", "", cmd)
        ' The first group with this colour gets xh appended after ";", or set when the group was
        ' empty.
        For i = 0 To yscol.yanseColle.Length - 1
            If yanse = yscol.yanseColle(i).a Then
                If yscol.yanseColle(i).xh <> "" Then
                    yscol.yanseColle(i).xh = yscol.yanseColle(i).xh & ";" & Trim(xh)
                    found = True
                    Exit For
                Else
                    yscol.yanseColle(i).xh = Trim(xh)
                    found = True
                    Exit For
                End If

            End If
        Next
        ' When no group matched, the loop leaves i equal to yanseColle.Length. The ReDim Preserve
        ' adds a slot at that index, which is then filled with the new colour.
        If Not found Then
            If Trim(xh) <> "" Then
                ReDim Preserve yscol.yanseColle(yscol.yanseColle.Length)
            End If

            yscol.yanseColle(i).a = yanse
            yscol.yanseColle(i).xh = xh
        End If

        For i = 0 To yscol.yanseColle.Length - 1
            If yanseList <> "" Then
                yanseList = yanseList & "," & yscol.yanseColle(i).a
                xhList = xhList & "," & yscol.yanseColle(i).xh
            Else
                yanseList = yscol.yanseColle(i).a
                xhList = yscol.yanseColle(i).xh
            End If
        Next
        ' count is the number of active roll rows before the insert, so 支数 becomes that plus one;
        ' with no rolls, count is 0 and 支数 becomes 1.
        strSql = "update 生产_产品资料表 set 支数=" & yscol.count + 1 & ",序号='" & Replace(xhList, "'", "''") & "' ,颜色='" & Replace(yanseList, "'", "''") & "' where 版号='" & Replace(banhao, "'", "''") & "' "
        g_Data.ExecuteNonQuery(cmd, strSql)
        strSql = "update 生产_产品资料主表 set 支数=" & yscol.count + 1 & ",序号='" & Replace(xhList, "'", "''") & "' ,颜色='" & Replace(yanseList, "'", "''") & "' where 版号='" & Replace(banhao, "'", "''") & "' "
        g_Data.ExecuteNonQuery(cmd, strSql)
        ' The new roll takes the 顺序 of the last existing roll of the same colour. If that is 0 or
        ' the colour is new, it takes the last roll's 顺序; reSortGunsx then replaces it anyway.
        If Not yscol.gwcolle Is Nothing Then
            For i = 0 To yscol.gwcolle.Length - 1
                If yscol.gwcolle(i).yanse = yanse Then
                    gunsx = yscol.gwcolle(i).sx
                End If
            Next
            If gunsx = 0 Then
                If yscol.gwcolle.Length = 0 Then
                    gunsx = 0
                Else
                    gunsx = yscol.gwcolle(yscol.gwcolle.Length - 1).sx
                End If
            End If
        End If
        creatGw(cmd, banhao, 1, xh, yanse, "009", gunsx, "", ClsCommon.GetServerTime)
        reSortGunsx(cmd, banhao)
    End Sub

    ''' <summary>
    ''' Sets 顺序 on every roll row to the index of its colour group in the main table's 颜色 string.
    ''' Example: 颜色 "A,B" gives all A rolls 0 and all B rolls 1. Rolls of one colour share a value,
    ''' and rows are matched by colour, not by 序号.
    ''' </summary>
    Sub reSortGunsx(ByVal cmd As SqlClient.SqlCommand, ByVal banhao As String)
        Dim yscolle As ClsBan.GunWei
        Dim i As Integer
        yscolle = querygw(banhao, "", "", cmd)
        For i = 0 To yscolle.yanseColle.Length - 1
            g_Data.ExecuteNonQuery(cmd, "update 生产_辊位置表 set 顺序=" & i & " where 版号='" & Replace(banhao, "'", "''") & "' and 颜色='" & Replace(yscolle.yanseColle(i).a, "'", "''") & "' ")
        Next

    End Sub

    ''' <summary>
    ''' Deletes every roll row of the plate, inactive ones included, then refreshes the progress
    ''' summary. cmd may be Nothing, and both steps then use g_Data's own connection.
    ''' </summary>
    Sub delGw(ByVal banhao As String, Optional ByVal cmd As SqlClient.SqlCommand = Nothing)
        strSql = "delete from 生产_辊位置表 where 版号='" & Replace(banhao, "'", "''") & "' "
        If cmd Is Nothing Then
            g_Data.ExecuteNonQuery(strSql)
        Else
            g_Data.ExecuteNonQuery(cmd, strSql)
        End If
        updateGunInfo(cmd, banhao)
    End Sub
    ''' <summary>
    ''' Removes one roll: it drops xh from its colour group, writes the summary strings with 支数
    ''' lowered by one, deletes the row, then renumbers 顺序 and refreshes the progress summary.
    ''' </summary>
    Sub delGw(ByVal cmd As SqlClient.SqlCommand, ByVal banhao As String, ByVal xh As String)
        Dim yscolle As ClsBan.GunWei
        yscolle = querygw(banhao, "", "", cmd)
        For i = 0 To yscolle.yanseColle.Length - 1
            ' Groups with banshu 0 keep their xh text unchanged; other groups are rebuilt without
            ' every occurrence of xh.
            If yscolle.yanseColle(i).banshu > 0 Then
                Dim xhs() As String
                xhs = Split(yscolle.yanseColle(i).xh, ";")
                Dim newxh As String = ""
                For j = 0 To xhs.Length - 1
                    If xhs(j) = xh Then
                        yscolle.yanseColle(i).banshu = yscolle.yanseColle(i).banshu - 1
                    Else
                        If newxh <> "" Then
                            newxh = newxh & ";" & xhs(j)
                        Else
                            newxh = xhs(j)
                        End If
                    End If
                Next
                ' A group left with no roll numbers is kept, so its colour stays in 颜色 with an
                ' empty 序号 entry and still takes a group index.
                yscolle.yanseColle(i).xh = newxh
            End If
        Next
        Dim sx As String = ""
        Dim ys As String = ""
        For i = 0 To yscolle.yanseColle.Length - 1
            If ys = "" Then
                ys = yscolle.yanseColle(i).a
                sx = yscolle.yanseColle(i).xh
            Else
                ys = ys & "," & yscolle.yanseColle(i).a
                sx = sx & "," & yscolle.yanseColle(i).xh
            End If
        Next

        strSql = "update 生产_产品资料表 set 支数=" & yscolle.count - 1 & ", 序号='" & Replace(sx, "'", "''") & "' ,颜色='" & Replace(ys, "'", "''") & "' where 版号='" & Replace(banhao, "'", "''") & "' "
        g_Data.ExecuteNonQuery(cmd, strSql)
        strSql = "update 生产_产品资料主表 set 支数=" & yscolle.count - 1 & ", 序号='" & Replace(sx, "'", "''") & "' ,颜色='" & Replace(ys, "'", "''") & "' where 版号='" & Replace(banhao, "'", "''") & "' "
        g_Data.ExecuteNonQuery(cmd, strSql)
        ' The delete comes after the summary write, and reSortGunsx then reads group order from
        ' the updated main table.
        strSql = "delete from 生产_辊位置表 where 版号='" & Replace(banhao, "'", "''") & "' and 序号='" & Replace(xh, "'", "''") & "' "
        g_Data.ExecuteNonQuery(cmd, strSql)
        reSortGunsx(cmd, banhao)
        updateGunInfo(cmd, banhao)
    End Sub
    ''' <summary>
    ''' Swaps the colour group containing roll xh with the group before it, then writes the new
    ''' order to both product tables and renumbers 顺序. Only the colour and 序号 text move; the roll
    ''' rows themselves are not touched until reSortGunsx.
    ''' </summary>
    Sub moveupXh(ByVal cmd As SqlClient.SqlCommand, ByVal banhao As String, ByVal xh As String)
        Dim yanseCol As ClsBan.GunWei
        Dim finded As Boolean
        Dim gunxh As String
        Dim gunyanse As String
        yanseCol = querygw(banhao, "", "", cmd)
        finded = False
        For i = 0 To yanseCol.yanseColle.Length - 1
            If finded = True Then
                Exit For
            End If
            If yanseCol.yanseColle(i).xh <> "" Then
                Dim xhs() As String = yanseCol.yanseColle(i).xh.Split(";")
                For j = 0 To xhs.Length - 1
                    If xhs(j) = xh Then
                        ' When xh is in the first group nothing is swapped, but the strings are
                        ' still rewritten in the same order.
                        If i <> 0 Then
                            Dim tempyanse As String = yanseCol.yanseColle(i - 1).a
                            Dim tempxh As String = yanseCol.yanseColle(i - 1).xh
                            yanseCol.yanseColle(i - 1).a = yanseCol.yanseColle(i).a
                            yanseCol.yanseColle(i - 1).xh = yanseCol.yanseColle(i).xh
                            yanseCol.yanseColle(i).a = tempyanse
                            yanseCol.yanseColle(i).xh = tempxh
                            finded = True
                            Exit For
                        End If

                    End If
                Next

            End If
        Next
        gunxh = ""
        gunyanse = ""
        ' Groups are rejoined with "," in their new order; each group's ";"-list is kept as it
        ' was.
        For i = 0 To yanseCol.yanseColle.Length - 1
            If i <> 0 Then
                gunxh = gunxh & ","
                gunyanse = gunyanse & ","
            End If
            gunxh = gunxh & yanseCol.yanseColle(i).xh
            gunyanse = gunyanse & yanseCol.yanseColle(i).a

        Next
        ' The product tables must be written before reSortGunsx, because it takes group order from
        ' the main table through querygw.
        g_Data.ExecuteNonQuery(cmd, "update 生产_产品资料表 set 序号='" & Replace(gunxh, "'", "''") & "' ,颜色='" & Replace(gunyanse, "'", "''") & "' where 版号='" & Replace(banhao, "'", "''") & "' ")
        g_Data.ExecuteNonQuery(cmd, "update 生产_产品资料主表 set 序号='" & Replace(gunxh, "'", "''") & "' ,颜色='" & Replace(gunyanse, "'", "''") & "' where 版号='" & Replace(banhao, "'", "''") & "' ")
        reSortGunsx(cmd, banhao)
    End Sub
    ''' <summary>
    ''' Mirror of moveupXh: swaps the group containing xh with the next group, leaving the last
    ''' group in place.
    ''' </summary>
    Sub movedownXh(ByVal cmd As SqlClient.SqlCommand, ByVal banhao As String, ByVal xh As String)

        Dim yanseCol As ClsBan.GunWei
        Dim finded As Boolean
        Dim gunxh As String
        Dim gunyanse As String
        yanseCol = querygw(banhao, "", "", cmd)
        finded = False
        For i = 0 To yanseCol.yanseColle.Length - 1
            If finded = True Then
                Exit For
            End If
            If yanseCol.yanseColle(i).xh <> "" Then
                Dim xhs() As String = yanseCol.yanseColle(i).xh.Split(";")
                For j = 0 To xhs.Length - 1
                    If xhs(j) = xh Then
                        If i <> yanseCol.yanseColle.Length - 1 Then
                            Dim tempyanse As String = yanseCol.yanseColle(i + 1).a
                            Dim tempxh As String = yanseCol.yanseColle(i + 1).xh
                            yanseCol.yanseColle(i + 1).a = yanseCol.yanseColle(i).a
                            yanseCol.yanseColle(i + 1).xh = yanseCol.yanseColle(i).xh
                            yanseCol.yanseColle(i).a = tempyanse
                            yanseCol.yanseColle(i).xh = tempxh
                            finded = True
                            Exit For
                        End If

                    End If
                Next

            End If
        Next
        gunxh = ""
        gunyanse = ""
        For i = 0 To yanseCol.yanseColle.Length - 1
            If i <> 0 Then
                gunxh = gunxh & ","
                gunyanse = gunyanse & ","
            End If
            gunxh = gunxh & yanseCol.yanseColle(i).xh
            gunyanse = gunyanse & yanseCol.yanseColle(i).a

        Next
        g_Data.ExecuteNonQuery(cmd, "update 生产_产品资料表 set 序号='" & Replace(gunxh, "'", "''") & "' ,颜色='" & Replace(gunyanse, "'", "''") & "' where 版号='" & Replace(banhao, "'", "''") & "' ")
        g_Data.ExecuteNonQuery(cmd, "update 生产_产品资料主表 set 序号='" & Replace(gunxh, "'", "''") & "' ,颜色='" & Replace(gunyanse, "'", "''") & "' where 版号='" & Replace(banhao, "'", "''") & "' ")
        reSortGunsx(cmd, banhao)
    End Sub

    ''' <summary>
    ''' Returns the plate-flow template for a plate type: first the 片流程 row keyed by the base key
    ''' with banlei appended, otherwise the row for the base key alone, otherwise "".
    ''' </summary>
    Function getPlc(ByVal banlei As String, ByVal guilei As String) As String
        Dim dt As DataTable
        Dim lch As String = ""
        dt = g_Data.GetDataTable("select * from 生产_流程 where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  类别='片流程' and 版号='基本流程,," & Replace(banlei, "'", "''") & "'")
        If dt.Rows.Count > 0 Then
            lch = dt.Rows(0)("流程")
        Else
            dt = g_Data.GetDataTable("select * from 生产_流程 where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  类别='片流程' and 版号='基本流程'")
            If dt.Rows.Count > 0 Then
                lch = dt.Rows(0)("流程")
            End If

        End If

        Return lch
    End Function

    ''' <summary>
    ''' Returns the roll-flow template for one 车间, with the same fallback from the banlei-specific
    ''' key to the base key as getPlc.
    ''' </summary>
    Function getGlc(ByVal banlei As String, ByVal guilei As String, ByVal cj As String) As String
        Dim dt As DataTable
        Dim lch As String = ""
        dt = g_Data.GetDataTable("select * from 生产_流程 where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  车间='" & Replace(cj, "'", "''") & "' and 类别='辊流程' and 版号='基本流程,," & Replace(banlei, "'", "''") & "'")
        If dt.Rows.Count > 0 Then
            lch = dt.Rows(0)("流程")
        Else
            dt = g_Data.GetDataTable("select * from 生产_流程 where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  车间='" & Replace(cj, "'", "''") & "' and 类别='辊流程' and 版号='基本流程'")
            If dt.Rows.Count > 0 Then
                lch = dt.Rows(0)("流程")
            End If

        End If

        Return lch
    End Function

    ''' <summary>
    ''' Updates the plate's current positions in 生产_生产进度表. A non-empty pianwei sets 片位置 and clears
    ''' 片下工序 and 片难干; a non-empty gunwei sets 辊位置 and 辊位置2.
    ''' </summary>
    Sub changePianGun(ByVal cmd As SqlClient.SqlCommand, ByVal banhao As String, ByVal pianwei As String, ByVal gunwei As String, ByVal subGunwei As String)

        Tools.InitcomposeStr()
        If pianwei <> "" Then

            Tools.SetTxtValue("片位置", pianwei)
            Tools.SetTxtValue("片下工序", "")
            Tools.SetTxtValue("片难干", "0")
        End If

        If gunwei <> "" Then
            Tools.SetTxtValue("辊位置", gunwei)
            Tools.SetTxtValue("辊位置2", Tools.GetTxt(subGunwei))
        End If
        strSql = Tools.ComposetoStr("update", "生产_生产进度表", "版号='" & Replace(banhao, "'", "''") & "'")
        g_Data.ExecuteNonQuery(cmd, strSql)
    End Sub

    ''' <summary>
    ''' Moves every roll of the plate that is at position gunwei to nextgw, clearing 辊下工序 and 辊难干.
    ''' The progress summary is refreshed afterwards.
    ''' </summary>
    Sub changeGw(ByVal cmd As SqlClient.SqlCommand, ByVal banhao As String, ByVal gunwei As String, ByVal nextgw As String)
        ' Moving to "013" splits rolls by 电雕工艺: values 4, 1, empty or null go to "013", and 2 or 3
        ' go to "014".
        If (nextgw = "013") Then
            strSql = "update 生产_辊位置表 set 辊位置='013',辊下工序='',辊难干=0 where 版号='" & Replace(banhao, "'", "''") & "' and 辊位置='" & Replace(gunwei, "'", "''") & "' and (电雕工艺='4' or 电雕工艺='' or 电雕工艺 is null or 电雕工艺='1')  "
            g_Data.ExecuteNonQuery(cmd, strSql)
            strSql = "update 生产_辊位置表 set 辊位置='014',辊下工序='',辊难干=0 where 版号='" & Replace(banhao, "'", "''") & "' and 辊位置='" & Replace(gunwei, "'", "''") & "' and ( 电雕工艺='2' or 电雕工艺='3' )   "
            g_Data.ExecuteNonQuery(cmd, strSql)
        Else
            strSql = "update 生产_辊位置表 set 辊位置='" & Replace(nextgw, "'", "''") & "',辊下工序='',辊难干=0 where 版号='" & Replace(banhao, "'", "''") & "' and 辊位置='" & Replace(gunwei, "'", "''") & "'   "
            g_Data.ExecuteNonQuery(cmd, strSql)
        End If

        updateGunInfo(cmd, banhao)
    End Sub

    ''' <summary>
    ''' Moves one roll to gunwei and sub-position gongxu. It clears 辊下工序, 辊难干 and both 下发设备 fields,
    ''' then refreshes the progress summary.
    ''' </summary>
    Sub changeGw(ByVal cmd As SqlClient.SqlCommand, ByVal banhao As String, ByVal xh As String, ByVal gunwei As String, ByVal gongxu As String)
        strSql = "update 生产_辊位置表 set 辊位置='" & Replace(gunwei, "'", "''") & "' ,辊位置2='" & Replace(Tools.GetTxt(gongxu), "'", "''") & "',辊下工序='',辊难干=0,理论下发设备='',实际下发设备='' where 版号='" & Replace(banhao, "'", "''") & "' and 序号='" & Replace(xh, "'", "''") & "'   "
        g_Data.ExecuteNonQuery(cmd, strSql)
        updateGunInfo(cmd, banhao)
    End Sub
    ''' <summary>
    ''' Same update as changeGw for one roll, but it neither clears the 下发设备 fields nor calls
    ''' updateGunInfo, so 生产_生产进度表 is not refreshed here.
    ''' </summary>
    Sub changeGw2(ByVal cmd As SqlClient.SqlCommand, ByVal banhao As String, ByVal xh As String, ByVal gunwei As String, ByVal gongxu As String)
        strSql = "update 生产_辊位置表 set 辊位置='" & Replace(gunwei, "'", "''") & "' ,辊位置2='" & Replace(Tools.GetTxt(gongxu), "'", "''") & "',辊下工序='',辊难干=0 where 版号='" & Replace(banhao, "'", "''") & "' and 序号='" & Replace(xh, "'", "''") & "'   "
        g_Data.ExecuteNonQuery(cmd, strSql)
    End Sub
    ''' <summary>
    ''' Moves each comma-listed roll to nextgw, then refreshes the summary.
    ''' </summary>
    Sub changeGw(ByVal cmd As SqlClient.SqlCommand, ByVal con As SqlClient.SqlConnection, ByVal banhao As String, ByVal xh As String, ByVal gunwei As String, ByVal nextgw As String)

        Dim i As Integer
        Dim xhs() As String = xh.Split(",")
        For i = 0 To xhs.Length - 1
            ' In this overload the "013" split sends 电雕工艺 3, empty or null to "013" and 2 to
            ' "014". Rolls with other values are left where they are.
            If nextgw = "013" Then
                strSql = "update 生产_辊位置表 set 辊位置='013',辊下工序='',辊难干=0 where 版号='" & Replace(banhao, "'", "''") & "' and 序号='" & Replace(xhs(i), "'", "''") & "' and  (电雕工艺='3' or 电雕工艺='' or 电雕工艺 is null)  "
                g_Data.ExecuteNonQuery(cmd, strSql)
                strSql = "update 生产_辊位置表 set 辊位置='014',辊下工序='',辊难干=0 where 版号='" & Replace(banhao, "'", "''") & "' and 序号='" & Replace(xhs(i), "'", "''") & "' and ( 电雕工艺='2' )   "
                g_Data.ExecuteNonQuery(cmd, strSql)
            Else
                strSql = "update 生产_辊位置表 set 辊位置='" & Replace(nextgw, "'", "''") & "',辊下工序='',辊难干=0 where 版号='" & Replace(banhao, "'", "''") & "' and 序号='" & Replace(xhs(i), "'", "''") & "'   "
                g_Data.ExecuteNonQuery(cmd, strSql)
            End If

        Next
        updateGunInfo(cmd, banhao)
    End Sub
    ''' <summary>
    ''' Appends one hand-over row to 生产_生产记录表: plate, roll numbers, count, handing and receiving
    ''' departments, date and remark.
    ''' </summary>
    Sub Addrecord(ByVal cmd As SqlClient.SqlCommand, ByVal banhao As String, ByVal zhshu As Double, ByVal xh As String, ByVal cj As String, ByVal nextcj As String, ByVal rq As Date, ByVal bz As String)
        Tools.InitcomposeStr()
        Tools.SetTxtValue("版号", banhao)
        Tools.SetTxtValue("序号", xh)
        Tools.SetNumValue("生产支数", zhshu)
        Tools.SetTxtValue("出活部门", cj)
        Tools.SetTxtValue("接活部门", Tools.GetTxt(nextcj))
        Tools.SetTxtValue("日期", rq)
        Tools.SetTxtValueN("备注", bz)
        strSql = Tools.ComposetoStr("insert", "生产_生产记录表", "")
        g_Data.ExecuteNonQuery(cmd, strSql)
    End Sub
    ''' <summary>
    ''' Marks the plate as entered into department chejian by setting 片位置 and that department's
    ''' entry-time column, then logs a record.
    ''' </summary>
    Sub pianWc(ByVal cmd As SqlClient.SqlCommand, ByVal banhao As String, ByVal chejian As String, ByRef b As struBan)

        Tools.InitcomposeStr()
        Tools.SetTxtValue("片位置", chejian)
        ' "007" and "016" both write 进总检时间.
        Select Case chejian
            Case "010"
                Tools.SetTxtValue("进画稿时间", b.sysTime)
            Case "013"
                Tools.SetTxtValue("进电雕时间", b.sysTime)
            Case "0103"
                Tools.SetTxtValue("进拼版时间", b.sysTime)
            Case "015"
                Tools.SetTxtValue("进凹样时间", b.sysTime)
            Case "016"
                Tools.SetTxtValue("进总检时间", b.sysTime)
            Case "009"
                Tools.SetTxtValue("进生产工艺部时间", b.sysTime)
            Case "007"
                Tools.SetTxtValue("进总检时间", b.sysTime)
            ' For any other department the method returns before updating or logging anything.
            Case Else
                Exit Sub
        End Select
        strSql = Tools.ComposetoStr("update", "生产_生产进度表", "版号='" & Replace(banhao, "'", "''") & "' ")
        g_Data.ExecuteNonQuery(cmd, strSql)
        ' nextcj() always returns "", so the logged row has an empty receiving department.
        Addrecord(cmd, banhao, b.zhshu, "", chejian, nextcj(), b.sysTime, "")
    End Sub

    ''' <summary>
    ''' Completes the plate at department cj and sends it to nextcj. It writes the new 片位置, 片位顺序,
    ''' the entry time of the next department and the completion time of cj to 生产_生产进度表, and logs a
    ''' hand-over record unless kybzhi is set. cmd must not be Nothing, since it is used directly
    ''' below.
    ''' </summary>
    Sub pianWc(ByVal banhao As String, ByVal cj As String, ByVal nextcj As String, ByVal sysTime As Date, ByVal cmd As SqlClient.SqlCommand)
        Dim b As struBan
        Dim bjC As New ClsBan
        b = bjC.queryBan(banhao, cmd)
        Dim nextpiansx As Integer
        ' An empty nextcj is resolved from the plate flow using the current occurrence pwsx. If a
        ' next step is passed in, nextpiansx stays 0, so 片位顺序 is written as 0.
        If nextcj = "" Then
            GetNextPianCJ(banhao, cj, nextcj, nextpiansx, b.zt.pwsx, cmd)
        End If
        Tools.InitcomposeStr()
        Tools.SetTxtValue("片位置", nextcj)
        ' 片位置2 is cleared only when kybzhi is False.
        If b.zt.kybzhi = False Then
            Tools.SetTxtValue("片位置2", "")
        End If
        Tools.SetTxtValue("片位顺序", nextpiansx)


        Select Case nextcj
            Case "010"
                Tools.SetTxtValue("进画稿时间", sysTime)
                Tools.SetTxtValue("进制作部时间", sysTime)
            Case "007"
                Tools.SetTxtValue("进总检时间", sysTime)
            Case "0091"
                Tools.SetTxtValue("进档案室时间", sysTime)
            Case Else
                ' For other departments the column name is built from the department's name in
                ' sb_Department, so a matching 进…时间 column must exist in 生产_生产进度表.
                Tools.SetTxtValue("进" & getDepCNName(nextcj) & "时间", sysTime)
        End Select

        Select Case cj
            Case "010"
                Tools.SetTxtValue("制作部完成时间", sysTime)
            Case "007"
                Tools.SetTxtValue("总检完成时间", sysTime)
            Case "0091"
                Tools.SetTxtValue("档案室完成时间", sysTime)
            Case Else
                ' Same naming rule for the completion column of the department being left.
                Tools.SetTxtValue("" & getDepCNName(cj) & "完成时间", sysTime)
        End Select
        Tools.SetNumValue("片难干", 0)
        strSql = Tools.ComposetoStr("update", "生产_生产进度表", "版号='" & Replace(banhao, "'", "''") & "' ")

        ' The update runs on cmd directly rather than through g_Data, using whatever connection
        ' and transaction cmd already carries.
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        ' Entering "020" also clears IFO50 and IFO51 of the plate's PRDIFO row.
        If (nextcj = "020") Then
            strSql = "update PRDIFO set IFO50=null,IFO51=null where IFO02='" & Replace(banhao, "'", "''") & "' "
            cmd.CommandText = strSql
            cmd.ExecuteNonQuery()

        End If

        b.sysTime = ClsCommon.GetServerTime
        ' The record uses the server time read just before, not the sysTime parameter used for the
        ' progress columns.
        If Not b.zt.kybzhi Then
            Addrecord(cmd, banhao, b.zhshu, "", "" & cj, nextcj, b.sysTime, "")
        End If
    End Sub

    ''' <summary>
    ''' 通过片流程获取下一工序，如添加返工等功能都需要使用这个函数判断下一个工序
    ''' </summary>
    ''' <param name="cj">前一车间</param>
    ''' <param name="nextpiansx">获取下一片位顺序</param>
    Sub GetNextPianCJ(ByVal banhao As String, ByVal cj As String, ByRef nextcj As String, ByRef nextpiansx As Integer, ByRef pwsx As Integer, ByVal cmd As SqlClient.SqlCommand)
        Dim lch() As String
        Dim liucheng As String = ""
        Dim m As Integer
        Dim j As Integer
        Dim i As Integer
        Dim gongx() As ClsBan.gongxu
        Dim gongxu As String
        ' Reads the plate's 片流程 from 生产_流程, numbers repeated steps as querygw does, and returns
        ' the step after the one matching cj at occurrence pwsx through nextcj and nextpiansx.
        strSql = "select 流程 from 生产_流程 where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  版号='" & Replace(banhao, "'", "''") & "' and 类别='片流程' and 车间='' "
        dt = g_Data.GetDataTable(cmd, strSql)
        If dt.Rows.Count > 0 Then
            liucheng = Tools.GetTxt(dt.Rows(0)("流程"))
        End If
        lch = Split(liucheng, ",")
        ReDim gongx(lch.Length - 1)
        For i = 0 To lch.Length - 1
            gongx(i).e = lch(i)
            gongx(i).sx = 0
        Next


        ' Every sx starts at 0, so each first occurrence numbers the later equal steps 1, 2, and
        ' so on.
        If Not gongx Is Nothing Then
            For i = 0 To gongx.Length - 1
                If gongx(i).sx = Nothing Then
                    gongxu = gongx(i).e
                    m = 0
                    gongx(i).sx = m
                    For j = i + 1 To gongx.Length - 1
                        If gongx(j).e = gongxu Then
                            m = m + 1
                            gongx(j).sx = m
                        End If
                    Next
                End If
            Next
        End If

        ' Example: flow "A,B,A,C" with cj "A": pwsx 0 gives next "B" with sx 0, and pwsx 1 gives
        ' "C" with sx 0. Each (step, occurrence) pair is unique, so at most one index matches.
        ' When cj is last or absent, nextcj and nextpiansx keep their incoming values.
        For i = 0 To gongx.Length - 1
            If gongx(i).e = cj And gongx(i).sx = pwsx And i < gongx.Length - 1 Then
                nextcj = gongx(i + 1).e
                nextpiansx = gongx(i + 1).sx
            End If
        Next

    End Sub

    ''' <summary>
    ''' Turns a comma list of department codes into a comma list of their names, in the same order.
    ''' </summary>
    Function getDepCNName(ByVal num As String) As String
        Dim getnumstr As String
        Dim depname As String
        Dim gongx() As String
        Dim i As Integer
        Dim depdt As DataTable
        gongx = num.Split(",")
        depname = ""
        For i = 0 To gongx.Length - 1
            getnumstr = "select cDeptCode,cDeptName from sb_department where cdeptcode='" & Replace(gongx(i), "'", "''") & "'"
            depdt = g_Data.GetDataTable(getnumstr)
            ' Codes with no sb_department row are skipped, so the result can hold fewer names than
            ' codes.
            If depdt.Rows.Count = 0 Then
                Continue For
            End If
            If depname = "" Then

                depname = depdt.Rows(0)("cdeptname")
            Else
                depname = depname & "," & depdt.Rows(0)("cdeptname")
            End If
        Next
        Return depname
    End Function

    ''' <summary>
    ''' Always returns an empty string; pianWc uses it as the receiving department.
    ''' </summary>
    Function nextcj() As String
        Return ""
    End Function

    ''' <summary>
    ''' Returns the plate-level roll flow of one roll (车间 empty) as one row per step code, with its
    ''' department name. The code list is split in SQL by TELLEVAN_fn_Split.
    ''' </summary>
    Shared Function GetGunLiuChengByBanHao(ByVal banhao As String, ByVal xuhao As String) As DataTable
        Dim dt As DataTable

        Dim liucheng As String
        Dim sql As String = "select 流程 from 生产_流程 where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  版号='" & Replace(banhao, "'", "''") & "' and 序号='" & Replace(xuhao, "'", "''") & "'  AND (类别 = '辊流程') and 车间=''"
        dt = g_Data.GetDataTable(sql)
        liucheng = ""
        If dt.Rows.Count > 0 Then
            liucheng = dt.Rows(0)("流程")
        End If
        ' The LEFT JOIN keeps steps whose code has no department, with a null name.
        sql = "select A.[SubString],B.[cDeptName] from dbo.TELLEVAN_fn_Split('" & Replace(liucheng, "'", "''") & "',',') A LEFT JOIN sb_Department B ON A.[SubString]=B.cDeptCode"
        Return g_Data.GetDataTable(sql)
    End Function

    ''' <summary>
    ''' Same as the two-argument overload, but reads the sub-steps for one 车间 and returns the code
    ''' column as cDeptCode.
    ''' </summary>
    Shared Function GetGunLiuChengByBanHao(ByVal banhao As String, ByVal xuhao As String, ByVal cejianNum As String) As DataTable
        Dim dt As DataTable
        Dim liucheng As String
        Dim sql As String = "select 流程 from 生产_流程 where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  版号='" & Replace(banhao, "'", "''") & "' and 序号='" & Replace(xuhao, "'", "''") & "'  AND (类别 = '辊流程') and 车间='" & Replace(cejianNum, "'", "''") & "'"
        dt = g_Data.GetDataTable(sql)
        liucheng = ""
        If dt.Rows.Count > 0 Then
            ' When several rows match, their flows are joined with ",", so their steps come back
            ' as one list.
            For i = 0 To dt.Rows.Count - 1

                If liucheng = "" Then
                    liucheng = dt.Rows(i)("流程")
                Else
                    liucheng = liucheng & "," & dt.Rows(i)("流程")
                End If
            Next

        End If
        ' Departments with cFeeType 'LB0005' are excluded from the join, so their steps keep a
        ' null name instead of being dropped.
        sql = "select A.[SubString] as cDeptCode,B.[cDeptName] from dbo.TELLEVAN_fn_Split('" & Replace(liucheng, "'", "''") & "',',') A LEFT JOIN sb_Department B ON A.[SubString]=B.cDeptCode and B.cFeeType<>'LB0005'"
        Return g_Data.GetDataTable(sql)
    End Function

    ''' <summary>
    ''' Returns one roll's theoretical and finished size, or 0 for both when the roll has no active
    ''' row.
    ''' </summary>
    Sub GetLlcc(ByVal banhao As String, ByVal xh As String, ByRef llcc As Double, ByRef chcc As Double)
        strSql = "select * from 生产_辊位置表 where (dbo.[生产_辊位置表].[State] =0 or dbo.[生产_辊位置表].[State] is null) and  版号='" & Replace(banhao, "'", "''") & "' and 序号='" & Replace(xh, "'", "''") & "' "
        dt = g_Data.GetDataTable(strSql)
        If dt.Rows.Count > 0 Then
            llcc = Tools.GetNum(dt.Rows(0)("理论尺寸"))
            chcc = Tools.GetNum(dt.Rows(0)("成活尺寸"))
        Else

            llcc = 0
            chcc = 0
        End If
    End Sub
    ''' <summary>
    ''' Checks that the roll-number text and colour text agree before rolls are created. The count
    ''' of non-blank roll numbers must equal zs, and the number of ","-groups in xh must equal the
    ''' number of colours. Example: xh "1;2,3" with yanse "A,B" passes for zs 3 and fails for zs 2.
    ''' </summary>
    Function validXhColor(ByVal xh As String, ByVal yanse As String, ByVal zs As Integer) As Boolean
        xh = xh.Replace("，", ",")
        xh = xh.Replace("；", ";")
        yanse = yanse.Replace("，", ",")
        yanse = yanse.Replace("；", ";")
        Dim xhs() As String = Split(xh, ",")
        Dim yss() As String
        Dim xhnum As Integer = 0

        ' Each ","-group of roll numbers is one colour group, so the colour count is expected to
        ' equal this group count.
        Dim ysnum As Integer = xhs.Length
        For i = 0 To xhs.Length - 1
            yss = Split(xhs(i), ";")
            For j = 0 To yss.Length - 1
                If Trim(yss(j)) <> "" Then
                    xhnum = xhnum + 1
                End If
            Next
        Next

        If xhnum <> zs Then
            Return False
        End If
        yss = Split(yanse, ",")
        If yss.Length <> ysnum Then
            Return False
        End If
        Return True
    End Function
End Class
