' Reads and writes the per-plate stage plan times stored in 生产_生产进度表, where each row is keyed by
' 版号. It also computes those times along a department route. saveJh writes a whole
' ClsBan.struBanJh, and queryBanJh reads one back. getJh fills the same struct type from a route
' and a start date. The two setCjjh overloads update a single column named after a department,
' using getDepCNName to resolve the name. queryBanJh and setCjjh build their SQL in the
' class-level strSql, and queryBanJh also sets ds, dt and drow. Each call therefore overwrites
' state that the other methods share.
Imports TELLEVAN.DataBase

Partial Public Class ClsJiHua

    ''' <summary>
    ''' Writes all 32 plan fields of jh into the progress row of banhao in one update statement. The
    ''' fields read here are a wider set than queryBanJh reads back.
    ''' </summary>
    Public Sub saveJh(ByVal banhao As String, ByVal jh As ClsBan.struBanJh, Optional ByVal cmd As SqlClient.SqlCommand = Nothing)
        ' Tools has to be reset first, then given each column value, and only then composed. If
        ' the reset were skipped, values from an earlier composed statement could leak into this
        ' update.
        Tools.InitcomposeStr()
        ' A blank or whitespace-only plan is passed to SetValue as the bare text null rather than
        ' as a quoted value. This clears the column instead of storing an empty string. Every
        ' following line applies the same rule to its own column.
        If Trim(Tools.GetTxt(jh.gjjh)) <> "" Then Tools.SetTxtValue("生产工艺部计划", jh.gjjh) Else Tools.SetValue("生产工艺部计划", "null")
        If Trim(Tools.GetTxt(jh.hgjh)) <> "" Then Tools.SetTxtValue("画稿计划", jh.hgjh) Else Tools.SetValue("画稿计划", "null")
        If Trim(Tools.GetTxt(jh.txjh)) <> "" Then Tools.SetTxtValue("图像计划", jh.txjh) Else Tools.SetValue("图像计划", "null")
        If Trim(Tools.GetTxt(jh.dfjh)) <> "" Then Tools.SetTxtValue("电分计划", jh.dfjh) Else Tools.SetValue("电分计划", "null")
        If Trim(Tools.GetTxt(jh.pjjh)) <> "" Then Tools.SetTxtValue("片检计划", jh.pjjh) Else Tools.SetValue("片检计划", "null")
        If Trim(Tools.GetTxt(jh.pbjh)) <> "" Then Tools.SetTxtValue("拼版计划", jh.pbjh) Else Tools.SetValue("拼版计划", "null")
        If Trim(Tools.GetTxt(jh.zzbjh)) <> "" Then Tools.SetTxtValue("制作部计划", jh.zzbjh) Else Tools.SetValue("制作部计划", "null")
        If Trim(Tools.GetTxt(jh.dtjh)) <> "" Then Tools.SetTxtValue("镀铜计划", jh.dtjh) Else Tools.SetValue("镀铜计划", "null")
        If Trim(Tools.GetTxt(jh.dtgxjh)) <> "" Then Tools.SetTxtValue("镀铜工序计划", jh.dtgxjh) Else Tools.SetValue("镀铜工序计划", "null")
        If Trim(Tools.GetTxt(jh.ymjh)) <> "" Then Tools.SetTxtValue("研磨计划", jh.ymjh) Else Tools.SetValue("研磨计划", "null")
        If Trim(Tools.GetTxt(jh.tpjh)) <> "" Then Tools.SetTxtValue("铜抛计划", jh.tpjh) Else Tools.SetValue("铜抛计划", "null")
        If Trim(Tools.GetTxt(jh.dljh)) <> "" Then Tools.SetTxtValue("镀铬计划", jh.dljh) Else Tools.SetValue("镀铬计划", "null")
        If Trim(Tools.GetTxt(jh.dlgxjh)) <> "" Then Tools.SetTxtValue("镀铬工序计划", jh.dlgxjh) Else Tools.SetValue("镀铬工序计划", "null")
        If Trim(Tools.GetTxt(jh.lpjh)) <> "" Then Tools.SetTxtValue("铬抛计划", jh.lpjh) Else Tools.SetValue("铬抛计划", "null")
        If Trim(Tools.GetTxt(jh.ddjh)) <> "" Then Tools.SetTxtValue("电雕计划", jh.ddjh) Else Tools.SetValue("电雕计划", "null")
        If Trim(Tools.GetTxt(jh.gdjh)) <> "" Then Tools.SetTxtValue("光雕计划", jh.gdjh) Else Tools.SetValue("光雕计划", "null")
        If Trim(Tools.GetTxt(jh.guajjh)) <> "" Then Tools.SetTxtValue("挂胶计划", jh.guajjh) Else Tools.SetValue("挂胶计划", "null")
        If Trim(Tools.GetTxt(jh.gkjh)) <> "" Then Tools.SetTxtValue("光刻计划", jh.gkjh) Else Tools.SetValue("光刻计划", "null")
        If Trim(Tools.GetTxt(jh.fsjh)) <> "" Then Tools.SetTxtValue("腐蚀计划", jh.fsjh) Else Tools.SetValue("腐蚀计划", "null")
        If Trim(Tools.GetTxt(jh.wyjh)) <> "" Then Tools.SetTxtValue("凹样计划", jh.wyjh) Else Tools.SetValue("凹样计划", "null")
        If Trim(Tools.GetTxt(jh.zjjh)) <> "" Then Tools.SetTxtValue("总检计划", jh.zjjh) Else Tools.SetValue("总检计划", "null")
        If Trim(Tools.GetTxt(jh.jjjh)) <> "" Then Tools.SetTxtValue("机加工计划", jh.jjjh) Else Tools.SetValue("机加工计划", "null")
        If Trim(Tools.GetTxt(jh.lkjh)) <> "" Then Tools.SetTxtValue("料库计划", jh.lkjh) Else Tools.SetValue("料库计划", "null")
        If Trim(Tools.GetTxt(jh.JjxlJh)) <> "" Then Tools.SetTxtValue("机加下料计划", jh.JjxlJh) Else Tools.SetValue("机加下料计划", "null")
        If Trim(Tools.GetTxt(jh.JjjbJh)) <> "" Then Tools.SetTxtValue("机加卷版计划", jh.JjjbJh) Else Tools.SetValue("机加卷版计划", "null")
        If Trim(Tools.GetTxt(jh.JjpdJh)) <> "" Then Tools.SetTxtValue("机加配堵计划", jh.JjpdJh) Else Tools.SetValue("机加配堵计划", "null")
        If Trim(Tools.GetTxt(jh.JjjcJh)) <> "" Then Tools.SetTxtValue("机加精车计划", jh.JjjcJh) Else Tools.SetValue("机加精车计划", "null")
        If Trim(Tools.GetTxt(jh.JjmcJh)) <> "" Then Tools.SetTxtValue("机加磨床计划", jh.JjmcJh) Else Tools.SetValue("机加磨床计划", "null")
        If Trim(Tools.GetTxt(jh.JjgjJh)) <> "" Then Tools.SetTxtValue("机加辊检计划", jh.JjgjJh) Else Tools.SetValue("机加辊检计划", "null")
        If Trim(Tools.GetTxt(jh.bzjh)) <> "" Then Tools.SetTxtValue("包装计划", jh.bzjh) Else Tools.SetValue("包装计划", "null")
        If Trim(Tools.GetTxt(jh.fbjh)) <> "" Then Tools.SetTxtValue("发版计划", jh.fbjh) Else Tools.SetValue("发版计划", "null")
        If Trim(Tools.GetTxt(jh.bzfbjh)) <> "" Then Tools.SetTxtValue("包装发版计划", jh.bzfbjh) Else Tools.SetValue("包装发版计划", "null")
        ' Single quotes in banhao are doubled so the key stays one SQL string literal. For
        ' example, A'1 becomes 版号='A''1'.
        Dim s As String = Tools.ComposetoStr("update", "生产_生产进度表", "版号='" & Replace(banhao, "'", "''") & "'")
        ' When a command is supplied, the update runs through it, so it shares that command's
        ' connection and any transaction on it. Otherwise g_Data runs the update on its own.
        If cmd IsNot Nothing Then
            g_Data.ExecuteNonQuery(cmd, s)
        Else
            g_Data.ExecuteNonQuery(s)
        End If
    End Sub

    ''' <summary>
    ''' Returns the plan of the first active progress row for banhao. When there is no row, it
    ''' returns a default struct with every field unset.
    ''' </summary>
    Public Function queryBanJh(ByVal banhao As String) As ClsBan.struBanJh
        Dim tempjh As New ClsBan.struBanJh
        ' Only rows whose State is 0 or null count as active. The statement and its results are
        ' kept in the shared class fields.
        strSql = "select  * from 生产_生产进度表 where (dbo.[生产_生产进度表].[State] =0 or dbo.[生产_生产进度表].[State] is null) and  版号='" + Replace(banhao, "'", "''") + "' "
        ds = g_Data.GetDataSet(strSql)
        dt = ds.Tables(0)
        If dt.Rows.Count > 0 Then
            drow = dt.Rows(0)
            ' Columns that hold null are skipped, so the matching struct fields keep their
            ' defaults. Only the sixteen columns below are read. Fields such as dfjh or gdjh are
            ' never filled here, even though saveJh writes them.
            If Not IsDBNull(drow("料库计划")) Then
                tempjh.lkjh = drow("料库计划")
            End If
            If Not IsDBNull(drow("卷版计划")) Then
                tempjh.jbjh = drow("卷版计划")
            End If
            If Not IsDBNull(drow("车床计划")) Then
                tempjh.chchjh = drow("车床计划")
            End If
            If Not IsDBNull(drow("磨床计划")) Then
                tempjh.mchjh = drow("磨床计划")
            End If
            If Not IsDBNull(drow("机加工计划")) Then
                tempjh.jjjh = drow("机加工计划")
            End If
            If Not IsDBNull(drow("镀铜计划")) Then
                tempjh.dtjh = drow("镀铜计划")
            End If
            If Not IsDBNull(drow("研磨计划")) Then
                tempjh.ymjh = drow("研磨计划")
            End If
            If Not IsDBNull(drow("电雕计划")) Then
                tempjh.ddjh = drow("电雕计划")
            End If
            If Not IsDBNull(drow("镀铬计划")) Then
                tempjh.dljh = drow("镀铬计划")
            End If
            If Not IsDBNull(drow("凹样计划")) Then
                tempjh.wyjh = drow("凹样计划")
            End If
            If Not IsDBNull(drow("总检计划")) Then
                tempjh.zjjh = drow("总检计划")
            End If
            If Not IsDBNull(drow("生产工艺部计划")) Then
                tempjh.gjjh = drow("生产工艺部计划")
            End If
            If Not IsDBNull(drow("制作部计划")) Then
                tempjh.zzbjh = drow("制作部计划")
            End If
            If Not IsDBNull(drow("画稿计划")) Then
                tempjh.hgjh = drow("画稿计划")
            End If
            If Not IsDBNull(drow("图像计划")) Then
                tempjh.txjh = drow("图像计划")
            End If
            If Not IsDBNull(drow("拼版计划")) Then
                tempjh.pbjh = drow("拼版计划")
            End If
        End If
        queryBanJh = tempjh
    End Function

    ''' <summary>
    ''' Sets the plan column of one department from a struBan and runs the update on the caller's
    ''' command.
    ''' </summary>
    Public Sub setCjjh(ByVal cmd As System.Data.SqlClient.SqlCommand, ByVal banhao As String, ByVal cj As String, ByVal b As struBan)
        Tools.InitcomposeStr()
        ' Code 0091 writes nothing.
        If cj <> "0091" Then
            ' The column name is the department's name plus 计划. For example, cj 013 looks up its
            ' sb_department name N and targets column N计划.
            Tools.SetTxtValue(getDepCNName(cj) & "计划", getJh(getDepCNName(cj), b))
            strSql = Tools.ComposetoStr("update", "生产_生产进度表", "版号='" & Replace(banhao, "'", "''") & "'")
            ' Running the update directly replaces cmd's previous CommandText. The caller's
            ' command still holds this update afterwards.
            cmd.CommandText = strSql
            cmd.ExecuteNonQuery()
        End If
    End Sub

    ''' <summary>
    ''' Turns a comma-separated list of department codes into their names, joined by commas in the
    ''' same order. For example, 011,013 yields the name of 011, a comma, then the name of 013.
    ''' </summary>
    Public Function getDepCNName(ByVal num As String) As String
        Dim arNum As String() = num.Split(",")
        Dim i As Integer
        Dim strSql As String
        getDepCNName = ""
        For i = 0 To arNum.Length - 1
            ' Each code is looked up with its own query, with quotes doubled. This local strSql
            ' hides the class field of the same name, so the shared SQL is not touched.
            strSql = "select cDeptCode,cDeptName from sb_department where cdeptcode='" & Replace(arNum(i), "'", "''") & "'"
            If getDepCNName = "" Then
                ' A code with no row in sb_department leaves the table empty, and Rows(0) then
                ' throws. Callers must therefore pass codes that exist.
                getDepCNName = g_Data.GetDataTable(strSql).Rows(0).Item("cdeptname")
            Else
                getDepCNName = getDepCNName & "," & g_Data.GetDataTable(strSql).Rows(0).Item("cdeptname")

            End If
        Next
        Return getDepCNName
    End Function

    ''' <summary>
    ''' Writes one date into the plan column of department cj on the caller's command, through
    ''' g_Data.
    ''' </summary>
    Public Sub setCjjh(ByVal cmd As System.Data.SqlClient.SqlCommand, ByVal banhao As String, ByVal cj As String, ByVal jh As Date)

        Tools.InitcomposeStr()
        Select Case cj
            ' Code 010 is the one case that skips the name lookup and writes column gzzhjhua.
            Case "010"
                Tools.SetTxtValue("gzzhjhua", jh)
            Case Else
                Tools.SetTxtValue(getDepCNName(cj) & "计划", jh)
        End Select


        strSql = Tools.ComposetoStr("update", "生产_生产进度表", "版号='" & Replace(banhao, "'", "''") & "'")
        g_Data.ExecuteNonQuery(cmd, strSql)
    End Sub


    ''' <summary>
    ''' Builds plan times along the route glc, starting at jgrqi and, when yfrqi is given, scaled to
    ''' end by it. It then fills the pre-press plans when plc contains 010. jh is ByRef, and only
    ''' the fields a branch assigns are changed. Any other plan keeps the value the caller passed
    ''' in.
    ''' </summary>
    Public Sub getJh(ByVal cmd As System.Data.SqlClient.SqlCommand, ByVal banhao As String, ByVal glc As String, ByVal plc As String, ByVal jgrqi As String, ByVal yfrqi As String, ByRef jh As ClsBan.struBanJh)

        strSql = ""


        Dim stepHours As Double
        Dim bumens() As ClsEmployee
        Dim ar1() As String
        Dim ar2() As String
        Dim i As Integer


        Dim totalHours As Integer = 0





        ' Null lists are treated as empty, so Split still returns one element and the loops run
        ' without error.
        If glc Is Nothing Then glc = ""
        If plc Is Nothing Then plc = ""
        ' Full-width commas are accepted as separators in glc only; plc is split on ASCII commas
        ' alone.
        glc = glc.Replace("，", ",")
        ar1 = glc.Split(",")
        ar2 = plc.Split(",")
        ' bumens has one slot per route code, in route order. Both later loops depend on that
        ' order.
        ReDim bumens(ar1.Length - 1)
        For i = 0 To ar1.Length - 1
            bumens(i) = ClsEmployee.getBumenByNumI(ar1(i))
            ' Codes with no department record stay Nothing and add no hours to totalHours.
            If bumens(i) IsNot Nothing Then
                totalHours = totalHours + Tools.GetNum(bumens(i).jiagongAge)
            End If
        Next
        ' jgrqi is converted implicitly from text. Text that is not a date throws here, before any
        ' plan is set.
        Dim crqi As Date = jgrqi
        For i = 0 To bumens.Length - 1
            If yfrqi = "" Then
                If bumens(i) IsNot Nothing Then
                    stepHours = Tools.GetNum(bumens(i).jiagongAge)
                End If
            Else
                If bumens(i) IsNot Nothing Then
                    ' With a delivery date, the whole-hour span from jgrqi to yfrqi is split in
                    ' proportion to each department's hours. Example: 48 hours and route hours 2,
                    ' 4 and 6 give totalHours 12 and shares of 8, 16 and 24 hours. Without a delivery
                    ' date each department just takes its own hours.
                    stepHours = DateDiff(DateInterval.Hour, CDate(jgrqi), CDate(yfrqi)) / totalHours * Tools.GetNum(bumens(i).jiagongAge)
                Else
                    stepHours = 0
                End If
            End If

            ' crqi accumulates along the route, so each plan time is the end of every earlier
            ' listed department and the route order decides the result. Departments whose code is
            ' not tested below still count in totalHours but never advance crqi, so the last plan can
            ' fall before yfrqi.
            If bumens(i) IsNot Nothing Then
                If bumens(i).departmentNum = "009" Then
                    crqi = crqi.AddHours(stepHours)
                    jh.gjjh = crqi
                End If

                If bumens(i).departmentNum = "0116" Then
                    crqi = crqi.AddHours(stepHours)
                    jh.lkjh = crqi
                End If


                If bumens(i).departmentNum = "011" Then
                    crqi = crqi.AddHours(stepHours)
                    jh.jjjh = crqi
                End If

                If bumens(i).departmentNum = "0121" Then
                    crqi = crqi.AddHours(stepHours)
                    jh.dtjh = crqi


                    ' Whether 010 is present decides if the two pre-press plans take the plating
                    ' time or are cleared. The branch after the loop can overwrite both.
                    If Array.IndexOf(ar2, "010") >= 0 Then
                        jh.hgjh = jh.dtjh
                        jh.zzbjh = jh.dtjh
                    Else
                        jh.hgjh = ""
                        jh.zzbjh = ""
                    End If

                End If

                If bumens(i).departmentNum = "013" Then
                    crqi = crqi.AddHours(stepHours)
                    jh.ddjh = crqi
                End If

                If bumens(i).departmentNum = "014" Then
                    crqi = crqi.AddHours(stepHours)
                    jh.gdjh = crqi
                End If

                If bumens(i).departmentNum = "0122" Then
                    crqi = crqi.AddHours(stepHours)
                    jh.dljh = crqi
                End If
                If bumens(i).departmentNum = "015" Then
                    crqi = crqi.AddHours(stepHours)
                    jh.wyjh = crqi
                End If
                If bumens(i).departmentNum = "016" Then
                    crqi = crqi.AddHours(stepHours)
                    jh.zjjh = crqi
                End If
                If bumens(i).departmentNum = "017" Then
                    crqi = crqi.AddHours(stepHours)
                    jh.bzfbjh = crqi
                End If

            End If
        Next


        ' The pre-press sub-route runs only when plc contains 010. Otherwise the else branch
        ' clears both plans.
        If Array.IndexOf(ar2, "010") >= 0 Then
            Dim drq As String
            ' The sub-route starts at the gjjh plan if one was set, and at jgrqi otherwise.
            If jh.gjjh <> "" Then
                drq = jh.gjjh
            Else
                drq = jgrqi
            End If
            Dim bm As ClsEmployee
            ' This check must run before ar1 is replaced below, because it tests the original
            ' route codes.
            If Array.IndexOf(ar1, "0121") >= 0 Then
                jh.hgjh = jh.dtjh
                jh.zzbjh = jh.dtjh
            Else
                bm = ClsEmployee.getBumenByNumI("010")

                ' The department lookup here runs with no Nothing check. Code 010 must therefore
                ' have a record whenever 0121 is absent from the route.
                jh.hgjh = CDate(drq).AddHours(bm.jiagongAge)
                jh.zzbjh = CDate(drq).AddHours(bm.jiagongAge)
            End If

            ' bumens and ar1 are reused for the fixed three-step route. The element order sets the
            ' order in which crqi advances: 01012, then 01013, then 01011.
            ReDim bumens(2)
            ReDim ar1(2)
            ar1(0) = "01012"
            ar1(1) = "01013"
            ar1(2) = "01011"
            totalHours = 0
            crqi = drq
            For i = 0 To ar1.Length - 1
                bumens(i) = ClsEmployee.getBumenByNumI(ar1(i))
                If bumens(i) IsNot Nothing Then
                    totalHours = totalHours + Tools.GetNum(bumens(i).jiagongAge)
                End If
            Next
            For i = 0 To bumens.Length - 1
                ' crqi starts at drq and accumulates, so the three pre-press steps are chained: each
                ' plan is the end of the previous step. With 10 hours up to zzbjh and step hours 2, 3
                ' and 5, txjh is drq+2h, dfjh drq+5h and hgjh drq+10h.
                ' zzbjh is empty only when the plating plan it copied was empty; then each step
                ' takes its own hours.
                If jh.zzbjh = "" Then
                    If bumens(i) IsNot Nothing Then
                        stepHours = Tools.GetNum(bumens(i).jiagongAge)
                    End If
                Else
                    If bumens(i) IsNot Nothing Then
                        stepHours = DateDiff(DateInterval.Hour, CDate(drq), CDate(jh.zzbjh)) / totalHours * Tools.GetNum(bumens(i).jiagongAge)
                    Else
                        stepHours = 0
                    End If
                End If
                If bumens(i) IsNot Nothing Then
                    If bumens(i).departmentNum = "01013" Then
                        crqi = crqi.AddHours(stepHours)
                        jh.dfjh = crqi
                    End If

                    If bumens(i).departmentNum = "01012" Then
                        crqi = crqi.AddHours(stepHours)
                        jh.txjh = crqi
                    End If
                    If bumens(i).departmentNum = "01011" Then
                        crqi = crqi.AddHours(stepHours)
                        jh.hgjh = crqi
                    End If
                End If
            Next
        Else
            ' Without 010 in plc, hgjh and zzbjh end up empty, even if the route loop filled them.
            jh.hgjh = ""
            jh.zzbjh = ""
        End If


    End Sub

End Class
