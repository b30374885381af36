Imports TELLEVAN.DataBase
Imports TELLEVAN.RemoteProcessDAL
Imports System.Data
Imports System.Data.SqlClient

Partial Public Class ClsBan



#Region "车间排产完成记录"

    ''' <summary>
    ''' Records that a plate finished a workshop step, writing one row to 生产_车间完成记录表, either by
    ''' updating the open record or by inserting a new one. The last parameter, when it holds rows,
    ''' adds one PRDHPD row per entry, linked to the record's id. When bzhi is True the record is
    ''' written with the 1900-1-1 placeholder completion time, so it stays open for a later call.
    ''' </summary>
    Public Sub Cjscrecord(ByVal cmd As SqlCommand, ByVal banhao As String, ByVal zhshu As Double, ByVal xh As String, ByVal cj As String, ByVal jincj As String, ByVal jihua As String, ByVal sysTime As String, ByVal caozuo As String, ByVal b As struBan, ByVal reason As String, ByVal bzhi As Boolean, fgbz As Integer, dtTZHDTime As DataTable)


        Dim hasRecord As Boolean

        ' Rows still holding the 1900-1-1 placeholder are open records. This stamps every such row
        ' of this plate and workshop with the server time, whatever its State.
        strSql = "update 生产_车间完成记录表 set 完成时间=getdate() where 完成时间='1900-1-1' and 版号='" & Replace(banhao, "'", "''") & "' and 车间='" & Replace(cj, "'", "''") & "'"
        g_Data.ExecuteNonQuery(cmd, strSql)

        ' Only open rows of active State are read, newest id first, so dt.Rows(0) is the latest
        ' one. dt is a class field shared with the other methods.
        strSql = "select * from 生产_车间完成记录表 where (dbo.[生产_车间完成记录表].[State] =0 or dbo.[生产_车间完成记录表].[State] is null) and  版号='" & Replace(banhao, "'", "''") & "' and 车间='" & Replace(cj, "'", "''") & "' and 完成时间='1900-1-1' order by id desc"
        dt = g_Data.GetDataTable(cmd, strSql)
        If dt.Rows.Count > 0 Then
            hasRecord = True
        End If

        ' The composer's field lists are thread-static and shared with every caller, so they are
        ' reset here and then filled by the calls below into a single statement.
        TELLEVAN.DataBase.Tools.InitcomposeStr()

        If hasRecord = True Then
            '"版号,支数,序号,车间,版类,分类,类别,版长,周长,完成时间,操作者,看样标志,进车间时间,累计时间,计划时间,误时")

            If banhao Like "[1,2,3]*" Then '包装版
                TELLEVAN.DataBase.Tools.SetTxtValue("分类", "包装版")
            ElseIf banhao Like "[4,5,8]*" Then '烟版
                TELLEVAN.DataBase.Tools.SetTxtValue("分类", "烟版")
            ElseIf banhao Like "[6,7,9,p]*" Then '特版
                TELLEVAN.DataBase.Tools.SetTxtValue("分类", "特版")
            End If

            TELLEVAN.DataBase.Tools.SetTxtValue("版号", banhao)
            ' SetValue writes a raw expression, so the update adds to the stored count. For
            ' example, a stored 3 with zhshu 2 becomes 支数=支数+2, which is 5.
            TELLEVAN.DataBase.Tools.SetValue("支数", "支数+" & zhshu)
            ' The raw expression appends xh to the stored 序号 text. Because SetValue adds no
            ' quotes, the apostrophes in xh are doubled here by hand.
            TELLEVAN.DataBase.Tools.SetValue("序号", "序号+'" + Replace(xh, "'", "''") + "'")
            TELLEVAN.DataBase.Tools.SetTxtValue("车间", cj)

            TELLEVAN.DataBase.Tools.SetTxtValue("版类", b.banlei)
            TELLEVAN.DataBase.Tools.SetTxtValue("类别", b.guilei)
            TELLEVAN.DataBase.Tools.SetValue("返工标志", fgbz)
            TELLEVAN.DataBase.Tools.SetNumValue("版长", b.bchang)
            TELLEVAN.DataBase.Tools.SetNumValue("周长", b.zhchang)
            TELLEVAN.DataBase.Tools.SetTxtValue("操作者", caozuo)
            ' IIf yields the Integer 1 or 0, which SetTxtValue quotes as '1' or '0'.
            TELLEVAN.DataBase.Tools.SetTxtValue("看样标志", IIf(b.zt.kybzhi = True, 1, 0))
            If b.zt.teji <> "" Then
                TELLEVAN.DataBase.Tools.SetTxtValue("特急", b.zt.teji)
            End If
            If b.zt.reprint = True Then
                TELLEVAN.DataBase.Tools.SetValue("重打样", 1)
            End If

            If jincj <> "" Then
                TELLEVAN.DataBase.Tools.SetTxtValue("进车间时间", jincj)
                ' Hours spent in the workshop, from entry to sysTime. For example, 08:00 to 14:30
                ' gives 6.5. Both texts must parse as dates under CDate.
                Dim t As TimeSpan = CDate(sysTime).Subtract(CDate(jincj))
                TELLEVAN.DataBase.Tools.SetNumValue("累计时间", t.TotalHours)
            End If
            If bzhi = True Then
                TELLEVAN.DataBase.Tools.SetTxtValue("完成时间", "1900-1-1")
            Else
                TELLEVAN.DataBase.Tools.SetTxtValue("完成时间", sysTime)
            End If

            If jihua <> "" Then
                TELLEVAN.DataBase.Tools.SetTxtValue("计划时间", jihua)
                Dim t As TimeSpan = CDate(sysTime).Subtract(CDate(jihua))
                ' The delay is positive when the step ends after the planned time and is rounded
                ' to two decimals. For example, a plan of 10:00 and a finish at 11:20 gives 1.33.
                TELLEVAN.DataBase.Tools.SetNumValue("误时", Math.Round(t.TotalHours, 2))
            End If
            ' Written as an N'...' literal so Unicode text survives; a reason of Nothing is
            ' written as NULL.
            TELLEVAN.DataBase.Tools.SetTxtValueN("原因", reason)
            ' Inside this branch the condition already holds, so strSql is always the update.
            If hasRecord = True Then
                strSql = TELLEVAN.DataBase.Tools.ComposetoStr("update", "生产_车间完成记录表", "版号='" & Replace(banhao, "'", "''") & "' and 完成时间='1900-1-1' ")
            End If
        Else

            If banhao Like "[1,2,3]*" Then '包装版
                TELLEVAN.DataBase.Tools.SetTxtValue("分类", "包装版")
            ElseIf banhao Like "[4,5,8]*" Then '烟版
                TELLEVAN.DataBase.Tools.SetTxtValue("分类", "烟版")
            ElseIf banhao Like "[6,7,9,p]*" Then '特版
                TELLEVAN.DataBase.Tools.SetTxtValue("分类", "特版")
            End If

            TELLEVAN.DataBase.Tools.SetTxtValue("版号", banhao)
            TELLEVAN.DataBase.Tools.SetNumValue("支数", zhshu)
            TELLEVAN.DataBase.Tools.SetTxtValue("序号", xh)
            TELLEVAN.DataBase.Tools.SetTxtValue("车间", cj)
            TELLEVAN.DataBase.Tools.SetTxtValue("版类", b.banlei)
            TELLEVAN.DataBase.Tools.SetTxtValue("类别", b.guilei)
            TELLEVAN.DataBase.Tools.SetValue("返工标志", fgbz)
            TELLEVAN.DataBase.Tools.SetNumValue("版长", b.bchang)
            TELLEVAN.DataBase.Tools.SetNumValue("周长", b.zhchang)
            TELLEVAN.DataBase.Tools.SetTxtValue("操作者", caozuo)
            TELLEVAN.DataBase.Tools.SetTxtValue("看样标志", IIf(b.zt.kybzhi = True, 1, 0))
            If b.zt.teji <> "" Then
                TELLEVAN.DataBase.Tools.SetTxtValue("特急", b.zt.teji)
            End If
            If b.zt.reprint = True Then
                TELLEVAN.DataBase.Tools.SetValue("重打样", 1)
            End If

            If jincj <> "" Then
                TELLEVAN.DataBase.Tools.SetTxtValue("进车间时间", jincj)
                Dim t As TimeSpan = CDate(sysTime).Subtract(CDate(jincj))
                TELLEVAN.DataBase.Tools.SetNumValue("累计时间", t.TotalHours)
            End If
            If bzhi = True Then
                TELLEVAN.DataBase.Tools.SetTxtValue("完成时间", "1900-1-1")
            Else
                TELLEVAN.DataBase.Tools.SetTxtValue("完成时间", sysTime)
            End If
            If jihua <> "" Then
                TELLEVAN.DataBase.Tools.SetTxtValue("计划时间", jihua)
                Dim t As TimeSpan = CDate(sysTime).Subtract(CDate(jihua))
                TELLEVAN.DataBase.Tools.SetNumValue("误时", Math.Round(t.TotalHours, 2))
            End If
            TELLEVAN.DataBase.Tools.SetTxtValueN("原因", reason)

            strSql = TELLEVAN.DataBase.Tools.ComposetoStr("insert", "生产_车间完成记录表", "")
        End If
        ' Runs whichever statement the branch composed, through the caller's command and so inside
        ' its transaction.
        g_Data.ExecuteNonQuery(cmd, strSql)

        If dtTZHDTime IsNot Nothing Then
            If dtTZHDTime.Rows.Count > 0 Then
                ' An updated record keeps its own id. After an insert, @@identity on the same
                ' connection gives the new row's id. GetOneResult returns text, which is converted
                ' to Decimal.
                Dim cjWcID As Decimal = If(hasRecord, dt.Rows(0)("id"), g_Data.GetOneResult(cmd, "select @@identity"))
                InsertHPD(cmd, cjWcID, banhao, xh, cj, jincj, sysTime, fgbz, dtTZHDTime)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Always inserts a new completion record, with group, engraving process and the auto-line
    ''' flag. The reprint reason is written only for a reprint. Afterwards, any MES equipment still
    ''' holding this plate, sequence and process is released.
    ''' </summary>
    Public Sub Cjscrecord(ByVal cmd As SqlCommand, ByVal banhao As String, ByVal zhshu As Double, ByVal xh As String, ByVal cj As String, ByVal jincj As String, ByVal jihua As String, ByVal sysTime As String, ByVal caozuo As String, ByVal b As struBan, ByVal xiaozu As String, ByVal xxx As Boolean, ByVal ddgy As String, fgbz As Integer, dtTZHDTime As DataTable, Optional ByVal bAutoLineJG As Integer = 0)

        '"版号,支数,序号,车间,版类,分类,类别,版长,周长,完成时间,操作者,小组,xxx,电雕工艺,看样标志,进车间时间,累计时间,计划时间,误时")
        TELLEVAN.DataBase.Tools.InitcomposeStr()

        TELLEVAN.DataBase.Tools.SetTxtValue("版号", banhao)
        TELLEVAN.DataBase.Tools.SetNumValue("支数", zhshu)
        TELLEVAN.DataBase.Tools.SetTxtValue("序号", xh)
        TELLEVAN.DataBase.Tools.SetTxtValue("车间", cj)
        TELLEVAN.DataBase.Tools.SetTxtValue("版类", b.banlei)
        TELLEVAN.DataBase.Tools.SetTxtValue("分类", b.fenlei)
        TELLEVAN.DataBase.Tools.SetTxtValue("类别", b.guilei)
        TELLEVAN.DataBase.Tools.SetValue("返工标志", fgbz)
        TELLEVAN.DataBase.Tools.SetNumValue("版长", b.bchang)
        TELLEVAN.DataBase.Tools.SetNumValue("周长", b.zhchang)
        TELLEVAN.DataBase.Tools.SetTxtValue("操作者", caozuo)
        TELLEVAN.DataBase.Tools.SetTxtValueN("小组", xiaozu)
        TELLEVAN.DataBase.Tools.SetTxtValue("电雕工艺", ddgy)
        TELLEVAN.DataBase.Tools.SetTxtValue("看样标志", IIf(b.zt.kybzhi = True, 1, 0))
        If b.zt.teji <> "" Then
            TELLEVAN.DataBase.Tools.SetTxtValue("特急", b.zt.teji)
        End If
        If b.zt.reprint = True Then
            TELLEVAN.DataBase.Tools.SetValue("重打样", 1)
            TELLEVAN.DataBase.Tools.SetTxtValueN("原因", b.DayangReason)
        End If

        If jincj <> "" Then
            TELLEVAN.DataBase.Tools.SetTxtValue("进车间时间", jincj)
            Dim t As TimeSpan = CDate(sysTime).Subtract(CDate(jincj))
            TELLEVAN.DataBase.Tools.SetNumValue("累计时间", t.TotalHours)
        End If

        TELLEVAN.DataBase.Tools.SetTxtValue("完成时间", sysTime)

        If jihua <> "" Then
            TELLEVAN.DataBase.Tools.SetTxtValue("计划时间", jihua)
            Dim t As TimeSpan = CDate(sysTime).Subtract(CDate(jihua))
            TELLEVAN.DataBase.Tools.SetNumValue("误时", Math.Round(t.TotalHours, 2))
        End If
        TELLEVAN.DataBase.Tools.SetNumValue("bAutoLineJG", bAutoLineJG)

        strSql = TELLEVAN.DataBase.Tools.ComposetoStr("insert", "生产_车间完成记录表", "")
        g_Data.ExecuteNonQuery(cmd, strSql)

        If dtTZHDTime IsNot Nothing Then
            If dtTZHDTime.Rows.Count > 0 Then
                ' InsertHPD resets the shared composer, so it is called only after the completion
                ' insert has been composed and run.
                Dim cjWcID As Decimal = g_Data.GetOneResult(cmd, "select @@identity")
                InsertHPD(cmd, cjWcID, banhao, xh, cj, jincj, sysTime, fgbz, dtTZHDTime)
            End If
        End If

        ' The query runs through cmd, so it sees uncommitted writes of the same transaction. It
        ' returns "" when no equipment holds this plate.
        Dim result As String = g_Data.GetOneResult(cmd, "select equipment_code from MES_DC_EQUIPMENT where cbanhao='" & Replace(banhao, "'", "''") & "' and cxuhao='" & Replace(xh, "'", "''") & "' and process_code='" & Replace(cj, "'", "''") & "'")

        If result <> "" Then
            ' The release is logged as type 3 before the equipment row is cleared, because the
            ' update below removes the plate and sequence that the lookup matched on.
            strSql = "insert into  MES_DC_XFLog(unitid,gwcode,eqcode,cbanhao,cxuhao,ddatetime,itype,iperson) values(1,'" + Replace(cj, "'", "''") + "','" + result + "','" + Replace(banhao, "'", "''") + "','" + Replace(xh, "'", "''") + "',getdate(),3,'" & g_CurrentUserID & "') "
            g_Data.ExecuteNonQuery(cmd, strSql)

            ' Once cbanhao and cxuhao are blanked, the lookup above no longer matches, so
            ' repeating the call logs nothing more.
            strSql = "update MES_DC_EQUIPMENT set iJGStatus=0,cbanhao='',cxuhao='',dDateTime=null where cbanhao='" & Replace(banhao, "'", "''") & "' and cxuhao='" & Replace(xh, "'", "''") & "' and process_code='" & Replace(cj, "'", "''") & "'"
            g_Data.ExecuteNonQuery(cmd, strSql)

            strSql = "delete from  MES_DC_Adgust  where cbanhao='" & Replace(banhao, "'", "''") & "' and cxuhao='" & Replace(xh, "'", "''") & "' and gwcode='" & Replace(cj, "'", "''") & "'"
            g_Data.ExecuteNonQuery(cmd, strSql)
        End If
    End Sub

    ''' <summary>
    ''' Same insert as the overload above, plus the main-plate process in 工序. It writes no auto-line
    ''' flag and does no MES release.
    ''' </summary>
    Public Sub Cjscrecord(ByVal cmd As SqlCommand, ByVal banhao As String, ByVal zhshu As Double, ByVal xh As String, ByVal cj As String, ByVal jincj As String, ByVal jihua As String, ByVal sysTime As String, ByVal caozuo As String, ByVal b As struBan, ByVal xiaozu As String, ByVal xxx As Boolean, ByVal ddgy As String, ByVal zzbgx As String, fgbz As Integer, dtTZHDTime As DataTable) '凹版用主版工序

        TELLEVAN.DataBase.Tools.InitcomposeStr()
        TELLEVAN.DataBase.Tools.SetTxtValue("版号", banhao)
        TELLEVAN.DataBase.Tools.SetNumValue("支数", zhshu)
        TELLEVAN.DataBase.Tools.SetTxtValue("序号", xh)
        TELLEVAN.DataBase.Tools.SetTxtValue("车间", cj)
        TELLEVAN.DataBase.Tools.SetTxtValue("版类", b.banlei)
        TELLEVAN.DataBase.Tools.SetTxtValue("分类", b.fenlei)
        TELLEVAN.DataBase.Tools.SetTxtValue("类别", b.guilei)
        TELLEVAN.DataBase.Tools.SetValue("返工标志", fgbz)
        TELLEVAN.DataBase.Tools.SetNumValue("版长", b.bchang)
        TELLEVAN.DataBase.Tools.SetNumValue("周长", b.zhchang)
        TELLEVAN.DataBase.Tools.SetTxtValue("操作者", caozuo)
        TELLEVAN.DataBase.Tools.SetTxtValueN("小组", xiaozu)
        TELLEVAN.DataBase.Tools.SetTxtValue("电雕工艺", ddgy)
        TELLEVAN.DataBase.Tools.SetTxtValue("工序", zzbgx)
        TELLEVAN.DataBase.Tools.SetTxtValue("看样标志", IIf(b.zt.kybzhi = True, 1, 0))
        If b.zt.teji <> "" Then
            TELLEVAN.DataBase.Tools.SetTxtValue("特急", b.zt.teji)
        End If
        If b.zt.reprint = True Then
            TELLEVAN.DataBase.Tools.SetValue("重打样", 1)
            TELLEVAN.DataBase.Tools.SetTxtValueN("原因", b.DayangReason)
        End If
        If jincj <> "" Then
            TELLEVAN.DataBase.Tools.SetTxtValue("进车间时间", jincj)
            Dim t As TimeSpan = CDate(sysTime).Subtract(CDate(jincj))
            TELLEVAN.DataBase.Tools.SetNumValue("累计时间", t.TotalHours)
        End If
        TELLEVAN.DataBase.Tools.SetTxtValue("完成时间", sysTime)
        If jihua <> "" Then
            TELLEVAN.DataBase.Tools.SetTxtValue("计划时间", jihua)
            Dim t As TimeSpan = CDate(sysTime).Subtract(CDate(jihua))
            TELLEVAN.DataBase.Tools.SetNumValue("误时", Math.Round(t.TotalHours, 2))
        End If

        strSql = TELLEVAN.DataBase.Tools.ComposetoStr("insert", "生产_车间完成记录表", "")

        g_Data.ExecuteNonQuery(cmd, strSql)

        If dtTZHDTime IsNot Nothing Then
            If dtTZHDTime.Rows.Count > 0 Then
                Dim cjWcID As Decimal = g_Data.GetOneResult(cmd, "select @@identity")
                InsertHPD(cmd, cjWcID, banhao, xh, cj, jincj, sysTime, fgbz, dtTZHDTime)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Writes one PRDHPD row per row of dtTZHDTime, and HPD02 ties each row to the completion
    ''' record id. The columns 类型, 开始时间, 结束时间 and 时长 must exist and be non-null, since DBNull does
    ''' not convert to String.
    ''' </summary>
    Private Sub InsertHPD(ByVal cmd As SqlCommand, ByVal cjWcID As Decimal, ByVal banhao As String, ByVal xh As String, ByVal cj As String, ByVal jincj As String, ByVal sysTime As String, fgbz As Integer, dtTZHDTime As DataTable)
        If dtTZHDTime IsNot Nothing Then
            Dim begin As String
            Dim final As String
            Dim leixi As String
            Dim selfdef As String
            For i As Integer = 0 To dtTZHDTime.Rows.Count - 1
                leixi = dtTZHDTime.Rows(i)("类型")
                begin = dtTZHDTime.Rows(i)("开始时间")
                final = dtTZHDTime.Rows(i)("结束时间")
                selfdef = dtTZHDTime.Rows(i)("时长")

                ' Each pass restarts the composer, so the fields of one row never carry into the
                ' next.
                TELLEVAN.DataBase.Tools.InitcomposeStr()
                TELLEVAN.DataBase.Tools.SetValue("HPD02", cjWcID) '工序完成ID
                TELLEVAN.DataBase.Tools.SetTxtValue("HPD03", cj)
                TELLEVAN.DataBase.Tools.SetTxtValue("HPD04", banhao)
                TELLEVAN.DataBase.Tools.SetTxtValue("HPD05", xh)
                TELLEVAN.DataBase.Tools.SetValue("HPD06", fgbz)
                TELLEVAN.DataBase.Tools.SetTxtValue("HPD07", leixi)
                TELLEVAN.DataBase.Tools.SetTxtValue("HPD08", begin)
                TELLEVAN.DataBase.Tools.SetTxtValue("HPD09", final)
                ' SetValue adds no quotes, so 时长 goes into the SQL as a bare value and must be
                ' numeric text.
                TELLEVAN.DataBase.Tools.SetValue("HPD10", selfdef)
                strSql = TELLEVAN.DataBase.Tools.ComposetoStr("insert", "PRDHPD", "")
                g_Data.ExecuteNonQuery(cmd, strSql)

            Next
        End If
    End Sub

    Public Sub InsertHPD_KTZ(ByVal cmd As SqlCommand, ByVal banhao As String, ByVal xh As String, ByVal cj As String, ByVal TZTime As String, ByVal sysTime As String, fgbz As Integer)
        ' ident_current gives the last identity made for 生产_开停制 in any session. It is read through
        ' the default connection, not through cmd.
        Dim cjWcID As Decimal = g_Data.GetOneResult("select ident_current('生产_开停制')")

        Dim type As String = "2"
        ' The pause length in hours from whole minutes. For example, 90 minutes becomes 1.5.
        ' DateDiff counts minute boundaries crossed, so seconds are ignored.
        Dim selfdef As String = DateDiff(DateInterval.Minute, Convert.ToDateTime(TZTime), Convert.ToDateTime(sysTime)) / 60.0

        TELLEVAN.DataBase.Tools.InitcomposeStr()
        TELLEVAN.DataBase.Tools.SetValue("HPD02", cjWcID) '工序完成ID
        TELLEVAN.DataBase.Tools.SetTxtValue("HPD03", cj)
        TELLEVAN.DataBase.Tools.SetTxtValue("HPD04", banhao)
        TELLEVAN.DataBase.Tools.SetTxtValue("HPD05", xh)
        TELLEVAN.DataBase.Tools.SetValue("HPD06", fgbz)
        TELLEVAN.DataBase.Tools.SetTxtValue("HPD07", type)
        TELLEVAN.DataBase.Tools.SetTxtValue("HPD08", TZTime)
        TELLEVAN.DataBase.Tools.SetTxtValue("HPD09", sysTime)
        TELLEVAN.DataBase.Tools.SetValue("HPD10", selfdef)
        strSql = TELLEVAN.DataBase.Tools.ComposetoStr("insert", "PRDHPD", "")
        g_Data.ExecuteNonQuery(cmd, strSql)
    End Sub

    ''' <summary>
    ''' Returns, for one or more plates, the dates of stop and start events after jincj. The event
    ''' types kept depend on the workshop: 009 keeps 1, 2 and 3; a child department of 010 keeps 2
    ''' and 3; all others keep 1 and 3.
    ''' </summary>
    Public Function GetTZTime(cj As String, banhao As String, jincj As String) As DataTable

        strSql = "create table #t_TZ(id decimal(18,0),版号 varchar(50),停制日期" & vbTab & "datetime,开制日期 DateTime)" &
            " declare @sql varchar(2000) declare @cj varchar(50) set @cj='" & Replace(cj, "'", "''") & "'"
        ' banhao may hold several plates, split on commas. Its apostrophes are doubled twice
        ' because it sits in a literal inside @sql, which is itself a literal. For example, A'1 is
        ' written as A''''1, becomes A''1 inside @sql, and is A'1 when exec runs.
        strSql = strSql & " set @sql='insert into #t_TZ(版号,停制日期,开制日期)" &
            " select 版号,停制日期,开制日期 from 生产_开停制" &
            " where 版号 in (select [substring] from dbo.TELLEVAN_fn_Split2(''" & Replace(banhao, "'", "''''") & "'','',''))'" &
            " if(@cj='009') begin set @sql=@sql+' and 类型 in (1,2,3)' end"
        strSql = strSql & " else if(dbo.HD_fn_IsChildDept('LB0004', '010', @cj)=1) begin set @sql=@sql+' and 类型 in (2,3)' end"
        strSql = strSql & " else begin set @sql=@sql+' and 类型 in (1,3)' end"
        strSql = strSql & " set @sql=@sql+' order by ID'"
        strSql = strSql & "exec(@sql)"
        ' RQ is the stop date, or the start date when the stop date is NULL. The temp table is
        ' dropped within the same batch.
        strSql = strSql & "select 版号,RQ from(select 版号,isnull(停制日期,开制日期) RQ from #t_TZ ) T where RQ>'" & jincj & "' drop table #t_TZ"
        dt = g_Data.GetDataTable(strSql)
        Return dt
    End Function

    Public Function GetHDTime(jincj As String, sysTime As String) As DataTable
        ' Each holiday window starts at 假期 plus begintime hours. It ends at 假期 plus endtime hours,
        ' or at the next midnight when endtime is 0 or NULL. For example, begintime 8 and endtime
        ' 0 give 08:00 to midnight, with num 16. Only non-empty windows lying wholly between jincj
        ' and sysTime are kept, and deleted entries are skipped.
        strSql = "select beginTime,endTime,DATEDIFF(hour, beginTime,endTime) num from (select Dateadd(hour,isnull(begintime,0),假期) beginTime,(case when isnull(endtime,0)=0 then Dateadd(day,1,假期) else Dateadd(hour,isnull(endtime,0),假期) end) endTime from sb_HolidaySet where isnull(bDel,0)=0) T where beginTime>='" & jincj & "' and endTime<='" & sysTime & "' and beginTime<endTime"
        dt = g_Data.GetDataTable(strSql)
        Return dt
    End Function

    Public Function getParameterValuebyKey(ByVal pKey As String) As String
        Dim sql As String
        ' A NULL parameter comes back as '0', while a missing name gives "" through GetOneResult.
        sql = " select isnull(参数,'0') 参数 from 参数表 where 参数名称 ='" & pKey & "'"
        Return g_Data.GetOneResult(sql)
    End Function

    Public Function GetZZ_Area_PC() As DataTable
        Dim sql As String
        ' Totals the area as 版长 × 周长 × 支数 / 1,000,000 and the piece count over products in
        ' production. For example, 1000 × 500 × 4 gives 2.00. A progress row with NULL 看样标志 fails
        ' the <>1 test and is left out. With no match, both totals are 0.
        sql = "declare @iArea decimal(18,2),@iPC decimal(18,2) " & _
            " SELECT @iArea=isnull(SUM(a.版长 * a.周长 * a.支数 / 1000000.00),0) ,@iPC=isnull(SUM(a.支数),0) " & _
            " FROM [生产_产品资料表] a inner join [生产_生产进度表] b on a.[版号]=b.[版号] and b.[看样标志]<>1" & _
            " WHERE (a.state=0 or a.state is null) and (a.状态 = '在制') AND (a.归类 = '0' OR a.归类 = '1') " & _
            " select @iArea iArea,@iPC iPC"
        Return g_Data.GetDataTable(sql)
    End Function

    Public Function DoShutImprove(ByVal sType As String, ByVal iArea As Decimal, ByVal iPC As Decimal, ByVal sAreaMax As String, ByVal sPCMax As String, ByVal sUserName As String, ByVal sReason As String, ByVal sTGSpan As String) As Boolean
        Dim sql As String
        ' The parameter is always set to sType. For 1 the earliest recovery time is now; for 2 it
        ' is now plus sTGSpan hours; for 0 every open record is closed, with iType copied into
        ' bClosed. Any other sType changes only the parameter.
        sql = "update 参数表 set 参数='" & sType & "' where 参数名称='停工改善状态' "
        If sType = "1" Then
            sql = sql & " insert into PRD_shut_improve_Record([dDate],[dBeginDate],[iArea],[iPC],[iType],[cAreaMax],[cPCMax],[cPerson],[bClosed],cReason,dMinDate_Recovery) " & _
                " select convert(VARCHAR(10),getdate(),120),getdate()," & iArea.ToString & "," & iPC.ToString & "," & sType & ",'" & sAreaMax & "','" & sPCMax & "','" & sUserName & "',0 ,'" & Replace(sReason, "'", "''") & "',getdate()"
        ElseIf sType = "2" Then
            sql = sql & " insert into PRD_shut_improve_Record([dDate],[dBeginDate],[iArea],[iPC],[iType],[cAreaMax],[cPCMax],[cPerson],[bClosed],cReason,dMinDate_Recovery) " & _
                " select convert(VARCHAR(10),getdate(),120),getdate()," & iArea.ToString & "," & iPC.ToString & "," & sType & ",'" & sAreaMax & "','" & sPCMax & "','" & sUserName & "',0 ,'" & Replace(sReason, "'", "''") & "',DATEADD(hour," & sTGSpan & ",getdate())"
        ElseIf sType = "0" Then
            sql = sql & " update PRD_shut_improve_Record set [bClosed]=[iType],[dOperateDate]=getdate(),[cPersonHF]='" & g_CurrentUserName & "' where [bClosed]=0 "
        End If
        Return g_Data.ExecuteNonQuery(sql)
    End Function

    Public Function newBan(ByVal ban As struBan) As struBan
        ' struBan is compared with Nothing, so it is a reference type. The caller's object is
        ' therefore marked and returned, not a copy.
        If ban Is Nothing Then
            ban = New struBan
        End If
        ban.lb = "创建"
        Return ban
    End Function

    Public Shared Function getFangShi(ByVal fenlei As String, ByVal banlei As String, ByVal firststr As String) As String
        Dim sql As String
        ' Shared lookups in 生产_版号规则 keyed by product type, roll category and first character. They
        ' return "" when no rule matches, and 计算方式 falls back to 1 when its column is NULL.
        sql = "select isnull(计算方式,1) as 计算方式 from 生产_版号规则 where 产品品种='" & fenlei & "' and 版辊类别='" & banlei & "' and 首字符='" & firststr & "'"
        Return g_Data.GetOneResult(sql)

    End Function

    Public Shared Function getShengChan(ByVal fenlei As String, ByVal banlei As String, ByVal firststr As String) As String
        Dim sql As String
        sql = "select 生产能力 from 生产_版号规则 where 产品品种='" & fenlei & "' and 版辊类别='" & banlei & "' and 首字符='" & firststr & "'"
        Return g_Data.GetOneResult(sql)
    End Function

    Public Shared Function getYunShu(ByVal fenlei As String, ByVal banlei As String, ByVal firststr As String) As String
        Dim sql As String
        sql = "select 运输时间 from 生产_版号规则 where 产品品种='" & fenlei & "' and 版辊类别='" & banlei & "' and 首字符='" & firststr & "'"
        Return g_Data.GetOneResult(sql)
    End Function

#End Region
End Class
