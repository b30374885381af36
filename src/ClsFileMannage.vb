Imports TELLEVAN.DataBase
Imports System.Data.SqlClient
''' <summary>
''' Groups the data access for three tables: 权限_文件管理表 holds stored documents, 总结表 holds summaries,
''' and 考核 holds assessment records. Inserts for the document and summary tables bind parameters on
''' their own connection. The remaining statements are built as text and run through g_Data, or
''' through the Tools column/value builder.
''' </summary>
Public Class ClsFileMannage
    ''' <summary>
    ''' Holds the statement most recently built by the file and summary methods; each of those
    ''' methods overwrites it before use, so it carries nothing between calls.
    ''' </summary>
    Private sqlString As String
    ''' <summary>
    ''' Same role as sqlString, but for the assessment (考核) methods.
    ''' </summary>
    Private strSql As String
    ''' <summary>
    ''' One row of 权限_文件管理表. AddFile writes most fields, ModFile writes the dates, units and the
    ''' three *Rol fields, and UpdateFile writes only zt.
    ''' </summary>
    Public Structure SturctFile
        Public id As Integer
        Public fileType As String  '文件类型
        Public fileName As String   '文件名
        Public filecon As Byte() '文件内容
        Public filetime As String  '颁发日期
        Public filedep As String    '颁发部门
        Public zxdw As String    '执行单位
        Public csdw As String    '抄送单位
        Public bsdw As String    '报送单位
        Public spr As String    '审批人
        Public zt As String    '文件当前状态
        Public hz As String    '文件后缀
        Public userName As String    '用户名
        Public qcr As String    '起草人
        Public shr As String    '审核人
        Public pzr As String    '批准人
        Public endTime As String    '终止日期
        Public zxRol As String    '执行单位权限
        Public csRol As String    '抄送单位权限
        Public bsRol As String    '报送单位权限
    End Structure
    ''' <summary>
    ''' Inserts one document row and returns the affected-row count from ExecuteNonQuery. A single
    ''' successful insert returns 1. id, zxRol, csRol and bsRol are not part of this insert.
    ''' </summary>
    Public Function AddFile(ByVal sf As SturctFile) As Integer
        Dim sqlComm As SqlCommand
        ' Values match columns by position, so @filecon fills 文件内容 and @endTime fills 终止日期;
        ' reordering either list without the other would shift data into the wrong columns.
        sqlComm = New SqlCommand("insert into 权限_文件管理表(文件类型,文件名称,文件内容,颁发日期,颁发部门,执行单位,抄送单位,报送单位,审批人,文件当前状态,文件后缀,用户名,起草人,审核人,批准人,终止日期)" &
                                  "values (@fileType,@fileName,@filecon,@filetime,@filedep,@zxdw,@csdw,@bsdw,@spr,@zt,@hz,@userName,@qcr,@shr,@pzr,@endTime)")
        Dim parFile As New SqlParameter("@fileType", SqlDbType.NVarChar, 50)
        parFile.Value = sf.fileType
        sqlComm.Parameters.Add(parFile)

        Dim parFileName As New SqlParameter("@fileName", SqlDbType.NVarChar, 50)
        parFileName.Value = sf.fileName
        sqlComm.Parameters.Add(parFileName)

        ' Image is the SQL Server type for binary data, so the raw byte array from FileStream is
        ' stored unchanged.
        Dim parfilecon As New SqlParameter("@filecon", SqlDbType.Image)
        parfilecon.Value = sf.filecon
        sqlComm.Parameters.Add(parfilecon)

        Dim parfiletime As New SqlParameter("@filetime", SqlDbType.NVarChar, 50)
        parfiletime.Value = sf.filetime
        sqlComm.Parameters.Add(parfiletime)

        Dim parfiledep As New SqlParameter("@filedep", SqlDbType.NVarChar, 50)
        parfiledep.Value = sf.filedep
        sqlComm.Parameters.Add(parfiledep)

        Dim parzxdw As New SqlParameter("@zxdw", SqlDbType.NVarChar, 50)
        parzxdw.Value = sf.zxdw
        sqlComm.Parameters.Add(parzxdw)

        Dim parcsdw As New SqlParameter("@csdw", SqlDbType.NVarChar, 50)
        parcsdw.Value = sf.csdw
        sqlComm.Parameters.Add(parcsdw)

        Dim parbsdw As New SqlParameter("@bsdw", SqlDbType.NVarChar, 50)
        parbsdw.Value = sf.bsdw
        sqlComm.Parameters.Add(parbsdw)

        Dim parspr As New SqlParameter("@spr", SqlDbType.NVarChar, 50)
        parspr.Value = sf.spr
        sqlComm.Parameters.Add(parspr)

        Dim parzt As New SqlParameter("@zt", SqlDbType.NVarChar, 50)
        parzt.Value = sf.zt
        sqlComm.Parameters.Add(parzt)

        Dim parhz As New SqlParameter("@hz", SqlDbType.NVarChar, 50)
        parhz.Value = sf.hz
        sqlComm.Parameters.Add(parhz)

        Dim paruserName As New SqlParameter("@userName", SqlDbType.NVarChar, 50)
        paruserName.Value = sf.userName
        sqlComm.Parameters.Add(paruserName)

        Dim parqcr As New SqlParameter("@qcr", SqlDbType.NVarChar, 50)
        parqcr.Value = sf.qcr
        sqlComm.Parameters.Add(parqcr)

        Dim parshr As New SqlParameter("@shr", SqlDbType.NVarChar, 50)
        parshr.Value = sf.shr
        sqlComm.Parameters.Add(parshr)

        Dim parpzr As New SqlParameter("@pzr", SqlDbType.NVarChar, 50)
        parpzr.Value = sf.pzr
        sqlComm.Parameters.Add(parpzr)

        Dim parendTime As New SqlParameter("@endTime", SqlDbType.NVarChar, 50)
        parendTime.Value = sf.endTime
        sqlComm.Parameters.Add(parendTime)

        ' The connection is opened only after every parameter is attached, and the Using block
        ' closes it even though the method returns from inside it.
        Using cn As New SqlConnection(g_Data.ConnectionString)
            cn.Open() : sqlComm.Connection = cn
            Return sqlComm.ExecuteNonQuery        '返回添加记录数
        End Using
    End Function
    ''' <summary>
    ''' Rewrites the issue and end dates, the three unit fields and their three permission fields of
    ''' one document. The Boolean comes straight from g_Data.ExecuteNonQuery.
    ''' </summary>
    Public Function ModFile(ByVal type As SturctFile) As Boolean

        ' Tools appears to keep builder state between calls: it is reset here, each
        ' SetTxtValue/SetTxtValueN adds a column/value pair, and ComposetoStr turns the gathered
        ' pairs into one statement, so the calls must stay in this order.
        Tools.InitcomposeStr()
        Tools.SetTxtValue("颁发日期", type.filetime)
        Tools.SetTxtValue("终止日期", type.endTime)
        Tools.SetTxtValueN("执行单位", type.zxdw)
        Tools.SetTxtValueN("抄送单位", type.csdw)
        Tools.SetTxtValueN("报送单位", type.bsdw)
        Tools.SetTxtValueN("执行单位权限", type.zxRol)
        Tools.SetTxtValueN("抄送单位权限", type.csRol)
        Tools.SetTxtValueN("报送单位权限", type.bsRol)
        ' For id 5 the condition passed is id='5'; the id is an Integer, so no quote doubling is
        ' needed here.
        sqlString = Tools.ComposetoStr("update", "权限_文件管理表", "id='" & type.id & "'")

        Return g_Data.ExecuteNonQuery(sqlString)
    End Function

    ''' <summary>
    ''' Changes only 文件当前状态 of one document and leaves the other columns as they are.
    ''' </summary>
    Public Function UpdateFile(ByVal type As SturctFile) As Boolean

        Tools.InitcomposeStr()
        Tools.SetTxtValueN("文件当前状态", type.zt)

        sqlString = Tools.ComposetoStr("update", "权限_文件管理表", "id='" & type.id & "'")

        Return g_Data.ExecuteNonQuery(sqlString)
    End Function


    ''' <summary>
    ''' tj is used verbatim as a WHERE body, so callers pass a complete condition such as id='3'. An
    ''' empty tj returns every document, ordered by id.
    ''' </summary>
    Public Function SelectFile(tj As String) As DataTable
        If tj = "" Then
            sqlString = "SELECT * from 权限_文件管理表 order by id"
        Else
            sqlString = "SELECT * from 权限_文件管理表 where " & tj & "  order by id"
        End If
        Return g_Data.GetDataTable(sqlString)
    End Function


    ''' <summary>
    ''' Same filter rule as SelectFile, but returns only the 文件名称 column.
    ''' </summary>
    Public Function SelectFileName(tj As String) As DataTable
        If tj = "" Then
            sqlString = "SELECT 文件名称 from 权限_文件管理表 order by id"
        Else
            sqlString = "SELECT 文件名称 from 权限_文件管理表 where " & tj & "  order by id"
        End If
        Return g_Data.GetDataTable(sqlString)
    End Function


    '将文件名所代表的文件以二进制数组返还到数据库
    Public Function FileStream(ByVal filename As String) As Byte()
        ' Reads a whole file from disk into memory; AddFile stores the returned array in the 文件内容
        ' column.
        Dim fs As New System.IO.FileStream(filename, IO.FileMode.Open, IO.FileAccess.Read)
        Dim br As New System.IO.BinaryReader(fs)
        ' The upper bound is Length-1, so a 1000-byte file gives indices 0 to 999. An empty file
        ' gives mbyte(-1), which is an empty array.
        Dim mbyte(CInt(fs.Length) - 1) As Byte
        br.Read(mbyte, 0, CInt(fs.Length))
        fs.Close()
        Return mbyte
    End Function


    '将二进制数组转换为源格式的文件
    Public Sub FileWrite(ByVal id As String)
        ' The id is wrapped in quotes, with any embedded quote doubled, so that it forms the
        ' condition SelectFile expects.
        id = "id='" & Replace(id, "'", "''") & "'"
        Dim bw As System.IO.BinaryWriter
        Dim getByte() As Byte
        Dim dt As DataTable
        dt = SelectFile(id)
        Dim filename As String

        'callPath为调用程序所在目录，即从客户端调用时为客户端程序所在路径，C/S，B/S均可用
        Dim callPath As String
        callPath = AppDomain.CurrentDomain.BaseDirectory()
        '读取指定id的文件内容，并保存到调用程序所在目录
        filename = callPath & "\temp\" & dt.Rows(0)("文件名称") & dt.Rows(0)("文件后缀")
        ' Only the first matching row is used; if no row matches the id, Rows(0) throws before any
        ' file is written.
        getByte = dt.Rows(0)("文件内容")

        ' FileMode.Create overwrites an earlier copy with the same name, so opening the same
        ' document twice reuses one path.
        Dim fsw As New System.IO.FileStream(filename, System.IO.FileMode.Create)
        bw = New System.IO.BinaryWriter(fsw)
        bw.Write(getByte)          '保存到临时目录
        bw.Close()
        fsw.Close()

        ' The saved path is handed to Process.Start, which opens it with the program the system
        ' associates with that suffix.
        System.Diagnostics.Process.Start(filename)   '打开临时目录文件
    End Sub
    '删除文件
    Public Function FileDele(id As String) As Integer
        ' Deletes by id, with quotes doubled so the value stays inside its literal; the result is
        ' whatever g_Data.ExecuteNonQuery returns.
        sqlString = "delete from 权限_文件管理表 where id='" & Replace(id, "'", "''") & "'"
        Return g_Data.ExecuteNonQuery(sqlString)
    End Function

    '总结
    '总结添加
    Public Structure StructSum
        ''' <summary>
        ''' One 总结表 row as AddSum sees it. id is filled only by the caller and is not inserted.
        ''' </summary>
        Public id As String
        Public Dtime As String
        Public sumName As String  '总结名
        Public sumNumber As String '总结人编号
        Public sumM As String
        Public sumCon As Byte()
        Public sumHz As String
        Public sumType As String
        Public rol As String
    End Structure
    Public Function AddSum(ByVal ss As StructSum) As Integer
        Dim sqlComm As SqlCommand
        ' By position, sumName goes to 总结人, sumM goes to 总结名称 and rol goes to 总结人级别, whatever
        ' their names and comments suggest.
        sqlComm = New SqlCommand("insert into 总结表(日期,类型,总结人编号,总结人,总结名称,总结内容,总结后缀,总结人级别)" &
                                  "values (@dtime,@sumType,@sumNumber,@sumName,@name,@sumCon,@sumHz,@sumjb)")
        Dim pardtime As New SqlParameter("@dtime", SqlDbType.NVarChar, 50)
        pardtime.Value = ss.Dtime
        sqlComm.Parameters.Add(pardtime)

        Dim partype As New SqlParameter("@sumType", SqlDbType.NVarChar, 50)
        partype.Value = ss.sumType
        sqlComm.Parameters.Add(partype)

        Dim parnumber As New SqlParameter("@sumNumber", SqlDbType.NVarChar, 50)
        parnumber.Value = ss.sumNumber
        sqlComm.Parameters.Add(parnumber)

        Dim parsumName As New SqlParameter("@sumName", SqlDbType.NVarChar, 50)
        parsumName.Value = ss.sumName
        sqlComm.Parameters.Add(parsumName)

        Dim parname As New SqlParameter("@name", SqlDbType.NVarChar, 50)
        parname.Value = ss.sumM
        sqlComm.Parameters.Add(parname)

        Dim parsumCon As New SqlParameter("@sumCon", SqlDbType.Image)
        parsumCon.Value = ss.sumCon
        sqlComm.Parameters.Add(parsumCon)

        Dim parsumHz As New SqlParameter("@sumHz", SqlDbType.NVarChar, 50)
        parsumHz.Value = ss.sumHz
        sqlComm.Parameters.Add(parsumHz)

        Dim parrol As New SqlParameter("@sumjb", SqlDbType.NVarChar, 50)
        parrol.Value = ss.rol
        sqlComm.Parameters.Add(parrol)

        Using cn As New SqlConnection(g_Data.ConnectionString)
            cn.Open() : sqlComm.Connection = cn
            Return sqlComm.ExecuteNonQuery        '返回添加记录数
        End Using
    End Function
    '按照条件查询总结
    Public Function SelectSum(tj As String) As DataSet
        ' Works like SelectFile, but returns a DataSet, which SumWrite reads through Tables(0).
        If tj = "" Then
            sqlString = "select ID,总结人编号,日期,类型,总结人级别,总结人,总结名称,总结内容,总结后缀 from 总结表 order by id"
        Else
            sqlString = "select ID,总结人编号,日期,类型,总结人级别,总结人,总结名称,总结内容,总结后缀 from 总结表 where " & tj & "  order by id"
        End If
        Return g_Data.GetDataSet(sqlString)
    End Function

    '将文件名所代表的文件以二进制数组返还到数据库
    Public Function SumStream(ByVal filename As String) As Byte()
        Dim fs As New System.IO.FileStream(filename, IO.FileMode.Open, IO.FileAccess.Read)
        Dim br As New System.IO.BinaryReader(fs)
        ' Same sizing as FileStream: the array is exactly the file length, and an empty file
        ' yields an empty array.
        Dim mbyte(CInt(fs.Length) - 1) As Byte
        br.Read(mbyte, 0, CInt(fs.Length))
        fs.Close()
        Return mbyte
    End Function


    '将二进制数组转换为源格式的文件
    Public Sub SumWrite(ByVal id As String)
        Dim bw As System.IO.BinaryWriter
        Dim getByte() As Byte
        Dim ds As New DataSet
        ' Same quoting as FileWrite; the filtered query returns the summary's name, suffix and
        ' content in the first row.
        id = "id='" & Replace(id, "'", "''") & "'"
        ds = SelectSum(id)
        Dim filename As String

        'callPath为调用程序所在目录，即从客户端调用时为客户端程序所在路径，C/S，B/S均可用
        Dim callPath As String
        callPath = AppDomain.CurrentDomain.BaseDirectory()
        '读取指定id的文件内容，并保存到调用程序所在目录
        filename = callPath & "\temp\" & ds.Tables(0).Rows(0)("总结名称") & ds.Tables(0).Rows(0)("总结后缀")
        getByte = ds.Tables(0).Rows(0)("总结内容")

        Dim fsw As New System.IO.FileStream(filename, System.IO.FileMode.Create)
        bw = New System.IO.BinaryWriter(fsw)
        bw.Write(getByte)          '保存到临时目录
        bw.Close()
        fsw.Close()

        System.Diagnostics.Process.Start(filename)   '打开临时目录文件
    End Sub

    '删除总结
    Public Function DeleSum(id As String) As Boolean
        ' Deletes one summary by id; the Boolean is taken from g_Data.ExecuteNonQuery.
        sqlString = "delete from 总结表 where id='" & Replace(id, "'", "''") & "'"
        Return g_Data.ExecuteNonQuery(sqlString)
    End Function

    '总结审核
    Public Function SumVi(id As String) As Boolean

    End Function

    ''' <summary>
    ''' One 考核 record. rq is a Date, while the other fields are passed to Tools as text.
    ''' </summary>
    Public Structure kh
        Public rq As Date
        Public khlx As String
        Public khzy As String
        Public bkhren As String
        Public jf As String
        Public khNumber As String '被考核人编号
        Public khDept As String '考核人部门
        Public khGx As String '被考核人工序
        Public khRol As String '被考核人权限
        Public number As String '考核人编号
    End Structure
    '考核记录添加
    Public Sub AddKH(ByVal KH As kh)
        ' Inserts one assessment record. The reset, the ten column/value pairs and
        ' ComposetoStr("insert") follow the same builder order as ModFile, with no condition.
        Tools.InitcomposeStr()

        Tools.SetTxtValue("日期", KH.rq)
        Tools.SetTxtValue("考核类型", KH.khlx)
        Tools.SetTxtValue("考核摘要", KH.khzy)
        Tools.SetTxtValue("被考核人", KH.bkhren)
        Tools.SetTxtValue("奖罚", KH.jf)
        Tools.SetTxtValue("被考核人编号", KH.khNumber)
        Tools.SetTxtValue("被考核人部门", KH.khDept)
        Tools.SetTxtValue("被考核人工序", KH.khGx)
        Tools.SetTxtValue("被考核人权限", KH.khRol)
        Tools.SetTxtValue("考核人编号", KH.number)

        strSql = Tools.ComposetoStr("insert", "考核", "")
        g_Data.ExecuteNonQuery(strSql)
    End Sub
    ''' <summary>
    ''' Updates records matching tj instead of inserting. This overload sets no value for 被考核人工序, so
    ''' that column is left out of the update.
    ''' </summary>
    Public Sub AddKH(ByVal KH As kh, ByVal tj As String)
        Tools.InitcomposeStr()
        Tools.SetTxtValue("日期", KH.rq)
        Tools.SetTxtValue("考核类型", KH.khlx)
        Tools.SetTxtValue("考核摘要", KH.khzy)
        Tools.SetTxtValue("被考核人", KH.bkhren)
        Tools.SetTxtValue("奖罚", KH.jf)
        Tools.SetTxtValue("被考核人编号", KH.khNumber)
        Tools.SetTxtValue("被考核人部门", KH.khDept)
        Tools.SetTxtValue("被考核人权限", KH.khRol)
        Tools.SetTxtValue("考核人编号", KH.number)
        strSql = Tools.ComposetoStr("update", "考核", tj)
        g_Data.ExecuteNonQuery(strSql)
    End Sub
    '查询被考核人的记录
    Public Function yhKH(ByVal akhtime As String, ByVal bkhtime As String, ByVal number As String) As DataTable
        ' Returns the records of one assessed person (by 被考核人编号) after akhtime. An empty bkhtime
        ' leaves the range open-ended; otherwise the range is (akhtime, bkhtime], exclusive below
        ' and inclusive above.
        If bkhtime = "" Then
            strSql = "SELECT id,日期, 考核类型, 考核摘要, 被考核人, 奖罚" &
                     " FROM 考核 where 被考核人编号='" & Replace(number, "'", "''") & "' and (日期 > '" & Replace(akhtime, "'", "''") & "')"
        Else
            strSql = "SELECT id,日期, 考核类型, 考核摘要, 被考核人, 奖罚" &
                     " FROM 考核 where 被考核人编号='" & Replace(number, "'", "''") & "' and (日期 > '" & Replace(akhtime, "'", "''") & "' AND" &
                     " 日期 <= '" & Replace(bkhtime, "'", "''") & "')"
        End If

        Dim dt As DataTable = g_Data.GetDataTable(strSql)
        Return dt
    End Function

    '查询已选定的记录
    Public Function SearchKH(ByVal id As String) As DataTable
        ' Returns all columns of a single record; the id is quoted the same way as in FileDele.
        strSql = "select * from 考核 where id='" & Replace(id, "'", "''") & "'"
        Dim dt As DataTable = g_Data.GetDataTable(strSql)
        Return dt
    End Function
    '查询日期考核记录
    Public Function SearchKH(ByVal khtime As Date, ByVal rol As String) As DataTable
        ' str adds a role-dependent filter on 被考核人权限. 总经理, or any role that matches no branch,
        ' leaves it empty, so every record of that day is returned.
        Dim str As String = ""
        If rol = "总经理" Then
            str = ""
        ElseIf rol = "生产经理" Then
            ' In T-SQL LIKE, [..] matches any one of the enclosed characters, so this keeps values
            ' containing 主, 任, a space, 部, 长 or 工.
            str = " and 被考核人权限 like '%[主任 部长 工]%' "
        ElseIf rol = "业务经理" Then
            str = " and 被考核人权限 like '[业务]%' "
        ElseIf rol.IndexOf("主任") > 0 Then
            str = " and (被考核人权限 like '%" & Replace(rol.Substring(0, rol.IndexOf("主任")), "'", "''") & "员工%' or " &
                  "  被考核人权限 like '%" & Replace(rol, "'", "''") & "%') "
        ElseIf rol.IndexOf("部长") > 0 Then
            ' Unlike the 主任 branch, this pattern has no leading %, so the permission value must
            ' begin with the prefix followed by 员工.
            str = " and (被考核人权限 like  '" & Replace(rol.Substring(0, rol.IndexOf("部长")), "'", "''") & "员工%' or " &
                  "  被考核人权限 like '%" & Replace(rol, "'", "''") & "%') "
        End If
        ' Covers exactly one calendar day: from midnight of khtime up to, but not including, the
        ' next midnight.
        strSql = "SELECT id,日期, 考核类型, 考核摘要, 被考核人, 被考核人部门, 被考核人工序, 奖罚" &
                " FROM 考核 WHERE (日期 >= '" & khtime.Date & "' AND" &
                " 日期 < '" & khtime.Date.AddDays(1) & "')" & str
        Dim dt As DataTable = g_Data.GetDataTable(strSql)
        Return dt
    End Function

    '查询时段考核记录
    Public Function SearchKaoHe(ByVal akhtime As Date, ByVal bkhtime As Date, ByVal cj As String) As DataTable
        Dim str As String = ""
        ' An empty cj means all departments; otherwise only records of that 被考核人部门 are kept.
        If cj <> "" Then
            str = "  and 被考核人部门 = '" & Replace(cj, "'", "''") & "'"
        End If
        ' The range is (akhtime, bkhtime], so a record dated exactly at akhtime is excluded and
        ' one at bkhtime is included.
        strSql = "SELECT id,日期, 被考核人部门, 被考核人工序, 被考核人, 考核类型, 考核摘要, 奖罚" &
                " FROM 考核 WHERE (日期 > '" & akhtime & "' AND" &
                " 日期 <= '" & bkhtime & "')" & str & " order by 被考核人部门, 被考核人, 考核类型"
        Dim dt As DataTable = g_Data.GetDataTable(strSql)
        Return dt
    End Function
    '查询时段考核记录个人
    Public Function SearchKaoHeGBperson(ByVal akhtime As Date, ByVal bkhtime As Date, ByVal cj As String) As DataTable
        Dim str As String = ""
        If cj <> "" Then
            str = "  and 被考核人部门 = '" & Replace(cj, "'", "''") & "'"
        End If
        ' Totals 奖罚 per department and person over the same half-open range; sum needs 奖罚 to be
        ' numeric on the server.
        strSql = "SELECT 被考核人部门, 被考核人, sum(奖罚) as 奖罚" &
                " FROM 考核 WHERE (日期 > '" & akhtime & "' AND" &
                " 日期 <= '" & bkhtime & "')" & str & "group by 被考核人部门, 被考核人 order by 被考核人部门"
        Dim dt As DataTable = g_Data.GetDataTable(strSql)
        Return dt
    End Function
    '查询时段考核记录分类
    Public Function SearchKaoHeGBtype(ByVal akhtime As Date, ByVal bkhtime As Date, ByVal cj As String) As DataTable
        Dim str As String = ""
        If cj <> "" Then
            str = "  and 被考核人部门 = '" & Replace(cj, "'", "''") & "'"
        End If
        ' Same totals as SearchKaoHeGBperson, but grouped by department and 考核类型 instead of by
        ' person.
        strSql = "SELECT 被考核人部门, 考核类型, sum(奖罚) as 奖罚" &
                " FROM 考核 WHERE (日期 > '" & akhtime & "' AND" &
                " 日期 <= '" & bkhtime & "')" & str & "group by 被考核人部门, 考核类型 order by 被考核人部门"
        Dim dt As DataTable = g_Data.GetDataTable(strSql)
        Return dt
    End Function
    '查询时段考核记录
    Public Function SearchKH(ByVal akhtime As Date, ByVal bkhtime As Date, ByVal rol As String) As DataTable

        Dim str As String = ""

        ' Looks up the workshops assigned to the current person in another database; the result is
        ' expected as one comma-separated string.
        Dim strCheJian As String = "select [负责车间] from [制版管理系统].dbo.[工资车间设定表] where [负责人]='" & Replace(ModCommonVariable.g_CurrentPersonID, "'", "''") & "'"
        Dim cjList As String = g_Data.GetOneResult(strCheJian)
        ' For 一车间,二车间 the loop yields 被考核人部门='一车间' or 被考核人部门='二车间'. An empty string splits into
        ' one empty element and so matches only an empty department.
        Dim cjArr As String() = cjList.Split(","c)
        For i As Integer = 0 To cjArr.Length - 1
            If str = "" Then
                str = " 被考核人部门='" + Replace(cjArr(i), "'", "''") + "' "
            Else
                str = str + " or 被考核人部门='" + Replace(cjArr(i), "'", "''") + "' "
            End If

        Next
        ' The parentheses keep the OR list from binding to the date condition that precedes it.
        str = " and ( " + str + " ) "



        strSql = "SELECT id,日期, 考核类型, 考核摘要, 被考核人, 被考核人部门, 被考核人工序, 奖罚" &
                " FROM 考核 WHERE (日期 > '" & akhtime & "' AND" &
                " 日期 <= '" & bkhtime & "')" & str

        Dim dt As DataTable = g_Data.GetDataTable(strSql)
        Return dt
    End Function
    '查询考核人员工资搜索
    Public Function khR(ByVal rol As String) As DataTable
        Dim str As String = " is null and 1=0 " ' a role that assesses no one lists no one
        ' 总经理 uses like '%%', which matches any non-null 用户权限. The other branches mirror the role
        ' filters in SearchKH by date but apply them to 权限_用户表.
        If rol = "总经理" Then
            str = " like '%%' "
        ElseIf rol = "生产经理" Then
            str = " like '%[主任 部长 工]%' "
        ElseIf rol = "业务经理" Then
            str = " like '[业务]%' "
        ElseIf rol.IndexOf("主任") > 0 Then
            str = "like  '%" & Replace(rol.Substring(0, rol.IndexOf("主任")), "'", "''") & "员工%'"
        ElseIf rol.IndexOf("部长") > 0 Then
            str = "like  '%" & Replace(rol.Substring(0, rol.IndexOf("部长")), "'", "''") & "员工%'"
        End If
        strSql = "SELECT * from 权限_用户表 where 用户权限 " & str
        Dim dt As DataTable = g_Data.GetDataTable(strSql)
        Return dt
    End Function

    '查询考核人员工资搜索
    Public Function khrInfo(ByVal name As String) As DataTable

        ' Matches by 姓名 alone, so two users with the same name both come back.
        strSql = "select * from 权限_用户表 where 姓名='" & Replace(name, "'", "''") & "'"
        Dim dt As DataTable = g_Data.GetDataTable(strSql)
        Return dt
    End Function

    '删除选中的表格
    Public Function khDele(ByVal id As String) As Integer
        ' Returns the row count from g_Data.ExecuteNonQuery; 0 means no record had that id.
        strSql = "delete from 考核 where id='" & Replace(id, "'", "''") & "'"
        Return g_Data.ExecuteNonQuery(strSql)
    End Function
    '检验是否访问删除
    Public Function khdelev(ByVal id As String, ByVal number As String) As Boolean
        ' Allows deletion only for whoever entered the record. Returns True only when the record
        ' exists and its 考核人编号 equals number; a missing record gives False.
        Dim sql As String = "select * from 考核 where id='" & Replace(id, "'", "''") & "'"
        Dim dr As SqlDataReader
        dr = g_Data.GetDataReader(sql)
        Dim temp As Boolean = False
        If dr.Read() Then
            ' The column value is compared with number through VB's late-bound equality, so a
            ' record with a different 考核人编号 leaves temp False.
            If dr("考核人编号") = number Then
                temp = True
            End If
        Else
            temp = False
        End If
        dr.Close()
        Return temp
    End Function
End Class
