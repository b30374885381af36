Option Strict Off
Option Explicit On
Imports TELLEVAN.DataBase
Partial Public Class ClsFinance
  ''' <summary>
  ''' Rewrites the roll (辊流程) and plate (片流程) routes of one job, given by 版号 bh and 序号 xh, for the
  ''' engraving change op, then writes one log row. op runs from 1 to 20, and each value means the
  ''' same change in both Select blocks and in the log text. Any other op leaves the routes alone
  ''' but still logs, with no change name. Every statement goes through cmd, which must already
  ''' have an open connection. The parameters this method adds are removed again before it
  ''' returns.
  ''' </summary>
  Public Sub UpdateLiuCheng(ByVal op As Integer, ByVal bh As String, ByVal xh As String, ByVal dept As String, ByVal username As String, ByVal personCode As String, ByVal ip As String, ByVal cmd As SqlClient.SqlCommand)
    ' rollRoute and plateRoute hold the header 流程 strings read below. They are rebuilt and written
    ' back only in ops 7, 8, 9 and 16, where there is no engraving code to swap in SQL. logText
    ' collects the change name and then the full log line.
    Dim rollRoute, plateRoute, logText As String
    ' Each of st1 to st8 is the insert position for one op in one block. st1 to st4 serve roll ops
    ' 7, 8, 9 and 16, and st5 to st8 serve plate ops 7, 8, 9 and 16. Each is -1 after a failed
    ' IndexOf and is set to 0 before use.
    Dim st1, st2, st3, st4, st5, st6, st7, st8 As Integer
    ' Nothing becomes an empty string so each parameter carries a value. With xh empty, [序号]=@xh
    ' selects the same rows that serve as the version template.
    cmd.Parameters.AddWithValue("@bh", If(bh, String.Empty))
    cmd.Parameters.AddWithValue("@xh", If(xh, String.Empty))
    ' @lc starts empty. It is given a rebuilt route only in the ops that build the string in
    ' code.
    cmd.Parameters.AddWithValue("@lc", String.Empty)
    ' A job (bh, xh) with no roll route header yet, meaning no live 辊流程 row with an empty 车间,
    ' gets a copy of every live roll row of the same bh whose 序号 is empty. The copy includes the
    ' header and the workshop steps alike. The NOT EXISTS guard makes this a one-time copy, so
    ' later calls edit the job's own rows.
    strSql = "if not exists(select 1 from  [生产_流程] where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  [版号]=@bh and [序号]=@xh and [类别]='辊流程' and ([车间] is null or [车间]='')) begin "
    strSql &= "insert into [生产_流程]([版号],[类别],[序号],[车间],[流程],[创建时间]) "
    ' The copied rows keep the template's 类别, 车间 and 流程 but take @bh, @xh and a fresh 创建时间. Rows
    ' with a non-empty 序号 are never a source, so one job's own rows are not copied into another
    ' job.
    strSql &= "select @bh,[类别],@xh,[车间],[流程],getdate() from  [生产_流程] where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  [版号]=@bh " &
    "and [类别]='辊流程' and ([序号] is null or [序号]='') "
    ' The closing " end" pairs with the "begin" above, so the check and the insert go to the
    ' server as one batch.
    strSql &= " end"
    ' Runs on the same cmd, so @bh and @xh added above apply here.
    g_Data.GetDataTable(cmd, strSql)
    ' For plate routes the guard checks for any live 片流程 row of the job, not only the header. A
    ' job that already has plate step rows is therefore not copied again.
    strSql = "if not exists(select 1 from  [生产_流程] where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  [版号]=@bh and [序号]=@xh and [类别]='片流程') begin "
    strSql &= "insert into  [生产_流程]([版号],[类别],[序号],[车间],[流程],[创建时间]) "
    ' The mapping is the same as in the roll copy. Only the 类别 filter differs, fixed to 片流程.
    strSql &= "select @bh,[类别],@xh,[车间],[流程],getdate() from  [生产_流程] where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  [版号]=@bh and [类别]='片流程' and ([序号] is null or [序号]='')"
    strSql &= " end"
    ' The insert gives no rows back, and nothing here reads what GetDataTable returns.
    g_Data.GetDataTable(cmd, strSql)
    ' Reads the job's current roll route. Rows(0) throws when no header row exists, which is the
    ' case when bh had no template rows to copy either. By then the inserts above have already
    ' run. A NULL 流程 value also fails CStr.
    strSql = "select [流程] from  [生产_流程] where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  [版号]=@bh and [序号]=@xh and ([车间] is null or [车间]='') and [类别]='辊流程'"
    ' The route is read before any op runs, so ops 7, 8, 9 and 16 build from the route as it stood
    ' at the start of the call. If more than one live header row exists, the query has no ORDER
    ' BY, so the server decides which one lands in Rows(0).
    rollRoute = CStr(g_Data.GetDataTable(cmd, strSql).Rows(0)(0))

    strSql = "select [流程] from  [生产_流程] where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  [版号]=@bh and [序号]=@xh and ([车间] is null or [车间]='') and [类别]='片流程'"
    ' Reads the plate route the same way, with the same failure cases.
    plateRoute = CStr(g_Data.GetDataTable(cmd, strSql).Rows(0)(0))
    ' Roll routes are handled first. The op values mean the same change here, in the plate block
    ' below and in the log text.
    Select Case op
      ' Case 1 swaps the code 013 for 014 in place: ",005,013,镀铬," becomes ",005,014,镀铬,". Both
      ' commas are part of the pattern, so a longer code that only contains 013, such as ",1013,",
      ' is not matched.
      Case 1
        '电雕改光雕
        strSql = "update  [生产_流程] set [流程]=replace([流程],',013,',',014,') where [版号]=@bh and [序号]=@xh and [类别]='辊流程' and ([车间] is null or [车间]='')"
        ' CommandText is overwritten for each statement, while the parameters stay on cmd across
        ' all of them.
        cmd.CommandText = strSql
        ' No affected-row count is checked, so a header that holds no ",013," stays unchanged
        ' without any error. Each statement runs on its own, and this method opens no transaction,
        ' so a later failure does not undo the statements already run.
        cmd.ExecuteNonQuery()
        ' Each header change is followed by the same two steps: drop this job's 013 and 014 step
        ' rows, then copy fresh ones from the 基本流程 template. The delete has to run first or the
        ' insert would add a second set of rows. Neither the update nor the delete filters on
        ' State.
        strSql = "delete  [生产_流程] where [版号]=@bh and [序号]=@xh and [类别]='辊流程' and [车间] in ('013','014')"
        cmd.CommandText = strSql
        ' Both 013 and 014 step rows are removed even though only 014 is copied back. After op 1
        ' the job has 014 step rows only, or none if the template has none.
        cmd.ExecuteNonQuery()
        ' Only live template rows (State 0 or NULL) are copied. If the template has none for the
        ' workshop, the job is left with no step rows for it.
        strSql = "insert into  [生产_流程]([版号],[类别],[序号],[车间],[流程],[创建时间]) select @bh,[类别],@xh,[车间],[流程],getdate() from  [生产_流程] where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  [版号]='基本流程' and [类别]='辊流程' and [车间]='014'"
        cmd.CommandText = strSql
        ' The source is the literal 版号 基本流程, not bh. Every job therefore gets the same step rows
        ' for a workshop, whatever its own template held.
        cmd.ExecuteNonQuery()
      ' Case 2 is the reverse of case 1: ",005,014,镀铬," becomes ",005,013,镀铬,", and the 013 step
      ' rows come from 基本流程.
      Case 2
        '光雕改电雕
        strSql = "update  [生产_流程] set [流程]=replace([流程],',014,',',013,') where [版号]=@bh and [序号]=@xh and [类别]='辊流程' and ([车间] is null or [车间]='')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "delete  [生产_流程] where [版号]=@bh and [序号]=@xh and [类别]='辊流程' and [车间] in ('013','014')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "insert into  [生产_流程]([版号],[类别],[序号],[车间],[流程],[创建时间]) select @bh,[类别],@xh,[车间],[流程],getdate() from  [生产_流程] where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  [版号]='基本流程' and [类别]='辊流程' and [车间]='013'"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
      ' Case 3 puts 014 in front of the existing 013: ",005,013,镀铬," becomes ",005,014,013,镀铬,".
      ' The pattern's own commas are reused, so exactly one comma ends up between the two codes.
      Case 3
        '电雕改光电合雕
        strSql = "update  [生产_流程] set [流程]=replace([流程],',013,',',014,013,') where [版号]=@bh and [序号]=@xh and [类别]='辊流程' and ([车间] is null or [车间]='')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "delete  [生产_流程] where [版号]=@bh and [序号]=@xh and [类别]='辊流程' and [车间] in ('013','014')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        ' A combined route needs step rows for both workshops, so both are copied from the
        ' template.
        strSql = "insert into  [生产_流程]([版号],[类别],[序号],[车间],[流程],[创建时间]) select @bh,[类别],@xh,[车间],[流程],getdate() from  [生产_流程] where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  [版号]='基本流程' and [类别]='辊流程' and [车间] in ('013','014')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
      ' Case 4 keeps 014 and adds 013 after it. This gives the same 014,013 order as case 3:
      ' ",005,014,镀铬," becomes ",005,014,013,镀铬,".
      Case 4
        '光雕改光电合雕
        strSql = "update  [生产_流程] set [流程]=replace([流程],',014,',',014,013,') where [版号]=@bh and [序号]=@xh and [类别]='辊流程' and ([车间] is null or [车间]='')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "delete  [生产_流程] where [版号]=@bh and [序号]=@xh and [类别]='辊流程' and [车间] in ('013','014')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "insert into  [生产_流程]([版号],[类别],[序号],[车间],[流程],[创建时间]) select @bh,[类别],@xh,[车间],[流程],getdate() from  [生产_流程] where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  [版号]='基本流程' and [类别]='辊流程' and [车间] in ('013','014')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
      ' Case 5 drops 014 and keeps 013: ",005,014,013,镀铬," becomes ",005,013,镀铬,". Replacing
      ' ",014," with a single comma keeps the neighbouring codes separated.
      Case 5
        '光电合雕改电雕
        strSql = "update  [生产_流程] set [流程]=replace([流程],',014,',',') where [版号]=@bh and [序号]=@xh and [类别]='辊流程' and ([车间] is null or [车间]='')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "delete  [生产_流程] where [版号]=@bh and [序号]=@xh and [类别]='辊流程' and [车间] in ('013','014')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "insert into  [生产_流程]([版号],[类别],[序号],[车间],[流程],[创建时间]) select @bh,[类别],@xh,[车间],[流程],getdate() from  [生产_流程] where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  [版号]='基本流程' and [类别]='辊流程' and [车间]='013'"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()

      ' Case 6 drops 013 and keeps 014: ",005,014,013,镀铬," becomes ",005,014,镀铬,". Only the 014
      ' step rows are copied back.
      Case 6
        '光电合雕改光雕
        strSql = "update  [生产_流程] set [流程]=replace([流程],',013,',',') where [版号]=@bh and [序号]=@xh and [类别]='辊流程' and ([车间] is null or [车间]='')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "delete  [生产_流程] where [版号]=@bh and [序号]=@xh and [类别]='辊流程' and [车间] in ('013','014')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "insert into  [生产_流程]([版号],[类别],[序号],[车间],[流程],[创建时间]) select @bh,[类别],@xh,[车间],[流程],getdate() from  [生产_流程] where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  [版号]='基本流程' and [类别]='辊流程' and [车间]='014'"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
      ' Ops 7, 8, 9 and 16 start from a route with no engraving code to swap. The new route is
      ' built in rollRoute and written to the header as a whole.
      Case 7
        '无雕刻改电雕
        rollRoute = rollRoute.Replace("013,", ",").Replace("014,", "")
        ' The new code goes in front of the 镀铬 step, else in front of 凹样, else at the very
        ' start. Inserting at the comma that opens ",镀铬," keeps the delimiters intact:
        ' ",005,020,镀铬," becomes ",005,020,013,镀铬,". With neither step found, ",013" is prefixed
        ' and the string still starts with a comma.
        st1 = rollRoute.IndexOf(",镀铬,")
        If st1 < 0 Then st1 = rollRoute.IndexOf(",凹样,")
        If st1 < 0 Then st1 = 0
        ' The fallback to 凹样 works the same way: ",005,凹样," becomes ",005,013,凹样,".
        rollRoute = rollRoute.Insert(st1, ",013")
        ' The rebuilt string is sent as @lc rather than being spliced into the SQL text.
        strSql = "update  [生产_流程] set [流程]=@lc where [版号]=@bh and [序号]=@xh and [类别]='辊流程' and ([车间] is null or [车间]='')"
        ' The value stays on @lc after this case. Only the update statements of ops 7, 8, 9 and 16
        ' read @lc, and the plate block sets it again before its own use.
        cmd.Parameters("@lc").Value = rollRoute
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        ' The delete runs even for a route that had no engraving, so any 013 or 014 step rows
        ' still on the job are cleared before the fresh copy.
        strSql = "delete  [生产_流程] where [版号]=@bh and [序号]=@xh and [类别]='辊流程' and [车间] in ('013','014')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "insert into  [生产_流程]([版号],[类别],[序号],[车间],[流程],[创建时间]) select @bh,[类别],@xh,[车间],[流程],getdate() from  [生产_流程] where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  [版号]='基本流程' and [类别]='辊流程' and [车间]='013'"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
      ' Case 8 builds the route as case 7 does but inserts ",014", and it copies only the 014 step
      ' rows.
      Case 8
        '无雕刻改光雕
        rollRoute = rollRoute.Replace("013,", ",").Replace("014,", "")
        st2 = rollRoute.IndexOf(",镀铬,")
        If st2 < 0 Then st2 = rollRoute.IndexOf(",凹样,")
        If st2 < 0 Then st2 = 0
        ' With ",镀铬," found at index 4 in ",005,镀铬,", the result is ",005,014,镀铬,".
        rollRoute = rollRoute.Insert(st2, ",014")
        strSql = "update  [生产_流程] set [流程]=@lc where [版号]=@bh and [序号]=@xh and [类别]='辊流程' and ([车间] is null or [车间]='')"
        cmd.Parameters("@lc").Value = rollRoute
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "delete  [生产_流程] where [版号]=@bh and [序号]=@xh and [类别]='辊流程' and [车间] in ('013','014')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "insert into  [生产_流程]([版号],[类别],[序号],[车间],[流程],[创建时间]) select @bh,[类别],@xh,[车间],[流程],getdate() from  [生产_流程] where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  [版号]='基本流程' and [类别]='辊流程' and [车间]='014'"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
      ' Case 9 inserts both codes as ",014,013", the same order that the replaces in cases 3 and 4
      ' give. It then copies step rows for both workshops.
      Case 9
        '无雕刻改光电合雕
        rollRoute = rollRoute.Replace("013,", ",").Replace("014,", "")
        st3 = rollRoute.IndexOf(",镀铬,")
        If st3 < 0 Then st3 = rollRoute.IndexOf(",凹样,")
        If st3 < 0 Then st3 = 0
        ' ",005,镀铬," becomes ",005,014,013,镀铬,".
        rollRoute = rollRoute.Insert(st3, ",014,013")
        strSql = "update  [生产_流程] set [流程]=@lc where [版号]=@bh and [序号]=@xh and [类别]='辊流程' and ([车间] is null or [车间]='')"
        cmd.Parameters("@lc").Value = rollRoute
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "delete  [生产_流程] where [版号]=@bh and [序号]=@xh and [类别]='辊流程' and [车间] in ('013','014')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "insert into  [生产_流程]([版号],[类别],[序号],[车间],[流程],[创建时间]) select @bh,[类别],@xh,[车间],[流程],getdate() from  [生产_流程] where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  [版号]='基本流程' and [类别]='辊流程' and [车间] in ('013','014')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
      ' Case 10 removes both codes with nested replaces, innermost first: ",005,013,014,镀铬,"
      ' becomes ",005,014,镀铬," and then ",005,镀铬,". No template rows are copied, since the route
      ' is left with no engraving step.
      Case 10
        '电雕改无雕刻
        strSql = "update  [生产_流程] set [流程]=replace(replace([流程],',013,',','),',014,',',') where [版号]=@bh and [序号]=@xh and [类别]='辊流程' and ([车间] is null or [车间]='')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "delete  [生产_流程] where [版号]=@bh and [序号]=@xh and [类别]='辊流程' and [车间]='013'"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
      ' Case 11 runs the same header update as case 10 and deletes the step rows of both
      ' workshops. The job ends with neither code and no engraving step rows.
      Case 11
        '光雕改无雕刻
        strSql = "update  [生产_流程] set [流程]=replace(replace([流程],',013,',','),',014,',',') where [版号]=@bh and [序号]=@xh and [类别]='辊流程' and ([车间] is null or [车间]='')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "delete  [生产_流程] where [版号]=@bh and [序号]=@xh and [类别]='辊流程' and [车间] in ('013','014')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
      ' Case 12 has the same statements as case 11, for the header and for the step rows.
      Case 12
        '光电合雕改无雕刻
        strSql = "update  [生产_流程] set [流程]=replace(replace([流程],',013,',','),',014,',',') where [版号]=@bh and [序号]=@xh and [类别]='辊流程' and ([车间] is null or [车间]='')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "delete  [生产_流程] where [版号]=@bh and [序号]=@xh and [类别]='辊流程' and [车间] in ('013','014')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
      ' Case 13 keeps 013 and puts 014 after it, the reverse of the order in case 3:
      ' ",005,013,镀铬," becomes ",005,013,014,镀铬,".
      Case 13
        '电雕改电光合雕
        strSql = "update  [生产_流程] set [流程]=replace([流程],',013,',',013,014,') where [版号]=@bh and [序号]=@xh and [类别]='辊流程' and ([车间] is null or [车间]='')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "delete  [生产_流程] where [版号]=@bh and [序号]=@xh and [类别]='辊流程' and [车间] in ('013','014')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "insert into  [生产_流程]([版号],[类别],[序号],[车间],[流程],[创建时间]) select @bh,[类别],@xh,[车间],[流程],getdate() from  [生产_流程] where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  [版号]='基本流程' and [类别]='辊流程' and [车间] in ('013','014')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
      ' Case 14 puts 013 in front of 014: ",005,014,镀铬," becomes ",005,013,014,镀铬,", the same
      ' order case 13 gives.
      Case 14
        '光雕改电光合雕
        strSql = "update  [生产_流程] set [流程]=replace([流程],',014,',',013,014,') where [版号]=@bh and [序号]=@xh and [类别]='辊流程' and ([车间] is null or [车间]='')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "delete  [生产_流程] where [版号]=@bh and [序号]=@xh and [类别]='辊流程' and [车间] in ('013','014')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "insert into  [生产_流程]([版号],[类别],[序号],[车间],[流程],[创建时间]) select @bh,[类别],@xh,[车间],[流程],getdate() from  [生产_流程] where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  [版号]='基本流程' and [类别]='辊流程' and [车间] in ('013','014')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
      ' Case 15 swaps the two codes in three passes. ",|013|," is a placeholder, so the 013
      ' written in the first pass is not turned into 014 by the second. ",005,014,013,镀铬," becomes
      ' ",005,|013|,013,镀铬,", then ",005,|013|,014,镀铬,", then ",005,013,014,镀铬,".
      Case 15
        '光电合雕该电光合雕
        strSql = "update  [生产_流程] set [流程]=replace(replace(replace([流程],',014,',',|013|,'),',013,',',014,'),',|013|,',',013,') where [版号]=@bh and [序号]=@xh and [类别]='辊流程' and ([车间] is null or [车间]='')"
        cmd.CommandText = strSql
        ' No step rows are touched, because both workshops stay in the route.
        cmd.ExecuteNonQuery()
      Case 16
        '无雕刻改电光合雕
        rollRoute = rollRoute.Replace("013,", ",").Replace("014,", "")
        st4 = rollRoute.IndexOf(",镀铬,")
        If st4 < 0 Then st4 = rollRoute.IndexOf(",凹样,")
        If st4 < 0 Then st4 = 0
        ' ",005,镀铬," becomes ",005,013,014,镀铬,", the 013-first order of cases 13 and 14.
        rollRoute = rollRoute.Insert(st4, ",013,014")
        strSql = "update  [生产_流程] set [流程]=@lc where [版号]=@bh and [序号]=@xh and [类别]='辊流程' and ([车间] is null or [车间]='')"
        cmd.Parameters("@lc").Value = rollRoute
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "delete  [生产_流程] where [版号]=@bh and [序号]=@xh and [类别]='辊流程' and [车间] in ('013','014')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "insert into  [生产_流程]([版号],[类别],[序号],[车间],[流程],[创建时间]) select @bh,[类别],@xh,[车间],[流程],getdate() from  [生产_流程] where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  [版号]='基本流程' and [类别]='辊流程' and [车间] in ('013','014')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
      ' Case 17 has the same statements as case 5. It removes ",014," from the header and leaves
      ' only the 013 step rows from the template.
      Case 17
        '电光合掉改电雕
        strSql = "update  [生产_流程] set [流程]=replace([流程],',014,',',') where [版号]=@bh and [序号]=@xh and [类别]='辊流程' and ([车间] is null or [车间]='')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "delete  [生产_流程] where [版号]=@bh and [序号]=@xh and [类别]='辊流程' and [车间] in ('013','014')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "insert into  [生产_流程]([版号],[类别],[序号],[车间],[流程],[创建时间]) select @bh,[类别],@xh,[车间],[流程],getdate() from  [生产_流程] where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  [版号]='基本流程' and [类别]='辊流程' and [车间]='013'"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
      ' Case 18 has the same statements as case 6.
      Case 18
        '电光合雕改光雕
        strSql = "update  [生产_流程] set [流程]=replace([流程],',013,',',') where [版号]=@bh and [序号]=@xh and [类别]='辊流程' and ([车间] is null or [车间]='')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "delete  [生产_流程] where [版号]=@bh and [序号]=@xh and [类别]='辊流程' and [车间] in ('013','014')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "insert into  [生产_流程]([版号],[类别],[序号],[车间],[流程],[创建时间]) select @bh,[类别],@xh,[车间],[流程],getdate() from  [生产_流程] where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  [版号]='基本流程' and [类别]='辊流程' and [车间]='014'"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
      ' Case 19 runs the same three-pass swap as case 15. The SQL does not check which order is
      ' present, so either op flips whatever order the header holds: ",005,013,014," becomes
      ' ",005,014,013,".
      Case 19
        '电光合雕改光电合雕
        strSql = "update  [生产_流程] set [流程]=replace(replace(replace([流程],',014,',',|013|,'),',013,',',014,'),',|013|,',',013,') where [版号]=@bh and [序号]=@xh and [类别]='辊流程' and ([车间] is null or [车间]='')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
      ' Case 20 has the same statements as case 12.
      Case 20
        '电光合雕改无雕刻
        strSql = "update  [生产_流程] set [流程]=replace(replace([流程],',013,',','),',014,',',') where [版号]=@bh and [序号]=@xh and [类别]='辊流程' and ([车间] is null or [车间]='')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "delete  [生产_流程] where [版号]=@bh and [序号]=@xh and [类别]='辊流程' and [车间] in ('013','014')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
    End Select
    '-----------------------------------------------------以下为片流程------------------------------------------------------------
    Select Case op
      ' Cases 1 to 6 and 10 to 20 here repeat the roll statements, with 片流程 in every filter and in
      ' the template source.
      Case 1
        '电雕改光雕
        strSql = "update  [生产_流程] set [流程]=replace([流程],',013,',',014,') where [版号]=@bh and [序号]=@xh and [类别]='片流程' and ([车间] is null or [车间]='')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "delete  [生产_流程] where [版号]=@bh and [序号]=@xh and [类别]='片流程' and [车间] in ('013','014')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "insert into  [生产_流程]([版号],[类别],[序号],[车间],[流程],[创建时间]) select @bh,[类别],@xh,[车间],[流程],getdate() from  [生产_流程] where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  [版号]='基本流程' and [类别]='片流程' and [车间]='014'"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
      Case 2
        '光雕改电雕
        strSql = "update  [生产_流程] set [流程]=replace([流程],',014,',',013,') where [版号]=@bh and [序号]=@xh and [类别]='片流程' and ([车间] is null or [车间]='')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "delete  [生产_流程] where [版号]=@bh and [序号]=@xh and [类别]='片流程' and [车间] in ('013','014')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "insert into  [生产_流程]([版号],[类别],[序号],[车间],[流程],[创建时间]) select @bh,[类别],@xh,[车间],[流程],getdate() from  [生产_流程] where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  [版号]='基本流程' and [类别]='片流程' and [车间]='013'"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
      Case 3
        strSql = "update  [生产_流程] set [流程]=replace([流程],',013,',',014,013,') where [版号]=@bh and [序号]=@xh and [类别]='片流程' and ([车间] is null or [车间]='')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "delete  [生产_流程] where [版号]=@bh and [序号]=@xh and [类别]='片流程' and [车间] in ('013','014')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "insert into  [生产_流程]([版号],[类别],[序号],[车间],[流程],[创建时间]) select @bh,[类别],@xh,[车间],[流程],getdate() from  [生产_流程] where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  [版号]='基本流程' and [类别]='片流程' and [车间] in ('013','014')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
      Case 4
        strSql = "update  [生产_流程] set [流程]=replace([流程],',014,',',014,013,') where [版号]=@bh and [序号]=@xh and [类别]='片流程' and ([车间] is null or [车间]='')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "delete  [生产_流程] where [版号]=@bh and [序号]=@xh and [类别]='片流程' and [车间] in ('013','014')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "insert into  [生产_流程]([版号],[类别],[序号],[车间],[流程],[创建时间]) select @bh,[类别],@xh,[车间],[流程],getdate() from  [生产_流程] where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  [版号]='基本流程' and [类别]='片流程' and [车间] in ('013','014')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
      Case 5
        strSql = "update  [生产_流程] set [流程]=replace([流程],',014,',',') where [版号]=@bh and [序号]=@xh and [类别]='片流程' and ([车间] is null or [车间]='')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "delete  [生产_流程] where [版号]=@bh and [序号]=@xh and [类别]='片流程' and [车间] in ('013','014')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "insert into  [生产_流程]([版号],[类别],[序号],[车间],[流程],[创建时间]) select @bh,[类别],@xh,[车间],[流程],getdate() from  [生产_流程] where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  [版号]='基本流程' and [类别]='片流程' and [车间]='013'"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
      Case 6
        strSql = "update  [生产_流程] set [流程]=replace([流程],',013,',',') where [版号]=@bh and [序号]=@xh and [类别]='片流程' and ([车间] is null or [车间]='')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "delete  [生产_流程] where [版号]=@bh and [序号]=@xh and [类别]='片流程' and [车间] in ('013','014')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "insert into  [生产_流程]([版号],[类别],[序号],[车间],[流程],[创建时间]) select @bh,[类别],@xh,[车间],[流程],getdate() from  [生产_流程] where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  [版号]='基本流程' and [类别]='片流程' and [车间]='014'"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
      ' Case 7 does the same as roll case 7, but on plateRoute, with st5 as its position.
      Case 7
        plateRoute = plateRoute.Replace("013,", ",").Replace("014,", "")
        st5 = plateRoute.IndexOf(",镀铬,")
        If st5 < 0 Then st5 = plateRoute.IndexOf(",凹样,")
        If st5 < 0 Then st5 = 0
        plateRoute = plateRoute.Insert(st5, ",013")
        strSql = "update  [生产_流程] set [流程]=@lc where [版号]=@bh and [序号]=@xh and [类别]='片流程' and ([车间] is null or [车间]='')"
        ' Setting @lc here replaces whatever roll route op 7 left on the parameter, so the plate
        ' header gets plateRoute, not rollRoute.
        cmd.Parameters("@lc").Value = plateRoute
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()

        strSql = "delete  [生产_流程] where [版号]=@bh and [序号]=@xh and [类别]='片流程' and [车间] in ('013','014')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "insert into  [生产_流程]([版号],[类别],[序号],[车间],[流程],[创建时间]) select @bh,[类别],@xh,[车间],[流程],getdate() from  [生产_流程] where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  [版号]='基本流程' and [类别]='片流程' and [车间]='013'"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
      ' Case 8 inserts ",014" into plateRoute in front of 镀铬, else 凹样, else at the start. It then
      ' copies the 014 step rows.
      Case 8
        st6 = plateRoute.IndexOf(",镀铬,")
        If st6 < 0 Then st6 = plateRoute.IndexOf(",凹样,")
        If st6 < 0 Then st6 = 0
        plateRoute = plateRoute.Insert(st6, ",014")
        strSql = "update  [生产_流程] set [流程]=@lc where [版号]=@bh and [序号]=@xh and [类别]='片流程' and ([车间] is null or [车间]='')"
        cmd.Parameters("@lc").Value = plateRoute
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "delete  [生产_流程] where [版号]=@bh and [序号]=@xh and [类别]='片流程' and [车间] in ('013','014')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "insert into  [生产_流程]([版号],[类别],[序号],[车间],[流程],[创建时间]) select @bh,[类别],@xh,[车间],[流程],getdate() from  [生产_流程] where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  [版号]='基本流程' and [类别]='片流程' and [车间]='014'"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
      ' Case 9 inserts ",014,013" by the same position rule, then copies step rows for both
      ' workshops.
      Case 9
        st7 = plateRoute.IndexOf(",镀铬,")
        If st7 < 0 Then st7 = plateRoute.IndexOf(",凹样,")
        If st7 < 0 Then st7 = 0
        plateRoute = plateRoute.Insert(st7, ",014,013")
        strSql = "update  [生产_流程] set [流程]=@lc where [版号]=@bh and [序号]=@xh and [类别]='片流程' and ([车间] is null or [车间]='')"
        cmd.Parameters("@lc").Value = plateRoute
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "delete  [生产_流程] where [版号]=@bh and [序号]=@xh and [类别]='片流程' and [车间] in ('013','014')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "insert into  [生产_流程]([版号],[类别],[序号],[车间],[流程],[创建时间]) select @bh,[类别],@xh,[车间],[流程],getdate() from  [生产_流程] where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  [版号]='基本流程' and [类别]='片流程' and [车间] in ('013','014')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
      ' Case 10 does the same as roll case 10, on the 片流程 header and step rows.
      Case 10
        '电雕改无雕刻
        strSql = "update  [生产_流程] set [流程]=replace(replace([流程],',013,',','),',014,',',') where [版号]=@bh and [序号]=@xh and [类别]='片流程' and ([车间] is null or [车间]='')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "delete  [生产_流程] where [版号]=@bh and [序号]=@xh and [类别]='片流程' and [车间]='013'"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
      Case 11
        '光雕改无雕刻
        strSql = "update  [生产_流程] set [流程]=replace(replace([流程],',013,',','),',014,',',') where [版号]=@bh and [序号]=@xh and [类别]='片流程' and ([车间] is null or [车间]='')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "delete  [生产_流程] where [版号]=@bh and [序号]=@xh and [类别]='片流程' and [车间] in ('013','014')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
      Case 12
        '光电合雕改无雕刻
        strSql = "update  [生产_流程] set [流程]=replace(replace([流程],',013,',','),',014,',',') where [版号]=@bh and [序号]=@xh and [类别]='片流程' and ([车间] is null or [车间]='')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "delete  [生产_流程] where [版号]=@bh and [序号]=@xh and [类别]='片流程' and [车间] in ('013','014')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
      Case 13
        '电雕改电光合雕
        strSql = "update  [生产_流程] set [流程]=replace([流程],',013,',',013,014,') where [版号]=@bh and [序号]=@xh and [类别]='片流程' and ([车间] is null or [车间]='')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "delete  [生产_流程] where [版号]=@bh and [序号]=@xh and [类别]='片流程' and [车间] in ('013','014')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "insert into  [生产_流程]([版号],[类别],[序号],[车间],[流程],[创建时间]) select @bh,[类别],@xh,[车间],[流程],getdate() from  [生产_流程] where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  [版号]='基本流程' and [类别]='片流程' and [车间] in ('013','014')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
      Case 14
        '光雕改电光合雕
        strSql = "update  [生产_流程] set [流程]=replace([流程],',014,',',013,014,') where [版号]=@bh and [序号]=@xh and [类别]='片流程' and ([车间] is null or [车间]='')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "delete  [生产_流程] where [版号]=@bh and [序号]=@xh and [类别]='片流程' and [车间] in ('013','014')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "insert into  [生产_流程]([版号],[类别],[序号],[车间],[流程],[创建时间]) select @bh,[类别],@xh,[车间],[流程],getdate() from  [生产_流程] where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  [版号]='基本流程' and [类别]='片流程' and [车间] in ('013','014')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
      ' Case 15 runs the same three-pass placeholder swap as roll case 15, on the plate header.
      Case 15
        '光电合雕该电光合雕
        strSql = "update  [生产_流程] set [流程]=replace(replace(replace([流程],',014,',',|013|,'),',013,',',014,'),',|013|,',',013,') where [版号]=@bh and [序号]=@xh and [类别]='片流程' and ([车间] is null or [车间]='')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
      ' Case 16 does the same as roll case 16, with st8 as the position: ",005,凹样," becomes
      ' ",005,013,014,凹样,".
      Case 16
        '无雕刻改电光合雕
        plateRoute = plateRoute.Replace("013,", ",").Replace("014,", "")
        st8 = plateRoute.IndexOf(",镀铬,")
        If st8 < 0 Then st8 = plateRoute.IndexOf(",凹样,")
        If st8 < 0 Then st8 = 0
        plateRoute = plateRoute.Insert(st8, ",013,014")
        strSql = "update  [生产_流程] set [流程]=@lc where [版号]=@bh and [序号]=@xh and [类别]='片流程' and ([车间] is null or [车间]='')"
        cmd.Parameters("@lc").Value = plateRoute
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "delete  [生产_流程] where [版号]=@bh and [序号]=@xh and [类别]='片流程' and [车间] in ('013','014')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "insert into  [生产_流程]([版号],[类别],[序号],[车间],[流程],[创建时间]) select @bh,[类别],@xh,[车间],[流程],getdate() from  [生产_流程] where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  [版号]='基本流程' and [类别]='片流程' and [车间] in ('013','014')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
      Case 17
        '电光合掉改电雕
        strSql = "update  [生产_流程] set [流程]=replace([流程],',014,',',') where [版号]=@bh and [序号]=@xh and [类别]='片流程' and ([车间] is null or [车间]='')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "delete  [生产_流程] where [版号]=@bh and [序号]=@xh and [类别]='片流程' and [车间] in ('013','014')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "insert into  [生产_流程]([版号],[类别],[序号],[车间],[流程],[创建时间]) select @bh,[类别],@xh,[车间],[流程],getdate() from  [生产_流程] where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  [版号]='基本流程' and [类别]='片流程' and [车间]='013'"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
      Case 18
        '电光合雕改光雕
        strSql = "update  [生产_流程] set [流程]=replace([流程],',013,',',') where [版号]=@bh and [序号]=@xh and [类别]='片流程' and ([车间] is null or [车间]='')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "delete  [生产_流程] where [版号]=@bh and [序号]=@xh and [类别]='片流程' and [车间] in ('013','014')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "insert into  [生产_流程]([版号],[类别],[序号],[车间],[流程],[创建时间]) select @bh,[类别],@xh,[车间],[流程],getdate() from  [生产_流程] where (dbo.[生产_流程].[State] =0 or dbo.[生产_流程].[State] is null) and  [版号]='基本流程' and [类别]='片流程' and [车间]='014'"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
      Case 19
        '电光合雕改光电合雕
        strSql = "update  [生产_流程] set [流程]=replace(replace(replace([流程],',014,',',|013|,'),',013,',',014,'),',|013|,',',013,') where [版号]=@bh and [序号]=@xh and [类别]='片流程' and ([车间] is null or [车间]='')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
      Case 20
        '电光合雕改无雕刻
        strSql = "update  [生产_流程] set [流程]=replace(replace([流程],',013,',','),',014,',',') where [版号]=@bh and [序号]=@xh and [类别]='片流程' and ([车间] is null or [车间]='')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
        strSql = "delete  [生产_流程] where [版号]=@bh and [序号]=@xh and [类别]='片流程' and [车间] in ('013','014')"
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
    End Select


    '添加日志------------------------------------------------------------

    logText = ""
    ' Each text here matches the Chinese comment on the same op in the roll block, so the log
    ' names the change that was applied.
    Select Case op
      Case 1
        logText = "电雕改光雕"
      Case 2
        logText = "光雕改电雕"
      Case 3
        logText = "电雕改光电合雕"
      Case 4
        logText = "光雕改光电合雕"
      Case 5
        logText = "光电合雕改电雕"
      Case 6
        logText = "光电合雕改光雕"
      Case 7
        logText = "无雕刻改电雕"
      Case 8
        logText = "无雕刻改光雕"
      Case 9
        logText = "无雕刻改光电合雕"
      Case 10
        logText = "电雕改无雕刻"
      Case 11
        logText = "光雕改无雕刻"
      Case 12
        logText = "光电合雕改无雕刻"
      Case 13
        logText = "电雕改电光合雕"
      Case 14
        logText = "光雕改电光合雕"
      Case 15
        logText = "光电合雕该电光合雕"
      Case 16
        logText = "无雕刻改电光合雕"
      Case 17
        logText = "电光合掉改电雕"
      Case 18
        logText = "电光合雕改光雕"
      Case 19
        logText = "电光合雕改光电合雕"
      Case 20
        logText = "电光合雕改无雕刻"
    End Select
    ' The log text is the fixed prefix, then bh, xh and the change name. For op 1 with bh "A1"
    ' and xh "2" it reads "工艺审核中修改流程,版号A1序号2电雕改光雕". A Nothing bh or xh concatenates as empty
    ' text.
    logText = "工艺审核中修改流程,版号" & bh & "序号" & xh & logText
    ' [人员] is always written as an empty string. The staff number goes to [人员编号].
    strSql = "insert into  [日志表]([日期],[部门],[人员],[人员编号],[日志],[ip地址]) values(getdate(),@dept,'',@personCode,@rz,@ip)"
    cmd.Parameters.AddWithValue("@dept", If(dept, String.Empty))
    cmd.Parameters.AddWithValue("@personCode", If(personCode, String.Empty))
    ' @rz needs no Nothing check, because logText was assigned a string just above.
    cmd.Parameters.AddWithValue("@rz", logText)
    cmd.Parameters.AddWithValue("@ip", If(ip, String.Empty))
    cmd.CommandText = strSql
    ' The log insert is the last statement, so it runs only if every route statement succeeded. A
    ' failed change leaves no log row.
    cmd.ExecuteNonQuery()
    ' Removes exactly the seven parameters added here, so the caller can reuse cmd. Parameters
    ' the caller added itself stay. If any statement above throws, this loop is not reached and
    ' the seven stay on cmd.
    For Each name As String In New String() {"@bh", "@xh", "@lc", "@dept", "@personCode", "@rz", "@ip"}
      ' Each name was added exactly once in this call, so each RemoveAt finds its entry. The names
      ' match the AddWithValue calls one for one.
      cmd.Parameters.RemoveAt(name)
    Next


  End Sub

End Class
