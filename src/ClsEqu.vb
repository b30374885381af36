' Reads and writes the equipment table 设备表 and the repair table 维修 through g_Data. The Search
' methods build a SELECT string and return a DataTable. WXWC, UpDateSB, UpDateSB1 and AddWX run
' their statements through a SqlCommand passed in by the caller. Each write follows the same order
' on Tools: InitcomposeStr first, then one setter call per column, then ComposetoStr to produce
' the update or insert text. The query and write methods all build their statement in the shared
' strSql field, so one instance should not run two of these calls at once.
Imports System.Data.SqlClient
Imports TELLEVAN.DataBase

Public Class ClsEqu
    ''' <summary>
    ''' Holds the statement currently being built; each query or write method overwrites it, and it
    ''' keeps no useful value between calls.
    ''' </summary>
    Dim strSql As String
    ''' <summary>
    ''' Matches 设备名称 exactly and returns only the 厂内编号 column, so the result may hold zero, one or
    ''' several rows when names repeat. Doubling single quotes keeps a name that contains an
    ''' apostrophe inside the SQL literal.
    ''' </summary>
    Public Function SearchBH(ByVal SearchName As String) As DataTable
        strSql = "SELECT 厂内编号 FROM 设备表 WHERE 设备名称 = '" & Replace(SearchName, "'", "''") & "'"
        Return g_Data.GetDataTable(strSql)
    End Function
    Public Function SearchCJWXWC(ByVal bumen As String) As DataTable
        ' Returns repair rows for one workshop with their stored codes replaced by readable
        ' values: person numbers become cPerFeature2 from sb_Person, and workshop, completion and
        ' task-type codes become localized names through correlated subqueries.
        strSql = " SELECT a.ID, a.设备名称, a.厂内编号, a.维修时间, a.维修内容, a.故障现象, a.故障原因, a.故障性质, f.cPerFeature2 AS 报障人," _
                        & " ( select cPerFeature2 from sb_Person where cPerFeature1=a.人员编号 ) as 维修人,"
        strSql = strSql & " (SELECT cPerFeature2 FROM sb_Person WHERE cPerFeature1 = a.任务安排人) AS 安排人,"
        ' Under zh-CN the base text column is used; under any other culture the column named after
        ' the culture is read, falling back to the base column when it is NULL, e.g. "en-US" gives
        ' isnull([en-US],dbo.sb_Department.cDeptName).
        strSql = strSql & " a.完成时间, a.维修记录,a.误期原因, a.考核, (SELECT " & IIf(g_CurrentCultureName = "zh-CN", "dbo.sb_Department.cDeptName", "isnull([" & g_CurrentCultureName & "],dbo.sb_Department.cDeptName)")
        ' A department row whose cfeetype is 'LB0005' is excluded, so a repair in such a workshop
        ' returns NULL in 使用车间.
        strSql = strSql & " as cDeptName FROM sb_department WHERE cdeptcode = a.使用车间 AND cfeetype <> 'LB0005') AS 使用车间,"
        strSql = strSql & " (SELECT " & IIf(g_CurrentCultureName = "zh-CN", "dbo.sb_NormalType.cText", "isnull([" & g_CurrentCultureName & "],dbo.sb_NormalType.cText)")
        strSql = strSql & " as cText FROM sb_NormalType WHERE ccode = a.是否完成 AND ctype = 'taskComplete') AS 是否完成,"
        strSql = strSql & " (SELECT " & IIf(g_CurrentCultureName = "zh-CN", "dbo.sb_NormalType.cText", "isnull([" & g_CurrentCultureName & "],dbo.sb_NormalType.cText)")
        strSql = strSql & " as cText FROM sb_NormalType WHERE ccode = a.任务类型 AND ctype = 'taskType') AS 任务类型"
        strSql = strSql & " FROM dbo.维修 a LEFT OUTER JOIN"
        strSql = strSql & " dbo.sb_Person f ON a.报障人 = f.cPerFeature1"
        ' Keeps only rows with 验收 = '0' and 是否完成 other than '0', limited to the given workshop
        ' code.
        strSql = strSql & " WHERE (验收 = '0') and (是否完成 <> '0') AND a.使用车间 = '" & Replace(bumen, "'", "''") & "'"
        Return g_Data.GetDataTable(strSql)
    End Function
    ''' <summary>
    ''' Updates one repair row chosen by WX.ID. WC selects which group of columns is written: "1"
    ''' writes the completion fields and "2" writes the acceptance fields; the string is compared
    ''' with numbers through implicit conversion.
    ''' </summary>
    Public Sub WXWC(ByVal cmd As SqlClient.SqlCommand, ByVal WX As WX, ByVal WC As String)
        Tools.InitcomposeStr()
        If WC = 1 Then
            Tools.SetTxtValueN("故障原因", WX.gzyy)
            Tools.SetTxtValue("故障性质", WX.gzxz)
            Tools.SetTxtValue("是否完成", WX.wc)
            Tools.SetTxtValue("完成时间", WX.wctime)
            Tools.SetTxtValueN("维修记录", WX.wxjl)
            Tools.SetTxtValueN("误期原因", WX.wqyy)
            Tools.SetTxtValueN("考核", WX.kh)
            Tools.SetTxtValueN("备注", WX.bz)
        ElseIf WC = 2 Then
            ' This branch writes only the three acceptance columns and leaves the completion
            ' fields as stored.
            Tools.SetTxtValue("验收", WX.ys)
            Tools.SetTxtValue("验收结果", WX.ysjg)
            Tools.SetTxtValue("验收时间", WX.ystime)
        End If
        ' The ID is placed in the condition without quotes, so WX.ID must hold a plain numeric
        ' key.
        strSql = Tools.ComposetoStr("update", "维修", "ID = " & WX.ID)
        g_Data.ExecuteNonQuery(cmd, strSql)
    End Sub
    ''' <summary>
    ''' Rewrites almost every column of the equipment row whose 厂内编号 equals AddSB.cnbh. Because cnbh
    ''' is both the key and a written column, this call cannot renumber a device. ID, djsj, Speed,
    ''' iType and CJLX are not written.
    ''' </summary>
    Public Sub UpDateSB(ByVal cmd As SqlClient.SqlCommand, ByVal AddSB As SheBei)
        Tools.InitcomposeStr()
        Tools.SetTxtValueN("设备名称", AddSB.name)
        Tools.SetTxtValueN("型号", AddSB.xh)
        Tools.SetTxtValueN("序列号", AddSB.xlh)
        Tools.SetTxtValue("入厂时间", AddSB.rctime)
        Tools.SetTxtValueN("厂内编号", AddSB.cnbh)
        Tools.SetTxtValue("使用车间", AddSB.usedcj)
        Tools.SetTxtValue("经手人", AddSB.jsren)
        Tools.SetTxtValue("验收人", AddSB.ysren)
        Tools.SetTxtValue("设备状态", AddSB.sbnow)
        Tools.SetTxtValue("设备类型", AddSB.sblx)
        Tools.SetTxtValueN("备注", AddSB.bz)
        Tools.SetTxtValue("办事处", AddSB.bsc)
        Tools.SetTxtValueN("产地", AddSB.cd)
        Tools.SetTxtValueN("技术指标", AddSB.jszb)
        Tools.SetTxtValueN("随机技术", AddSB.sjjs)
        Tools.SetTxtValue("保养人", AddSB.byren)
        Tools.SetTxtValue("人员编号", AddSB.renBH)
        Tools.SetNumValue("原值", AddSB.yuanzhi)
        Tools.SetNumValue("累计折旧值", AddSB.ljzj)
        Tools.SetNumValue("残值率", AddSB.czl)
        Tools.SetTxtValue("折旧方式", AddSB.zjfs)
        Tools.SetNumValue("是否记提", AddSB.isTJ)
        Tools.SetNumValue("最大工作值", AddSB.zdgzz)
        Tools.SetTxtValue("开始记提时间", AddSB.ksjtsj)
        ' A Nothing or empty jglx is stored as an empty string.
        Tools.SetTxtValue("cJGLXCode", IIf(String.IsNullOrEmpty(AddSB.jglx), "", AddSB.jglx))
        Tools.SetNumValue("cJGType", AddSB.jgfs)
        Tools.SetNumValue("JGLimit1", AddSB.JGLimit1)
        Tools.SetNumValue("JGLimit2", AddSB.JGLimit2)
        Tools.SetNumValue("JGLimit3", AddSB.JGLimit3)
        Tools.SetNumValue("JGLimit4", AddSB.JGLimit4)
        Tools.SetNumValue("JGLimit5", AddSB.JGLimit5)
        Tools.SetNumValue("JGLimit6", AddSB.JGLimit6)
        Tools.SetNumValue("JgZq1", AddSB.JgZq1)
        Tools.SetNumValue("JgZq2", AddSB.JgZq2)
        Tools.SetNumValue("JgZq3", AddSB.JgZq3)
        Tools.SetNumValue("iWidth", AddSB.iWidth)
        Tools.SetNumValue("iHeight", AddSB.iHeight)
        Tools.SetTxtValue("工序", AddSB.gongxu)
        ' Quotes in cnbh are doubled before it becomes the key literal.
        strSql = Tools.ComposetoStr("update", "设备表", "[厂内编号]='" & Replace(AddSB.cnbh, "'", "''") & "'")
        g_Data.ExecuteNonQuery(cmd, strSql)
    End Sub
    ''' <summary>
    ''' Lists equipment with status, type and receiver codes translated into text. The LEFT OUTER
    ''' JOINs keep devices whose codes match nothing; those columns come back NULL.
    ''' </summary>
    Public Function SearchSBbycj(ByVal cj As String) As DataTable
        strSql = " SELECT a.设备名称, a.型号, a.序列号, a.入厂时间, a.厂内编号,"
        strSql = strSql & " (SELECT " & IIf(g_CurrentCultureName = "zh-CN", "dbo.sb_Department.cDeptName", "isnull([" & g_CurrentCultureName & "],dbo.sb_Department.cDeptName)")
        strSql = strSql & " as cDeptName"
        strSql = strSql & " FROM sb_department"
        strSql = strSql & "  WHERE a.使用车间 = cdeptcode AND cFeetype <> 'LB0005') AS 使用车间,"
        strSql = strSql & "  (SELECT cPerFeature2"
        strSql = strSql & " FROM sb_Person "
        strSql = strSql & " WHERE cPerFeature1 = a.经手人) AS 经手人, e.cPerFeature2 AS 验收人, "
        strSql = strSql & " c.cText AS 设备状态, d.cText AS 设备类型, a.备注, a.办事处"
        strSql = strSql & " FROM dbo.设备表 a LEFT OUTER JOIN"
        strSql = strSql & "         (SELECT ccode, " & IIf(g_CurrentCultureName = "zh-CN", "dbo.sb_NormalType.cText", "isnull([" & g_CurrentCultureName & "],dbo.sb_NormalType.cText)")
        strSql = strSql & " as cText"
        strSql = strSql & "     FROM sb_NormalType "
        strSql = strSql & "    WHERE cType = 'AssetStatus') c ON a.设备状态 = c.ccode LEFT OUTER JOIN"
        strSql = strSql & "    (SELECT ccode, " & IIf(g_CurrentCultureName = "zh-CN", "dbo.sb_NormalType.cText", "isnull([" & g_CurrentCultureName & "],dbo.sb_NormalType.cText)")
        strSql = strSql & " as cText"
        strSql = strSql & " FROM sb_NormalType "
        strSql = strSql & "  WHERE cType = 'AssetType') d ON a.设备类型 = d.ccode LEFT OUTER JOIN"
        strSql = strSql & " dbo.sb_Person e ON a.验收人 = e.cPerFeature1"
        ' An empty workshop code adds no WHERE clause, so every device is returned.
        If cj <> "" Then
            strSql = strSql & " where 使用车间='" & Replace(cj, "'", "''") & "' "
        End If
        Return g_Data.GetDataTable(strSql)
    End Function
    ''' <summary>
    ''' Builds the filter first and prepends the SELECT afterwards. "车间" returns one row per device,
    ''' and "设备" returns a count per device name. A SearchName of "全部" means no name filter, and an
    ''' empty cj means no workshop filter.
    ''' </summary>
    Public Function SearchSB(ByVal SearchLX As String, ByVal SearchName As String, ByVal cj As String) As DataTable
        strSql = ""
        If SearchLX = "车间" Then
            If Not SearchName = "全部" Then
                strSql = strSql & " WHERE 设备名称 = '" & Replace(SearchName, "'", "''") & "'"
            End If
            If Not cj = "" Then
                ' The first condition opens with WHERE and a later one joins with AND. For
                ' example, SearchName "全部" with cj "A1" gives " WHERE 使用车间 = 'A1'".
                If strSql = "" Then
                    strSql = strSql & " WHERE 使用车间 = '" & Replace(cj, "'", "''") & "'"
                Else
                    strSql = strSql & " AND 使用车间 = '" & Replace(cj, "'", "''") & "'"
                End If
            End If
            strSql = "select 设备名称, 型号, 序列号, 入厂时间, 厂内编号, 使用车间, 经手人, 验收人, 设备状态, 设备类型, 备注, 办事处 from 设备表" & strSql
        ElseIf SearchLX = "设备" Then
            If Not SearchName = "全部" Then
                strSql = strSql & " WHERE 设备名称 = '" & Replace(SearchName, "'", "''") & "'"
            End If
            If Not cj = "" Then
                If strSql = "" Then
                    strSql = strSql & " WHERE 使用车间 = '" & Replace(cj, "'", "''") & "'"
                Else
                    strSql = strSql & " AND 使用车间 = '" & Replace(cj, "'", "''") & "'"
                End If
            End If
            ' Rows are grouped by 设备名称, so three devices sharing one name come back as one row
            ' with 台数 = 3.
            strSql = "SELECT 设备名称, COUNT(*) AS 台数 FROM 设备表" & strSql & " GROUP BY 设备名称"
        End If
        Return g_Data.GetDataTable(strSql)
    End Function
    ''' <summary>
    ''' Filters by 入厂时间 between two dates formatted by Date-to-string conversion under the current
    ''' culture. SearchName is read differently per mode: a workshop code for "车间" and a device name
    ''' for "设备".
    ''' </summary>
    Public Function SearchSB(ByVal SearchLX As String, ByVal SearchName As String, ByVal atime As Date, ByVal btime As Date) As DataTable
        If SearchLX = "车间" Then
            strSql = "select 设备名称, 型号, 序列号, 入厂时间, 厂内编号, 使用车间, 经手人, 验收人, 设备状态, 设备类型, 备注, 办事处 from 设备表" & " WHERE 入厂时间 BETWEEN '" & atime & "' AND '" & btime & "'"
            ' In "车间" mode an empty SearchName skips the workshop filter.
            If Not SearchName = "" Then
                strSql = strSql & " AND 使用车间 = '" & Replace(SearchName, "'", "''") & "'"
            End If
        ElseIf SearchLX = "设备" Then
            strSql = "SELECT 设备名称, 使用车间,  型号, 入厂时间, 厂内编号,经手人, 验收人, 设备状态 FROM 设备表" _
                    & " WHERE 入厂时间 BETWEEN '" & atime & "' AND '" & btime & "'"
            ' In "设备" mode "全部" skips the name filter.
            If Not SearchName = "全部" Then
                strSql = strSql & " AND 设备名称 = '" & Replace(SearchName, "'", "''") & "'"
            End If
        End If

        Return g_Data.GetDataTable(strSql)
    End Function
    ''' <summary>
    ''' Returns every repair row whose 维修时间 falls in the calendar month of wxtime. The range runs
    ''' from day 1 to the day given by Date.DaysInMonth, without zero padding: for February of a
    ''' leap year the bounds are "year-2-1" and "year-2-29".
    ''' </summary>
    Public Function SearchWX(ByVal wxtime As Date) As DataTable
        strSql = "SELECT ID, 设备名称, 使用车间, 厂内编号, 维修时间, 是否完成, 维修内容, 任务类型, 故障现象, 故障原因, 故障性质, 报障人,(select cPerFeature2 from sb_Person where cPerFeature1=人员编号) as 维修人, 任务安排人, 故障级别, 完成时间, 维修记录, 误期原因, 考核 FROM 维修" _
        & " WHERE (维修时间 BETWEEN '" & wxtime.Year & "-" & wxtime.Month & "-1' AND '" & wxtime.Year & "-" & wxtime.Month & "-" & Date.DaysInMonth(wxtime.Year, wxtime.Month) & "')"
        Return g_Data.GetDataTable(strSql)
    End Function
    ''' <summary>
    ''' Same lookups as SearchCJWXWC, across all workshops, limited to 维修时间 between the two dates
    ''' with no completion filter.
    ''' </summary>
    Public Function SearchWX(ByVal awxtime As Date, ByVal bwxtime As Date) As DataTable
        strSql = " SELECT a.ID, a.设备名称, a.厂内编号,"
        strSql = strSql & " (SELECT " & IIf(g_CurrentCultureName = "zh-CN", "dbo.sb_Department.cDeptName", "isnull([" & g_CurrentCultureName & "],dbo.sb_Department.cDeptName)")
        strSql = strSql & " as cDeptName FROM sb_department WHERE cdeptcode = a.使用车间 AND cFeetype <> 'LB0005') AS 使用车间,"
        strSql = strSql & " (SELECT " & IIf(g_CurrentCultureName = "zh-CN", "dbo.sb_NormalType.cText", "isnull([" & g_CurrentCultureName & "],dbo.sb_NormalType.cText)")
        strSql = strSql & " as cText FROM sb_NormalType WHERE ccode = a.任务类型 AND ctype = 'taskType') AS 任务类型, a.维修时间,"
        strSql = strSql & " (SELECT " & IIf(g_CurrentCultureName = "zh-CN", "dbo.sb_NormalType.cText", "isnull([" & g_CurrentCultureName & "],dbo.sb_NormalType.cText)")
        strSql = strSql & " as cText FROM sb_NormalType  WHERE ccode = a.是否完成 AND ctype = 'taskComplete') AS 是否完成, a.维修内容, "
        strSql = strSql & " a.故障现象, a.故障原因, a.故障性质, f.cPerFeature2 AS 报障人, ( select cPerFeature2 from sb_Person where cPerFeature1=a.人员编号) as 维修人,"
        strSql = strSql & " (SELECT cPerFeature2 FROM sb_Person WHERE cPerFeature1 = a.任务安排人) AS 安排人, a.完成时间, a.维修记录, "
        strSql = strSql & " a.误期原因, a.考核   FROM dbo.维修 a LEFT OUTER JOIN dbo.sb_Person f ON a.报障人 = f.cPerFeature1"
        strSql = strSql & " WHERE (a.维修时间 BETWEEN ' " & awxtime & " ' AND '" & bwxtime & "')"
        Return g_Data.GetDataTable(strSql)
    End Function
    ''' <summary>
    ''' Month-range query like the one above, with an added completion filter: "已完成" keeps 是否完成
    ''' &lt;&gt; '0' and "未完成" keeps 是否完成 = '0'. "全部" adds nothing beyond the month.
    ''' </summary>
    Public Function SearchWX(ByVal wxtime As Date, ByVal wc As String) As DataTable
        If wc = "全部" Then
            strSql = " WHERE (维修时间 BETWEEN '" & wxtime.Year & "-" & wxtime.Month & "-1' AND '" & wxtime.Year & "-" & wxtime.Month & "-" & Date.DaysInMonth(wxtime.Year, wxtime.Month) & "')"
        ElseIf wc = "已完成" Then
            strSql = " WHERE (维修时间 BETWEEN '" & wxtime.Year & "-" & wxtime.Month & "-1' AND '" & wxtime.Year & "-" & wxtime.Month & "-" & Date.DaysInMonth(wxtime.Year, wxtime.Month) & "') AND 是否完成 <> '0'"
        ElseIf wc = "未完成" Then
            strSql = " WHERE (维修时间 BETWEEN '" & wxtime.Year & "-" & wxtime.Month & "-1' AND '" & wxtime.Year & "-" & wxtime.Month & "-" & Date.DaysInMonth(wxtime.Year, wxtime.Month) & "') AND 是否完成 = '0'"
        End If
        ' The WHERE text built above is appended after the fixed column list.
        strSql = "SELECT ID, 设备名称, 使用车间, 厂内编号, 维修时间, 是否完成, 维修内容, 任务类型, 故障现象, 故障原因, 故障性质, 报障人, ( select cPerFeature2 from sb_Person where cPerFeature1=人员编号) as 维修人, 任务安排人, 故障级别, 完成时间, 维修记录, 误期原因, 考核 FROM 维修" & strSql
        Return g_Data.GetDataTable(strSql)
    End Function
    ''' <summary>
    ''' Same three completion choices as the previous overload, but bounded by two explicit dates
    ''' instead of a calendar month.
    ''' </summary>
    Public Function SearchWX(ByVal awxtime As Date, ByVal bwxtime As Date, ByVal wc As String) As DataTable
        If wc = "全部" Then
            strSql = " WHERE (维修时间 BETWEEN '" & awxtime & "' AND '" & bwxtime & "')"
        ElseIf wc = "已完成" Then
            strSql = " WHERE (维修时间 BETWEEN '" & awxtime & "' AND '" & bwxtime & "') AND 是否完成 <> '0'"
        ElseIf wc = "未完成" Then
            strSql = " WHERE (维修时间 BETWEEN '" & awxtime & "' AND '" & bwxtime & "') AND 是否完成 = '0'"
        End If
        strSql = "SELECT ID, 设备名称, 使用车间, 厂内编号, 维修时间, 是否完成, 维修内容, 任务类型, 故障现象, 故障原因, 故障性质, 报障人,( select cPerFeature2 from sb_Person where cPerFeature1=人员编号) as 维修人, 任务安排人, 故障级别, 完成时间, 维修记录, 误期原因, 考核 FROM 维修" & strSql
        Return g_Data.GetDataTable(strSql)
    End Function
    ''' <summary>
    ''' Date-range query whose completion filter compares 是否完成 directly with wc, so wc must be the
    ''' stored code rather than a label. An empty wc or "全部" skips the filter, and an empty cj skips
    ''' the workshop filter.
    ''' </summary>
    Public Function SearchWX(ByVal awxtime As Date, ByVal bwxtime As Date, ByVal wc As String, ByVal cj As String) As DataTable
        strSql = "SELECT ID, 设备名称, 使用车间, 厂内编号, 维修时间, 是否完成, 维修内容, 任务类型, 故障现象, 故障原因, 故障性质, 报障人, (select cPerFeature2 from sb_Person where cPerFeature1=人员编号) as 维修人, 任务安排人, 故障级别, 完成时间, 维修记录, 误期原因, 考核 FROM 维修"
        strSql = strSql & " WHERE (维修时间 BETWEEN '" & awxtime & "' AND '" & bwxtime & "')"
        If wc <> "" And wc <> "全部" Then
            strSql = strSql & " AND 是否完成 = '" & Replace(wc, "'", "''") & "'"
        End If
        If cj <> "" Then
            strSql = strSql & " AND 使用车间 = '" & Replace(cj, "'", "''") & "'"
        End If
        Return g_Data.GetDataTable(strSql)
    End Function
    ''' <summary>
    ''' Returns every repair row with 是否完成 = '0', with no date or workshop limit.
    ''' </summary>
    Public Function SearchWX() As DataTable
        strSql = "SELECT ID, 设备名称, 使用车间, 厂内编号, 维修时间, 维修内容, 任务类型, 故障现象, 故障原因, 故障性质, 报障人, (select cPerFeature2 from sb_Person where cPerFeature1=人员编号) as 维修人, 任务安排人, 故障级别, 是否完成, 完成时间, 维修记录, 误期原因, 考核 FROM 维修 WHERE (是否完成 = '0')"
        Return g_Data.GetDataTable(strSql)
    End Function
    ''' <summary>
    ''' Inserts one repair row built from AddWX. The completion and acceptance-result fields of WX
    ''' are left for WXWC to fill in later.
    ''' </summary>
    Public Sub AddWX(ByVal cmd As SqlClient.SqlCommand, ByVal AddWX As WX)
        Tools.InitcomposeStr()
        Tools.SetTxtValueN("设备名称", AddWX.name)
        Tools.SetTxtValue("使用车间", AddWX.usedcj)
        Tools.SetTxtValue("厂内编号", AddWX.cnbh)
        Tools.SetTxtValue("维修时间", AddWX.wxtime)
        Tools.SetTxtValueN("维修内容", AddWX.wxnr)
        Tools.SetTxtValue("任务类型", AddWX.rwlx)
        Tools.SetTxtValueN("故障现象", AddWX.gzxx)
        Tools.SetTxtValueN("故障原因", AddWX.gzyy)
        Tools.SetTxtValue("故障性质", AddWX.gzxz)
        Tools.SetTxtValue("报障人", AddWX.bzren)
        ' 人员编号 is not taken straight from the structure; it is the value ClsEmployee.getNumByRen
        ' returns for wxren.
        Tools.SetTxtValue("人员编号", ClsEmployee.getNumByRen(AddWX.wxren))
        Tools.SetTxtValue("任务安排人", AddWX.rwapren)
        Tools.SetTxtValue("故障级别", AddWX.gzjb)
        Tools.SetTxtValue("是否完成", AddWX.wc)
        Tools.SetTxtValueN("验收", AddWX.ys)
        ' An insert takes no condition, so an empty string is passed as the third argument.
        strSql = Tools.ComposetoStr("insert", "维修", "")
        g_Data.ExecuteNonQuery(cmd, strSql)
    End Sub
    ''' <summary>
    ''' Writes only 设备状态 for the device keyed by 厂内编号 and leaves every other column untouched.
    ''' </summary>
    Public Sub UpDateSB1(ByVal cmd As SqlClient.SqlCommand, ByVal AddSB As SheBei)
        Tools.InitcomposeStr()
        Tools.SetTxtValue("设备状态", AddSB.sbnow)
        strSql = Tools.ComposetoStr("update", "设备表", "[厂内编号]='" & Replace(AddSB.cnbh, "'", "''") & "'")
        g_Data.ExecuteNonQuery(cmd, strSql)
    End Sub
    ''' <summary>
    ''' Fills a ComboBox from any query: the first column's name becomes DisplayMember, and the
    ''' whole table becomes the data source. DisplayMember is set before DataSource.
    ''' </summary>
    Public Function BindDrp(ByVal mystr As String, ByVal drp As ComboBox) As Boolean
        Dim dt As DataTable
        Try
            dt = g_Data.GetDataTable(mystr)
            ' A query returning no columns fails here and ends in the Catch branch.
            Dim dp As String = dt.Columns(0).ColumnName
            drp.DisplayMember = dp
            drp.DataSource = dt
            Return True
        Catch ex As Exception
            ' Any failure, in the query or in the binding, is reported only as False.
            Return False
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Produces a code made of the prefix bh followed by a five-digit random number. When the table
    ''' DataName already holds that code in column field, it calls itself again until it finds an
    ''' unused one.
    ''' </summary>
    Public Function GetBianHao(ByVal bh As String, ByVal DataName As String, ByVal field As String) As String
        Dim num As String = ""
        Dim len As Integer
        Dim skey As String = ""
        Randomize()
        ' Int(Rnd() * 99999) + 1 lies between 1 and 99999, so the string has one to five digits.
        skey = Int(Rnd() * 99999) + 1
        len = skey.Length
        ' Zeros are padded up to five digits: with bh "SB", a random value of 42 has length 2 and
        ' gives "SB" & "000" & "42" = "SB00042".
        Select Case len
            Case 1
                num = bh & "0000" & skey
            Case 2
                num = bh & "000" & skey
            Case 3
                num = bh & "00" & skey
            Case 4
                num = bh & "0" & skey
            Case 5
                num = bh & skey
        End Select
        ' If the code already exists, the recursive result replaces num.
        If Test("SELECT " & field & " FROM " & DataName & " where " & field & "='" & Trim(num) & "'") Then
            num = GetBianHao(bh, DataName, field)
        End If
        Return num
    End Function
    ''' <summary>
    ''' Returns True when the query yields at least one row and False when it yields none.
    ''' </summary>
    Public Function Test(ByVal mystr As String) As Boolean
        Dim dt As DataTable = g_Data.GetDataTable(mystr)
        If dt.Rows.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    '//工序制造部
    Public Structure SheBei
        ''' <summary>
        ''' Carries one equipment row for UpDateSB and UpDateSB1. The decimal fields hold value and
        ''' depreciation figures, and the JG fields are written unchanged to the cJG and JGLimit
        ''' columns.
        ''' </summary>
        Dim name As String '设备名称
        Dim xh As String   '型号
        Dim xlh As String  '序列号
        Dim rctime As DateTime  '入厂时间
        Dim cnbh As String '厂内编号
        Dim usedcj As String '使用车间
        Dim jsren As String '经手人
        Dim ysren As String '验收人
        Dim sbnow As String  '设备状态
        Dim sblx As String '设备类型
        Dim bz As String  '备注
        Dim bsc As String  '办事处
        Dim cd As String    '产地
        Dim jszb As String  '技术指标
        Dim sjjs As String  '随机技术
        Dim byren As String '保养人
        Dim renBH As String '人员编码，项目编号使用到
        Dim ID As String    '系统判断用
        Dim yuanzhi As Decimal ' 原值
        Dim ljzj As Decimal    '累计值
        Dim czl As Decimal     ' 残值率
        Dim zjfs As String  ' 折旧方式
        Dim zdgzz As Double ' 最大工作值
        Dim isTJ As Int16      ' 是否记提
        Dim ksjtsj As DateTime ' 开始记提时间
        Private djsj As DateTime   ' 登记时间
        '//FOR 减值准备
        Dim jglx As String   ' 精度类型
        Dim jgfs As Integer ' 精度方式
        Dim JGLimit1 As Integer
        Dim JGLimit2 As Integer
        Dim JGLimit3 As Integer
        Dim JGLimit4 As Integer
        Dim JGLimit5 As Integer
        Dim JGLimit6 As Integer
        Dim JgZq1 As Integer ' 使用时长
        Dim JgZq2 As Double ' 资产价值
        Dim JgZq3 As Double  ' 剩余使用年限
        Dim iWidth As Double
        Dim iHeight As Double
        Dim gongxu As String
        Dim Speed As String
        Dim iType As Integer
        Dim CJLX As String ' 车间类型
        '//END
    End Structure
    ''' <summary>
    ''' Carries one repair row. AddWX reads the reporting and assignment fields, while WXWC reads ID
    ''' and either the completion group or the acceptance group, depending on its WC argument.
    ''' </summary>
    Public Structure WX
        Dim ID As String
        Dim name As String '设备名称
        Dim cnbh As String ' 厂内编号
        Dim usedcj As String '使用车间
        Dim wxtime As Date '维修时间
        Dim wxnr As String '维修内容
        Dim rwlx As String '任务类型
        Dim gzxx As String '故障现象
        Dim gzyy As String '故障原因
        Dim gzxz As String '故障性质
        Dim bzren As String '报障人
        Dim wxren As String '维修人
        Dim rwapren As String '任务安排人
        Dim gzjb As String '故障级别
        Dim wc As String '是否完成
        Dim wctime As Date '完成时间
        Dim wxjl As String '维修记录
        Dim wqyy As String '误期原因
        Dim kh As String '考核
        Dim bz As String '备注
        Dim ys As String '验收
        Dim ysjg As String '验收结果
        Dim ystime As String '验收时间
    End Structure
    ''' <summary>
    ''' Holds one maintenance task: the device, the task time, the type, the person and the
    ''' completion details.
    ''' </summary>
    Public Structure BYWX
        Dim ID As String
        Dim bybh As String ' 保养维修编号
        Dim sbname As String '设备名称
        Dim xh As String   '型号
        Dim usedcj As String '使用车间
        Dim cnbh As String ' 厂内编号
        Dim time As DateTime '任务时间
        Dim wh As String ' 任务人员编号
        Dim bylx As String '保养类型
        Dim byren As String '保养人
        Dim wc As String '是否完成
        Dim wctime As String '完成时间
        Dim kh As String '考核
        Dim bz As String '备注
        Dim cmbbyren As String
    End Structure
    ''' <summary>
    ''' Holds a device's maintenance plan as seven pairs of a DateTime and a person-number string,
    ''' plus the responsible person in byren.
    ''' </summary>
    Public Structure sbBY
        Dim bybh As String ' 保养维修编号
        Dim sbname As String '设备名称
        Dim xh As String   '型号
        Dim usedcj As String '使用车间
        Dim cnbh As String ' 厂内编号
        Dim rtiem As DateTime ' 入厂的时间
        Dim rwh As String ' 人员编号
        Dim ztiem As DateTime
        Dim zwh As String
        Dim ytiem As DateTime
        Dim ywh As String
        Dim jtiem As DateTime
        Dim jwh As String
        Dim hntiem As DateTime
        Dim hnwh As String
        Dim ntiem As DateTime
        Dim nwh As String
        Dim ttiem As DateTime
        Dim twh As String
        Dim byren As String
    End Structure
    ''' <summary>
    ''' Holds one transfer of a device between workshops, with the old and new workshop, the office
    ''' and the people involved.
    ''' </summary>
    Public Structure sbGH
        Dim name As String ' 设备名称
        Dim cnbh As String ' 厂内编号
        Dim ycj As String ' 原车间
        Dim ncj As String ' 现车间
        Dim rq As String ' 日期
        Dim jsren As String ' 经手人
        Dim spren As String ' 审批人
        Dim yy As String ' 原因
        Dim nbsc As String ' 内部输出
        Dim ybsc As String ' 原办事处
        Dim jsr As String ' 接手人
    End Structure
End Class
