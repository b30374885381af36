' Reads departments, people, customers and lookup texts from SQL Server through g_Data, building
' each SELECT as text with caller values wrapped by SqlText and bracketed names by SqlName. Shared
' methods return a DataTable, a single string that stays empty when no row matches, or a
' ClsEmployee filled from one sb_Department row. Many department queries skip rows whose cFeeType
' is 'LB0005'. They also show names from a column named after g_CurrentCultureName, falling back
' to cDeptName through isnull. Methods with an optional SqlCommand run it through g_Data's command
' overload; otherwise they use the plain overload.
Imports TELLEVAN.DataBase
Imports System.Data.SqlClient
''' <summary>
''' An instance holds one department row as strings; every other member is Shared and needs no
''' instance.
''' </summary>
Public Class ClsEmployee
    Dim chejianNum As String '部门编号
    ''' <summary>
    ''' The fields back the properties below under other names; getBumenByNumI fills them from
    ''' sb_Department as chejianName←cDeptName, parentNum←cFaCode, feiyongType←cFeeType,
    ''' dingyuan←iEmployeeQty, gongzuoAbility←iLimit, jiagongZhouQi←iZhQA, fangongZhouQi←iZhQB.
    ''' </summary>
    Dim chejianName As String
    Dim parentNum As String
    Dim feiyongType As String
    Dim dingyuan As String
    Dim gongzuoAbility As String
    Dim jiagongZhouQi As String
    Dim fangongZhouQi As String
    Public Property departmentNum() As String
        Get
            Return Me.chejianNum
        End Get
        Set(ByVal value As String)

            Me.chejianNum = value
        End Set
    End Property
    Public Property departmentName() As String
        Get
            Return Me.chejianName
        End Get
        Set(ByVal value As String)

            Me.chejianName = value
        End Set
    End Property

    Public Property departmentParentNum() As String
        Get
            Return Me.parentNum
        End Get
        Set(ByVal value As String)

            Me.parentNum = value
        End Set
    End Property


    Public Property feeType() As String
        Get
            Return Me.feiyongType
        End Get
        Set(ByVal value As String)

            Me.feiyongType = value
        End Set
    End Property


    ''' <summary>
    ''' Exposes dingyuan, which getBumenByNumI copies from the iEmployeeQty column.
    ''' </summary>
    Public Property solidNum() As String
        Get
            Return Me.dingyuan
        End Get
        Set(ByVal value As String)

            Me.dingyuan = value
        End Set
    End Property


    ''' <summary>
    ''' Exposes gongzuoAbility, copied from the iLimit column.
    ''' </summary>
    Public Property workAbility() As String
        Get
            Return Me.gongzuoAbility
        End Get
        Set(ByVal value As String)

            Me.gongzuoAbility = value
        End Set
    End Property

    ''' <summary>
    ''' Exposes jiagongZhouQi, copied from iZhQA; fangongAge below does the same from iZhQB.
    ''' </summary>
    Public Property jiagongAge() As String
        Get
            Return Me.jiagongZhouQi
        End Get
        Set(ByVal value As String)

            Me.jiagongZhouQi = value
        End Set
    End Property


    Public Property fangongAge() As String
        Get
            Return Me.fangongZhouQi
        End Get
        Set(ByVal value As String)

            Me.fangongZhouQi = value
        End Set
    End Property
    ''' <summary>
    ''' Created on the first getDefInstance call and then handed to every caller, so a property set
    ''' through one reference is seen through all the others.
    ''' </summary>
    Private Shared DefInstance As ClsEmployee

    ''' <summary>
    ''' Doubles each single quote so the value stays inside its '...' literal, e.g. O'Neil becomes
    ''' O''Neil; Nothing is returned as is, and VB's &amp; then joins it as an empty string.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        If value Is Nothing Then Return value
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Doubles each closing bracket so a value placed inside [...] stays one identifier, e.g. a]b
    ''' becomes [a]]b].
    ''' </summary>
    Private Shared Function SqlName(ByVal value As String) As String
        If value Is Nothing Then Return value
        Return value.Replace("]", "]]")
    End Function

    ''' <summary>
    ''' Creates the shared instance on the first call, then returns that same object every time.
    ''' </summary>
    Public Shared Function getDefInstance() As ClsEmployee
        If DefInstance Is Nothing Then
            DefInstance = New ClsEmployee
        End If

        Return DefInstance
    End Function
    ''' <summary>
    ''' Returns people whose cPerFeature28 is among the cDeptCode values
    ''' TELLEVAN_fn_GetChildDepartments gives for this code with third argument 1. Only rows with
    ''' cPerFeature49 = 0 and cPerFeature26 = 1 are kept.
    ''' </summary>
    Public Shared Function getAllRenYuansByNum(ByVal chejianNum As String) As DataTable
        Dim oneString As String

        ' getEmployeeInforBychejianName reads the status column by its alias 在职状态, so that alias
        ' must stay as it is.
        oneString = "SELECT cPerFeature1, cPerFeature2,cPerFeature13,cPerFeature16 as 学历,cPerFeature3 as 性别 ,cPerFeature26 as 在职状态,cPerFeature27,cPerFeature28,cPerFeature29 FROM sb_Person WHERE (cPerFeature28 IN (select [cDeptCode] from dbo.[TELLEVAN_fn_GetChildDepartments]('','" & SqlText(chejianNum) & "',1))) and cPerFeature49=0 and   cPerFeature26=1"

        Return g_Data.GetDataTable(oneString)
    End Function

    ''' <summary>
    ''' Calls the same child-department function with third argument 0 and joins its rows to
    ''' sb_Department on cDeptCode. Only codes present in both are returned, with the name from A
    ''' and iLevel from B.
    ''' </summary>
    Public Shared Function getAllSubBumenByNum(ByVal chejianNum As String) As DataTable
        Dim theString As String

        ' For zh-CN the base cDeptName is used. For any other culture, such as en-US, the select
        ' becomes isnull([en-US],A.cDeptName), so a missing translation falls back to the base
        ' name.
        theString = ("select A.cDeptCode," & IIf(g_CurrentCultureName = "zh-CN", "A.cDeptName", "isnull([" & g_CurrentCultureName & "],A.cDeptName)") & " as cDeptName,A.cFeeType,B.iLevel from sb_Department as A,")


        theString = theString & (" (select cDeptCode,cDeptName,cFeeType,iLevel from dbo.[TELLEVAN_fn_GetChildDepartments]('','" & SqlText(chejianNum) & "',0)) as B where ") & ("A.cDeptCode = B.cDeptCode")

        Return g_Data.GetDataTable(theString)
    End Function

    ''' <summary>
    ''' Matches zzbtype exactly and returns every column, without the fee-type filter or name
    ''' localization used elsewhere.
    ''' </summary>
    Public Shared Function getAllSubBumenByBumenType(ByVal bmType As String) As DataTable
        Dim theString As String = "select * from sb_department where zzbtype ='" & SqlText(bmType) & "'"
        Return g_Data.GetDataTable(theString)
    End Function

    ''' <summary>
    ''' Returns the direct children of a department, i.e. rows whose cFacode equals the given code,
    ''' leaving out fee type LB0005.
    ''' </summary>
    Public Shared Function getAllBumenByNum(ByVal chejianNum As String) As DataTable
        Dim oneString As String
        Dim oneSubString As String

        oneString = ("SELECT ")
        oneSubString = ("sysDeptID,cDeptCode,cFaCode,cDeptName,cFeeType,cDuty,iEmployeeQty,iLimit,iZhQA,iZhQB,bBase,bUse,cFree1,cFree2,cFree3,cFree4,cFree5,zzbType ")
        ' The comparison lowercases the culture name, so ZH-CN or zh-cn also take the base column
        ' here.
        If (g_CurrentCultureName.ToLower <> "zh-cn") Then
            oneSubString = ("sysDeptID,cDeptCode,cFaCode,isnull([" & g_CurrentCultureName & "],[cDeptName]) as cDeptName,cFeeType,cDuty,iEmployeeQty,iLimit,iZhQA,iZhQB,bBase,bUse,cFree1,cFree2,cFree3,cFree4,cFree5,zzbType ")
        End If

        oneString = (oneString & oneSubString)

        oneString = (oneString & " FROM dbo.[sb_Department]  WHERE cFeetype <> 'LB0005' and cFacode = '" & SqlText(chejianNum) & "'")

        Return g_Data.GetDataTable(oneString)
    End Function

    ''' <summary>
    ''' Returns the same columns as getAllBumenByNum, but with a leading placeholder row.
    ''' </summary>
    Public Shared Function getAllBumenByNum_x(ByVal chejianNum As String) As DataTable
        Dim oneString As String
        Dim oneSubString As String
        ' The placeholder row has cDeptCode 'x' and '' in every other column. UNION drops
        ' duplicate rows and the query has no ORDER BY, so the position of this row is not fixed
        ' by the SQL.
        oneString = ("SELECT '' as sysDeptID,'x' as cDeptCode,'' as cFaCode,'' as cDeptName,'' as cFeeType,'' as cDuty,'' as iEmployeeQty,'' as iLimit,'' as iZhQA,'' as iZhQB,'' as bBase,'' as bUse,'' as cFree1,'' as cFree2,'' as cFree3,'' as cFree4,'' as cFree5,'' as zzbType  union SELECT ")
        oneSubString = ("sysDeptID,cDeptCode,cFaCode,cDeptName,cFeeType,cDuty,iEmployeeQty,iLimit,iZhQA,iZhQB,bBase,bUse,cFree1,cFree2,cFree3,cFree4,cFree5,zzbType ")
        ' Unlike getAllBumenByNum, the culture test is case-sensitive and there is no cFeeType
        ' filter, so LB0005 children appear here.
        If (g_CurrentCultureName <> "zh-CN") Then
            oneSubString = ("sysDeptID,cDeptCode,cFaCode,isnull([" & g_CurrentCultureName & "],[cDeptName]) as cDeptName,cFeeType,cDuty,iEmployeeQty,iLimit,iZhQA,iZhQB,bBase,bUse,cFree1,cFree2,cFree3,cFree4,cFree5,zzbType ")
        End If

        oneString = (oneString & oneSubString)

        oneString = (oneString & " FROM dbo.[sb_Department]  WHERE cFacode = '" & SqlText(chejianNum) & "'")

        Return g_Data.GetDataTable(oneString)
    End Function

    ''' <summary>
    ''' Adds a row with empty cDeptCode and cDeptName to the direct children of the code, keeping
    ''' only those two columns and leaving out LB0005.
    ''' </summary>
    Public Shared Function getAllBumenByNumWithNull(ByVal chejianNum As String) As DataTable
        Dim oneString As String

        oneString = "SELECT '' as cDeptCode,'' as cDeptName union select cDeptCode,cDeptName "

        If (g_CurrentCultureName.ToLower <> "zh-cn") Then
            oneString = "SELECT '' as cDeptCode,'' as cDeptName union select cDeptCode,isnull([" & g_CurrentCultureName & "],[cDeptName]) as cDeptName "
        End If

        oneString = (oneString & " from  dbo.[sb_Department] where cFeetype <> 'LB0005' and cFacode='" & SqlText(chejianNum) & "'")

        Return g_Data.GetDataTable(oneString)
    End Function

    ''' <summary>
    ''' Follows sa_userRole to the user's roles, then sa_roledept to their department codes, and
    ''' keeps non-LB0005 departments in that set.
    ''' </summary>
    Public Shared Function getTempUserToBumen(ByVal tempUserId As String) As DataTable
        Dim theString As String = "select cDeptCode,cDeptName from sb_department where cFeetype <> 'LB0005' and cdeptcode in (select distinct cdeptcode from sa_roledept where sysroleid in(select sysroleid from sa_userRole where sysUserid = '" & (SqlText(tempUserId) & "'))")
        ' Narrows further to departments whose cfacode is '001' and sorts by cDeptCode.
        theString = theString & " and cdeptcode in (select cdeptcode from sb_department where cfacode='001') order by cDeptCode"
        Return g_Data.GetDataTable(theString)
    End Function


    ''' <summary>
    ''' Returns every column of the department row, unlocalized; an unknown or LB0005 code gives an
    ''' empty table.
    ''' </summary>
    Public Shared Function getBumenByNum(ByVal chejianNum As String) As DataTable
        Dim oneString As String

        oneString = "SELECT * FROM dbo.[sb_Department]  WHERE cDeptCode = '" & SqlText(chejianNum) & "' and cFeeType <>'LB0005'"
        Return g_Data.GetDataTable(oneString)

    End Function
    ''' <summary>
    ''' An unknown code, or one whose fee type is LB0005, gives Nothing. A DBNull in any of the
    ''' copied columns fails on conversion to String.
    ''' </summary>
    Public Shared Function getBumenByNumI(ByVal chejianNum As String) As ClsEmployee
        Dim theTable As DataTable
        Dim oneString As String


        oneString = "SELECT * FROM dbo.[sb_Department]  WHERE cDeptCode = '" & SqlText(chejianNum) & "' and cFeeType <>'LB0005'"
        theTable = g_Data.GetDataTable(oneString)
        If theTable.Rows.Count = 0 Then Return Nothing

        ' The values are written straight to the private fields rather than through the
        ' properties; each Item value is converted to String by implicit conversion.
        Dim getBuMenInfo As New ClsEmployee
        getBuMenInfo.chejianName = theTable.Rows(0).Item("cDeptName")
        getBuMenInfo.chejianNum = theTable.Rows(0).Item("cDeptCode")
        getBuMenInfo.dingyuan = theTable.Rows(0).Item("iEmployeeQty")
        getBuMenInfo.fangongZhouQi = theTable.Rows(0).Item("iZhQB")
        getBuMenInfo.feiyongType = theTable.Rows(0).Item("cFeeType")
        getBuMenInfo.gongzuoAbility = theTable.Rows(0).Item("iLimit")

        getBuMenInfo.jiagongZhouQi = theTable.Rows(0).Item("iZhQA")
        getBuMenInfo.parentNum = theTable.Rows(0).Item("cFaCode")

        Return getBuMenInfo
    End Function
    ''' <summary>
    ''' Same mapping and same Nothing result as the overload above, but the query runs through the
    ''' given SqlCommand.
    ''' </summary>
    Public Shared Function getBumenByNumI(ByVal cmd As SqlCommand, ByVal chejianNum As String) As ClsEmployee
        Dim theTable As DataTable
        Dim oneString As String

        oneString = "SELECT * FROM dbo.[sb_Department]  WHERE cDeptCode = '" & SqlText(chejianNum) & "' and cFeeType <>'LB0005'"

        theTable = g_Data.GetDataTable(cmd, oneString)
        If theTable.Rows.Count = 0 Then Return Nothing
        Dim getBuMenInfo As New ClsEmployee
        getBuMenInfo.chejianName = theTable.Rows(0).Item("cDeptName")
        getBuMenInfo.chejianNum = theTable.Rows(0).Item("cDeptCode")
        getBuMenInfo.dingyuan = theTable.Rows(0).Item("iEmployeeQty")
        getBuMenInfo.fangongZhouQi = theTable.Rows(0).Item("iZhQB")
        getBuMenInfo.feiyongType = theTable.Rows(0).Item("cFeeType")
        getBuMenInfo.gongzuoAbility = theTable.Rows(0).Item("iLimit")

        getBuMenInfo.jiagongZhouQi = theTable.Rows(0).Item("iZhQA")
        getBuMenInfo.parentNum = theTable.Rows(0).Item("cFaCode")

        Return getBuMenInfo
    End Function
    ''' <summary>
    ''' Lists 记工人员 rows for the given 车间 value. 车间, 工序 and 类别 hold codes and are shown as department
    ''' names through correlated subqueries, localized unless the culture is exactly zh-CN. Each
    ''' subquery must yield at most one distinct name per code, or the query fails.
    ''' </summary>
    Public Shared Function getAllJiGongRenYuan(ByVal cj As String, ByVal xiaozu As String, Optional ByVal theItems As String = "") As DataTable
        Dim theString As String

        Dim theValue As String = ""
        If g_CurrentCultureName <> "zh-CN" Then
            theValue = " (select distinct isnull([" & g_CurrentCultureName & "],cdeptname) from [sb_Department] where [cdeptcode]=[车间] and [cFeeType] <>'LB0005') as [车间],"
            theValue = theValue + "(select distinct isnull([" & g_CurrentCultureName & "],cdeptname) from [sb_Department] where [cdeptcode]=[工序] and [cFeeType] <>'LB0005') as [工序],"
            theValue = theValue + "(select distinct isnull([" & g_CurrentCultureName & "],cdeptname) from [sb_Department] where [cdeptcode]=[类别] and [cFeeType] <>'LB0005') as [类别]"
            theValue = theValue & ",小组,员工姓名,记工系数,员工编号,ID"
            ' A non-empty theItems replaces the whole default column list. Only the text 车间 in it
            ' is swapped for the name subquery, e.g. "车间,小组,员工姓名" becomes "(select … ) as
            ' [车间],小组,员工姓名". 工序 and 类别 stay raw codes.
            If theItems <> "" Then
                theValue = theItems.Replace("车间", " (select distinct isnull([" & g_CurrentCultureName & "],cdeptname) from [sb_Department] where [cdeptcode]=[车间] and [cFeeType] <>'LB0005' ) as [车间]")
            End If

        Else
            theValue = " (select distinct [cdeptname] from [sb_Department] where [cdeptcode]=[车间] and [cFeeType] <>'LB0005') as [车间],"
            theValue = theValue + "(select distinct [cdeptname] from [sb_Department] where [cdeptcode]=[工序] and [cFeeType] <>'LB0005') as [工序],"
            theValue = theValue + "(select distinct [cdeptname] from [sb_Department] where [cdeptcode]=[类别] and [cFeeType] <>'LB0005') as [类别]"
            theValue = theValue & ",小组,员工姓名,记工系数,员工编号,ID"

            If theItems <> "" Then
                theValue = theItems.Replace("车间", " (select distinct [cdeptname] from [sb_Department] where [cdeptcode]=[车间] and [cFeeType] <>'LB0005') as [车间]")
            End If

        End If

        ' An empty xiaozu lists the whole 车间; otherwise 小组 must contain xiaozu anywhere, e.g. 1
        ' matches 1组 and 11组.
        If xiaozu = "" Then
            theString = "select " & theValue & " from 记工人员 where 车间 = '" & SqlText(cj) & ("' order by 车间,类别,小组")
        Else
            theString = "select " & theValue & " from  记工人员 where 车间 = '" & SqlText(cj) & "' and 小组 like '%" & SqlText(xiaozu) & "%'  order by 车间,类别,小组"
        End If
        Return g_Data.GetDataTable(theString)
    End Function

    ''' <summary>
    ''' Same column rules as getAllJiGongRenYuan, but only 车间 is turned into a name, always from the
    ''' base cdeptname whatever the culture.
    ''' </summary>
    Public Shared Function getAllJiGongbylb(ByVal cj As String, ByVal xiaozu As String, ByVal lb As String, Optional ByVal theItems As String = "") As DataTable
        Dim theString As String
        Dim theValue As String
        theValue = " (select distinct [cdeptname] from [sb_Department] where [cdeptcode]=[车间] and [cFeeType] <>'LB0005') as [车间]"
        theValue = theValue & ",小组,员工姓名,记工系数,员工编号,ID"

        If theItems <> "" Then
            theValue = theItems.Replace("车间", " (select distinct [cdeptname] from [sb_Department] where [cdeptcode]=[车间] and [cFeeType] <>'LB0005') as [车间]")
        End If

        ' A non-empty lb takes precedence: rows are filtered by 类别 and cj is ignored. An empty lb
        ' filters by 车间 = cj instead. Unlike getAllJiGongRenYuan, a non-empty xiaozu must match 小组
        ' exactly.
        If lb <> "" Then
            If xiaozu = "" Then
                theString = "select " & theValue & " from 记工人员 where 类别 = '" & SqlText(lb) & "' order by 车间,小组"
            Else
                theString = "select " & theValue & " from  记工人员 where 类别 = '" & SqlText(lb) & "' and 小组 = '" & SqlText(xiaozu) & "'  order by 车间,小组"
            End If
        Else
            If xiaozu = "" Then
                theString = "select " & theValue & " from 记工人员 where 车间 = '" & SqlText(cj) & "' order by 车间,小组"
            Else
                theString = "select " & theValue & " from  记工人员 where 车间 = '" & SqlText(cj) & "' and 小组 = '" & SqlText(xiaozu) & "'  order by 车间,小组"
            End If

        End If

        Return g_Data.GetDataTable(theString)
    End Function
    Public Shared Function gettheBuMenInfoByName(ByVal bumenName As String, Optional ByVal theState As Byte = 0) As ClsEmployee
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the department's display name, localized as in getAllSubBumenByNum, or "" when the
    ''' code is unknown or has fee type LB0005.
    ''' </summary>
    Public Shared Function getBumenNameByNum(ByVal chejianNum As String, Optional ByVal strLanguage As String = "cDeptName", Optional ByVal cmd As SqlCommand = Nothing) As String
        Dim theString As String
        Dim theTable As DataTable
        Dim theValue As String = ""
        theString = ("SELECT sysDeptID,cDeptCode,cFaCode,")
        theString = (theString & IIf(g_CurrentCultureName = "zh-CN", "dbo.sb_Department.cDeptName", "isnull([" & g_CurrentCultureName & "],dbo.sb_Department.cDeptName)"))
        theString = (theString & "  as cDeptName,")
        theString = (theString & "cFeeType,cDuty,iEmployeeQty,iLimit,iZhQA,iZhQB,bBase,bUse,iOrder,")
        theString = (theString & "bDisplay,cFree1,cFree2,cFree3,cFree4,cFree5,zzbType FROM dbo.[sb_Department]  ")
        theString = (theString & "WHERE cDeptCode = '" & SqlText(chejianNum) & "'  and cFeeType <> 'LB0005'")
        If cmd IsNot Nothing Then
            theTable = g_Data.GetDataTable(cmd, theString)
        Else
            theTable = g_Data.GetDataTable(theString)
        End If

        ' Only the first matching row is read; assigning a DBNull name to the String fails on
        ' conversion.
        If theTable.Rows.Count > 0 Then
            theValue = (theTable.Rows(0).Item("cDeptName"))
        End If


        Return theValue
    End Function

    ''' <summary>
    ''' Looks up by the base cDeptName only, with the N prefix so the literal compares as Unicode.
    ''' There is no fee-type filter; with duplicate names the first returned row's cDeptCode wins,
    ''' and "" is returned when none match.
    ''' </summary>
    Public Shared Function getBumenNumByName(ByVal cjName As String) As String
        Dim theTable As DataTable
        Dim code As String = ""

        Dim sql As String
        sql = "SELECT * FROM dbo.[sb_Department]  WHERE cDeptName = N'" & SqlText(cjName) & "'"
        theTable = g_Data.GetDataTable(sql)
        If theTable.Rows.Count > 0 Then
            code = (theTable.Rows(0).Item("cDeptCode"))
        End If
        Return code
    End Function
    ''' <summary>
    ''' Reads 客户名称 of the customer whose id matches, or returns "" when no row does; the query goes
    ''' through cmd when one is given.
    ''' </summary>
    Public Shared Function getKehuNameByNum(ByVal kehuNum As String, Optional ByVal cmd As SqlCommand = Nothing) As String
        Dim theTable As DataTable
        Dim theValue As String = ""
        Dim theString As String
        theString = "SELECT * FROM dbo.[权限_客户管理表]  WHERE id = '" & SqlText(kehuNum) & "'"

        If cmd IsNot Nothing Then
            theTable = g_Data.GetDataTable(cmd, theString)
        Else
            theTable = g_Data.GetDataTable(theString)
        End If


        If theTable.Rows.Count > 0 Then
            theValue = Tools.GetTxt(theTable.Rows(0).Item("客户名称"))
        End If


        Return theValue
    End Function
    ''' <summary>
    ''' Reverse of getKehuNameByNum: returns the id of the first customer whose 客户名称 equals the
    ''' name, or "".
    ''' </summary>
    Public Shared Function getKehuNumByName(ByVal kehuName As String) As String
        Dim theTable As DataTable
        Dim khId As String = ""

        Dim sql As String
        sql = "SELECT * FROM dbo.[权限_客户管理表]  WHERE 客户名称 = N'" & SqlText(kehuName) & "'"
        theTable = g_Data.GetDataTable(sql)
        If theTable.Rows.Count > 0 Then
            khId = Tools.GetTxt(theTable.Rows(0).Item("id"))
        End If
        Return khId
    End Function

    ''' <summary>
    ''' Looks up one sb_NormalType row by type and code and returns its cText. The text is localized
    ''' by column like the department names, with a case-insensitive zh-cn test; "" is returned when
    ''' no row matches.
    ''' </summary>
    Public Shared Function getOtherName(ByVal cCode As String, ByVal acType As String, Optional ByVal strLanguage As String = "cText", Optional ByVal cmd As SqlCommand = Nothing) As String
        Dim theString As String
        Dim theTable As DataTable
        Dim theValue As String = ""
        theString = ("SELECT ID,cType,")
        theString = (theString & IIf(g_CurrentCultureName.ToLower = "zh-cn", "dbo.sb_NormalType.cText", "isnull([" & g_CurrentCultureName & "],dbo.sb_NormalType.cText)"))
        theString = (theString & " as cText,cCode,")
        theString = (theString & "cDescription,cMemo,iType FROM dbo.[sb_NormalType] ")
        theString = (theString & " WHERE cType = N'" & SqlText(acType) & "' and cCode ='" & SqlText(cCode) & "'")
        If cmd IsNot Nothing Then
            theTable = g_Data.GetDataTable(cmd, theString)
        Else
            theTable = g_Data.GetDataTable(theString)
        End If
        If theTable.Rows.Count > 0 Then
            theValue = Tools.GetTxt(theTable.Rows(0).Item("cText"))
        End If
        Return theValue
    End Function
    ''' <summary>
    ''' Returns zzbtype of the department, or "". This lookup has no cFeeType filter, so LB0005
    ''' departments are found too.
    ''' </summary>
    Public Shared Function getBumentTypeByNum(ByVal chejianNum As String) As String
        Dim theString As String
        Dim theTable As DataTable
        Dim theValue As String = ""
        theString = "select * from dbo.[sb_Department]  WHERE cDeptCode = '" & SqlText(chejianNum) & "'"

        theTable = g_Data.GetDataTable(theString)

        If theTable.Rows.Count > 0 Then
            theValue = Tools.GetTxt(theTable.Rows(0).Item("zzbtype"))
        End If


        Return theValue
    End Function


    ''' <summary>
    ''' Maps a person's cPerFeature1 to cPerFeature2, returning "" when no sb_Person row matches;
    ''' the query runs through cmd when one is given.
    ''' </summary>
    Public Shared Function getRenByNum(ByVal renyuanNum As String, Optional ByVal cmd As SqlCommand = Nothing) As String
        Dim theString As String
        Dim theTable As DataTable
        Dim theValue As String = ""
        theString = "select * from dbo.[sb_Person]  WHERE cPerFeature1 = '" & SqlText(renyuanNum) & "'"
        If cmd IsNot Nothing Then
            theTable = g_Data.GetDataTable(cmd, theString)
        Else
            theTable = g_Data.GetDataTable(theString)
        End If

        If theTable.Rows.Count > 0 Then
            theValue = Tools.GetTxt(theTable.Rows(0).Item("cPerFeature2"))
        End If


        Return theValue
    End Function

    ''' <summary>
    ''' Reverse of getRenByNum, using a Unicode literal; with duplicate cPerFeature2 values, the
    ''' first row's cPerFeature1 is returned.
    ''' </summary>
    Public Shared Function getNumByRen(ByVal renyuanName As String) As String
        Dim theTable As DataTable
        Dim theValue As String = ""
        Dim theString As String
        theString = "select * from dbo.[sb_Person]  WHERE cPerFeature2 = N'" & SqlText(renyuanName) & "'"
        theTable = g_Data.GetDataTable(theString)

        If theTable.Rows.Count > 0 Then
            theValue = Tools.GetTxt(theTable.Rows(0).Item("cPerFeature1"))
        End If


        Return theValue
    End Function

    ''' <summary>
    ''' Unlike the department lookups, the language column comes from strLanguage, not
    ''' g_CurrentCultureName. The default 类别名称 yields isnull([类别名称],…类别名称), i.e. the base name, and
    ''' Nothing for strLanguage makes ToLower throw.
    ''' </summary>
    Public Shared Function getBanGeWenNameByNum(ByVal num As String, Optional ByVal strLanguage As String = "类别名称", Optional ByVal cmd As SqlCommand = Nothing) As String
        Dim theString As String
        Dim theTable As DataTable
        Dim theValue As String = ""
        theString = "select 类别编号,上级类别编号,"
        ' The zh-cn test here ignores case; "en-US" becomes isnull([en-US],dbo.生产_品种版类.类别名称), with
        ' SqlName keeping the value inside its brackets.
        theString = theString & IIf(strLanguage.ToLower = "zh-cn", "dbo.生产_品种版类.类别名称", "isnull([" & SqlName(strLanguage) & "],dbo.生产_品种版类.类别名称)")

        theString = theString & " as 类别名称"
        theString = (theString & " from 生产_品种版类 WHERE 类别编号 = '" & SqlText(num) & "'")
        If cmd IsNot Nothing Then
            theTable = g_Data.GetDataTable(cmd, theString)
        Else
            theTable = g_Data.GetDataTable(theString)
        End If

        If theTable.Rows.Count > 0 Then
            theValue = Tools.GetTxt(theTable.Rows(0).Item("类别名称"))
        End If
        Return theValue
    End Function

    ''' <summary>
    ''' Same query as getBanGeWenNameByNum, except that the zh-CN test is case-sensitive, so "zh-cn"
    ''' is treated as a column name here.
    ''' </summary>
    Public Shared Function getYingBanNameByNum(ByVal num As String, Optional ByVal strLanguage As String = "类别名称", Optional ByVal cmd As SqlCommand = Nothing) As String
        Dim theString As String
        Dim theTable As DataTable
        Dim theValue As String = ""
        theString = "select 类别编号,上级类别编号,"
        theString = theString & IIf(strLanguage = "zh-CN", "dbo.生产_品种版类.类别名称", "isnull([" & SqlName(strLanguage) & "],dbo.生产_品种版类.类别名称)")

        theString = theString & " as 类别名称"
        theString = (theString & " from 生产_品种版类 WHERE 类别编号 = '" & SqlText(num) & "'")
        If cmd IsNot Nothing Then
            theTable = g_Data.GetDataTable(cmd, theString)
        Else
            theTable = g_Data.GetDataTable(theString)
        End If

        If theTable.Rows.Count > 0 Then
            theValue = Tools.GetTxt(theTable.Rows(0).Item("类别名称"))
        End If

        Return theValue
    End Function

    ''' <summary>
    ''' Returns 类别编号 of the first 生产_品种版类 row whose base 类别名称 equals name, or "" if none does.
    ''' </summary>
    Public Shared Function getBanGeWenNumByName(ByVal name As String) As String
        Dim theTable As DataTable
        Dim theValue As String = ""
        Dim theString As String
        theString = "select * from 生产_品种版类 WHERE 类别名称 = '" & SqlText(name) & "'"
        theTable = g_Data.GetDataTable(theString)
        If theTable.Rows.Count > 0 Then
            theValue = Tools.GetTxt(theTable.Rows(0).Item("类别编号"))
        End If


        Return theValue
    End Function
    ''' <summary>
    ''' Same lookup as getBanGeWenNumByName, against the same table.
    ''' </summary>
    Public Shared Function getYingBanNumByName(ByVal name As String) As String
        Dim theTable As DataTable
        Dim theValue As String = ""
        Dim theString As String
        theString = "select * from 生产_品种版类 WHERE 类别名称 = '" & SqlText(name) & "'"
        theTable = g_Data.GetDataTable(theString)
        If theTable.Rows.Count > 0 Then
            theValue = Tools.GetTxt(theTable.Rows(0).Item("类别编号"))
        End If


        Return theValue
    End Function

    ''' <summary>
    ''' Like getBanGeWenNumByName, but rows whose 上级类别编号 is null or empty are skipped, so only
    ''' categories with a parent can match.
    ''' </summary>
    Public Shared Function getBanGeWenNumByName_2(ByVal name As String) As String
        Dim theTable As DataTable
        Dim theValue As String = ""
        Dim theString As String
        theString = "select * from 生产_品种版类 WHERE 类别名称 = '" & SqlText(name) & "' and isnull(上级类别编号,'')<>'' "
        theTable = g_Data.GetDataTable(theString)
        If theTable.Rows.Count > 0 Then
            theValue = Tools.GetTxt(theTable.Rows(0).Item("类别编号"))
        End If


        Return theValue
    End Function

    ''' <summary>
    ''' Returns every column of the matching sb_Person rows, without the status filters used by
    ''' getAllRenYuansByNum.
    ''' </summary>
    Public Shared Function getRenYuanAllInfoByNum(ByVal renyuanNum As String) As DataTable
        Dim theString As String
        theString = "select * from dbo.[sb_Person]  WHERE cPerFeature1 = '" & SqlText(renyuanNum) & "'"
        Return g_Data.GetDataTable(theString)
    End Function

    ''' <summary>
    ''' Returns cFaCode of the department, or "" for an unknown code. There is no fee-type filter,
    ''' and a DBNull cFaCode fails on conversion to String.
    ''' </summary>
    Public Shared Function getPNumByNum(ByVal BuMenNum As String) As String
        Dim theTable As DataTable
        Dim code As String = ""

        Dim sql As String
        sql = "SELECT * FROM dbo.[sb_Department]  WHERE cDeptCode = '" & SqlText(BuMenNum) & "'"
        theTable = g_Data.GetDataTable(sql)
        If theTable.Rows.Count > 0 Then
            code = (theTable.Rows(0).Item("cFaCode"))
        End If
        Return code
    End Function
    ''' <summary>
    ''' Returns all customers whose 业务员id equals the given person number.
    ''' </summary>
    Public Shared Function getKehuInfoByNum(ByVal RenYuanNum As String) As DataTable


        Dim sql As String
        sql = "SELECT * FROM dbo.[权限_客户管理表]  WHERE 业务员id = '" & SqlText(RenYuanNum) & "'"
        Return g_Data.GetDataTable(sql)
    End Function
    ''' <summary>
    ''' Returns the sb_NormalType rows of one cType, with cText localized as in getOtherName.
    ''' </summary>
    Public Shared Function getNormalTypeTableByType(ByVal type As String) As DataTable
        Dim theString As String
        theString = ("SELECT ID,cType,")
        theString = (theString & IIf(g_CurrentCultureName.ToLower = "zh-cn", "dbo.sb_NormalType.cText", "isnull([" & g_CurrentCultureName & "],dbo.sb_NormalType.cText)"))
        theString = (theString & " as cText,cCode,")
        theString = (theString & "cDescription,cMemo,iType FROM dbo.[sb_NormalType] ")
        theString = (theString & " WHERE cType = '" & SqlText(type) & "' ")

        ' For zhibanMode only, and only with exact casing, the rows are limited to codes 0, 1 and
        ' 3.
        If type = "zhibanMode" Then theString = theString & " and (cCode='0' or cCode='1' or cCode='3')"

        Return g_Data.GetDataTable(theString)
    End Function

    ''' <summary>
    ''' Passes both values to the scalar function TELLEVAN_fn_GetDelegateDeptNames and returns its
    ''' single result from g_Data.GetOneResult.
    ''' </summary>
    Public Shared Function GetDelegateDept(ByVal deptCode As String, ByVal iType As String) As String
        Dim theString As String
        theString = "select dbo.[TELLEVAN_fn_GetDelegateDeptNames]('" & SqlText(deptCode) & "','" & SqlText(iType) & "')"
        Return g_Data.GetOneResult(theString)

    End Function

    ''' <summary>
    ''' Turns the rows of getAllRenYuansByNum into ClsRenInformation objects, copying number, name,
    ''' cPerFeature13, cPerFeature27, cPerFeature28, cPerFeature29 and the 在职状态 alias. The parameter
    ''' is passed on as the department code.
    ''' </summary>
    Public Shared Function getEmployeeInforBychejianName(Optional ByVal chejianName As String = "") As ClsRenInformation()
        Dim dt As DataTable = ClsEmployee.getAllRenYuansByNum(chejianName)

        Dim oneArray As ArrayList = New ArrayList()
        ' A Nothing table gives Nothing, while a table with no rows gives a zero-length array.
        If dt Is Nothing Then Return Nothing
        For i = 0 To dt.Rows.Count - 1
            Dim theRen As DataRow = dt.Rows(i)
            Dim theAdded As New ClsRenInformation()
            theAdded.employeeNum = Tools.GetTxt(theRen("cPerFeature1"))
            theAdded.employeeName = Tools.GetTxt(theRen("cPerFeature2"))
            theAdded.employeeTelephone = Tools.GetTxt(theRen("cPerFeature13"))
            theAdded.bumenName = Tools.GetTxt(theRen("cPerFeature27"))
            theAdded.bumenNum = Tools.GetTxt(theRen("cPerFeature28"))
            theAdded.employeeZhiWu = Tools.GetTxt(theRen("cPerFeature29"))
            theAdded.employeeState = Tools.GetTxt(theRen("在职状态"))
            oneArray.Add(theAdded)
        Next
        ' The ArrayList is copied into a typed array: with 3 rows the array is declared (2) and
        ' filled at indexes 0 to 2; with 0 rows the bound -1 gives an empty array.
        Dim employeeArray(oneArray.Count - 1) As ClsRenInformation
        For i = 0 To oneArray.Count - 1
            employeeArray(i) = oneArray.Item(i)
        Next
        Return employeeArray
    End Function

End Class
