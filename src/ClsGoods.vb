Option Explicit On
Imports Microsoft.VisualBasic
''' <summary>
''' Holds one stock item's fields, filled by one of the lookup functions; a lookup overwrites the
''' public fields on success and leaves them untouched when it returns False.
''' </summary>
Public Class ClsGoods
    Public theID As String
    Public theName As String
    Public theGuiGe As String
    Public theSize As String
    Public theType As String
    Public theTypeCode As String
    Public theUnit As String
    Public producingArea As String
    Public totalMoney As Decimal
    Public physicalQuantity As Decimal
    ''' <summary>
    ''' This is Single, unlike the Decimal quantities, so book quantities keep only about seven
    ''' significant digits.
    ''' </summary>
    Public inventedQuantity As Single
    Public perPrice As Decimal
    Public minQuantity As Decimal
    Public theHouse As String
    Public theProduct As String '当地语言名称
    ''' <summary>
    ''' Filled only by getInformationByWHSKCC, from a numeric ID converted to text; a missing ID
    ''' becomes "0".
    ''' </summary>
    Public WHSKCC_ID As String
    ''' <summary>
    ''' Equals totalMoney after getInformation; after getInformationByWHSKCC it comes from the stock
    ''' table while totalMoney comes from the WHSKCC row.
    ''' </summary>
    Public KCmoney As Decimal
    ''' <summary>
    ''' Result table of the last query, replaced on each lookup.
    ''' </summary>
    Private tempReader As DataTable
    Private strsql As String
    ''' <summary>
    ''' Looks up an item by its number in the stock table and copies the first row into the fields;
    ''' an empty id or no match returns False.
    ''' </summary>
    Public Function getInformation(ByVal id As String) As Boolean
        Try
            If Not id = "" Then
                ' Quotes in id are doubled so it stays inside the literal; the subquery turns the
                ' type code into its name from category LB0005, and the raw code is kept as a
                ' second column.
                strsql = "SELECT 料号,物品名称,当地语言名称,规格,型号,材料类型 as 材料类型编号,(SELECT dbZhiBan.dbo.费用名称表.费用名称 as 费用名称 FROM dbZhiBan.dbo.费用名称表 WHERE 费用类别编号='LB0005' and 当前节点编号 = 材料类型)  材料类型, 单位, 产地,cast(总额 as decimal(18,2)) 总额, cast(实物数量 as decimal(18,4)) 实物数量, 账面数量, cast(平均单价 as decimal(18,4)) 平均单价, 库存下线,库房 FROM 库存表 WHERE 料号='" & Replace(id, "'", "''") & "'"
                ' Runs on the default connection of g_DataStore; the overload below runs the same
                ' query through the caller's command instead.
                tempReader = g_DataStore.GetDataTable(strsql)
                If tempReader.Rows.Count > 0 Then
                    theID = id
                    theName = getTxt(tempReader.Rows(0)("物品名称"))
                    theProduct = getTxt(tempReader.Rows(0)("当地语言名称"))
                    theGuiGe = getTxt(tempReader.Rows(0)("规格"))
                    theSize = getTxt(tempReader.Rows(0)("型号"))
                    theType = getTxt(tempReader.Rows(0)("材料类型"))
                    theTypeCode = getTxt(tempReader.Rows(0)("材料类型编号"))
                    theUnit = getTxt(tempReader.Rows(0)("单位"))
                    producingArea = getTxt(tempReader.Rows(0)("产地"))
                    totalMoney = getNum(tempReader.Rows(0)("总额"))
                    physicalQuantity = getNum(tempReader.Rows(0)("实物数量"))
                    inventedQuantity = getNum(tempReader.Rows(0)("账面数量"))
                    perPrice = getNum(tempReader.Rows(0)("平均单价"))
                    minQuantity = getNum(tempReader.Rows(0)("库存下线"))
                    theHouse = getTxt(tempReader.Rows(0)("库房"))
                    ' Same column as totalMoney here, so both hold the same amount.
                    KCmoney = getNum(tempReader.Rows(0)("总额"))
                    getInformation = True
                Else
                    getInformation = False
                End If
            Else
                getInformation = False
            End If
        Catch ex As Exception
            ' Shows the message, then rethrows so the caller still receives the original
            ' exception.
            MsgBox(ex.Message)
            Throw
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Same lookup as above, but executed through the given SqlCommand.
    ''' </summary>
    Public Function getInformation(ByVal cmd As SqlClient.SqlCommand, ByVal id As String) As Boolean

        Try
            If Not id = "" Then
                strsql = "SELECT 料号,物品名称,当地语言名称,规格,型号,材料类型 as 材料类型编号,(SELECT dbZhiBan.dbo.费用名称表.费用名称 as 费用名称 FROM dbZhiBan.dbo.费用名称表 WHERE 费用类别编号='LB0005' and 当前节点编号 = 材料类型)  材料类型, 单位, 产地,cast(总额 as decimal(18,2)) 总额, cast(实物数量 as decimal(18,4)) 实物数量, 账面数量, cast(平均单价 as decimal(18,4)) 平均单价, 库存下线,库房 FROM 库存表 WHERE 料号='" & Replace(id, "'", "''") & "'"
                tempReader = g_DataStore.GetDataTable(cmd, strsql)
                If tempReader.Rows.Count > 0 Then
                    theID = id
                    theName = getTxt(tempReader.Rows(0)("物品名称"))
                    theProduct = getTxt(tempReader.Rows(0)("当地语言名称"))
                    theGuiGe = getTxt(tempReader.Rows(0)("规格"))
                    theSize = getTxt(tempReader.Rows(0)("型号"))
                    theType = getTxt(tempReader.Rows(0)("材料类型"))
                    theTypeCode = getTxt(tempReader.Rows(0)("材料类型编号"))
                    theUnit = getTxt(tempReader.Rows(0)("单位"))
                    producingArea = getTxt(tempReader.Rows(0)("产地"))
                    totalMoney = getNum(tempReader.Rows(0)("总额"))
                    physicalQuantity = getNum(tempReader.Rows(0)("实物数量"))
                    inventedQuantity = getNum(tempReader.Rows(0)("账面数量"))
                    perPrice = getNum(tempReader.Rows(0)("平均单价"))
                    minQuantity = getNum(tempReader.Rows(0)("库存下线"))
                    theHouse = getTxt(tempReader.Rows(0)("库房"))
                    KCmoney = getNum(tempReader.Rows(0)("总额"))
                    getInformation = True
                Else
                    getInformation = False
                End If
            Else
                getInformation = False
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            Throw
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Looks up an item together with its WHSKCC row matching HW, PC and VPC; unlike the overloads
    ''' above, 材料类型 holds the raw type code and theTypeCode is not set.
    ''' </summary>
    Public Function getInformationByWHSKCC(ByVal cmd As SqlClient.SqlCommand, ByVal id As String, ByVal HW As String, ByVal PC As String, ByVal VPC As String) As Boolean

        Try
            If Not id = "" Then
                ' The left-joined b columns are filtered in WHERE through isnull(...,''), so an
                ' item with no WHSKCC row still matches when HW, PC and VPC are all empty, and
                ' then comes back with NULL 总额, 账面数量 and ID.
                strsql = "SELECT A.料号,物品名称,当地语言名称,规格,型号, 材料类型, 单位, 产地,cast(b.总额 as decimal(18,2)) 总额,cast(a.总额 as decimal(18,2)) 库存金额, cast(b.实物数量 as decimal(18,4)) 实物数量, b.账面数量, cast(a.平均单价 as decimal(18,4)) 平均单价, 库存下线,A.库房,b.ID FROM 库存表 a left join WHSKCC b on a.料号=b.料号 WHERE a.料号='" & Replace(id, "'", "''") & "' and isnull(b.HW,'')='" & Replace(HW, "'", "''") & "' and isnull(b.PC,'')='" & Replace(PC, "'", "''") & "' and isnull(VPC,'')='" & Replace(VPC, "'", "''") & "'"
                tempReader = g_DataStore.GetDataTable(cmd, strsql)
                If tempReader.Rows.Count > 0 Then
                    theID = id
                    theName = getTxt(tempReader.Rows(0)("物品名称"))
                    theProduct = getTxt(tempReader.Rows(0)("当地语言名称"))
                    theGuiGe = getTxt(tempReader.Rows(0)("规格"))
                    theSize = getTxt(tempReader.Rows(0)("型号"))
                    theType = getTxt(tempReader.Rows(0)("材料类型"))
                    theUnit = getTxt(tempReader.Rows(0)("单位"))
                    producingArea = getTxt(tempReader.Rows(0)("产地"))
                    ' With no WHSKCC row these b columns are NULL, so getNum gives 0 for the
                    ' amount, the quantities and WHSKCC_ID.
                    totalMoney = getNum(tempReader.Rows(0)("总额"))
                    physicalQuantity = getNum(tempReader.Rows(0)("实物数量"))
                    inventedQuantity = getNum(tempReader.Rows(0)("账面数量"))
                    perPrice = getNum(tempReader.Rows(0)("平均单价"))
                    minQuantity = getNum(tempReader.Rows(0)("库存下线"))
                    theHouse = getTxt(tempReader.Rows(0)("库房"))
                    WHSKCC_ID = getNum(tempReader.Rows(0)("ID"))
                    KCmoney = getNum(tempReader.Rows(0)("库存金额"))
                    getInformationByWHSKCC = True
                Else
                    getInformationByWHSKCC = False
                End If
            Else
                getInformationByWHSKCC = False
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            Throw
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Converts a database value to Double, with DBNull or non-numeric text giving 0; for example
    ''' "12.5" gives 12.5 and "abc" gives 0. Results are converted implicitly into the Decimal or
    ''' Single fields.
    ''' </summary>
    Private Function getNum(ByVal x As Object) As Double
        If Not IsDBNull(x) Then
            If IsNumeric(x) Then
                getNum = CDbl(x)
            Else
                getNum = 0
            End If
        Else
            getNum = 0
        End If
    End Function
    ''' <summary>
    ''' DBNull becomes an empty string; any other value is converted with CStr.
    ''' </summary>
    Private Function getTxt(ByVal x As Object) As String
        If Not IsDBNull(x) Then
            getTxt = CStr(x)
        Else
            getTxt = ""
        End If
    End Function
End Class
