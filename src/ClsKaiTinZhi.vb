' Records 停制 and 开制 events for a banhao in 生产_开停制 and pushes the matching state into the product
' tables, 生产_生产进度表 and the PRDIFO/PRDIFD code columns. Callers first set the public fields and
' then call one of the two tzhi overloads or kzhi, which read those fields rather than parameters.
' queryRecord reads the event history back, with department names resolved for the current
' culture. The strSql, ds, dt and drow fields are shared scratch state for every method, so one
' instance should not run two methods at once. kzhi also adds the elapsed 停制 hours to the product
' tables and moves pending temp_YH and temp_JM amounts into 优惠表, 减免表 and 财务表.
Imports TELLEVAN.DataBase
Imports System.Data.OleDb
Public Class ClsKaiTinZhi
    Dim ban As ClsBan
    Dim strSql As String
    Dim drow As DataRow
    Dim dt As DataTable
    Dim ds As DataSet
    ''' <summary>
    ''' banhao, rqi, bumen, yyin and strPersonCode are the values written by tzhi and kzhi, so they
    ''' must be set before either is called; rqi must also parse with Convert.ToDateTime for kzhi's
    ''' hour calculation.
    ''' </summary>
    Public banhao As String
    Public rqi As String
    Public bumen As String
    Public yyin As String
    Public tpwzhi As String
    Public strPersonCode As String = String.Empty
    Public tgwzhi As String
    ''' <summary>
    ''' pflage and gflage pick which of 片停标志 and 辊停标志 a call touches, and together they decide the
    ''' code written to IFO13 and IFD14.
    ''' </summary>
    Public pflage As Boolean = False
    Public gflage As Boolean = False
    ''' <summary>
    ''' Written to the 类型 column only by kzhi and by the tzhi overload that takes just a command.
    ''' </summary>
    Public KTType As Integer
    Public Sub New(ByVal b As ClsBan)
        ban = b
    End Sub
    ''' <summary>
    ''' The parameter shadows the field banhao, so this queries the value passed in, not the field;
    ''' because the join is an inner join, a banhao with no 生产_生产进度表 row returns no rows.
    ''' </summary>
    Public Function queryRecord(ByVal banhao As String) As DataTable
        Dim strDB As String
        Dim strDeptName As String
        Dim strTPDeptName As String
        ' For zh-CN the plain cDeptName column is used; otherwise the column named after the
        ' culture is read, falling back to cDeptName when it is null.
        If g_CurrentCultureName = "zh-CN" Then
            strDeptName = "cDeptName"
            
        Else
            strDeptName = "isnull([" & g_CurrentCultureName & "],cDeptName) "
           
        End If
        ' The 生产_开停制 rows come from the database name returned here for this banhao, and the
        ' progress table from the name HasDBTable returns.
        strDB = ClsCommon.getHistoryDBName(banhao)
         strTPDeptName = "(select " & strDeptName & " from sb_Department where cDeptCode=a.停制部门 and cFeeType<>'LB0005') as 停制部门"
        ' Rows with State 0 or null are listed in id order; in this query the four position
        ' columns come back as stored codes.
        strSql = "select a.版号,a.停制日期,a.开制日期," & strTPDeptName & ",a.停制原因," & _
                  "(select cPerFeature2 from sb_Person where cPerFeature1 = a.开制人) as 操作人," & _
                  "(select " & strDeptName & " from sb_Department where cDeptCode=a.开制部门 and cFeeType<>'LB0005') as 开制部门" & _
                  ",a.开制原因, " & _
                  "a.停制片位置,a.停制辊位置,a.开制片位置,a.开制辊位置" & _
                   ",isnull(b.片停标志,0) as 片停,isnull(b.辊停标志,0) as 辊停 " & _
                   "from " & strDB & ".dbo.生产_开停制 a inner join " & ClsCommon.HasDBTable(strDB, "生产_生产进度表") & ".dbo.生产_生产进度表 b on a.版号=b.版号" & _
                   " where (a.[State] =0 or a.[State] is null) and " & _
                   " a.版号='" & SqlLiteral(banhao) & "' order by a.id "


        ' Outside zh-CN the whole statement is rebuilt so that the four position codes are also
        ' turned into department names, each taking the first matching sb_Department row.
        If g_CurrentCultureName <> "zh-CN" Then
            strSql = "select a.版号,a.停制日期,a.开制日期," & strTPDeptName & ",a.停制原因," & _
                    "(select cPerFeature2 from sb_Person where cPerFeature1 = a.开制人) as 操作人," & _
                    "(select " & strDeptName & " from sb_Department where cDeptCode=a.开制部门 and cFeeType<>'LB0005') as 开制部门" & _
                    ",a.开制原因," & _
                    "(select top 1 isnull([" & g_CurrentCultureName & "],cDeptName) as cDeptName from sb_Department where cDeptCode=a.停制片位置) as 停制片位置" & _
                    ",(select top 1 isnull([" & g_CurrentCultureName & "],cDeptName) as cDeptName from sb_Department where cDeptCode=a.停制辊位置) as 停制辊位置" & _
                   ",(select top 1 isnull([" & g_CurrentCultureName & "],cDeptName) as cDeptName from sb_Department where cDeptCode=a.开制片位置) as 开制片位置" & _
                   ",(select top 1 isnull([" & g_CurrentCultureName & "],cDeptName) as cDeptName from sb_Department where cDeptCode=a.开制辊位置) as 开制辊位置" & _
                        ",isnull(b.片停标志,0) as 片停,isnull(b.辊停标志,0) as 辊停 " & _
                        "from " & strDB & ".dbo.生产_开停制 a inner join " & ClsCommon.HasDBTable(strDB, "生产_生产进度表") & ".dbo.生产_生产进度表 b on a.版号=b.版号" & _
                        " where (a.[State] =0 or a.[State] is null) and " & _
                        " a.版号='" & SqlLiteral(banhao) & "' order by a.id "
        End If
        queryRecord = g_Data.GetDataTable(strSql)

    End Function
    ''' <summary>
    ''' Writes a 停制 through SetTxtValue/ComposetoStr statements in this order: the two product
    ''' tables, a new 生产_开停制 row, then the progress flags and the PRDIFO/PRDIFD codes. When cmd is
    ''' given, every statement goes through it instead of g_Data's own path.
    ''' </summary>
    Public Sub tzhi(ByVal strState As String, Optional ByVal cmd As SqlClient.SqlCommand = Nothing)
        InitcomposeStr()
        SetTxtValue("状态", "停制")
        ' InitcomposeStr is called again before each table's SetTxtValue calls, so every statement
        ' carries only the values set for that table.
        strSql = ComposetoStr("update", "生产_产品资料表", "版号='" + SqlLiteral(banhao) + "'")
        If cmd Is Nothing Then
            g_Data.ExecuteNonQuery(strSql)
        Else
            g_Data.ExecuteNonQuery(cmd, strSql)
        End If
        InitcomposeStr()
        SetTxtValue("状态", "停制")
        SetTxtValue("停制日期", rqi)
        strSql = ComposetoStr("update", "生产_产品资料主表", "版号='" + SqlLiteral(banhao) + "'")
        If cmd Is Nothing Then
            g_Data.ExecuteNonQuery(strSql)
        Else
            g_Data.ExecuteNonQuery(cmd, strSql)
        End If

        ' The operator is stored in 开制人 even on a 停制 row; 类型 is not set here.
        InitcomposeStr()
        SetTxtValue("版号", banhao)
        SetTxtValue("停制日期", rqi)
        SetTxtValue("停制部门", bumen)
        SetTxtValue("停制原因", yyin)
        SetTxtValue("开制人", strPersonCode)
        strSql = ComposetoStr("insert", "生产_开停制", "")
        If cmd Is Nothing Then
            g_Data.ExecuteNonQuery(strSql)
        Else
            g_Data.ExecuteNonQuery(cmd, strSql)
        End If
        Dim i As Integer
        InitcomposeStr()
        ' Both flags give code 9 and set all three flags; pflage alone gives 2; any other case,
        ' including neither flag, gives 3 and sets 辊停标志 to 1.
        If pflage = True And gflage = True Then
            i = 9
            SetTxtValue("停制标志", 1)
            SetTxtValue("片停标志", 1)
            SetTxtValue("辊停标志", 1)
        ElseIf pflage = True Then
            i = 2
            SetTxtValue("停制标志", 0)
            SetTxtValue("片停标志", 1)
        Else
            i = 3
            SetTxtValue("停制标志", 0)
            SetTxtValue("辊停标志", 1)
        End If
        strSql = ComposetoStr("update", "生产_生产进度表", "版号='" + SqlLiteral(banhao) + "'")
        If cmd Is Nothing Then
            g_Data.ExecuteNonQuery(strSql)
        Else
            g_Data.ExecuteNonQuery(cmd, strSql)
        End If

        InitcomposeStr()
        SetTxtValue("IFO13", i)
        ' The same code i goes to IFO13 in PRDIFO and to IFD14 in PRDIFD, both matched on banhao.
        strSql = ComposetoStr("update", "PRDIFO", "IFO02='" + SqlLiteral(banhao) + "'")
        If cmd Is Nothing Then
            g_Data.ExecuteNonQuery(strSql)
        Else
            g_Data.ExecuteNonQuery(cmd, strSql)
        End If

        InitcomposeStr()
        SetTxtValue("IFD14", i)
        strSql = ComposetoStr("update", "PRDIFD", "IFD02='" + SqlLiteral(banhao) + "'")
        If cmd Is Nothing Then
            g_Data.ExecuteNonQuery(strSql)
        Else
            g_Data.ExecuteNonQuery(cmd, strSql)
        End If
    End Sub
    ''' <summary>
    ''' Writes a 开制 and unlike the tzhi overloads always runs through g_Data directly, so it cannot
    ''' join a caller's command.
    ''' </summary>
    Public Sub kzhi()
        ' Finds the newest open event (开制日期 null, State 0 or null); it only decides whether the 开制
        ' row is written and gives the table layout for the new row.
        strSql = "select top 1 * from 生产_开停制 where (dbo.[生产_开停制].[State] =0 or dbo.[生产_开停制].[State] is null) and  版号='" + SqlLiteral(banhao) + "' and 开制日期 is null order by id desc "
        ds = g_Data.GetDataSet(strSql)
        dt = ds.Tables(0)
        ' When no open event exists, no 开制 row is added, but the flag, hour and money updates
        ' below still run.
        If dt.Rows.Count > 0 Then
            drow = dt.NewRow
            drow("版号") = banhao
            drow("开制日期") = rqi
            drow("开制部门") = bumen
            drow("开制原因") = yyin
            drow("开制人") = strPersonCode
            drow("类型") = KTType
            dt.Rows.Add(drow)

            g_Data.updateDataset(dt, strSql)
        End If
        InitcomposeStr()
        
        ' A flag that is still true keeps its 停制 value; each flag that is false is cleared, and
        ' 停制标志 is cleared whenever at least one is false. With both true nothing is set here.
        If pflage = False And gflage = False Then
            SetTxtValue("停制标志", 0)
            SetTxtValue("片停标志", 0)
            SetTxtValue("辊停标志", 0)
        Else
            If pflage = False Then
                SetTxtValue("片停标志", 0)
                SetTxtValue("停制标志", 0)
            End If
            If gflage = False Then
                SetTxtValue("辊停标志", 0)
                SetTxtValue("停制标志", 0)
            End If
        End If
        strSql = ComposetoStr("update", "生产_生产进度表", "版号='" + SqlLiteral(banhao) + "'")
        g_Data.ExecuteNonQuery(strSql)

        Dim j As Integer
        ' rqi is parsed with the current culture and re-emitted in invariant ISO form so SQL
        ' Server reads it the same way under any language setting. Minutes divided by 60.0 give
        ' hours: a stop at 10:00 reopened at 12:30 is 150 minutes, or 2.5000.
        Dim strTimeSql As String = "select cast(datediff(minute,停制日期,'" & Convert.ToDateTime(rqi).ToString("yyyy-MM-dd'T'HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "')/60.0 as decimal(20,4)) as 停制时间 from 生产_开停制 " & _
                    " where 版号='" & SqlLiteral(banhao) & "' order by 停制日期 desc "
        ' The rows are ordered by 停制日期 descending, so the newest stop comes first in the result.
        Dim tzTime As Decimal = GetNum(g_Data.GetOneResult(strTimeSql))
        ' Invariant formatting keeps a dot as the decimal separator in the SQL text; the hours are
        ' added to any existing 停制时间 in both product tables.
        Dim strSql1 As String = "update 生产_产品资料主表 set 停制时间=isnull(停制时间,0)+ " & tzTime.ToString(System.Globalization.CultureInfo.InvariantCulture) & " where 版号='" & SqlLiteral(banhao) & "'"
        Dim strSql2 As String = "update 生产_产品资料表 set 停制时间=isnull(停制时间,0)+ " & tzTime.ToString(System.Globalization.CultureInfo.InvariantCulture) & " where 版号='" & SqlLiteral(banhao) & "'"

        g_Data.ExecuteNonQuery(strSql1)
        g_Data.ExecuteNonQuery(strSql2)
        ' Both false gives 1; only pflage false gives 3; only gflage false gives 2; with both true
        ' j keeps its default of 0.
        If pflage = False And gflage = False Then
            j = 1
        Else
            If pflage = False Then
                j = 3
            End If
            If gflage = False Then
                j = 2
            End If
        End If
        InitcomposeStr()
        SetTxtValue("IFO13", j)
        strSql = ComposetoStr("update", "PRDIFO", "IFO02='" + SqlLiteral(banhao) + "'")
        g_Data.ExecuteNonQuery(strSql)

        InitcomposeStr()
        SetTxtValue("IFD14", j)
        strSql = ComposetoStr("update", "PRDIFD", "IFD02='" + SqlLiteral(banhao) + "'")
        g_Data.ExecuteNonQuery(strSql)

        

        ' Only temp_YH rows not yet marked bdel=1 are summed and copied, so each pending amount
        ' moves once.
        strSql = "select sum(优惠金额)优惠金额 from dbo.temp_YH where 版号='" & SqlLiteral(banhao) & "' and isnull(bdel,0)<>1"
        Dim iyh As Decimal = GetNum(g_Data.GetOneResult(strSql))
        If iyh <> 0 Then
            strSql = "insert into dbo.优惠表 ([版号],[优惠日期],[客户名称]" & _
                    ",[优惠金额],[业务员],[办事处],[版类],[备注],[印刷品种],[发版日期],[开票号码],[State]" & _
                    ",[申请ID],[申请人],[审批人],[品名],[cYHTYpe])"
            ' Rows are copied column for column, with getdate() as 优惠日期.
            strSql = strSql & " select [版号],getdate()" & _
                  ",[客户名称],[优惠金额],[业务员],[办事处],[版类],[备注],[印刷品种],[发版日期],[开票号码],[State]" & _
                  ",[申请ID],[申请人],[审批人],[品名],[cYHTYpe] from dbo.temp_YH "
            strSql = strSql & " where 版号='" & SqlLiteral(banhao) & "' and isnull(bdel,0)<>1"
            g_Data.ExecuteNonQuery(strSql)
            ' Every temp_YH row for the banhao is then marked bdel=1, so a later kzhi finds a zero
            ' sum and skips the copy.
            strSql = "update dbo.temp_YH set bdel=1 where 版号='" & SqlLiteral(banhao) & "'"
            g_Data.ExecuteNonQuery(strSql)
        End If

        ' temp_JM follows the same steps as temp_YH, with getdate() as 减免日期.
        strSql = "select sum(减免金额)减免金额 from dbo.temp_JM where 版号='" & SqlLiteral(banhao) & "' and isnull(bdel,0)<>1"
        Dim ijm As Decimal = GetNum(g_Data.GetOneResult(strSql))

        If ijm <> 0 Then
            strSql = "insert into dbo.减免表 ([申请ID],[减免类别],[版号],[品名]" & _
                    ",[客户名称],[业务员],[印版品种],[版辊类别],[减免日期],[减免金额]" & _
                    ",[审批人],[减免原因],[申请人],[cFree1],[cFree2],[cFree3],[cFree4],[cFree5])"
            strSql = strSql & " select [申请ID],[减免类别],[版号],[品名]" & _
                  ",[客户名称],[业务员],[印版品种],[版辊类别],getdate(),[减免金额]" & _
                  ",[审批人],[减免原因],[申请人],[cFree1],[cFree2],[cFree3],[cFree4],[cFree5] from dbo.temp_JM"
            strSql = strSql & " where 版号='" & SqlLiteral(banhao) & "' and isnull(bdel,0)<>1"
            g_Data.ExecuteNonQuery(strSql)
            strSql = "update dbo.temp_JM set bdel=1 where 版号='" & SqlLiteral(banhao) & "'"
            g_Data.ExecuteNonQuery(strSql)
        End If
        ' With iyh 100 and ijm 50, 优惠 rises by 100, cJMtotal by 50 and 尾款 falls by 150. The
        ' parentheses keep a negative sum from turning "-" into "--" in the SQL text.
        If iyh <> 0 Or ijm <> 0 Then
            strSql = "update dbo.财务表 set 优惠=isnull(优惠,0)+(" & iyh.ToString(System.Globalization.CultureInfo.InvariantCulture) & "),cJMtotal = isnull(cJMtotal,0)+(" & ijm.ToString(System.Globalization.CultureInfo.InvariantCulture) & "),尾款=isnull(尾款,0)-(" & iyh.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")-(" & ijm.ToString(System.Globalization.CultureInfo.InvariantCulture) & ") where 版号='" & SqlLiteral(banhao) & "'"
            g_Data.ExecuteNonQuery(strSql)
        End If

    End Sub
     
    ''' <summary>
    ''' This overload is chosen when there is no strState argument. Product tables are changed only
    ''' when both flags are set; the event row and flags are always written, and code 3 or 9 also
    ''' frees the linked equipment.
    ''' </summary>
    Public Sub tzhi(Optional ByVal cmd As SqlClient.SqlCommand = Nothing)
        ' Each product table is read with the current command and saved back with updateDataset;
        ' only the first matching row is changed.
        If pflage = True And gflage = True Then
            strSql = "select * from 生产_产品资料表 where (dbo.[生产_产品资料表].[State] =0 or dbo.[生产_产品资料表].[State] is null) and  版号='" + SqlLiteral(banhao) + "' "
            If cmd Is Nothing Then
                ds = g_Data.GetDataSet(strSql)
            Else
                ds = g_Data.GetDataSet(cmd, strSql)
            End If

            dt = ds.Tables(0)
            If dt.Rows.Count <> 0 Then
                drow = dt.Rows(0)
                drow("状态") = "停制"
                If cmd Is Nothing Then
                    g_Data.updateDataset(dt, strSql)
                Else
                    g_Data.updateDataset(cmd, dt, strSql)
                End If

            End If
            strSql = "select * from 生产_产品资料主表 where 版号='" + SqlLiteral(banhao) + "'  And (dbo.[生产_产品资料主表].[State] =0 or dbo.[生产_产品资料主表].[State] is null)"
            If cmd Is Nothing Then
                ds = g_Data.GetDataSet(strSql)
            Else
                ds = g_Data.GetDataSet(cmd, strSql)
            End If

            dt = ds.Tables(0)
            If dt.Rows.Count <> 0 Then
                drow = dt.Rows(0)
                drow("状态") = "停制"
                drow("停制日期") = rqi
                If cmd Is Nothing Then
                    g_Data.updateDataset(dt, strSql)
                Else
                    g_Data.updateDataset(cmd, dt, strSql)
                End If

            End If
        End If

        ' The 版号='0' filter is there only to fetch the 生产_开停制 column layout; the new 停制 row is
        ' then added to that table and saved.
        strSql = "select top 1 * from 生产_开停制 where (dbo.[生产_开停制].[State] =0 or dbo.[生产_开停制].[State] is null) and  版号='0' "
        If cmd Is Nothing Then
            ds = g_Data.GetDataSet(strSql)
        Else
            ds = g_Data.GetDataSet(cmd, strSql)
        End If

        dt = ds.Tables(0)
        drow = dt.NewRow
        drow("版号") = banhao
        drow("停制日期") = rqi
        drow("停制部门") = bumen
        drow("停制原因") = yyin
        drow("开制人") = strPersonCode
        drow("类型") = KTType
        dt.Rows.Add(drow)
        If cmd Is Nothing Then
            g_Data.updateDataset(dt, strSql)
        Else
            g_Data.updateDataset(cmd, dt, strSql)
        End If

        InitcomposeStr()
        ' Unlike the other overload, neither flag being set stages no flag values here.
        If pflage = True And gflage = True Then
            SetTxtValue("停制标志", 1)
            SetTxtValue("片停标志", 1)
            SetTxtValue("辊停标志", 1)
        Else
            If pflage = True Then
                SetTxtValue("停制标志", 0)
                SetTxtValue("片停标志", 1)
            End If
            If gflage = True Then
                SetTxtValue("停制标志", 0)
                SetTxtValue("辊停标志", 1)
            End If
        End If
        strSql = ComposetoStr("update", "生产_生产进度表", "版号='" + SqlLiteral(banhao) + "'")
        If cmd Is Nothing Then
            g_Data.ExecuteNonQuery(strSql)
        Else
            g_Data.ExecuteNonQuery(cmd, strSql)
        End If

        Dim i As Integer

        ' pflage alone gives 2 and gflage alone gives 3; both set or neither set gives 9.
        If pflage = True And gflage = False Then
            i = 2
        ElseIf pflage = False And gflage = True Then
            i = 3
        Else
            i = 9
        End If

        InitcomposeStr()
        SetTxtValue("IFO13", i)
        strSql = ComposetoStr("update", "PRDIFO", "IFO02='" + SqlLiteral(banhao) + "'")
        If cmd Is Nothing Then
            g_Data.ExecuteNonQuery(strSql)
        Else
            g_Data.ExecuteNonQuery(cmd, strSql)
        End If

        InitcomposeStr()
        SetTxtValue("IFD14", i)
        strSql = ComposetoStr("update", "PRDIFD", "IFD02='" + SqlLiteral(banhao) + "'")
        If cmd Is Nothing Then
            g_Data.ExecuteNonQuery(strSql)
        Else
            g_Data.ExecuteNonQuery(cmd, strSql)
        End If

        ' For codes 3 and 9, each ifd03 value of the banhao's PRDIFD rows is matched as cxuhao
        ' against equipment that has a non-empty equipment_code.
        If i = 3 Or i = 9 Then
            Dim dtg As New DataTable
            If cmd Is Nothing Then
                dtg = g_Data.GetDataTable("select ifd03 from prdifd where ifd02='" & SqlLiteral(banhao) & "'")
            Else
                dtg = g_Data.GetDataTable(cmd, "select ifd03 from prdifd where ifd02='" & SqlLiteral(banhao) & "'")
            End If

            Dim j, k As Integer
            Dim strGWCode As String
            Dim dtEqt As DataTable
            Dim strEquipmentcode As String
            For k = 0 To dtg.Rows.Count - 1
                strSql = "select isnull(equipment_code,''),process_code from MES_DC_EQUIPMENT where cbanhao='" & SqlLiteral(banhao) & "' and cxuhao='" & SqlLiteral(dtg.Rows(k).Item(0).ToString) & "' and isnull(equipment_code,'')<> ''"
                dtEqt = New DataTable
                If cmd Is Nothing Then
                    dtEqt = g_Data.GetDataTable(strSql)
                Else
                    dtEqt = g_Data.GetDataTable(cmd, strSql)
                End If

                strEquipmentcode = ""
                strGWCode = ""
                ' The 辊位置表 device columns are cleared only when that 序号 has equipment linked.
                If dtEqt.Rows.Count > 0 Then
                    strSql = "update 生产_辊位置表 set 理论下发设备='',实际下发设备='' where 版号='" & SqlLiteral(banhao) & "'" _
                        & " and 序号='" + SqlLiteral(dtg.Rows(k).Item(0).ToString) & "'"
                    If cmd Is Nothing Then
                        g_Data.ExecuteNonQuery(strSql)
                    Else
                        g_Data.ExecuteNonQuery(cmd, strSql)
                    End If

                    For j = 0 To dtEqt.Rows.Count - 1
                        strEquipmentcode = dtEqt.Rows(j).Item(0)

                        strGWCode = dtEqt.Rows(j).Item(1)

                        ' One log row with itype 5 is written for each linked device, recording
                        ' its gwcode, eqcode, banhao, 序号 and the current user.
                        strSql = "insert into  MES_DC_XFLog(unitid,gwcode,eqcode,cbanhao,cxuhao,ddatetime,itype,iperson) values('1','" & SqlLiteral(strGWCode) & "','" & SqlLiteral(strEquipmentcode) & "','" & SqlLiteral(banhao) & "','" & SqlLiteral(dtg.Rows(k).Item(0).ToString) & "',getdate(),5,'" & CStr(g_CurrentUserID) & "') "
                        If cmd Is Nothing Then
                            g_Data.ExecuteNonQuery(strSql)
                        Else
                            g_Data.ExecuteNonQuery(cmd, strSql)
                        End If
                    Next
                    ' The reset runs after the loop because it blanks cbanhao and cxuhao, the
                    ' columns the equipment select matches on; iJGStatus is set to 0 and dDateTime
                    ' to null.
                    strSql = "update MES_DC_EQUIPMENT set iJGStatus=0,cbanhao='',cxuhao='',dDateTime=null where cbanhao='" & SqlLiteral(banhao) & "' and cxuhao='" & SqlLiteral(dtg.Rows(k).Item(0).ToString) & "'"
                    If cmd Is Nothing Then
                        g_Data.ExecuteNonQuery(strSql)
                    Else
                        g_Data.ExecuteNonQuery(cmd, strSql)
                    End If

                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Nothing becomes an empty string and each single quote is doubled, so O'Neil becomes O''Neil;
    ''' every value put between quotes in this class's SQL is passed through here.
    ''' </summary>
    Private Shared Function SqlLiteral(ByVal value As String) As String
        Return If(value, String.Empty).Replace("'", "''")
    End Function
End Class
