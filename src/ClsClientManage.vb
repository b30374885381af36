Imports TELLEVAN.DataBase
''' <summary>
''' Client records are kept in the table 权限_客户管理表. Callers can reach one shared instance through
''' getDefInstance, and that instance also holds the last loaded record in type1 and the last built
''' statement in sqlString.
''' </summary>
Public Class ClsClientManage
    Private Shared DefInstance As ClsClientManage = Nothing
    ''' <summary>
    ''' Creates the shared instance lazily on first call and returns the same object afterwards, so
    ''' every caller of this method reads and overwrites the same type1 and sqlString.
    ''' </summary>
    Public Shared Function getDefInstance() As ClsClientManage
        If DefInstance Is Nothing Then
            DefInstance = New ClsClientManage()
        End If
        Return DefInstance
    End Function

    ''' <summary>
    ''' Holds the array from the most recent GetFHTime call; each call replaces it.
    ''' </summary>
    Private fht() As String
    ''' <summary>
    ''' Reads the 发货时间 column of the row whose id equals name, and splits it on '/'. For example, a
    ''' stored value of "9:00/14:00" gives {"9:00", "14:00"}, and a stored value with no slash gives
    ''' a one-element array. Single quotes are doubled so that an id such as 1'2 stays inside the
    ''' SQL literal as 1''2.
    ''' </summary>
    Public Function GetFHTime(ByVal name As String) As String()
        Me.sqlString = "select 发货时间 from 权限_客户管理表 where id='" & Replace(name, "'", "''") & "'"
        Dim s As String
        s = g_Data.GetOneResult(Me.sqlString)
        fht = s.Split("/")
        Return fht
    End Function
    ''' <summary>
    ''' Every method below overwrites this with the statement it is about to run, so it only
    ''' reflects the latest call.
    ''' </summary>
    Dim sqlString As String
    ''' <summary>
    ''' Mirrors one row of 权限_客户管理表. Only some of its fields are written by AppendUserAndEditUser or
    ''' filled by the ClientManageGetOne methods; the rest keep their default of Nothing or 0.
    ''' </summary>
    Structure StructClientManageType
        Dim id As Integer '流水号 
        Dim cCode As String '前段代码
        Dim cNCCode As String '与NC一致的编码不加该字段
        Dim cSimpName As String '客户简称
        Dim cName As String '客户姓名
        Dim cAddress As String   '公司地址 
        Dim comType As Integer   '客户类型
        Dim cCharacher As String   '企业性质 
        Dim firstTime As String  '初次合作时间 
        Dim mainEquipment As String '主要设备
        Dim mainProduct As String  '主导产品
        Dim bhgg As String  '版辊规格
        Dim boardChairman As String  '董事长
        Dim artificialPerson As String '法人 
        Dim generalManager As String '总经理
        Dim produceGeneralManager As String  '生产经理 
        Dim PlateCharge As String  '制版主管 
        Dim dept As String   '隶属部门 
        Dim man As String '服务业务员
        Dim quantity As String  '制版量 
        Dim tel As String  '电话 
        Dim fox As String '传真 
        Dim http As String '网址
        Dim email As String '邮箱 
        Dim postcode As String '邮政编码 
        Dim ywyid As String
        Dim Perid As String
        Dim fhTime As String  '发货时间
        Dim clientType As String '客户结算类别 '（原客户类别）,
        Dim clientZzbType As String  '客户类别 zzb、ltb
        Dim fkzq As String  '付款周期 
        Dim F1Data As String '结算方式${数据1}
        Dim banfei As String  '版费额度
        Dim wj As String '外径
        Dim xd As String  '斜度
        Dim nj As String  '内径
        Dim flh As String '法兰厚
        Dim jcgg As String '键槽规格
        Dim dz As String  '递增 
        Dim jjyq As String  '僵加要求
        Dim dkyq As String  '雕刻要求
        Dim zgyq As String ' 做稿要求
        Dim iPriority As Integer '客户优先级
        Dim PlateChargeCode As String  '制版主管 sysperid
        Dim CompSignCode As String '提供合作者id
        Dim Remarks As String '备注
        Dim clientTypeCode As Integer
        Dim khtypeCode As Integer
        Dim XiShu As Decimal
        Dim ZheKouXiShu As Decimal
        Dim oldUsed As Integer '启用状态0,停用1
        Dim bj As Integer
        Dim cFree4 As String '陆合客户级别
        Dim CIN45 As Integer '是否是提前6个月开票客户
        Dim iNewJSLB As Integer
        Dim NewJSLB As String
        Dim khLevel As String
        Dim cNCCodeKH As String
        Dim cNCCodeGYS As String
    End Structure
    ''' <summary>
    ''' Receives the record loaded by ClientManageGetOne or ClientManageGetOneName, and is reset to
    ''' an empty structure at the start of each of those calls.
    ''' </summary>
    Public type1 As StructClientManageType
    Public Sub New()
    End Sub
    ''' <summary>
    ''' 添加或修改客户 ''调用函数ComposetoStr
    ''' </summary>
    ''' <param name="Type"></param>
    ''' <param name="dataType"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AppendUserAndEditUser(ByVal Type As StructClientManageType, ByVal dataType As String) As Boolean
        ' The composer is initialised first, then given one column/value pair per SetTxtValue
        ' call, and ComposetoStr then builds the statement from the table name and the where
        ' clause. Only the columns listed here are written; dz, F1Data and the 要求 fields are left
        ' untouched.
        Tools.InitcomposeStr()
        Tools.SetTxtValue("客户名称", Type.cName)
        Tools.SetTxtValue("公司地址", Type.cAddress)
        Tools.SetTxtValue("企业性质", Type.cCharacher)
        Tools.SetTxtValue("初次合作时间", Type.firstTime)
        Tools.SetTxtValue("主要设备", Type.mainEquipment)
        Tools.SetTxtValue("主导产品", Type.mainProduct)
        Tools.SetTxtValue("版辊规格", Type.bhgg)
        Tools.SetTxtValue("董事长", Type.boardChairman)
        Tools.SetTxtValue("法人", Type.artificialPerson)
        Tools.SetTxtValue("总经理", Type.generalManager)
        Tools.SetTxtValue("生产经理", Type.produceGeneralManager)
        Tools.SetTxtValue("制版主管", Type.PlateCharge)
        Tools.SetTxtValue("隶属部门", Type.dept)
        Tools.SetTxtValue("服务业务员", Type.man)
        Tools.SetTxtValue("制版量", Type.quantity)
        Tools.SetTxtValue("电话", Type.tel)
        Tools.SetTxtValue("传真", Type.fox)
        Tools.SetTxtValue("网址", Type.http)
        Tools.SetTxtValue("email", Type.email)
        Tools.SetTxtValue("业务员id", Type.ywyid)
        Tools.SetTxtValue("发货时间", Type.fhTime)
        Tools.SetTxtValue("客户结算类别", Type.clientType)
        Tools.SetTxtValue("版费额度", Type.banfei)
        Tools.SetTxtValue("外径", Type.wj)
        Tools.SetTxtValue("斜度", Type.xd)
        Tools.SetTxtValue("内径", Type.nj)
        Tools.SetTxtValue("法兰厚", Type.flh)
        Tools.SetTxtValue("键槽规格", Type.jcgg)
        Tools.SetTxtValue("客户类别", Type.clientZzbType)
        ' A dataType of "lq" produces an INSERT. Any other value produces an UPDATE keyed on
        ' Type.id, so Type.id must identify an existing row in that case.
        If dataType = "lq" Then
            'lq 
            Me.sqlString = Tools.ComposetoStr("insert", "权限_客户管理表", "")
        Else
            ' The integer id is embedded as a quoted literal; for example, id 42 gives where
            ' id='42'.
            Me.sqlString = Tools.ComposetoStr("update", "权限_客户管理表", "id='" & Type.id & "'")
            'id 
        End If

        ' Returns True only when ExecuteNonQuery reports True for the composed statement.
        If g_Data.ExecuteNonQuery(Me.sqlString) = True Then
            AppendUserAndEditUser = True
        Else
            AppendUserAndEditUser = False
        End If
    End Function
    ''根据id返回客户信息
    Public Function ClientManageList(ByVal userID As String) As DataSet
        ' An empty userID returns every client without an ORDER BY. Any other value limits the
        ' rows to that 业务员id, ordered by id.
        If userID = "" Then
            ' The correlated subqueries turn the department code in 隶属部门 and the settlement code
            ' in 客户结算类别 into display text. For a culture other than zh-CN, the department name is
            ' read from a column named after the culture, such as [en-US], and falls back to
            ' cDeptName when that column is null. Departments whose cFeeTYpe is 'LB0005' are not
            ' matched.
            Me.sqlString = "SELECT id,(SELECT " & IIf(g_CurrentCultureName = "zh-CN", "cDeptName", "isnull([" & g_CurrentCultureName & "],cDeptName)") & " as cDeptName FROM sb_Department WHERE cDeptCode=隶属部门 and cFeeTYpe <>'LB0005') as 隶属部门,服务业务员,客户名称,公司地址,主导产品,(select [cText] from [sb_NormalType]  where cType='CustomerType' and [cCode]=[客户结算类别]) as [客户结算类别] ,版费额度 FROM dbo.[权限_客户管理表]"
        Else
            Me.sqlString = "SELECT id,(SELECT " & IIf(g_CurrentCultureName = "zh-CN", "cDeptName", "isnull([" & g_CurrentCultureName & "],cDeptName)") & " as cDeptName FROM sb_Department WHERE cDeptCode=隶属部门 and cFeeTYpe <>'LB0005') as 隶属部门,服务业务员,客户名称,公司地址,主导产品,(select [cText] from [sb_NormalType]  where cType='CustomerType' and [cCode]=[客户结算类别]) as [客户结算类别] ,版费额度 FROM dbo.[权限_客户管理表] where 业务员id='" & Replace(userID, "'", "''") & "' order by id"

        End If
        Return g_Data.GetDataSet(Me.sqlString)

    End Function
    ''根据sql语句返回客户信息
    Public Function ClientManageList(ByVal sqlstr As String, ByVal i As Integer) As DataSet
        ' When i is 1, sqlstr is appended after "FROM dbo.[权限_客户管理表] as a ", so the caller
        ' supplies the WHERE and ORDER BY text and may refer to the alias a. When i is anything
        ' else, sqlstr is run as a complete statement.
        If i = 1 Then
            '因为 权限_客户管理表中 Data数据表可能会改变，所以改为动态性Data数据表
            If g_CurrentCultureName <> "zh-CN" Then
                ' 结算方式 is looked up by matching a.版费额度 against sb_NormalType codes whose
                ' description contains 付款周期, and F1Data is returned under the name 费用额度. This
                ' branch also localises the customer-type text through isnull on the culture
                ' column.
                Me.sqlString = "SELECT id,(SELECT " & IIf(g_CurrentCultureName = "zh-CN", "cDeptName", "isnull([" & g_CurrentCultureName & "],cDeptName)") & " as cDeptName FROM sb_Department WHERE cDeptCode=隶属部门 and cFeeTYpe <>'LB0005') as 隶属部门,服务业务员,客户名称,公司地址,主导产品,(select isnull([" & g_CurrentCultureName & "],[cText]) from [sb_NormalType]  where cType='CustomerType' and [cCode]=[客户结算类别]) as [客户结算类别] , (SELECT " & IIf(g_CurrentCultureName = "zh-CN", "dbo.sb_NormalType.cText", "isnull([" & g_CurrentCultureName & "],dbo.sb_NormalType.cText)") & " as cText FROM sb_NormalType WHERE (cDescription LIKE '%付款周期%') and cCode = a.版费额度) as [结算方式], F1Data as [费用额度] FROM dbo.[权限_客户管理表] as a " & sqlstr
            Else
                ' This is the zh-CN form of the same query: it produces the same columns but reads
                ' cText directly, without culture columns.
                Me.sqlString = "SELECT id,(SELECT " & IIf(g_CurrentCultureName = "zh-CN", "cDeptName", "isnull([" & g_CurrentCultureName & "],cDeptName)") & " as cDeptName FROM sb_Department WHERE cDeptCode=隶属部门 and cFeeTYpe <>'LB0005') as 隶属部门,服务业务员,客户名称,公司地址,主导产品,(select [cText] from [sb_NormalType]  where cType='CustomerType' and [cCode]=[客户结算类别]) as [客户结算类别] , (SELECT cText FROM sb_NormalType WHERE (cDescription LIKE '%付款周期%') and cCode =  a.版费额度  ) as [结算方式],  F1Data as  [费用额度] FROM dbo.[权限_客户管理表] as a " & sqlstr
            End If

        Else
            Me.sqlString = sqlstr
        End If
        Return g_Data.GetDataSet(Me.sqlString)
    End Function
    ''根据客户名称返回客户信息
    ''by前(客户名,id)
    Public Function ClientList(ByVal where As String) As DataSet
        ' The first SELECT adds a placeholder row with id '0' and an empty name, ahead of the real
        ' companies. UNION drops duplicate id/name pairs that the joins to persons would otherwise
        ' repeat.
        sqlString = "select '0' as id,'' as 客户名称 union select distinct a.syscompid,a.ccompname  from sb_company a inner join dbo.sa_CompPerson b on a.syscompid = b.syscompid inner join sb_person2_0 c on b.sysperid = c.sysperid "
        ' A company counts as deleted only when bdel is 1; a null bdel is treated as 0 and the
        ' company is kept.
        sqlString += "where isnull(a.bdel,0)<>1 "
        ' An empty where returns companies for every person. Otherwise only companies linked to a
        ' person whose cfeature1 equals where are returned.
        If where <> "" Then
            sqlString += "and c.cfeature1='" & Replace(where, "'", "''") & "'"
        End If
        ' Sorting by name puts the placeholder's empty name before any non-empty name, so it ends
        ' up first in the list.
        sqlString += " order by 客户名称"
        ClientList = g_Data.GetDataSet(sqlString)
    End Function
    ''删除客户信息
    Public Function ClientManageDelete(ByVal userID As String) As Integer
        Me.sqlString = "delete from 权限_客户管理表 where id='" & Replace(userID, "'", "''") & "'"
        ' CInt of a Boolean gives -1 for True and 0 for False, so a successful delete returns -1,
        ' not 1.
        Return CInt(g_Data.ExecuteNonQuery(Me.sqlString) = True)
    End Function
    ''根据id返回客户信息(列表-修改判断)
    Public Sub ClientManageGetOne(ByVal userID As String)
        ' The structure is reset before the query, so when no row has this id, type1 stays empty,
        ' with id 0 and every string Nothing.
        Me.type1 = New StructClientManageType()
        Me.sqlString = "select * from 权限_客户管理表 where id='" & Replace(userID, "'", "''") & "'"
        Dim reader As SqlClient.SqlDataReader
        reader = g_Data.GetDataReader(Me.sqlString)
        ' Only the first row is read. Columns are fetched by name, so a rename in the table makes
        ' that line fail at run time.
        If reader.Read Then
            Me.type1.id = Convert.ToInt32(reader("id"))
            Me.type1.cName = reader("客户名称").ToString()
            Me.type1.cAddress = reader("公司地址").ToString()
            Me.type1.cCharacher = reader("企业性质").ToString()
            Me.type1.firstTime = reader("初次合作时间").ToString()
            Me.type1.mainEquipment = reader("主要设备").ToString()
            Me.type1.mainProduct = reader("主导产品").ToString()
            Me.type1.bhgg = reader("版辊规格").ToString()
            Me.type1.boardChairman = reader("董事长").ToString()
            Me.type1.artificialPerson = reader("法人").ToString()
            Me.type1.generalManager = reader("总经理").ToString()
            Me.type1.produceGeneralManager = reader("生产经理").ToString()
            Me.type1.PlateCharge = reader("制版主管").ToString()
            Me.type1.dept = reader("隶属部门").ToString()
            Me.type1.man = reader("服务业务员").ToString()
            Me.type1.quantity = reader("制版量").ToString()
            Me.type1.tel = reader("电话").ToString()
            Me.type1.fox = reader("传真").ToString()
            Me.type1.http = reader("网址").ToString()
            Me.type1.email = reader("Email").ToString()
            Me.type1.ywyid = reader("业务员id").ToString()
            Me.type1.fhTime = reader("发货时间").ToString()
            Me.type1.clientType = reader("客户结算类别").ToString()
            Me.type1.banfei = reader("版费额度").ToString()
            Me.type1.wj = reader("外径").ToString()
            Me.type1.xd = reader("斜度").ToString()
            Me.type1.nj = reader("内径").ToString()
            Me.type1.flh = reader("法兰厚").ToString()
            Me.type1.jcgg = reader("键槽规格").ToString()
            Me.type1.dz = reader("递增").ToString()
            Me.type1.F1Data = reader("F1Data").ToString()
            Me.type1.clientZzbType = reader("客户类别").ToString()
            Me.type1.jjyq = reader("机加要求").ToString()
            Me.type1.dkyq = reader("雕刻要求").ToString()
            Me.type1.zgyq = reader("做稿要求").ToString()
        End If
        ' The reader is closed once the row has been copied into type1.
        reader.Close()
    End Sub
    ''根据客户姓名返回客户信息
    Public Sub ClientManageGetOneName(ByVal userName As String)
        ' This works like ClientManageGetOne but matches on 客户名称 and skips rows whose bdel is 1.
        ' When several live rows share a name, the first row returned is used.
        Me.type1 = New StructClientManageType()
        ' The N prefix makes the name a Unicode literal so that Chinese names compare correctly.
        Me.sqlString = "select * from 权限_客户管理表 where isnull(bdel,0)<>1 and 客户名称=N'" & Replace(userName, "'", "''") & "'"
        Dim reader As SqlClient.SqlDataReader
        reader = g_Data.GetDataReader(Me.sqlString)
        If reader.Read Then
            Me.type1.id = Convert.ToInt32(reader("id"))
            Me.type1.cName = reader("客户名称").ToString()
            Me.type1.cAddress = reader("公司地址").ToString()
            Me.type1.cCharacher = reader("企业性质").ToString()
            Me.type1.firstTime = reader("初次合作时间").ToString()
            Me.type1.mainEquipment = reader("主要设备").ToString()
            Me.type1.mainProduct = reader("主导产品").ToString()
            Me.type1.bhgg = reader("版辊规格").ToString()
            Me.type1.boardChairman = reader("董事长").ToString()
            Me.type1.artificialPerson = reader("法人").ToString()
            Me.type1.generalManager = reader("总经理").ToString()
            Me.type1.produceGeneralManager = reader("生产经理").ToString()
            Me.type1.PlateCharge = reader("制版主管").ToString()
            Me.type1.dept = reader("隶属部门").ToString()
            Me.type1.man = reader("服务业务员").ToString()
            Me.type1.quantity = reader("制版量").ToString()
            Me.type1.tel = reader("电话").ToString()
            Me.type1.fox = reader("传真").ToString()
            Me.type1.http = reader("网址").ToString()
            Me.type1.email = reader("Email").ToString()
            Me.type1.ywyid = reader("业务员id").ToString()
            Me.type1.fhTime = reader("发货时间").ToString()
            Me.type1.clientType = reader("客户结算类别").ToString()
            Me.type1.banfei = reader("版费额度").ToString()
            Me.type1.wj = reader("外径").ToString()
            Me.type1.xd = reader("斜度").ToString()
            Me.type1.nj = reader("内径").ToString()
            Me.type1.flh = reader("法兰厚").ToString()
            Me.type1.jcgg = reader("键槽规格").ToString()
            Me.type1.dz = reader("递增").ToString()
            Me.type1.F1Data = reader("F1Data").ToString()
            Me.type1.clientZzbType = reader("客户类别").ToString()
            Me.type1.jjyq = reader("机加要求").ToString()
            Me.type1.dkyq = reader("雕刻要求").ToString()
            Me.type1.zgyq = reader("做稿要求").ToString()
        End If
        reader.Close()
    End Sub
    ''根据客户名称返回客户信息
    Public Function GetInfoByKH(ByVal KHMing As String) As DataTable
        ' Unlike ClientManageGetOneName, this has no bdel filter and returns every row with the
        ' given name, including any marked deleted.
        Dim sql As String = "select * from 权限_客户管理表 where 客户名称=N'" & Replace(KHMing, "'", "''") & "'"
        Return g_Data.GetDataTable(sql)
    End Function
    ''根据id返回客户信息
    Public Function GetInfoByID(ByVal KHMing As String) As DataTable
        ' Despite its parameter name, this matches on id and returns the full row, or an empty
        ' table when no row has that id.
        Dim sql As String = "select * from 权限_客户管理表 where id='" & Replace(KHMing, "'", "''") & "'"
        Return g_Data.GetDataTable(sql)
    End Function

End Class
