Imports TELLEVAN.DataBase
''' <summary>
''' 权限管理类
''' </summary>
Public Class ClsPopedomManage
    '定义SQL字符串，为存放SQL语句所用
    Dim sqlString As String
    ''' <summary>
    ''' Filled by callers and read only by AddXD, which writes rq to 心得日期, xm to 培训项目, f to 学习心得,
    ''' name to 姓名 and number to 员工编号; rq is a Date and is passed to Tools as is.
    ''' </summary>
    Structure xd
        Dim rq As Date
        Dim xm As String
        Dim f As String
        Dim name As String
        Dim number As String
    End Structure
    ''' <summary>
    ''' One row of 权限_文件管理表. AddFile binds every field except id and the three Rol fields.
    ''' UpdateFile uses only id and zt. ModFile uses id, the two date strings, the three unit fields
    ''' and their matching Rol fields.
    ''' </summary>
    Structure SturctFile
        Dim id As Integer
        Dim fileType As String
        Dim fileName As String
        Dim filecon As Byte()
        Dim filetime As String
        Dim filedep As String
        Dim zxdw As String
        Dim csdw As String
        Dim bsdw As String
        Dim spr As String
        Dim zt As String
        Dim hz As String
        Dim userName As String
        Dim qcr As String
        Dim shr As String
        Dim pzr As String
        Dim endTime As String
        Dim zxRol As String '执行单位权限
        Dim csRol As String '抄送单位权限
        Dim bsRol As String '报送单位权限
    End Structure
    ''' <summary>
    ''' One row of 总结表 for AddSum. The mapping is crossed: sumName goes to the 总结人 column, sumM goes
    ''' to 总结名称, and rol goes to 总结人级别. AddSum never reads id.
    ''' </summary>
    Structure StructSum
        Dim id As String
        Dim Dtime As String
        Dim sumName As String
        Dim sumNumber As String
        Dim sumM As String
        Dim sumCon As Byte()
        Dim sumHz As String
        Dim sumType As String
        Dim rol As String
    End Structure
    '发版单打印
    Public Function upfb(ByVal cmd As SqlClient.SqlCommand, ByVal bh As String, ByVal nowtime As String) As Integer
        ' Every composing method here follows the same sequence: InitcomposeStr first, then the
        ' Set calls, then ComposetoStr to read the statement back. The composed text lands in the
        ' class-level sqlString, which every method overwrites.
        Tools.InitcomposeStr()
        Tools.SetTxtValue("发版单打印标志", "1")
        Tools.SetTxtValue("发版单打印时间", nowtime)
        ' Doubling single quotes keeps the version number inside its literal; for example, bh =
        ' A'1 yields the condition 版号='A''1'.
        sqlString = Tools.ComposetoStr("update", "生产_产品资料主表", "版号='" & Replace(bh, "'", "''") & "'")
        Return g_Data.ExecuteNonQuery(cmd, sqlString)
    End Function
    '添加附件
    Public Function AddFile(ByVal cmd As SqlClient.SqlCommand, ByVal sf As SturctFile) As Integer
        ' Parameters are matched to the SQL by name, so the odd order of the Add calls below does
        ' not matter. The command must not already hold parameters with these names, because
        ' sixteen new ones are appended on each call. The id and the three Rol fields are not
        ' inserted.
        cmd.CommandText = "insert into 权限_文件管理表(文件类型,文件名称,文件内容,颁发日期,颁发部门,执行单位,抄送单位,报送单位,审批人,文件当前状态,文件后缀,用户名,起草人,审核人,批准人,终止日期)values (@fileType,@fileName,@filecon,@filetime,@filedep,@zxdw,@csdw,@bsdw,@spr,@zt,@hz,@userName,@qcr,@shr,@pzr,@endTime)"
        Dim prame1 As New SqlClient.SqlParameter("@fileType", SqlDbType.NVarChar, 50)
        Dim prame2 As New SqlClient.SqlParameter("@csdw", SqlDbType.NVarChar, 50)
        ' The file body is sent as an Image parameter with no size limit; it is normally the byte
        ' array produced by FileStream.
        Dim prame3 As New SqlClient.SqlParameter("@filecon", SqlDbType.Image)
        Dim prame4 As New SqlClient.SqlParameter("@fileName", SqlDbType.NVarChar, 50)
        Dim prame5 As New SqlClient.SqlParameter("@filedep", SqlDbType.NVarChar, 50)
        Dim prame6 As New SqlClient.SqlParameter("@bsdw", SqlDbType.NVarChar, 50)
        Dim prame7 As New SqlClient.SqlParameter("@filetime", SqlDbType.NVarChar, 50)
        Dim prame8 As New SqlClient.SqlParameter("@hz", SqlDbType.NVarChar, 50)
        Dim prame9 As New SqlClient.SqlParameter("@spr", SqlDbType.NVarChar, 50)
        Dim prame10 As New SqlClient.SqlParameter("@zxdw", SqlDbType.NVarChar, 50)
        Dim prame11 As New SqlClient.SqlParameter("@zt", SqlDbType.NVarChar, 50)
        Dim prame12 As New SqlClient.SqlParameter("@userName", SqlDbType.NVarChar, 50)
        Dim prame13 As New SqlClient.SqlParameter("@qcr", SqlDbType.NVarChar, 50)
        Dim prame14 As New SqlClient.SqlParameter("@shr", SqlDbType.NVarChar, 50)
        Dim prame15 As New SqlClient.SqlParameter("@pzr", SqlDbType.NVarChar, 50)
        Dim prame16 As New SqlClient.SqlParameter("@endTime", SqlDbType.NVarChar, 50)
        prame1.Value = sf.fileType
        cmd.Parameters.Add(prame1)
        prame4.Value = sf.fileName
        cmd.Parameters.Add(prame4)
        prame3.Value = sf.filecon
        cmd.Parameters.Add(prame3)

        prame7.Value = sf.filetime
        cmd.Parameters.Add(prame7)
        prame5.Value = sf.filedep
        cmd.Parameters.Add(prame5)

        prame10.Value = sf.zxdw
        cmd.Parameters.Add(prame10)
        prame2.Value = sf.csdw
        cmd.Parameters.Add(prame2)
        prame6.Value = sf.bsdw
        cmd.Parameters.Add(prame6)

        prame9.Value = sf.spr
        cmd.Parameters.Add(prame9)
        prame11.Value = sf.zt
        cmd.Parameters.Add(prame11)
        prame8.Value = sf.hz
        cmd.Parameters.Add(prame8)

        prame12.Value = sf.userName
        cmd.Parameters.Add(prame12)
        prame13.Value = sf.qcr
        cmd.Parameters.Add(prame13)
        prame14.Value = sf.shr
        cmd.Parameters.Add(prame14)
        prame15.Value = sf.pzr
        cmd.Parameters.Add(prame15)
        prame16.Value = sf.endTime
        cmd.Parameters.Add(prame16)
        ' ExecuteNonQuery returns the number of rows affected, which is 1 when this single-row
        ' insert succeeds.
        Return cmd.ExecuteNonQuery
    End Function
    '附件流
    Public Function FileStream(ByVal filename As String) As Byte()
        ' Reads the whole file into memory in one array. The file must exist, or the FileStream
        ' constructor throws.
        Dim fs As New System.IO.FileStream(filename, IO.FileMode.Open, System.IO.FileAccess.Read)
        Dim br As New IO.BinaryReader(fs)
        Dim ss() As Byte
        ' ReDim takes an upper bound, so Length - 1 gives exactly Length bytes. A 1024-byte file
        ' gets indices 0 to 1023, and an empty file gets ReDim ss(-1), which is a zero-length
        ' array.
        ReDim ss(fs.Length - 1)
        ' A single Read call from offset 0, asking for the full length in bytes.
        br.Read(ss, 0, fs.Length)
        fs.Close()
        Return ss
    End Function
    '附件写出
    Public Sub FileWrite(ByVal id As String)
        Dim ds As New DataSet
        ' Turns the raw id into the complete WHERE condition that SelectFile expects. An id of 5
        ' becomes id='5', and any quote in it is doubled.
        id = "id='" & Replace(id, "'", "''") & "'"
        ds = SelectFile(id)
        Dim fs As System.IO.FileStream
        Dim strFile As String
        Dim ss() As Byte
        Dim ur As String = System.AppDomain.CurrentDomain.BaseDirectory
        ' The target is the application base folder plus temp, the stored name and the stored
        ' suffix; for example, name plan and suffix .doc give ...\temp\plan.doc. A matching row
        ' must exist, because Rows(0) is read unconditionally.
        strFile = ur & "\temp\" & ds.Tables(0).Rows(0).Item("文件名称") & ds.Tables(0).Rows(0).Item("文件后缀")
        ss = ds.Tables(0).Rows(0).Item("文件内容")
        ' FileMode.Create replaces any earlier export with the same name, so opening the same
        ' attachment twice reuses one file.
        fs = New System.IO.FileStream(strFile, System.IO.FileMode.Create)
        Dim binWrt As New System.IO.BinaryWriter(fs)
        binWrt.Write(ss)
        binWrt.Close()
        fs.Close()
        ' Process.Start hands the path to the shell, which opens it with whatever program is
        ' associated with the suffix.
        Process.Start(strFile)
    End Sub
    '附件查询
    Public Function SelectFile(ByVal tj As String) As DataSet
        ' An empty condition returns every attachment. Otherwise tj is pasted in verbatim after
        ' WHERE, so callers must pass a complete condition with quotes already escaped, as
        ' FileWrite does.
        If tj = "" Then
            sqlString = "SELECT * from 权限_文件管理表 order by id"
        Else
            sqlString = "SELECT * from 权限_文件管理表 where " & tj & "  order by id"
        End If
        Return g_Data.GetDataSet(sqlString)
    End Function
    '附件删除
    Public Function FileDele(ByVal cmd As SqlClient.SqlCommand, ByVal id As String) As Boolean
        ' The id is compared as a string literal with quotes doubled; the Boolean result comes
        ' from VB converting the returned value, where a numeric 0 becomes False and any other
        ' number True.
        sqlString = "delete from 权限_文件管理表 where id='" & Replace(id, "'", "''") & "'"
        Return g_Data.ExecuteNonQuery(cmd, sqlString)
    End Function
    '修改文件状态
    Public Function UpdateFile(ByVal cmd As SqlClient.SqlCommand, ByVal type As SturctFile) As Boolean
        Tools.InitcomposeStr()
        Tools.SetTxtValueN("文件当前状态", type.zt)
        ' The id is an Integer, so it needs no quote escaping. Only 文件当前状态 is changed.
        sqlString = Tools.ComposetoStr("update", "权限_文件管理表", "id='" & type.id & "'")
        Return g_Data.ExecuteNonQuery(cmd, sqlString)
    End Function
    ''' <summary>
    ''' Updates the issue and end dates plus the executing, copied and reporting unit lists and
    ''' their permission columns. The file body, name and status stay untouched.
    ''' </summary>
    Public Function ModFile(ByVal cmd As SqlClient.SqlCommand, ByVal type As SturctFile) As Boolean
        Tools.InitcomposeStr()
        Tools.SetTxtValue("颁发日期", type.filetime)
        Tools.SetTxtValue("终止日期", type.endTime)
        Tools.SetTxtValueN("执行单位", type.zxdw)
        Tools.SetTxtValueN("抄送单位", type.csdw)
        Tools.SetTxtValueN("报送单位", type.bsdw)
        Tools.SetTxtValueN("执行单位权限", type.zxRol)
        Tools.SetTxtValueN("抄送单位权限", type.csRol)
        Tools.SetTxtValueN("报送单位权限", type.bsRol)
        sqlString = Tools.ComposetoStr("update", "权限_文件管理表", "id='" & type.id & "'")
        Return g_Data.ExecuteNonQuery(cmd, sqlString)
    End Function

    '添加学习心得
    Public Sub AddXD(ByVal cmd As SqlClient.SqlCommand, ByVal xd As xd)
        ' Builds an insert with an empty condition. Any count the call returns is discarded
        ' because this is a Sub.
        Tools.InitcomposeStr()
        Tools.SetTxtValue("心得日期", xd.rq)
        Tools.SetTxtValueN("培训项目", xd.xm)
        Tools.SetTxtValueN("学习心得", xd.f)
        Tools.SetTxtValueN("姓名", xd.name)
        Tools.SetTxtValue("员工编号", xd.number)
        sqlString = Tools.ComposetoStr("insert", "学习心得", "")
        g_Data.ExecuteNonQuery(cmd, sqlString)
    End Sub
    '按提交时间查询学习心得
    Public Function SearchXD(ByVal xdtime As Date) As DataTable
        ' Covers one whole calendar day, from midnight of xdtime's date inclusive to the next
        ' midnight exclusive, so the time part of xdtime is ignored. The dates are turned into
        ' text in the current culture's format.
        sqlString = "SELECT 心得日期, 培训项目, 学习心得 FROM 学习心得 WHERE (心得日期 >= '" & xdtime.Date & "' AND 心得日期 < '" & xdtime.Date.AddDays(1) & "')"
        Return g_Data.GetDataTable(sqlString)
    End Function
    Public Function SearchXD(ByVal axdtime As Date, ByVal bxdtime As Date) As DataTable
        ' Unlike the one-day overload, this keeps the time parts and uses a half-open range the
        ' other way round: the start is excluded and the end is included.
        sqlString = "SELECT 心得日期, 培训项目, 学习心得 FROM 学习心得 WHERE (心得日期 > '" & axdtime & "' AND 心得日期 <= '" & bxdtime & "')"
        Return g_Data.GetDataTable(sqlString)
    End Function
    '总结
    '添加总结
    Public Function AddSum(ByVal cmd As SqlClient.SqlCommand, ByVal ss As StructSum) As Integer
        ' Eight named parameters fill eight columns. Note that @sumName feeds 总结人 and @name feeds
        ' 总结名称, so the StructSum field names do not line up with the columns.
        cmd.CommandText = "insert into 总结表(日期,类型,总结人编号,总结人,总结名称,总结内容,总结后缀,总结人级别)values (@dtime,@sumType,@sumNumber,@sumName,@name,@sumCon,@sumHz,@sumjb)"
        Dim prame1 As New SqlClient.SqlParameter("@dtime", SqlDbType.NVarChar, 50)
        prame1.Value = ss.Dtime
        cmd.Parameters.Add(prame1)
        Dim prame2 As New SqlClient.SqlParameter("@name", SqlDbType.NVarChar, 50)
        Dim prame3 As New SqlClient.SqlParameter("@sumCon", SqlDbType.Image)
        Dim prame4 As New SqlClient.SqlParameter("@sumName", SqlDbType.NVarChar, 50)
        Dim prame5 As New SqlClient.SqlParameter("@sumHz", SqlDbType.NVarChar, 50)
        Dim prame6 As New SqlClient.SqlParameter("@sumType", SqlDbType.NVarChar, 50)
        Dim prame7 As New SqlClient.SqlParameter("@sumNumber", SqlDbType.NVarChar, 50)
        Dim parme8 As New SqlClient.SqlParameter("@sumjb", SqlDbType.NVarChar, 50)
        prame6.Value = ss.sumType
        cmd.Parameters.Add(prame6)
        prame7.Value = ss.sumNumber
        cmd.Parameters.Add(prame7)
        prame4.Value = ss.sumName
        cmd.Parameters.Add(prame4)
        prame2.Value = ss.sumM
        cmd.Parameters.Add(prame2)
        prame3.Value = ss.sumCon
        cmd.Parameters.Add(prame3)
        prame5.Value = ss.sumHz
        cmd.Parameters.Add(prame5)
        parme8.Value = ss.rol
        cmd.Parameters.Add(parme8)
        Return cmd.ExecuteNonQuery
    End Function
    '总结查询
    Public Function SelectSum(ByVal tj As String) As DataSet
        ' The stored 类型 code is replaced by display text from sb_NormalType rows with cType
        ' 'zhongjieType', taking the first match. The raw 类型 code itself is not returned.
        If tj = "" Then
            sqlString = "select ID,总结人编号,日期,(select top 1 [cText] from sb_NormalType where 总结表.类型=cCode and cType='zhongjieType') as 类型,总结人,总结名称,总结内容,总结后缀 from 总结表 order by id"

            ' For any culture other than zh-CN, the zh-CN statement is discarded and rebuilt to
            ' read the column named after the culture, falling back to cText when it is null. For
            ' example, en-US reads [en-US]. Such a column must exist in sb_NormalType.
            If g_CurrentCultureName <> "zh-CN" Then
                sqlString = "select ID,总结人编号,日期,(select top 1 isnull([" & g_CurrentCultureName & "],cText) as cText from sb_NormalType where 总结表.类型=cCode and cType='zhongjieType') as 类型,总结人,总结名称,总结内容,总结后缀 from 总结表 order by id"
            End If

        Else
            sqlString = "select ID,总结人编号,日期,(select top 1 [cText] from sb_NormalType where 总结表.类型=cCode and cType='zhongjieType') as 类型,总结人,总结名称,总结内容,总结后缀 from 总结表 where " & tj & "  order by id"

            If g_CurrentCultureName <> "zh-CN" Then
                sqlString = "select ID,总结人编号,日期,(select top 1 isnull([" & g_CurrentCultureName & "],cText) as cText from sb_NormalType where 总结表.类型=cCode and cType='zhongjieType') as 类型,总结人,总结名称,总结内容,总结后缀 from 总结表 where " & tj & "  order by id"
            End If
        End If
        Return g_Data.GetDataSet(sqlString)
    End Function
    '总结流
    Public Function SumStream(ByVal filename As String) As Byte()
        Dim fs As New System.IO.FileStream(filename, IO.FileMode.Open, System.IO.FileAccess.Read)
        Dim br As New IO.BinaryReader(fs)
        Dim ss() As Byte
        ReDim ss(fs.Length - 1)
        br.Read(ss, 0, fs.Length)
        fs.Close()
        Return ss
    End Function
    '总结写出
    Public Sub SumWrite(ByVal id As String)
        Dim ds As New DataSet
        id = "id='" & Replace(id, "'", "''") & "'"
        ' SelectSum already includes 总结内容 and 总结后缀, so one query gives both the bytes and the file
        ' name to write out.
        ds = SelectSum(id)
        Dim fs As System.IO.FileStream
        Dim strFile As String
        Dim ss() As Byte
        Dim ur As String = System.AppDomain.CurrentDomain.BaseDirectory
        ' The same temp-folder rule as FileWrite: the stored 总结名称 plus 总结后缀, with an existing
        ' first row required.
        strFile = ur & "\temp\" & ds.Tables(0).Rows(0).Item("总结名称") & ds.Tables(0).Rows(0).Item("总结后缀")
        ss = ds.Tables(0).Rows(0).Item("总结内容")
        fs = New System.IO.FileStream(strFile, System.IO.FileMode.Create)
        Dim binWrt As New System.IO.BinaryWriter(fs)
        binWrt.Write(ss)
        binWrt.Close()
        fs.Close()
        Process.Start(strFile)
    End Sub
    '总结删除
    Public Function DeleSum(ByVal cmd As SqlClient.SqlCommand, ByVal id As String) As Integer
        ' Returns the affected count; a missing id simply yields 0.
        sqlString = "delete from 总结表 where id='" & Replace(id, "'", "''") & "'"
        Return g_Data.ExecuteNonQuery(cmd, sqlString)
    End Function
    '查看
    Public Function SumVi(ByVal id As String) As Boolean

    End Function
    '材料定额添加
    Structure StructCLDE
        Dim id As String
        Dim gx As String
        Dim lh As String
        Dim name As String
        Dim type As String
        Dim value As Double
        Dim dw As String
        Dim fs As String
        Dim sm As String
    End Structure
    ''' <summary>
    ''' The cmd argument is ignored; the statement runs through g_Data's overload that takes only
    ''' the SQL text. Any exception is swallowed. The Boolean results convert to Integer, so success
    ''' returns -1 and failure returns 0.
    ''' </summary>
    Public Function Addclde(ByVal cmd As SqlClient.SqlCommand, ByVal type As StructCLDE) As Integer
        Tools.InitcomposeStr()
        Tools.SetTxtValue("车间工序", type.gx)
        Tools.SetTxtValue("料号", type.lh)
        Tools.SetTxtValueN("材料名称", type.name)
        Tools.SetTxtValue("材料类型", type.type)
        ' The numeric value is handed to Tools as a Double, not as text.
        Tools.SetTxtValue("值", type.value)
        Tools.SetTxtValueN("单位", type.dw)
        Tools.SetTxtValueN("方式", type.fs)
        Tools.SetTxtValueN("说明", type.sm)
        sqlString = Tools.ComposetoStr("insert", "成本_材料定额", "")
        Try
            g_Data.ExecuteNonQuery(sqlString)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    '材料定额列表
    Public Function cldeList(ByVal tj As String) As DataTable
        ' The three subqueries turn the department code, material type code and method code into
        ' display text, choosing the plain column for zh-CN and the culture-named column with a
        ' fallback otherwise. The raw 车间工序 code is appended again as the last column.
        If tj = "" Then
            sqlString = "select id,(select " & IIf(g_CurrentCultureName = "zh-CN", "dbo.sb_Department.cDeptName", "isnull([" & g_CurrentCultureName & "],dbo.sb_Department.cDeptName)") & " as cDeptName from dbo.sb_Department where cDeptCode=车间工序 and dbo.sb_Department.cFeetype <> 'LB0005') as 车间工序, 料号, 材料名称,(SELECT " & IIf(g_CurrentCultureName = "zh-CN", "dbZhiBan.dbo.费用名称表.费用名称", "isnull(dbZhiBan.dbo.费用名称表.[" & g_CurrentCultureName & "],dbZhiBan.dbo.费用名称表.费用名称)") & " as 费用名称 FROM dbo.费用名称表 WHERE 当前节点编号 = 材料类型 and 费用类别编号<>'LB0010') as 材料类型, 值, 单位, (SELECT " & IIf(g_CurrentCultureName = "zh-CN", "dbo.sb_NormalType.cText", "isnull([" & g_CurrentCultureName & "],dbo.sb_NormalType.cText)") & " as cText FROM sb_NormalType WHERE (cType = 'dingeFangShi') AND (cCode = 方式)) as 方式, 说明,车间工序 FROM 成本_材料定额 order by id"


        Else
            ' Here tj is a single workshop process code compared for equality and quote-escaped,
            ' unlike the free-form conditions in SelectFile and SelectSum.
            sqlString = "select id,(select " & IIf(g_CurrentCultureName = "zh-CN", "dbo.sb_Department.cDeptName", "isnull([" & g_CurrentCultureName & "],dbo.sb_Department.cDeptName)") & " as cDeptName from dbo.sb_Department where cDeptCode=车间工序 and dbo.sb_Department.cFeetype <> 'LB0005') as 车间工序, 料号, 材料名称,(SELECT " & IIf(g_CurrentCultureName = "zh-CN", "dbZhiBan.dbo.费用名称表.费用名称", "isnull(dbZhiBan.dbo.费用名称表.[" & g_CurrentCultureName & "],dbZhiBan.dbo.费用名称表.费用名称)") & " as 费用名称 FROM dbo.费用名称表 WHERE 当前节点编号 = 材料类型 and 费用类别编号<>'LB0010') as 材料类型, 值, 单位, (SELECT " & IIf(g_CurrentCultureName = "zh-CN", "dbo.sb_NormalType.cText", "isnull([" & g_CurrentCultureName & "],dbo.sb_NormalType.cText)") & " as cText FROM sb_NormalType WHERE (cType = 'dingeFangShi') AND (cCode = 方式)) as 方式, 说明, 车间工序 FROM 成本_材料定额 where 车间工序='" & Replace(tj, "'", "''") & "' order by id"

        End If

        Return g_Data.GetDataTable(sqlString)
    End Function
    '材料定额修改
    Public Function Modificationclde(ByVal cmd As SqlClient.SqlCommand, ByVal type As StructCLDE) As Integer
        Tools.InitcomposeStr()
        Tools.SetTxtValue("车间工序", type.gx)
        Tools.SetTxtValue("料号", type.lh)
        Tools.SetTxtValueN("材料名称", type.name)
        Tools.SetTxtValue("材料类型", type.type)
        Tools.SetTxtValue("值", type.value)
        Tools.SetTxtValueN("单位", type.dw)
        Tools.SetTxtValueN("方式", type.fs)
        Tools.SetTxtValueN("说明", type.sm)
        ' The same field set as Addclde, keyed on the quote-escaped id. It also returns -1 on
        ' success and 0 on any exception.
        sqlString = Tools.ComposetoStr("update", "成本_材料定额", "id='" & Replace(type.id, "'", "''") & "'")
        Try
            g_Data.ExecuteNonQuery(sqlString)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    '删除材料定额
    Public Function Deleteclde(ByVal cmd As SqlClient.SqlCommand, ByVal lbID As String) As Integer
        ' Runs without cmd, and like the other 材料定额 methods it reports -1 or 0 rather than a row
        ' count.
        sqlString = "delete from 成本_材料定额 where id='" & Replace(lbID, "'", "''") & "'"
        Try
            g_Data.ExecuteNonQuery(sqlString)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    '用户信息结构（含ftp服务器地址）
    Structure StructUsersType
        Dim uName As String
        Dim uPass As String
        Dim uNamber As String
        Dim eName As String
        Dim uRole As String
        Dim remark As String
        Dim dept As String
        Dim gx As String
        Dim FTPAddress As String
        Dim FTPUserName As String
        Dim FTPUserPass As String
    End Structure
    'ftp查询
    Public Function SelectFTP(ByVal tj As String) As DataSet
        If tj = "" Then
            sqlString = "select 用户名称,姓名,员工编号,ftp地址,ftp名称,ftp密码 from 权限_用户表"
        Else
            ' The condition is appended verbatim with no ordering, so callers must pass a
            ' complete, escaped condition.
            sqlString = "select 用户名称,姓名,员工编号,ftp地址,ftp名称,ftp密码 from 权限_用户表 where " & tj
        End If
        Return g_Data.GetDataSet(sqlString)
    End Function
    'ftp修改
    Public Function ModificationFTP(ByVal cmd As SqlClient.SqlCommand, ByVal type As StructUsersType) As Integer
        Tools.InitcomposeStr()
        Tools.SetTxtValue("ftp地址", type.FTPAddress)
        Tools.SetTxtValue("ftp名称", type.FTPUserName)
        Tools.SetTxtValue("ftp密码", type.FTPUserPass)
        ' Rows are matched on 用户名称 with quotes doubled. Only the three FTP columns are rewritten.
        sqlString = Tools.ComposetoStr("update", "权限_用户表", "用户名称='" & Replace(type.uName, "'", "''") & "'")
        Return g_Data.ExecuteNonQuery(cmd, sqlString)
    End Function
    '查询指定用户的ftp地址
    Public Function SelectoneFtp(ByVal username As String) As String
        sqlString = "select * from 权限_用户表 where 用户名称='" & Replace(username, "'", "''") & "'"
        Dim dt As DataTable
        dt = g_Data.GetDataTable(sqlString)
        Dim ftpUrl As String
        ftpUrl = ""
        If dt.Rows.Count > 0 Then
            Dim ftpHost As String = dt.Rows(0).Item("ftp地址")
            Dim ftpUser As String = dt.Rows(0).Item("ftp名称")
            Dim ftpPwd As String = dt.Rows(0).Item("ftp密码")
            ftpUrl = "ftp://" & ftpUser & ":" & ftpPwd & "@" & ftpHost

        End If
        Return ftpUrl
    End Function

End Class
