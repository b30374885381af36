Imports System.Data.SqlClient
Imports TELLEVAN.DataBase
''' <summary>
''' Issue methods lower stock and write a 出库表 line, receipt methods raise stock and log to 库房入库表,
''' and the report methods read 出库表, 财务入库表 and 库存表 over a date range. The issue and receipt methods
''' take a caller's SqlCommand and pass it to every ExecuteNonQuery, so all their statements run
''' through that one command. The "ByKHPC" issue variants work on one WHSKCC row, picked by
''' location, batch and supplier batch. The other issue variants change only the item-level 库存表
''' totals.
''' </summary>
Public Class ClsStore
    ''' <summary>
    ''' A shared scratch buffer for the instance methods. Each report, receipt or settlement method
    ''' assigns a new statement here just before running it, so between calls it holds only the last
    ''' statement built. The Shared issue methods use their own local strSql and never touch this
    ''' field.
    ''' </summary>
    Private strsql As String '定义语句
    Public TheHouse As String
    ''''' <summary>
    ''''' 库房名称
    ''''' </summary>
    ''''' <remarks></remarks>
    Structure TypeS
        Dim theHouse As String  ' 库房
        Dim theType As String  '材料类型
    End Structure

    ''' <summary>
    ''' With "As New" on a declaration of several names, VB creates a separate ArrayList for each of
    ''' the four fields, so they are independent lists and never alias one another.
    ''' </summary>
    Public HouseL, TypeL, DepartmentL, PerPriceL As New ArrayList
    ''''' <summary>
    ''''' 查询库存物品单位单价
    ''''' </summary>
    ''''' <param name="theNum">物品编号</param>
    ''''' <param name="theName">物品名称</param>
    ''''' <returns>返回物品单位单价</returns>
    ''''' <remarks></remarks>
    Public Function Query_Produce_WithHW(ByVal theNum As String, ByVal theName As String, ByVal tf As Boolean) As DataTable
        ' An empty theNum or theName turns its LIKE into '%%', which matches every non-null value,
        ' so passing both empty lists every item. Apostrophes are doubled before the text goes
        ' inside the quoted literal, so a name such as O'Neil stays inside its LIKE pattern.
        Dim SqlStr$ = ""
        ' tf asks for in-stock rows only. It requires positive quantity both on the 库存表 item and
        ' on a joined WHSKCC row. An item with no WHSKCC row drops out, because isnull(b.实物数量,0)
        ' becomes 0 for it.
        If tf Then
            ' The left join gives one row per WHSKCC row of an item. The 实物数量 shown is the lot
            ' quantity, or the item-level quantity when no lot row matched, or 0 when both are
            ' null. CONVERT style 20 renders dLastIn as yyyy-mm-dd hh:mi:ss. Rows are ordered by
            ' item, then batch, then last-in time.
            SqlStr = "select a.料号,a.物品名称,a.材料类型,a.规格,a.型号,isnull(b.实物数量,isnull(a.实物数量,0)) 实物数量,b.PC 批号,b.HW 库位,b.VPC 供应商批号,convert(varchar(20),b.dLastIn,20) 入库时间  " &
                "from 库存表 a left join WHSKCC b on a.料号=b.料号" &
                " where a.物品名称 like '%" & Replace(theName, "'", "''") & "%' and a.料号 like '%" & Replace(theNum, "'", "''") & "%' and isnull(a.实物数量,0)>0 and isnull(b.实物数量,0)>0 order by a.料号,b.PC ,b.dLastIn"
        Else
            ' Without tf every item matching the two patterns is listed, including those with zero
            ' or null stock and those with no WHSKCC row. For those last, the 批号, 库位, 供应商批号 and
            ' 入库时间 columns come back null.
            SqlStr = "select a.料号,a.物品名称,a.材料类型,a.规格,a.型号,isnull(b.实物数量,isnull(a.实物数量,0)) 实物数量,b.PC 批号,b.HW 库位,b.VPC 供应商批号,convert(varchar(20),b.dLastIn,20) 入库时间  " &
                "from 库存表 a left join WHSKCC b on a.料号=b.料号 " &
                "where a.物品名称 like '%" & Replace(theName, "'", "''") & "%' and a.料号 like '%" & Replace(theNum, "'", "''") & "%' order by a.料号,b.PC ,b.dLastIn"
        End If

        ' Runs through g_DataStore, the same helper the issue methods use for writes. Many report
        ' methods further down use g_Data instead.
        Return g_DataStore.GetDataTable(SqlStr)
    End Function

    ''' <summary>
    ''' Same selection and filters as Query_Produce_WithHW, but with no 入库时间 column and no ORDER BY,
    ''' so row order is whatever the server returns.
    ''' </summary>
    Public Function Query_Produce(ByVal theNum As String, ByVal theName As String, ByVal tf As Boolean) As DataTable
        Dim SqlStr$ = ""
        If tf Then
            SqlStr = "select a.料号,a.物品名称,a.材料类型,a.规格,a.型号,isnull(b.实物数量,isnull(a.实物数量,0)) 实物数量,b.PC 批号,b.HW 库位,b.VPC 供应商批号 from 库存表 a left join WHSKCC b on a.料号=b.料号" &
                " where a.物品名称 like '%" & Replace(theName, "'", "''") & "%' and a.料号 like '%" & Replace(theNum, "'", "''") & "%' and isnull(a.实物数量,0)>0 and isnull(b.实物数量,0)>0"
        Else
            SqlStr = "select a.料号,a.物品名称,a.材料类型,a.规格,a.型号,isnull(b.实物数量,isnull(a.实物数量,0)) 实物数量,b.PC 批号,b.HW 库位,b.VPC 供应商批号 from 库存表 a left join WHSKCC b on a.料号=b.料号 where a.物品名称 like '%" & Replace(theName, "'", "''") & "%' and a.料号 like '%" & Replace(theNum, "'", "''") & "%'"
        End If

        Return g_DataStore.GetDataTable(SqlStr)
    End Function

    ''''' <summary>
    ''''' 带入/HW/PC/VPC批号的价格
    ''''' </summary>
    ''''' <param name="theID"></param>
    ''''' <param name="quantity"></param>
    ''''' <param name="dblMoney"></param>
    ''''' <param name="department"></param>
    ''''' <param name="remark"></param>
    ''''' <param name="theTaker"></param>
    ''''' <param name="theApprover"></param>
    ''''' <param name="outTime"></param>
    ''''' <returns></returns>
    ''''' <remarks></remarks> 
    Public Shared Function OutStoreByKHPC(ByVal cmd As SqlCommand,
                                          ByVal theID As String,
                                          ByVal quantity As Decimal,
                                          ByVal dblMoney As Decimal,
                                          ByVal department As String,
                                          ByVal remark As String,
                                          ByVal theTaker As String,
                                          ByVal theApprover As String,
                                          ByVal banlei As String,
                                          ByVal banzhong As String,
                                          ByVal banhao As String,
                                          ByVal outTime As Date, ByVal theCompany$, Optional ByVal theRecord As Integer = 0,
                                          Optional ByVal theLx$ = "",
                                          Optional ByVal HW$ = "",
                                          Optional ByVal PC$ = "",
                                          Optional ByVal VPC$ = "") As Boolean

        Dim theClsGoods As New ClsGoods
        Dim strSql$
        ' getInformationByWHSKCC is asked for the WHSKCC row matching this item, HW, PC and VPC,
        ' and fills theClsGoods from it. When it returns False nothing is written and the method
        ' returns False.
        If theClsGoods.getInformationByWHSKCC(cmd, theID, HW, PC, VPC) Then
            ' The lot's expected balance after this issue, for example 12 on the lot minus 5
            ' issued gives 7. It is used only if the IF EXISTS below finds no lot row and a new
            ' one has to be inserted.
            Dim decSyHW As Decimal = theClsGoods.physicalQuantity - quantity
            ' The item's total quantity from 库存表, read before any statement of this call has run.
            ' It is compared with the issued quantity further down to detect that the whole item
            ' stock is leaving.
            Dim total# = g_DataStore.GetOneResult(cmd, "select 实物数量 from 库存表 where 料号='" & Replace(theID, "'", "''") & "'")

            ' An empty material type falls back to the type held on the goods record, so the 出库表
            ' line is never written with a blank type from this argument.
            If theLx = "" Then theLx = theClsGoods.theType

            '删除数量=0的行
            strSql = " delete WHSKCC where id='" & Replace(theClsGoods.WHSKCC_ID, "'", "''") & "' and isnull(实物数量,0)=0"
            ' Removes the looked-up lot row only if its stored quantity is already 0 or null. When
            ' that happens, the IF EXISTS that follows no longer finds the row and takes its
            ' insert branch instead of the update.
            g_DataStore.ExecuteNonQuery(cmd, strSql)

            '更新原货位
            strSql = " IF EXISTS(select 1 from WHSKCC where ID=" & theClsGoods.WHSKCC_ID & ")"
            ' The existence test is evaluated by SQL Server when the batch runs. A live lot row is
            ' reduced by the issued quantity, cast to decimal(18,4), so four decimal places
            ' survive.
            strSql += " BEGIN update WHSKCC set 实物数量=实物数量-(cast(" & quantity & " as decimal(18,4))) where ID=" & theClsGoods.WHSKCC_ID & " end "

            ' The else branch recreates the lot row with the balance computed in decSyHW, the
            ' caller's HW/PC/VPC and the goods record's item number. getdate() stamps dLastIn with
            ' the server clock rather than the client's.
            strSql += "  else begin insert into WHSKCC(料号,实物数量,HW,PC,VPC,dLastIn) values('" & Replace(theClsGoods.theID, "'", "''") & "',cast(" & decSyHW & " as decimal(18,4)),'" & Replace(HW, "'", "''") & "','" & Replace(PC, "'", "''") & "','" & Replace(VPC, "'", "''") & "',getdate()) end"

            ' The update-or-insert batch runs as one statement on the caller's command, so the
            ' existence check and the write it chooses are sent together.
            g_DataStore.ExecuteNonQuery(cmd, strSql)

            ' Exact equality between the 库存表 total and the issued quantity: 20 on hand with 20
            ' issued enters, 20 with 19.5 does not. In this case the lot row is removed and the
            ' recorded amount becomes theClsGoods.KCmoney instead of the caller's dblMoney.
            If total# = quantity Then
                '删除数量=0的行
                strSql = "if exists(select count(1) from WHSKCC where ID<>" & theClsGoods.WHSKCC_ID & ")"
                strSql += " begin delete WHSKCC where ID=" & theClsGoods.WHSKCC_ID & " end "
                g_DataStore.ExecuteNonQuery(cmd, strSql)
                ' Because dblMoney is ByVal, this replacement affects only the amount written to
                ' 出库表 below, not the caller's variable.
                dblMoney = theClsGoods.KCmoney
            End If

            ' Appends the issue line to dbStore.dbo.出库表 with the goods record's unit price and the
            ' amount cast to two decimals. The HW, PC and VPC values are stored on the line too.
            ' In this method 库存表 is only read; the stock change is made on WHSKCC alone.
            strSql = "INSERT INTO dbStore.dbo.出库表 (料号,材料类型,出库日期,出库数量,单价,金额,车间,领用人,审批人,版辊类别,版辊品种,版号,备注,公司,dModify,HW,PC,VPC) " &
                "values ('" & Replace(theID, "'", "''") & "','" & Replace(theLx, "'", "''") & "','" & outTime & "',cast(" & quantity & " as decimal(18,4))," & theClsGoods.perPrice &
                ",cast(" & GetNum(dblMoney) & " as decimal(18,2)),'" & Replace(department, "'", "''") & "','" & Replace(theTaker, "'", "''") & "','" & Replace(theApprover, "'", "''") & "','" & Replace(banlei, "'", "''") & "','" & Replace(banzhong, "'", "''") & "','" & Replace(banhao, "'", "''") & "',N'" & Replace(remark, "'", "''") & "',N'" & Replace(theCompany, "'", "''") & "',getdate(),'" & Replace(HW, "'", "''") & "','" & Replace(PC, "'", "''") & "','" & Replace(VPC, "'", "''") & "')"
            ' outTime is concatenated as VB's default Date text inside quotes, so the server
            ' parses it from that text rather than receiving a typed parameter.
            g_DataStore.ExecuteNonQuery(cmd, strSql)
        Else
            ' A failed lot lookup is the only path to False. Exceptions raised by the data helper
            ' are not caught here and reach the caller.
            Return False
        End If
        ' True means every statement above was executed without an exception; it does not report
        ' how many rows each one touched.
        Return True
    End Function


    ''''' <summary>
    ''''' 办公用品的出库
    ''''' </summary>
    ''''' <param name="theID">物品编号</param>
    ''''' <param name="quantity">出库数量</param>
    ''''' <param name="dblMoney">出库金额</param>
    ''''' <param name="department">领用车间</param>
    ''''' <param name="remark">备注</param>
    ''''' <param name="theTaker">领用人</param>
    ''''' <param name="theApprover">审批人</param>
    ''''' <param name="outTime">出库时间</param>
    ''''' <returns>返回操作是否成功</returns>
    ''''' <remarks></remarks>
    Public Shared Function OutStore(ByVal cmd As SqlCommand,
                                    ByVal theID As String,
                                    ByVal quantity As Decimal,
                                    ByVal dblMoney As Decimal,
                                    ByVal department As String,
                                    ByVal remark As String,
                                    ByVal theTaker As String,
                                    ByVal theApprover As String,
                                    ByVal banlei As String,
                                    ByVal banzhong As String,
                                    ByVal banhao As String,
                                    ByVal outTime As Date, ByVal theCompany$, Optional ByVal theRecord As Integer = 0,
                                    Optional ByVal theLx$ = "") As Boolean
        Dim theClsGoods As New ClsGoods
        Dim strSql$
        ' getInformation fills theClsGoods from the item number alone, with no lot. False leaves
        ' the database untouched and returns False, and the request-row update at the end is
        ' skipped too.
        If theClsGoods.getInformation(cmd, theID) Then
            ' The caller's material type wins. An empty one falls back to the goods record's
            ' theType.
            If theLx = "" Then theLx = theClsGoods.theType

            '更新库存表，物品总数量：减去领用数量，如果当前库存数量=0，那么所有的总价也是0（扣除尾差）
            strSql = "update dbStore.dbo.库存表 set 实物数量=实物数量-(cast(" & quantity & " as decimal(18,4))),总额=(case 实物数量-(cast(" & quantity & " as decimal(18,4))) when 0 then 0 else 总额-(cast(" & dblMoney & " as decimal(18,2))) end),使用频率=isnull(使用频率,0)+1,最后使用时间=getdate() where 料号='" & Replace(theID, "'", "''") & "'"
            ' SQL Server evaluates every SET expression against the row's values from before the
            ' update, so the CASE tests the old 实物数量 minus the issue. Example: 5 on hand and 5
            ' issued gives 0, so 总额 is set to 0. With 5 on hand, 2 issued, 总额 100 and dblMoney 40,
            ' 总额 becomes 60. 使用频率 counts issues, with null treated as 0.
            g_DataStore.ExecuteNonQuery(cmd, strSql)
            ' The 出库表 line records the goods record's perPrice as 单价 and the caller's dblMoney as
            ' 金额. These two are not cross-checked, so 金额 need not equal 单价 × quantity.
            strSql = "INSERT INTO dbStore.dbo.出库表 (料号,材料类型,出库日期,出库数量,单价,金额,车间,领用人,审批人,版辊类别,版辊品种,版号,备注,公司,dModify) " &
                "values ('" & Replace(theID, "'", "''") & "','" & Replace(theLx, "'", "''") & "','" & outTime & "',cast(" & quantity & " as decimal(18,4))," & theClsGoods.perPrice &
                ",cast(" & dblMoney & " as decimal(18,2)),'" & Replace(department, "'", "''") & "','" & Replace(theTaker, "'", "''") & "','" & Replace(theApprover, "'", "''") & "','" & Replace(banlei, "'", "''") & "','" & Replace(banzhong, "'", "''") & "','" & Replace(banhao, "'", "''") & "',N'" & Replace(remark, "'", "''") & "',N'" & Replace(theCompany, "'", "''") & "',getdate())"
            ' Here the stock update and the 出库表 insert run as separate statements on the same
            ' command, in that order.
            g_DataStore.ExecuteNonQuery(cmd, strSql)


        Else
            Return False
        End If
        ' When the issue fulfils a workshop request, that 车间出库表 row is flagged delivered with
        ' 是否付货=1 and its 数量 is overwritten with the quantity actually issued. The default 0 skips
        ' this step, so the request row is left as it was.
        If theRecord <> 0 Then
            strSql = "update dbStore.dbo.车间出库表 set 是否付货=1,数量=cast(" & quantity & " as decimal(18,4)) where ID=" & theRecord & ""
            g_DataStore.ExecuteNonQuery(cmd, strSql)
        End If
        Return True
    End Function

    ''''' <summary>
    ''''' 办公用品的直接出库
    ''''' </summary>
    ''''' <param name="theID">物品编号</param>
    ''''' <param name="quantity">出库数量</param>
    ''''' <param name="money">金额</param>
    ''''' <param name="department">领用部门</param>
    ''''' <param name="remark">备注</param>
    ''''' <param name="theTaker">领用人</param>
    ''''' <param name="theApprover">审批人</param>
    ''''' <param name="outTime">出库时间</param>
    ''''' <returns></returns>
    ''''' <remarks></remarks>
    Public Shared Function OutStore(ByVal cmd As SqlCommand, ByVal theID As String, ByVal quantity As Decimal, ByVal money As Decimal, ByVal department As String, ByVal remark As String, ByVal theTaker As String, ByVal theApprover As String, ByVal outTime As Date, ByVal theCompany$, Optional ByVal theRecord As Integer = 0, Optional ByVal theLx$ = "") As Boolean
        Dim theClsGoods As New ClsGoods
        Dim strSql$
        If theClsGoods.getInformation(cmd, theID) Then
            ' The item's 库存表 total is read before the update below, which is what lets the next
            ' test see the stock as it was before this issue.
            Dim total# = g_DataStore.GetOneResult(cmd, "select 实物数量 from 库存表 where 料号='" & Replace(theID, "'", "''") & "'")
            ' If this issue empties the item, for example 8 on hand and 8 issued, money is
            ' replaced by the goods record's KCmoney. The replaced value feeds both the 总额
            ' deduction and the 出库表 amount.
            If total# = quantity Then
                money = theClsGoods.KCmoney
            End If

            If theLx = "" Then theLx = theClsGoods.theType

            '更新库存表，物品总数量：减去领用数量，如果当前库存数量=0，那么所有的总价也是0（扣除尾差）
            strSql = "update dbStore.dbo.库存表 set 实物数量=实物数量-(cast(" & quantity & " as decimal(18,4))),账面数量=账面数量-(cast(" & quantity & " as decimal(18,4))),总额=(case 实物数量-(cast(" & quantity & " as decimal(18,4))) when 0 then 0 else 总额-(cast(" & money & " as decimal(18,2))) end),使用频率=isnull(使用频率,0)+1,最后使用时间=getdate() where 料号='" & Replace(theID, "'", "''") & "'"
            ' Unlike the overloads that take banlei, this one lowers 账面数量 by the same quantity as
            ' 实物数量. The CASE again reads the pre-update 实物数量, so an emptied item has its 总额 set to
            ' 0.
            g_DataStore.ExecuteNonQuery(cmd, strSql)

            ' The line is written with 出库方式 fixed to '调整', and no plate-roll columns (版辊类别, 版辊品种,
            ' 版号) are included.
            strSql = "INSERT INTO dbStore.dbo.出库表 (料号,材料类型,出库日期,出库数量,单价,金额,出库方式,车间,领用人,审批人,备注,公司,dModify) " &
                "values ('" & Replace(theID, "'", "''") & "','" & Replace(theLx, "'", "''") & "','" & outTime & "',cast(" & quantity & " as decimal(18,4))," & theClsGoods.perPrice &
                ",cast(" & money & " as decimal(18,2)),'调整','" & Replace(department, "'", "''") & "','" & Replace(theTaker, "'", "''") & "','" & Replace(theApprover, "'", "''") & "',N'" & Replace(remark, "'", "''") & "',N'" & Replace(theCompany, "'", "''") & "',getdate())"
            g_DataStore.ExecuteNonQuery(cmd, strSql)

        Else
            Return False
        End If

        If theRecord <> 0 Then
            ' Same request-row update as the other overloads, except that 数量 receives the quantity
            ' without the decimal(18,4) cast.
            strSql = "update dbStore.dbo.车间出库表 set 是否付货=1,数量=" & quantity & " where ID=" & theRecord & ""
            g_DataStore.ExecuteNonQuery(cmd, strSql)
        End If

        Return True
    End Function

    ''''' <param name="theID">物品编号</param>
    ''''' <param name="quantity">出库数量</param>
    ''''' <param name="department">车间</param>
    ''''' <param name="remark">备注</param>
    ''''' <param name="theTaker">领用人</param>
    ''''' <param name="theApprover">审批人</param>
    ''''' <param name="banlei">版类</param>
    ''''' <param name="banzhong">版种</param>
    ''''' <param name="banhao">版/号</param>
    ''''' <param name="outTime">出库时间</param>
    ''''' <param name="theRecord">唯一标识符</param>
    ''''' <param name="theLx">材料类型</param>
    ''''' <returns></returns>
    ''''' <remarks></remarks>
    Public Shared Function OutStore(ByVal cmd As SqlCommand,
                                    ByVal theID As String,
                                    ByVal quantity As Decimal,
                                    ByVal department As String,
                                    ByVal remark As String,
                                    ByVal theTaker As String,
                                    ByVal theApprover As String,
                                    ByVal banlei As String,
                                    ByVal banzhong As String,
                                    ByVal banhao As String,
                                    ByVal outTime As Date, ByVal theCompany$, Optional ByVal theRecord As Integer = 0,
                                    Optional ByVal theLx$ = "") As Boolean
        Dim theClsGoods As New ClsGoods
        Dim strSql$
        Dim decTotal As Decimal  '金额余额
        If theClsGoods.getInformation(cmd, theID) Then
            ' The amount is derived rather than passed in: quantity times the goods record's unit
            ' price. For example 3 × 12.5 = 37.5, and the decimal(18,2) casts in the SQL below
            ' keep it at two decimals.
            decTotal = GetNum(quantity) * GetNum(theClsGoods.perPrice)

            If theLx = "" Then theLx = theClsGoods.theType

            '更新库存表，物品总数量：减去领用数量，如果当前库存数量=0，那么所有的总价也是0（扣除尾差）
            strSql = "update dbStore.dbo.库存表 set 实物数量=实物数量-(cast(" & quantity & " as decimal(18,4))),总额=(case 实物数量-(cast(" & quantity & " as decimal(18,4))) when 0 then 0 else 总额-(cast(" & decTotal & " as decimal(18,2))) end) ,使用频率=isnull(使用频率,0)+1,最后使用时间=getdate() where 料号='" & Replace(theID, "'", "''") & "'"
            ' decTotal is deducted from 总额 unless the item is emptied, in which case 总额 becomes 0.
            ' This overload never swaps in KCmoney.
            g_DataStore.ExecuteNonQuery(cmd, strSql)

            ' The stored 金额 is the derived decTotal, so here 金额 equals 单价 × 出库数量 up to the
            ' two-decimal cast.
            strSql = "INSERT INTO dbStore.dbo.出库表 (料号,材料类型,出库日期,出库数量,单价,金额,车间,领用人,审批人,版辊类别,版辊品种,版号,备注,公司,dModify) " &
                "values ('" & Replace(theID, "'", "''") & "','" & Replace(theLx, "'", "''") & "','" & outTime & "',cast(" & quantity & " as decimal(18,4))," & theClsGoods.perPrice &
                ",cast(" & decTotal & " as decimal(18,2)),'" & Replace(department, "'", "''") & "','" & Replace(theTaker, "'", "''") & "','" & Replace(theApprover, "'", "''") & "','" & Replace(banlei, "'", "''") & "','" & Replace(banzhong, "'", "''") & "','" & Replace(banhao, "'", "''") & "',N'" & Replace(remark, "'", "''") & "',N'" & Replace(theCompany, "'", "''") & "',getdate())"

            g_DataStore.ExecuteNonQuery(cmd, strSql)

        Else
            Return False
        End If

        ' Only a non-zero theRecord touches 车间出库表. That request is then flagged delivered and
        ' given the issued quantity.
        If theRecord <> 0 Then
            strSql = "update dbStore.dbo.车间出库表 set 是否付货=1,数量=cast(" & quantity & " as decimal(18,4)) where ID=" & theRecord & ""
            g_DataStore.ExecuteNonQuery(cmd, strSql)
        End If
        Return True
    End Function

    ''''' <summary>
    ''''' 按料号领用(不含领用日期)
    ''''' </summary>
    ''''' <param name="cmd"></param>
    ''''' <param name="theID"></param>
    ''''' <param name="quantity"></param>
    ''''' <param name="dblMoney"></param>
    ''''' <param name="department"></param>
    ''''' <param name="remark"></param>
    ''''' <param name="theTaker"></param>
    ''''' <param name="theApprover"></param>
    ''''' <param name="banlei"></param>
    ''''' <param name="banzhong"></param>
    ''''' <param name="banhao"></param>
    ''''' <param name="outTime"></param>
    ''''' <returns></returns>
    ''''' <remarks></remarks>
    Public Shared Function OutStoreWithCheJianByKHPC(ByVal cmd As SqlCommand,
                                                     ByVal theID As String,
                                                     ByVal quantity As Decimal,
                                                     ByVal dblMoney As Decimal,
                                                     ByVal department As String,
                                                     ByVal remark As String,
                                                     ByVal theTaker As String,
                                                     ByVal theApprover As String,
                                                     ByVal banlei As String,
                                                     ByVal banzhong As String,
                                                     ByVal banhao As String,
                                                     ByVal outTime As Date,
                                                     ByVal theCompany$,
                                                     Optional ByVal RecordIDs$ = "",
                                                     Optional ByVal HW$ = "",
                                                     Optional ByVal PC$ = "",
                                                     Optional ByVal VPC$ = "") As Boolean
        Dim theClsGoods As New ClsGoods
        Dim strSql$
        ' Held as Single, the lot balance here is the same lot-minus-issue figure as decSyHW in
        ' OutStoreByKHPC, and it is used only if the lot row has to be recreated.
        Dim decSyQuantity As Single  '实物库存余量
        If theClsGoods.getInformationByWHSKCC(cmd, theID, HW, PC, VPC) Then
            decSyQuantity = theClsGoods.physicalQuantity - quantity
            ' The default amount is unit price × quantity, for example 2.5 × 4 = 10. It is
            ' replaced by KCmoney only when the issue empties the whole item stock.
            Dim decTotal As Decimal = GetNum(theClsGoods.perPrice) * quantity
            ' The item's 库存表 total, read before anything changes. As in OutStoreByKHPC, 库存表 itself
            ' is only read in this method.
            Dim total# = g_DataStore.GetOneResult(cmd, "select 实物数量 from 库存表 where 料号='" & Replace(theID, "'", "''") & "'")

            '删除数量=0的行
            strSql = " delete WHSKCC where id='" & Replace(theClsGoods.WHSKCC_ID, "'", "''") & "' and isnull(实物数量,0)=0"
            ' First drops the looked-up lot row if it is already empty. The next batch then takes
            ' its insert branch instead of the update.
            g_DataStore.ExecuteNonQuery(cmd, strSql)

            '更新原货位
            strSql = " IF EXISTS(select 1 from WHSKCC where ID=" & theClsGoods.WHSKCC_ID & ")"
            ' The lot row that is still present is reduced by the issued quantity, cast to
            ' decimal(18,4).
            strSql += " BEGIN update WHSKCC set 实物数量=实物数量-(cast(" & quantity & " as decimal(18,4))) where ID=" & theClsGoods.WHSKCC_ID & " end "

            ' If the row is gone, a new lot row is inserted carrying decSyQuantity, the caller's
            ' HW/PC/VPC and the server time as dLastIn.
            strSql += "  else begin insert into WHSKCC(料号,实物数量,HW,PC,VPC,dLastIn) values('" & Replace(theClsGoods.theID, "'", "''") & "',cast(" & decSyQuantity & " as decimal(18,4)),'" & Replace(HW, "'", "''") & "','" & Replace(PC, "'", "''") & "','" & Replace(VPC, "'", "''") & "',getdate()) end"
            g_DataStore.ExecuteNonQuery(cmd, strSql)

            ' Entered only when the issued quantity equals the item's total, for example 6 and 6.
            ' The lot row is deleted (the COUNT-based EXISTS always holds) and the amount becomes
            ' KCmoney.
            If total# = quantity Then
                strSql = "if exists(select count(1) from WHSKCC where ID<>" & theClsGoods.WHSKCC_ID & ")"
                strSql += " begin delete WHSKCC where ID=" & theClsGoods.WHSKCC_ID & " end "
                g_DataStore.ExecuteNonQuery(cmd, strSql)
                decTotal = theClsGoods.KCmoney
            End If

            ' The 出库表 line is built from the workshop request rows rather than from arguments
            ' alone. SELECT TOP 1 without ORDER BY writes at most one line however many IDs are
            ' listed, and none if no listed ID exists.
            strSql = "INSERT INTO dbStore.dbo.出库表 "
            strSql += "(料号,材料类型,出库日期,出库数量,单价,金额,车间,领用人,提货人,审批人,版辊类别,版辊品种,版号,备注,公司,dModify,HW,PC,VPC)"
            ' 材料类型 comes from the request row unless it is blank, in which case the goods record's
            ' type is used. The plate-roll columns are copied from the request row. theTaker is
            ' stored as both 领用人 and 提货人. Quantity and amount come from this call, not from the
            ' request.
            strSql += "select top 1 '" & Replace(theID, "'", "''") & "', case when isnull([材料类型],'')='' then  '" & Replace(theClsGoods.theType, "'", "''") & "' else [材料类型] end ,'" & outTime & "',cast(" & quantity & " as decimal(18,4))," & theClsGoods.perPrice & ",cast(" & decTotal & " as decimal(18,2))" &
                ",'" & Replace(department, "'", "''") & "','" & Replace(theTaker, "'", "''") & "','" & Replace(theTaker, "'", "''") & "','" & Replace(theApprover, "'", "''") & "',[版辊类别],[版辊品种],[版号],N'" & Replace(remark, "'", "''") & "',N'" & Replace(theCompany, "'", "''") & "',getdate(),'" & Replace(HW, "'", "''") & "','" & Replace(PC, "'", "''") & "','" & Replace(VPC, "'", "''") & "'" &
                " from [车间出库表] where ID in (" & RecordIDs & ")"
            g_DataStore.ExecuteNonQuery(cmd, strSql)
        Else
            Return False
        End If

        Return True
    End Function

    ''''' <summary>
    ''''' 按料号领用(不含领用日期)
    ''''' </summary>
    ''''' <param name="cmd"></param>
    ''''' <param name="theID"></param>
    ''''' <param name="quantity"></param>
    ''''' <param name="dblMoney"></param>
    ''''' <param name="department"></param>
    ''''' <param name="remark"></param>
    ''''' <param name="theTaker"></param>
    ''''' <param name="theApprover"></param>
    ''''' <param name="banlei"></param>
    ''''' <param name="banzhong"></param>
    ''''' <param name="banhao"></param>
    ''''' <param name="outTime"></param>
    ''''' <returns></returns>
    ''''' <remarks></remarks>
    Public Shared Function OutStoreWithCheJian(ByVal cmd As SqlCommand, ByVal theID As String, ByVal quantity As Decimal, ByVal dblMoney As Decimal, ByVal department As String, ByVal remark As String, ByVal theTaker As String, ByVal theApprover As String, ByVal banlei As String, ByVal banzhong As String, ByVal banhao As String, ByVal outTime As Date, ByVal theCompany$, Optional ByVal RecordIDs$ = "") As Boolean
        Dim theClsGoods As New ClsGoods
        Dim strSql$
        ' A failed lookup returns False before either statement runs, and the listed requests stay
        ' undelivered.
        If theClsGoods.getInformation(cmd, theID) Then
            '更新库存表，物品总数量：减去领用数量，如果当前库存数量=0，那么所有的总价也是0（扣除尾差）
            strSql = "update dbStore.dbo.库存表 set 实物数量=实物数量-(cast(" & quantity & " as decimal(18,4))),总额=(case 实物数量-(cast(" & quantity & " as decimal(18,4))) when 0 then 0 else 总额-(cast(" & dblMoney & " as decimal(18,2))) end),使用频率=isnull(使用频率,0)+1,最后使用时间=getdate() where 料号='" & Replace(theID, "'", "''") & "'"
            ' Same pre-update CASE rule as the other 库存表 updates. Issuing the whole stock zeroes
            ' 总额; otherwise the caller's dblMoney is subtracted as given, with no KCmoney
            ' substitution.
            g_DataStore.ExecuteNonQuery(cmd, strSql)

            ' Here 材料类型 is always the goods record's type, and the plate-roll values come from the
            ' arguments, not from the request rows.
            strSql = "INSERT INTO dbStore.dbo.出库表 (料号,材料类型,出库日期,出库数量,单价,金额,车间,领用人,审批人,版辊类别,版辊品种,版号,备注,公司,dModify) " &
                "values ('" & Replace(theID, "'", "''") & "','" & Replace(theClsGoods.theType, "'", "''") & "','" & outTime & "',cast(" & quantity & " as decimal(18,4))," & theClsGoods.perPrice &
                ",cast(" & dblMoney & " as decimal(18,2)),'" & Replace(department, "'", "''") & "','" & Replace(theTaker, "'", "''") & "','" & Replace(theApprover, "'", "''") & "','" & Replace(banlei, "'", "''") & "','" & Replace(banzhong, "'", "''") & "','" & Replace(banhao, "'", "''") & "',N'" & Replace(remark, "'", "''") & "',N'" & Replace(theCompany, "'", "''") & "',getdate())"
            g_DataStore.ExecuteNonQuery(cmd, strSql)

        Else
            Return False
        End If

        ' Each listed request is flagged delivered, but its 数量 is left as it was. An empty list
        ' skips this step entirely.
        If GetTxt(RecordIDs) <> "" Then
            strSql = "update dbStore.dbo.车间出库表 set 是否付货=1 where ID in (" & RecordIDs & ")"
            g_DataStore.ExecuteNonQuery(cmd, strSql)
        End If
        Return True
    End Function

    Public Shared Function OutStoreWithCheJian(ByVal cmd As SqlCommand,
                                               ByVal theID As String,
                                               ByVal quantity As Decimal,
                                               ByVal money As Decimal,
                                               ByVal department As String,
                                               ByVal remark As String,
                                               ByVal theTaker As String,
                                               ByVal theApprover As String,
                                               ByVal outTime As Date, ByVal theCompany$, Optional ByVal RecordIDs$ = "") As Boolean
        Dim theClsGoods As New ClsGoods
        Dim strSql$
        ' With no request IDs, the call is forwarded to the direct OutStore overload that takes
        ' money. That overload writes one '调整' line and, since theRecord defaults to 0, touches no
        ' request row.
        If GetTxt(RecordIDs) = "" Then Return OutStore(cmd, theID, quantity, money, department, remark, theTaker, theApprover, outTime, theCompany)
        If theClsGoods.getInformation(cmd, theID) Then

            ' Read before the update, so the comparison below sees the stock as it stood before
            ' this issue.
            Dim total# = g_DataStore.GetOneResult(cmd, "select 实物数量 from 库存表 where 料号='" & Replace(theID, "'", "''") & "'")
            If total# = quantity Then
                ' The emptying case swaps in KCmoney, which then drives both the 总额 deduction and
                ' the amount on every inserted line.
                money = theClsGoods.KCmoney
            End If

            ' This path lowers both 实物数量 and 账面数量 by quantity. The CASE uses the pre-update
            ' quantity, as in the other updates.
            strSql = "update dbStore.dbo.库存表 set 实物数量=实物数量-(cast(" & quantity & " as decimal(18,4))),账面数量=账面数量-(cast(" & quantity & " as decimal(18,4))),总额=(case 实物数量-(cast(" & quantity & " as decimal(18,4))) when 0 then 0 else 总额-(cast(" & money & " as decimal(18,2))) end),使用频率=isnull(使用频率,0)+1,最后使用时间=getdate() where 料号='" & Replace(theID, "'", "''") & "'"
            g_DataStore.ExecuteNonQuery(cmd, strSql)

            strSql = "INSERT INTO dbStore.dbo.出库表 "
            strSql += "(料号,材料类型,出库日期,出库数量,单价,金额,出库方式,车间,领用人,提货人,审批人,备注,公司,dModify)"
            ' INSERT…SELECT writes one 出库表 line per listed request row. Each line takes that row's
            ' own 数量 as 出库数量, but every line carries the same money. Example: IDs 7 and 9 with 数量
            ' 2 and 3, and money 50, give two lines of 50 each.
            strSql += " select '" & Replace(theID, "'", "''") & "',case when isnull([材料类型],'')='' then  '" & Replace(theClsGoods.theType, "'", "''") & "' else [材料类型] end ,'" & outTime & "',[数量]," & theClsGoods.perPrice &
                ",cast(" & money & " as decimal(18,2)),'调整','" & Replace(department, "'", "''") & "','" & Replace(theTaker, "'", "''") & "','" & Replace(theTaker, "'", "''") & "','" & Replace(theApprover, "'", "''") & "',N'" & Replace(remark, "'", "''") & "',N'" & Replace(theCompany, "'", "''") & "',getdate()" &
                " from [车间出库表] where ID in (" & RecordIDs & ")"
            g_DataStore.ExecuteNonQuery(cmd, strSql)
        Else
            Return False
        End If

        ' This is always true here, because an empty RecordIDs returned at the top. It marks the
        ' listed requests delivered without changing their 数量.
        If GetTxt(RecordIDs) <> "" Then
            strSql = "update dbStore.dbo.车间出库表 set 是否付货=1  where ID in (" & RecordIDs & ")"
            g_DataStore.ExecuteNonQuery(cmd, strSql)
        End If
        Return True
    End Function

    Public Shared Function OutStoreWithCheJian(ByVal cmd As SqlCommand,
                                               ByVal theID As String,
                                               ByVal quantity As Decimal,
                                               ByVal department As String,
                                               ByVal remark As String,
                                               ByVal theTaker As String,
                                               ByVal theApprover As String,
                                               ByVal banlei As String,
                                               ByVal banzhong As String,
                                               ByVal banhao As String,
                                               ByVal outTime As Date, ByVal theCompany$, Optional ByVal RecordIDs$ = "") As Boolean
        Dim theClsGoods As New ClsGoods
        Dim strSql$
        ' With no request IDs, the call is forwarded to the OutStore overload that derives the
        ' amount from unit price × quantity.
        If GetTxt(RecordIDs) = "" Then Return OutStore(cmd, theID, quantity, department, remark, theTaker, theApprover, banlei, banzhong, banhao, outTime, theCompany)
        If theClsGoods.getInformation(cmd, theID) Then
            ' The deducted value is computed in SQL from the stored 平均单价, not from the goods
            ' record. For example 2 × 7.5 gives 15.00 after the decimal(18,2) cast. The CASE still
            ' sees the pre-update 实物数量.
            strSql = "update dbStore.dbo.库存表 set 实物数量=实物数量-(cast(" & quantity & " as decimal(18,4))),总额=(case 实物数量-(cast(" & quantity & " as decimal(18,4))) when 0 then 0 else 总额-(cast(cast(" & quantity & " as decimal(18,4))*cast(平均单价 as decimal(18,4)) as decimal(18,2))) end),使用频率=isnull(使用频率,0)+1,最后使用时间=getdate() where 料号='" & Replace(theID, "'", "''") & "'"
            g_DataStore.ExecuteNonQuery(cmd, strSql)

            strSql = "INSERT INTO dbStore.dbo.出库表 "
            strSql += "(料号,材料类型,出库日期,出库数量,单价,金额,车间,领用人,提货人,审批人,版辊类别,版辊品种,版号,备注,公司,dModify)"
            ' Each listed request row becomes one line. Its 出库数量 is that row's 数量, and its amount
            ' is the goods record's unit price × that 数量, for example 4 × 2.5 = 10. The 库存表
            ' deduction above, however, used the single quantity argument.
            strSql += " select '" & Replace(theID, "'", "''") & "',case when isnull([材料类型],'')='' then  '" & Replace(theClsGoods.theType, "'", "''") & "' else [材料类型] end ,'" & outTime & "',[数量]," & theClsGoods.perPrice & "," & GetNum(theClsGoods.perPrice) & "*[数量],'" & Replace(department, "'", "''") & "','" & Replace(theTaker, "'", "''") & "','" & Replace(theTaker, "'", "''") & "','" & Replace(theApprover, "'", "''") & "',[版辊类别],[版辊品种],[版号],N'" & Replace(remark, "'", "''") & "',N'" & Replace(theCompany, "'", "''") & "',getdate()" &
                " from [车间出库表] where ID in (" & RecordIDs & ")"
            g_DataStore.ExecuteNonQuery(cmd, strSql)
        Else
            Return False
        End If

        If GetTxt(RecordIDs) <> "" Then
            ' The request rows are overwritten with the quantity argument only after the lines
            ' were inserted. The 出库表 lines therefore keep each row's earlier 数量.
            strSql = "update dbStore.dbo.车间出库表 set 是否付货=1,数量=cast(" & quantity & " as decimal(18,4)) where ID in (" & RecordIDs & ")"
            g_DataStore.ExecuteNonQuery(cmd, strSql)
        End If
        Return True
    End Function

    ''''' <summary>
    ''''' 生成一条为确认的记录
    ''''' </summary>
    ''''' <param name="theID">物品编号</param>
    ''''' <param name="quantity">申请数量</param>
    ''''' <param name="thedepartment">领用车间</param>
    ''''' <param name="theTaker">领用人</param>
    ''''' <param name="theApprover">审批人</param>
    ''''' <remark></remark>
    Public Sub OutStore1(ByVal cmd As SqlCommand,
                         ByVal theID As String,
                         ByVal quantity As Single,
                         ByVal thedepartment As String,
                         ByVal theTaker As String,
                         ByVal theApprover As String,
                         ByVal banlei As String,
                         ByVal banzhong As String,
                         ByVal banHao As String,
                         ByVal remark As String,
                         ByVal companyname$, ByVal clType$, Optional ByVal HuoWei$ = "", Optional ByVal PiHao$ = "", Optional ByVal GYSPiHao$ = "")

        Dim theClsGoods As New ClsGoods
        Dim strSql$
        ' The type code comes from clType, falling back below to the goods record's theTypeCode.
        ' The issue methods store theType instead.
        Dim lxCode$ = clType

        If theClsGoods.getInformation(cmd, theID) Then
            If lxCode = "" Then lxCode = theClsGoods.theTypeCode

            ' Inserts a pending request with 是否付货=0 and ClsCommon.GetServerTime as 申请日期, copying
            ' the goods name from the lookup. When the lookup fails nothing is inserted, and, this
            ' being a Sub, the caller gets no signal.
            strSql = "insert into 车间出库表 (公司,车间,料号,物品名称,数量,申请日期,领用人,审批人,是否付货,版辊类别,版辊品种,版号,备注,材料类型,HW,PC,VPC) values (N'" & Replace(companyname$, "'", "''") & "','" & Replace(thedepartment, "'", "''") & "','" & Replace(theID, "'", "''") & "',N'" & Replace(theClsGoods.theName, "'", "''") & "'," & quantity & ",'" & ClsCommon.GetServerTime & "','" & Replace(theTaker, "'", "''") & "','" & Replace(theApprover, "'", "''") & "',0,'" & Replace(banlei, "'", "''") & "','" & Replace(banzhong, "'", "''") & "','" & Replace(banHao, "'", "''") & "',N'" & Replace(remark, "'", "''") & "','" & Replace(lxCode, "'", "''") & "','" & Replace(HuoWei, "'", "''") & "','" & Replace(PiHao, "'", "''") & "','" & Replace(GYSPiHao, "'", "''") & "')"
            g_DataStore.ExecuteNonQuery(cmd, strSql)
        End If
    End Sub
    Public Sub OutStore1(ByVal cmd As SqlCommand, ByVal theID As String, ByVal quantity As Single, ByVal theDepartment As String, ByVal theTaker As String, ByVal theApprover As String, ByVal remark As String)
        Dim theClsGoods As New ClsGoods
        Dim strSql$
        If theClsGoods.getInformation(cmd, theID) Then
            ' The shorter request form writes no company, plate-roll, type or lot columns. It also
            ' marks the department literal with N.
            strSql = "insert into 车间出库表 (车间,料号,物品名称,数量,申请日期,领用人,审批人,是否付货,备注) values (N'" & Replace(theDepartment, "'", "''") & "','" & Replace(theID, "'", "''") & "',N'" & Replace(theClsGoods.theName, "'", "''") & "'," & quantity & ",'" & ClsCommon.GetServerTime() & "','" & Replace(theTaker, "'", "''") & "','" & Replace(theApprover, "'", "''") & "',0,N'" & Replace(remark, "'", "''") & "')"
            g_DataStore.ExecuteNonQuery(cmd, strSql)
        End If

    End Sub

#Region " 库房入库操作 "
    ''''' <summary>
    ''''' 一般入库操作
    ''''' </summary>
    ''''' <param name="theID">物品编号</param>
    ''''' <param name="quantity">入库数量</param>
    ''''' <param name="purchaser">经手人</param>
    ''''' <param name="keeper">保管人</param>
    ''''' <param name="provider">供应商</param>
    ''''' <param name="remark">备注</param>
    ''''' <param name="inTime">入库时间</param>
    ''''' <returns></returns>
    ''''' <remarks></remarks>
    Public Function InStore(ByVal cmd As SqlCommand, ByVal theID As String, ByVal quantity As Decimal, ByVal purchaser As String, ByVal keeper As String, ByVal provider As String, ByVal remark As String, ByVal inTime As Date) As Boolean
        Dim theClsGoods As New ClsGoods
        ' Runs its statements through g_Data with the caller's command, while the richer InStore
        ' overload uses g_DataStore. Only 实物数量 rises; 总额 and 平均单价 are left as they were.
        If theClsGoods.getInformation(cmd, theID) Then
            strsql = "update 库存表 set 实物数量=实物数量+(cast(" & quantity & " as decimal(18,4))) where 料号='" & Replace(theID, "'", "''") & "'"
            g_Data.ExecuteNonQuery(cmd, strsql)
            ' The receipt is logged under the goods record's own theHouse, so the store is never
            ' taken from the caller.
            strsql = "INSERT INTO 库房入库表 (料号, 入库日期, 入库数量, 经手人, 保管,供应商,库房,备注) VALUES ('" & Replace(theID, "'", "''") & "','" & inTime & "',cast(" & quantity & " as decimal(18,4)),'" & Replace(purchaser, "'", "''") & "','" & Replace(keeper, "'", "''") & "','" & Replace(provider, "'", "''") & "','" & Replace(theClsGoods.theHouse, "'", "''") & "','" & Replace(remark, "'", "''") & "')"
            g_Data.ExecuteNonQuery(cmd, strsql)
            Return True
        Else
            Return False
        End If
    End Function

    ''''' <summary>
    ''''' 入库操作
    ''''' </summary>
    ''''' <param name="theID">物品编号</param>
    ''''' <param name="quantity">入库数量</param>
    ''''' <param name="purchaser">采购人</param>
    ''''' <param name="keeper">经手人</param>
    ''''' <param name="provider">供应商</param>
    ''''' <param name="remark">备注</param>
    ''''' <param name="inTime"></param>
    ''''' <returns></returns>
    ''''' <remarks>入库数量，库存总额，平均单价</remarks>
    ''''' <remarks>当数量X总额，都有变化时，单价求二者的平均值；
    ''''' 当总额为零时，单价没有意义</remarks>
    Public Function InStore(ByVal cmd As SqlCommand,
                            ByVal theID As String,
                            ByVal theQuantity As Decimal,
                            ByVal produceArea As String,
                            ByVal theProvider As String,
                            ByVal theProposerD As String,
                            ByVal theProposerP As String,
                            ByVal inTime As Date,
                            ByVal theBuyer As String,
                            ByVal inNum As String,
                            ByVal theInvoice As String,
                            ByVal theMoney As Decimal,
                            ByVal perPrice As Single,
                            ByVal newPerPrice As Single,
                            ByVal byPerson As String,
                            ByVal theKeeper As String,
                            ByVal theHouse As String,
                            ByVal theStyle As String,
                            ByVal theRemark As String, ByVal theCompany$, Optional ByVal recordID As Integer = 0) As Boolean
        ' 定义实例对象
        Dim theClsGoods As New ClsGoods
        ' 获取该物品信息
        If theClsGoods.getInformation(cmd, theID) Then
            ' theStyle picks the log label. "2" writes '暂估入库'; "冲账" writes '冲账' and needs a
            ' non-zero recordID; "1" writes '正式入库'. Any other value writes nothing and reaches End
            ' Function without a Return, which yields False. These snapshot values go into the log
            ' row's 当前 and 入后 columns.
            Dim current_syl As Decimal = Decimal.Round(theClsGoods.physicalQuantity, 4)		'当前数量
            Dim current_money As Decimal = theClsGoods.totalMoney		'当前金额
            Dim current_newPrice As Decimal = theClsGoods.perPrice '当前新单价
            ' The post-receipt quantity is rounded to four decimals, the same scale as the
            ' decimal(18,4) casts. For example 10 on hand plus 2.5 received gives 12.5 in 入后库存.
            Dim in_syl As Decimal = Decimal.Add(Decimal.Round(theClsGoods.physicalQuantity, 4), Decimal.Round(Converter.ParseToDecimal(theQuantity), 4))		'入库后数量
            ' The post-receipt money is computed as Single from the goods record's total plus
            ' theMoney, for example 100 + 80 = 180, and is written to 入后金额.
            Dim in_money As Single = theClsGoods.totalMoney + theMoney		'入库后金额
            '如果是实库房
            If theStyle = "2" Then
                ' 库房入库
                strsql = "insert into 库房入库表 (料号,入库数量,公司,产地,供应商,申购部门,申购人,入库日期,采购人,入库单号,发票号,金额,单价,加权均价,经手人,保管, 库房,入库方式,备注,当前库存,当前金额,当前均价,入后库存,入后金额)" & _
                    " values ('" & Replace(theID, "'", "''") & "',cast(" & theQuantity & " as decimal(18,4)),'" & Replace(theCompany, "'", "''") & "','" & Replace(produceArea, "'", "''") & "','" & Replace(theProvider, "'", "''") & "','" & Replace(theProposerD, "'", "''") & "','" & Replace(theProposerP, "'", "''") & "','" & inTime & "','" & Replace(theBuyer, "'", "''") & "','" & Replace(inNum, "'", "''") & "','" & Replace(theInvoice, "'", "''") & "',cast(" & theMoney & " as decimal(18,2))," & perPrice & "," & newPerPrice & ",'" & Replace(byPerson, "'", "''") & "','" & Replace(theKeeper, "'", "''") & "', '" & Replace(theHouse, "'", "''") & "','暂估入库','" & Replace(theRemark, "'", "''") & "'," & current_syl & "," & current_money & "," & current_newPrice & "," & in_syl & "," & in_money & ")"
                ' The log row comes first and the stock update second. Both use the same command,
                ' so a failure on the second statement leaves the first one already executed.
                g_DataStore.ExecuteNonQuery(cmd, strsql)

                '更新数量和总金额
                strsql = "update 库存表 set 实物数量=实物数量+(cast(" & theQuantity & " as decimal(18,4))), 总额=总额+(cast(" & theMoney & " as decimal(18,2))),平均单价=(case 实物数量+(cast(" & theQuantity & " as decimal(18,4))) when 0 then 0 else cast( (总额+(cast(" & theMoney & " as decimal(18,2))))/(实物数量+(cast(" & theQuantity & " as decimal(18,4)))) as decimal(18,4)) end) where 料号='" & Replace(theID, "'", "''") & "'"
                ' The average is recomputed in the same statement as (old 总额 + theMoney) / (old
                ' 实物数量 + theQuantity), cast to four decimals, or 0 when the new quantity is 0.
                ' Example: 10 on hand worth 100, receiving 5 worth 80, gives 180/15 = 12.0000.
                g_DataStore.ExecuteNonQuery(cmd, strsql)
                Return True
            ElseIf theStyle = "冲账" Then
                ' A reversal needs the ID of the receipt being offset. With 0 the method returns
                ' False and nothing is written.
                If recordID <> 0 Then
                    ' 库房入库
                    strsql = "insert into 库房入库表 (料号,入库数量,公司,产地,供应商,申购部门,申购人,入库日期,采购人,入库单号,发票号,金额,单价,加权均价,经手人,保管, 库房,入库方式,备注,当前库存,当前金额,当前均价,入后库存,入后金额)" & _
                        " values ('" & Replace(theID, "'", "''") & "',cast(" & theQuantity & " as decimal(18,4)),'" & Replace(theCompany, "'", "''") & "','" & Replace(produceArea, "'", "''") & "','" & Replace(theProvider, "'", "''") & "','" & Replace(theProposerD, "'", "''") & "','" & Replace(theProposerP, "'", "''") & "','" & inTime & "','" & Replace(theBuyer, "'", "''") & "','" & Replace(inNum, "'", "''") & "','" & Replace(theInvoice, "'", "''") & "',cast(" & theMoney & " as decimal(18,2))," & perPrice & "," & newPerPrice & ",'" & Replace(byPerson, "'", "''") & "','" & Replace(theKeeper, "'", "''") & "', '" & Replace(theHouse, "'", "''") & "','冲账','" & Replace(theRemark, "'", "''") & "'," & current_syl & "," & current_money & "," & current_newPrice & "," & in_syl & "," & in_money & ")"
                    ' The reversal is logged like any receipt, with 入库方式 '冲账'. The quantity and
                    ' money are then added to stock as given, so stock and 总额 go down only when
                    ' the values passed are negative.
                    g_DataStore.ExecuteNonQuery(cmd, strsql)

                    ' The receipt named by recordID is relabelled '已处理' after the reversal row has
                    ' been written.
                    strsql = "update 库房入库表 set 入库方式='已处理' where id=" & recordID & ""
                    g_DataStore.ExecuteNonQuery(cmd, strsql)
                    '更新数量和总金额
                    strsql = "update 库存表 set 实物数量=实物数量+(cast(" & theQuantity & " as decimal(18,4))), 总额=总额+(cast(" & theMoney & " as decimal(18,2))),平均单价=(case 实物数量+(cast(" & theQuantity & " as decimal(18,4))) when 0 then 0 else cast( (总额+(cast(" & theMoney & " as decimal(18,2))))/(实物数量+(cast(" & theQuantity & " as decimal(18,4)))) as decimal(18,4)) end) where 料号='" & Replace(theID, "'", "''") & "'"
                    ' The same weighted-average update as the '2' branch, applied with the
                    ' reversal's quantity and money.
                    g_DataStore.ExecuteNonQuery(cmd, strsql)
                    Return True
                Else
                    Return False
                End If

            ElseIf theStyle = "1" Then
                ' 库房入库
                strsql = "insert into 库房入库表 (料号,入库数量,公司,产地,供应商,申购部门,申购人,入库日期,采购人,入库单号,发票号,金额,单价,加权均价,经手人,保管, 库房,入库方式,备注,当前库存,当前金额,当前均价,入后库存,入后金额)" & _
                    " values ('" & Replace(theID, "'", "''") & "',cast(" & theQuantity & " as decimal(18,4)),'" & Replace(theCompany, "'", "''") & "','" & Replace(produceArea, "'", "''") & "','" & Replace(theProvider, "'", "''") & "','" & Replace(theProposerD, "'", "''") & "','" & Replace(theProposerP, "'", "''") & "','" & inTime & "','" & Replace(theBuyer, "'", "''") & "','" & Replace(inNum, "'", "''") & "','" & Replace(theInvoice, "'", "''") & "',cast(" & theMoney & " as decimal(18,2))," & perPrice & "," & newPerPrice & ",'" & Replace(byPerson, "'", "''") & "','" & Replace(theKeeper, "'", "''") & "', '" & Replace(theHouse, "'", "''") & "','正式入库','" & Replace(theRemark, "'", "''") & "'," & current_syl & "," & current_money & "," & current_newPrice & "," & in_syl & "," & in_money & ")"
                ' A formal receipt is logged as '正式入库'. Apart from that label, this branch does
                ' the same two steps as the '2' branch.
                g_DataStore.ExecuteNonQuery(cmd, strsql)
                '更新数量和总金额
                strsql = "update 库存表 set 实物数量=实物数量+(cast(" & theQuantity & " as decimal(18,4))), 总额=总额+(cast(" & theMoney & " as decimal(18,2))),平均单价=(case 实物数量+(cast(" & theQuantity & " as decimal(18,4))) when 0 then 0 else cast( (总额+(cast(" & theMoney & " as decimal(18,2))))/(实物数量+(cast(" & theQuantity & " as decimal(18,4)))) as decimal(18,4)) end) where 料号='" & Replace(theID, "'", "''") & "'"
                ' Same average formula. For example 0 on hand with 总额 0, receiving 4 worth 10,
                ' gives 10/4 = 2.5000.
                g_DataStore.ExecuteNonQuery(cmd, strsql)
                Return True
            End If
        End If
    End Function
#End Region

#Region "修改"
    ''' <summary>
    ''' The edited table and the statement are handed to updateDataset, and the fixed success text
    ''' is returned whenever that call returns. The strsql parameter shadows the class field inside
    ''' this method.
    ''' </summary>
    Public Function InStoreUpdate(ByVal tempTbl As DataTable, ByVal strsql As String) As String
        g_DataStore.updateDataset(tempTbl, strsql)
        Return "修改成功！"
    End Function

    ''' <summary>
    ''' Same behaviour as InStoreUpdate; the two differ only in name, and the caller's statement
    ''' decides which table is saved.
    ''' </summary>
    Public Function OutStoreUpdate(ByVal tempTbl As DataTable, ByVal strsql As String) As String
        g_DataStore.updateDataset(tempTbl, strsql)
        Return "修改成功！"
    End Function
#End Region

#Region "库存结算"
    ''''' <summary>
    ''''' 这段时期是否已经结算了，已经结算的不让操作
    ''''' </summary>
    ''''' <returns>返回可操作的时间段内的所有记录</returns>
    ''''' <remarks>两个时间内的所有记录</remarks>
    Public Function getRecord(ByVal time As Date) As DataSet
        ' Returns the snapshot rows whose 月份 equals the given Date, as settle stamps it. An empty
        ' result means no snapshot exists for that month.
        strsql = "select * from 库存月份统计表 where 月份 = '" & time & "'"
        Return g_DataStore.GetDataSet(strsql)
    End Function

    ''''' <summary>
    ''''' 结算，将库存信息赋值到库存月份的统计表
    ''''' </summary>
    ''''' <param name="time">月份</param>
    ''''' <remarks></remarks>
    Public Sub settle(ByVal cmd As SqlCommand, ByVal time As Date)
        ' 将库存信息复制到月份库存统计表
        strsql = "insert into 库存月份统计表 (料号,物品名称,规格,型号,材料类型,单位,产地,总额,实物数量," &
            "账面数量,平均单价,库存下线,库房) " &
            "select 料号,物品名称,规格,型号,材料类型,单位,产地,总额,实物数量," &
            "账面数量,平均单价,库存下线,库房 from 库存表"
        ' A two-step snapshot: every 库存表 row is copied with 月份 left out, and the next statement
        ' stamps all rows whose 月份 is null with this month. Reversing the two steps would leave
        ' the copies without a month. Any older row with a null 月份 is stamped as well.
        g_DataStore.ExecuteNonQuery(cmd, strsql)
        strsql = "update 库存月份统计表 set 月份='" & time & "' where 月份 is null"
        ' time is embedded as VB's Date text, and getRecord and deleteRecord embed it the same way
        ' when they look the month up.
        g_DataStore.ExecuteNonQuery(cmd, strsql)
    End Sub
#End Region

#Region "部门出库操作"
    ''''' <summary>
    ''''' 查找一段时间之内的领用信息
    ''''' </summary>
    ''''' <param name="time1"></param>
    ''''' <param name="time2"></param>
    ''''' <param name="theSign"></param>
    ''''' <param name="chejian"></param>
    ''''' <param name="companyname"></param>
    ''''' <returns></returns>
    ''''' <remarks></remarks>
    Public Function getInformation(ByVal time1 As Date, ByVal time2 As Date, ByVal theSign As Integer, Optional ByVal chejian$ = "", Optional ByVal companyname$ = "") As DataTable
        ' theSign picks the report. 1 gives detail lines, 2 the pivot from gather, 3 issue totals
        ' per store and material type, 4 per-item totals per company and workshop, 5 current
        ' stock, and 6 stock value per type and store. Any other value falls out of the If without
        ' a Return, giving Nothing.
        If theSign = 1 Then '明细
            If chejian = "" Then
                If companyname = "" Then
                    ' Workshop and material type are shown as names through correlated lookups.
                    ' When g_CurrentCultureName is "zh-CN" the Chinese columns are read. Otherwise
                    ' the column named after the culture, for example [en-US], is used, falling
                    ' back to the Chinese text when null. The taker's code becomes cPerFeature2
                    ' from sb_Person.
                    strsql = "select a.公司,(select top 1 " & IIf(g_CurrentCultureName = "zh-CN", "cDeptName", "isnull( [" & g_CurrentCultureName & "] ,cDeptName)") & " from dbZhiBan.dbo.sb_Department where cDeptCode=a.车间)  as 车间,a.料号,b.物品名称,b.当地语言名称,b.规格,b.型号," &
                    "(SELECT " & IIf(g_CurrentCultureName = "zh-CN", "dbZhiBan.dbo.费用名称表.费用名称", "isnull(dbZhiBan.dbo.费用名称表.[" & g_CurrentCultureName & "],dbZhiBan.dbo.费用名称表.费用名称)") & " as 费用名称 FROM dbZhiBan.dbo.费用名称表 WHERE 当前节点编号 = b.材料类型 and 费用类别编号='LB0005') as 材料类型,b.单位,b.库房,a.出库数量,a.金额," &
                    " (select cPerFeature2 from dbZhiBan.dbo.sb_Person where cPerFeature1=a.领用人) as 领用人 from HD_StoreServer.dbstore.dbo.出库表 a left join HD_StoreServer.dbstore.dbo.库存表 b on a.料号=b.料号 " &
                    " where a.出库日期 between '" & time1 & "' and '" & time2 & "' order by a.公司,a.车间"
                Else
                    ' The company filter compares a Unicode N'' literal with 出库表.公司, matching how
                    ' the issue methods store 公司.
                    strsql = "select a.公司,(select top 1 " & IIf(g_CurrentCultureName = "zh-CN", "cDeptName", "isnull([" & g_CurrentCultureName & "],cDeptName)") & " from dbZhiBan.dbo.sb_Department where cDeptCode=a.车间)  as 车间,a.料号,b.物品名称,b.当地语言名称,b.规格,b.型号," &
                   "(SELECT " & IIf(g_CurrentCultureName = "zh-CN", "dbZhiBan.dbo.费用名称表.费用名称", "isnull(dbZhiBan.dbo.费用名称表.[" & g_CurrentCultureName & "],dbZhiBan.dbo.费用名称表.费用名称)") & " as 费用名称 FROM dbZhiBan.dbo.费用名称表 WHERE 当前节点编号 = b.材料类型 and 费用类别编号='LB0005') as 材料类型,b.单位,b.库房,a.出库数量,a.金额," &
                   " (select cPerFeature2 from dbZhiBan.dbo.sb_Person where cPerFeature1=a.领用人) as 领用人 from HD_StoreServer.dbstore.dbo.出库表 a left join HD_StoreServer.dbstore.dbo.库存表 b on a.料号=b.料号 " &
                   " where a.公司=N'" & Replace(companyname, "'", "''") & "' and a.出库日期 between '" & time1 & "' and '" & time2 & "' order by a.公司,a.车间"
                End If
            Else
                If companyname = "" Then
                    ' chejian is matched against the stored 车间 code, not the translated department
                    ' name that the SELECT displays.
                    strsql = "select a.公司,(select top 1 " & IIf(g_CurrentCultureName = "zh-CN", "cDeptName", "isnull([" & g_CurrentCultureName & "],cDeptName)") & " from dbZhiBan.dbo.sb_Department where cDeptCode=a.车间)  as 车间 ,a.料号,b.物品名称,b.当地语言名称,b.规格,b.型号," &
                  "(SELECT " & IIf(g_CurrentCultureName = "zh-CN", "dbZhiBan.dbo.费用名称表.费用名称", "isnull(dbZhiBan.dbo.费用名称表.[" & g_CurrentCultureName & "],dbZhiBan.dbo.费用名称表.费用名称)") & " as 费用名称 FROM dbZhiBan.dbo.费用名称表 WHERE 当前节点编号 = b.材料类型 and 费用类别编号='LB0005') as 材料类型,b.单位,b.库房,a.出库数量,a.金额," &
                  " (select cPerFeature2 from dbZhiBan.dbo.sb_Person where cPerFeature1=a.领用人) as 领用人 from HD_StoreServer.dbstore.dbo.出库表 a left join HD_StoreServer.dbstore.dbo.库存表 b on a.料号=b.料号 " &
                  " where a.车间='" & Replace(chejian, "'", "''") & "' and  a.出库日期 between '" & time1 & "' and '" & time2 & "' order by a.公司,a.车间"
                Else
                    strsql = "select a.公司,(select top 1 " & IIf(g_CurrentCultureName = "zh-CN", "cDeptName", "isnull([" & g_CurrentCultureName & "],cDeptName)") & " from dbZhiBan.dbo.sb_Department where cDeptCode=a.车间)  as 车间,a.料号,b.物品名称,b.当地语言名称,b.规格,b.型号," &
                  "(SELECT " & IIf(g_CurrentCultureName = "zh-CN", "dbZhiBan.dbo.费用名称表.费用名称", "isnull(dbZhiBan.dbo.费用名称表.[" & g_CurrentCultureName & "],dbZhiBan.dbo.费用名称表.费用名称)") & " as 费用名称 FROM dbZhiBan.dbo.费用名称表 WHERE 当前节点编号 = b.材料类型 and 费用类别编号='LB0005') as 材料类型,b.单位,b.库房,a.出库数量,a.金额," &
                  "(select cPerFeature2 from dbZhiBan.dbo.sb_Person where cPerFeature1=a.领用人) as 领用人 from HD_StoreServer.dbstore.dbo.出库表 a left join HD_StoreServer.dbstore.dbo.库存表 b on a.料号=b.料号 " &
                  " where a.公司=N'" & Replace(companyname, "'", "''") & "' and a.车间='" & Replace(chejian, "'", "''") & "' and  a.出库日期 between '" & time1 & "' and '" & time2 & "' order by a.公司,a.车间"
                End If

            End If

            ' These queries use three-part and linked-server names (HD_StoreServer.dbstore.dbo…),
            ' which is why they can run through g_Data.
            Return g_Data.GetDataTable(strsql)
        ElseIf theSign = 2 Then '汇总
            ' gather returns Nothing when companyname is empty, so this sign yields a table only
            ' for a single company.
            Return gather(time1, time2, "", chejian, companyname)
        ElseIf theSign = 3 Then
            If companyname = "" Then
                ' Grouping is on the material type code and the store, and the code is turned into
                ' a name afterwards. Two codes sharing one name therefore give two rows.
                strsql = "select b.库房, (SELECT " & IIf(g_CurrentCultureName = "zh-CN", "dbZhiBan.dbo.费用名称表.费用名称", "isnull(dbZhiBan.dbo.费用名称表.[" & g_CurrentCultureName & "],dbZhiBan.dbo.费用名称表.费用名称)") & " as 费用名称 FROM dbZhiBan.dbo.费用名称表 WHERE 当前节点编号 = b.材料类型 and 费用类别编号='LB0005') as 材料类型,sum(a.金额) as 出库总金额" &
                " from HD_StoreServer.dbStore.dbo.出库表 a left join HD_StoreServer.dbStore.dbo.库存表 b on a.料号=b.料号" &
                " where a.出库日期 between '" & time1 & "' and '" & time2 & "'" & " group by b.库房,b.材料类型 "
            Else
                strsql = "select a.公司,b.库房, (SELECT " & IIf(g_CurrentCultureName = "zh-CN", "dbZhiBan.dbo.费用名称表.费用名称", "isnull(dbZhiBan.dbo.费用名称表.[" & g_CurrentCultureName & "],dbZhiBan.dbo.费用名称表.费用名称)") & " as 费用名称 FROM dbZhiBan.dbo.费用名称表 WHERE 当前节点编号 = b.材料类型 and 费用类别编号='LB0005') as 材料类型,sum(a.金额) as 出库总金额" &
               " from HD_StoreServer.dbStore.dbo.出库表 a left join HD_StoreServer.dbStore.dbo.库存表 b on a.料号=b.料号" &
               " where a.公司=N'" & Replace(companyname, "'", "''") & "' and a.出库日期 between '" & time1 & "' and '" & time2 & "'" & " group by a.公司,b.库房,b.材料类型 "
            End If

            ' This branch alone runs through g_DataStore, although its tables are also
            ' linked-server qualified.
            Return g_DataStore.GetDataTable(strsql)
        ElseIf theSign = 4 Then
            If chejian = "" Then
                If companyname = "" Then
                    ' Sign 4 collapses the detail to one row per company, workshop and item, with
                    ' summed quantity and amount, ordered by company and workshop code.
                    strsql = "select a.公司,(select top 1 " & IIf(g_CurrentCultureName = "zh-CN", "cDeptName", "isnull([" & g_CurrentCultureName & "],cDeptName)") & " from dbZhiBan.dbo.sb_Department where cDeptCode=a.车间)  as 车间,a.料号,b.物品名称,b.当地语言名称,b.规格,b.型号," &
                    "(SELECT " & IIf(g_CurrentCultureName = "zh-CN", "dbZhiBan.dbo.费用名称表.费用名称", "isnull(dbZhiBan.dbo.费用名称表.[" & g_CurrentCultureName & "],dbZhiBan.dbo.费用名称表.费用名称)") & " as 费用名称 FROM dbZhiBan.dbo.费用名称表 WHERE 当前节点编号 = b.材料类型 and 费用类别编号='LB0005') as 材料类型,b.单位,b.库房,sum(a.出库数量) as 出库数量,sum(a.金额) as 金额" &
                    " from HD_StoreServer.dbStore.dbo.出库表 a left join HD_StoreServer.dbStore.dbo.库存表 b on a.料号=b.料号 " &
                    " where a.出库日期 between '" & time1 & "' and '" & time2 & "'" &
                    " group by a.公司,a.车间,a.料号,b.物品名称,b.当地语言名称,b.规格,b.型号,b.材料类型,b.单位,b.库房 order by a.公司,a.车间"
                Else
                    strsql = "select a.公司,(select top 1 " & IIf(g_CurrentCultureName = "zh-CN", "cDeptName", "isnull([" & g_CurrentCultureName & "],cDeptName)") & " from dbZhiBan.dbo.sb_Department where cDeptCode=a.车间)  as 车间,a.料号,b.物品名称,b.当地语言名称,b.规格,b.型号," &
                   "(SELECT " & IIf(g_CurrentCultureName = "zh-CN", "dbZhiBan.dbo.费用名称表.费用名称", "isnull(dbZhiBan.dbo.费用名称表.[" & g_CurrentCultureName & "],dbZhiBan.dbo.费用名称表.费用名称)") & " as 费用名称 FROM dbZhiBan.dbo.费用名称表 WHERE 当前节点编号 = b.材料类型 and 费用类别编号='LB0005') as 材料类型,b.单位,b.库房,sum(a.出库数量) as 出库数量,sum(a.金额) as 金额" &
                   " from HD_StoreServer.dbStore.dbo.出库表 a left join HD_StoreServer.dbStore.dbo.库存表 b on a.料号=b.料号 " &
                   " where a.公司=N'" & Replace(companyname, "'", "''") & "' and a.出库日期 between '" & time1 & "' and '" & time2 & "'" &
                   " group by a.公司,a.车间,a.料号,b.物品名称,b.当地语言名称,b.规格,b.型号,b.材料类型,b.单位,b.库房 order by a.公司,a.车间"
                End If
            Else
                If companyname = "" Then
                    strsql = "select a.公司,(select top 1 " & IIf(g_CurrentCultureName = "zh-CN", "cDeptName", "isnull([" & g_CurrentCultureName & "],cDeptName)") & " from dbZhiBan.dbo.sb_Department where cDeptCode=a.车间)  as 车间,a.料号,b.物品名称,b.当地语言名称,b.规格,b.型号," &
                     "(SELECT " & IIf(g_CurrentCultureName = "zh-CN", "dbZhiBan.dbo.费用名称表.费用名称", "isnull(dbZhiBan.dbo.费用名称表.[" & g_CurrentCultureName & "],dbZhiBan.dbo.费用名称表.费用名称)") & " as 费用名称 FROM dbZhiBan.dbo.费用名称表 WHERE 当前节点编号 = b.材料类型 and 费用类别编号='LB0005') as 材料类型,b.单位,b.库房,sum(a.出库数量) as 出库数量,sum(a.金额) as 金额" &
                      " from HD_StoreServer.dbStore.dbo.出库表 a left join HD_StoreServer.dbStore.dbo.库存表 b on a.料号=b.料号 " &
                      " where a.出库日期 between '" & time1 & "' and '" & time2 & "' and a.车间='" & Replace(chejian, "'", "''") & "'" &
                      " group by a.公司,a.车间,a.料号,b.物品名称,b.当地语言名称,b.规格,b.型号,b.材料类型,b.单位,b.库房 order by a.公司,a.车间"
                Else
                    strsql = "select a.公司,(select top 1 " & IIf(g_CurrentCultureName = "zh-CN", "cDeptName", "isnull([" & g_CurrentCultureName & "],cDeptName)") & " from dbZhiBan.dbo.sb_Department where cDeptCode=a.车间)  as 车间,a.料号,b.物品名称,b.当地语言名称,b.规格,b.型号," &
                    "(SELECT " & IIf(g_CurrentCultureName = "zh-CN", "dbZhiBan.dbo.费用名称表.费用名称", "isnull(dbZhiBan.dbo.费用名称表.[" & g_CurrentCultureName & "],dbZhiBan.dbo.费用名称表.费用名称)") & " as 费用名称 FROM dbZhiBan.dbo.费用名称表 WHERE 当前节点编号 = b.材料类型 and 费用类别编号='LB0005') as 材料类型,b.单位,b.库房,sum(a.出库数量) as 出库数量,sum(a.金额) as 金额" &
                    " from HD_StoreServer.dbStore.dbo.出库表 a left join HD_StoreServer.dbStore.dbo.库存表 b on a.料号=b.料号 " &
                    " where a.公司=N'" & Replace(companyname, "'", "''") & "' and a.出库日期 between '" & time1 & "' and '" & time2 & "' and a.车间='" & Replace(chejian, "'", "''") & "'" &
                    " group by a.公司,a.车间,a.料号,b.物品名称,b.当地语言名称,b.规格,b.型号,b.材料类型,b.单位,b.库房 order by a.公司,a.车间"
                End If
            End If

            Return g_Data.GetDataTable(strsql)
        ElseIf theSign = 5 Then '结算时的库存信息
            ' A current-stock listing. It ignores time1, time2, chejian and companyname.
            strsql = "select 料号,物品名称,当地语言名称,(SELECT " & IIf(g_CurrentCultureName = "zh-CN", "dbZhiBan.dbo.费用名称表.费用名称", "isnull(dbZhiBan.dbo.费用名称表.[" & g_CurrentCultureName & "],dbZhiBan.dbo.费用名称表.费用名称)") & " as 费用名称 FROM dbZhiBan.dbo.费用名称表 WHERE 当前节点编号 = 材料类型 and 费用类别编号='LB0005') as 材料类型,单位,实物数量,账面数量,总额,平均单价,库房 from HD_StoreServer.dbStore.dbo.库存表"
            Return g_Data.GetDataTable(strsql)
        ElseIf theSign = 6 Then '统计某库房所有类料号的数量和金额
            ' Sums 总额 per material type and store over the whole 库存表, again regardless of dates.
            strsql = "select (SELECT " & IIf(g_CurrentCultureName = "zh-CN", "dbZhiBan.dbo.费用名称表.费用名称", "isnull(dbZhiBan.dbo.费用名称表.[" & g_CurrentCultureName & "],dbZhiBan.dbo.费用名称表.费用名称)") & " as 费用名称 FROM dbZhiBan.dbo.费用名称表 WHERE 当前节点编号 = 材料类型 and 费用类别编号='LB0005') as 材料类型,库房,sum(总额) as 总额 from HD_StoreServer.dbStore.dbo.库存表 group by 材料类型,库房"
            Return g_Data.GetDataTable(strsql)
        End If
    End Function

    ''''' <summary>
    ''''' 汇总查询一段时间内每个车间领用的每种材料的金额
    ''''' </summary>
    ''''' <param name="startDate"></param>
    ''''' <param name="endDate"></param>
    ''''' <param name="theStore"></param>
    ''''' <returns></returns>
    ''''' <remarks></remarks>
    Public Function gather(ByVal startDate As DateTime,
                           ByVal endDate As DateTime,
                           Optional ByVal theStore$ = "",
                           Optional ByVal chejian$ = "",
                           Optional ByVal companyname$ = "") As DataTable

        ' The three optional filters select one of eight query texts. Each empty filter is left
        ' out of the WHERE clause.
        If theStore = "" Then
            If chejian = "" Then
                If companyname = "" Then
                    ' Here material names come from sb_NormalType with cType 'CaiLiao', not from
                    ' 费用名称表 as in getInformation. The pivot below therefore uses those names as
                    ' column headers.
                    strsql = "select a.公司,(select top 1 " & IIf(g_CurrentCultureName = "zh-CN", "cDeptName", "isnull([" & g_CurrentCultureName & "],cDeptName)") & " from dbZhiBan.dbo.sb_Department where cDeptCode=a.车间)  as 车间,(select top 1 " & IIf(g_CurrentCultureName = "zh-CN", "cText", "isnull([" & g_CurrentCultureName & "],cText)") & " from dbZhiBan.dbo.sb_NormalType where cCode=b.材料类型 and cType='CaiLiao')  as 材料类型,sum(金额) as 金额 from HD_StoreServer.dbStore.dbo.出库表 a left join HD_StoreServer.dbStore.dbo.库存表 b on a.料号=b.料号" &
                      " where a.出库日期 between '" & startDate & "' and '" & endDate & "' group by a.公司,a.车间,b.材料类型"
                Else
                    strsql = "select a.公司,(select top 1 " & IIf(g_CurrentCultureName = "zh-CN", "cDeptName", "isnull([" & g_CurrentCultureName & "],cDeptName)") & " from dbZhiBan.dbo.sb_Department where cDeptCode=a.车间)  as 车间,(select top 1 " & IIf(g_CurrentCultureName = "zh-CN", "cText", "isnull([" & g_CurrentCultureName & "],cText)") & " from dbZhiBan.dbo.sb_NormalType where cCode=b.材料类型 and cType='CaiLiao')  as 材料类型,sum(金额) as 金额 from HD_StoreServer.dbStore.dbo.出库表 a left join HD_StoreServer.dbStore.dbo.库存表 b on a.料号=b.料号" &
                    " where a.公司='" & Replace(companyname, "'", "''") & "' and a.出库日期 between '" & startDate & "' and '" & endDate & "' group by a.公司,a.车间,b.材料类型"
                End If
            Else
                If companyname = "" Then
                    strsql = "select a.公司,(select top 1 " & IIf(g_CurrentCultureName = "zh-CN", "cDeptName", "isnull([" & g_CurrentCultureName & "],cDeptName)") & " from dbZhiBan.dbo.sb_Department where cDeptCode=a.车间)  as 车间,(select top 1 " & IIf(g_CurrentCultureName = "zh-CN", "cText", "isnull([" & g_CurrentCultureName & "],cText)") & " from dbZhiBan.dbo.sb_NormalType where cCode=b.材料类型 and cType='CaiLiao')  as 材料类型,sum(金额) as 金额 from HD_StoreServer.dbStore.dbo.出库表 a left join HD_StoreServer.dbStore.dbo.库存表 b on a.料号=b.料号" &
                    " where a.车间='" & Replace(chejian, "'", "''") & "' and a.出库日期 between '" & startDate & "' and '" & endDate & "' group by a.公司,a.车间,b.材料类型"
                Else
                    strsql = "select a.公司,(select top 1 " & IIf(g_CurrentCultureName = "zh-CN", "cDeptName", "isnull([" & g_CurrentCultureName & "],cDeptName)") & " from dbZhiBan.dbo.sb_Department where cDeptCode=a.车间)  as 车间,(select top 1 " & IIf(g_CurrentCultureName = "zh-CN", "cText", "isnull([" & g_CurrentCultureName & "],cText)") & " from dbZhiBan.dbo.sb_NormalType where cCode=b.材料类型 and cType='CaiLiao')  as 材料类型,sum(金额) as 金额 from HD_StoreServer.dbStore.dbo.出库表 a left join HD_StoreServer.dbStore.dbo.库存表 b on a.料号=b.料号" &
                   " where a.公司='" & Replace(companyname, "'", "''") & "' and a.车间='" & Replace(chejian, "'", "''") & "' and a.出库日期 between '" & startDate & "' and '" & endDate & "' group by a.公司,a.车间,b.材料类型"
                End If
            End If
        Else
            If chejian = "" Then
                If companyname = "" Then
                    ' The store filter sits on the left-joined 库存表 row, so issue lines with no
                    ' matching item are dropped once theStore is given.
                    strsql = "select a.公司,(select top 1 " & IIf(g_CurrentCultureName = "zh-CN", "cDeptName", "isnull([" & g_CurrentCultureName & "],cDeptName)") & " from dbZhiBan.dbo.sb_Department where cDeptCode=a.车间)  as 车间,(select top 1 " & IIf(g_CurrentCultureName = "zh-CN", "cText", "isnull([" & g_CurrentCultureName & "],cText)") & " from dbZhiBan.dbo.sb_NormalType where cCode=b.材料类型 and cType='CaiLiao')  as 材料类型,sum(金额) as 金额 from HD_StoreServer.dbStore.dbo.出库表 a left join HD_StoreServer.dbStore.dbo.库存表 b on a.料号=b.料号" &
                    "  where  a.出库日期 between '" & startDate & "' and '" & endDate & "' and  b.库房='" & Replace(theStore, "'", "''") & "'group by a.公司,a.车间,b.材料类型"
                Else
                    strsql = "select a.公司,(select top 1 " & IIf(g_CurrentCultureName = "zh-CN", "cDeptName", "isnull([" & g_CurrentCultureName & "],cDeptName)") & " from dbZhiBan.dbo.sb_Department where cDeptCode=a.车间)  as 车间,(select top 1 " & IIf(g_CurrentCultureName = "zh-CN", "cText", "isnull([" & g_CurrentCultureName & "],cText)") & " from dbZhiBan.dbo.sb_NormalType where cCode=b.材料类型 and cType='CaiLiao')  as 材料类型,sum(金额) as 金额 from HD_StoreServer.dbStore.dbo.出库表 a left join HD_StoreServer.dbStore.dbo.库存表 b on a.料号=b.料号" &
                    "  where  a.公司='" & Replace(companyname, "'", "''") & "' and a.出库日期 between '" & startDate & "' and '" & endDate & "' and  b.库房='" & Replace(theStore, "'", "''") & "'group by a.公司,a.车间,b.材料类型"
                End If
            Else
                If companyname = "" Then
                    strsql = "select a.公司,(select top 1 " & IIf(g_CurrentCultureName = "zh-CN", "cDeptName", "isnull([" & g_CurrentCultureName & "],cDeptName)") & " from dbZhiBan.dbo.sb_Department where cDeptCode=a.车间)  as 车间,(select top 1 " & IIf(g_CurrentCultureName = "zh-CN", "cText", "isnull([" & g_CurrentCultureName & "],cText)") & " from dbZhiBan.dbo.sb_NormalType where cCode=b.材料类型 and cType='CaiLiao')  as 材料类型,sum(金额) as 金额 from HD_StoreServer.dbStore.dbo.出库表 a left join HD_StoreServer.dbStore.dbo.库存表 b on a.料号=b.料号" &
                    "  where  a.车间='" & Replace(chejian, "'", "''") & "' and a.出库日期 between '" & startDate & "' and '" & endDate & "' and  b.库房='" & Replace(theStore, "'", "''") & "'group by a.公司,a.车间,b.材料类型"
                Else
                    strsql = "select a.公司,(select top 1 " & IIf(g_CurrentCultureName = "zh-CN", "cDeptName", "isnull([" & g_CurrentCultureName & "],cDeptName)") & " from dbZhiBan.dbo.sb_Department where cDeptCode=a.车间)  as 车间,(select top 1 " & IIf(g_CurrentCultureName = "zh-CN", "cText", "isnull([" & g_CurrentCultureName & "],cText)") & " from dbZhiBan.dbo.sb_NormalType where cCode=b.材料类型 and cType='CaiLiao')  as 材料类型,sum(金额) as 金额 from HD_StoreServer.dbStore.dbo.出库表 a left join HD_StoreServer.dbStore.dbo.库存表 b on a.料号=b.料号" &
                    "  where  a.公司='" & Replace(companyname, "'", "''") & "' and a.车间='" & Replace(chejian, "'", "''") & "' and a.出库日期 between '" & startDate & "' and '" & endDate & "' and  b.库房='" & Replace(theStore, "'", "''") & "'group by a.公司,a.车间,b.材料类型"
                End If
            End If
        End If

        ' The query runs even when companyname is empty; its result is then discarded and Nothing
        ' is returned.
        Dim dt As DataTable = g_Data.GetDataTable(strsql)
        ' The pivot target starts with the fixed columns 公司, 车间 and 其它. One more column is added
        ' for each material name, in the order first met.
        Dim newdt As DataTable = New DataTable
        newdt.Columns.Add("公司")
        newdt.Columns.Add("车间")
        newdt.Columns.Add("其它")
        Dim newdr As DataRow
        If companyname = "" Then
            Return Nothing
        Else
            Dim dr As DataRow
            For srcIdx As Integer = 0 To dt.Rows.Count - 1
                dr = dt.Rows(srcIdx)
                ' A blank material name gets no column of its own; its amount is credited to 其它
                ' below.
                If GetTxt(dr("材料类型")) <> "" Then
                    If Not newdt.Columns.Contains(GetTxt(dr("材料类型"))) Then
                        newdt.Columns.Add(GetTxt(dr("材料类型")))
                    End If
                End If

                Dim matchIdx As Integer
                ' A linear search for the row already holding this workshop name. When found,
                ' blank-type amounts accumulate in 其它, while a named type's cell is assigned,
                ' replacing any earlier value for that cell.
                For matchIdx = 0 To newdt.Rows.Count - 1
                    If GetTxt(newdt.Rows(matchIdx)("车间")) = GetTxt(dr("车间")) Then
                        If GetTxt(dr("材料类型")) = "" Then
                            newdt.Rows(matchIdx)("其它") = GetNum(newdt.Rows(matchIdx)("其它")) + GetNum(dr("金额"))
                        Else
                            newdt.Rows(matchIdx)(GetTxt(dr("材料类型"))) = GetNum(dr("金额"))
                        End If
                        Exit For
                    End If
                Next


                ' If the For loop ends without Exit For, matchIdx equals Rows.Count. That is how a
                ' workshop with no row yet is detected, and a new row is started for it.
                If matchIdx > newdt.Rows.Count - 1 Then
                    newdr = newdt.NewRow
                    newdr("车间") = GetTxt(dr("车间"))
                    If GetTxt(dr("材料类型")) <> "" Then
                        newdr(GetTxt(dr("材料类型"))) = GetNum(dr("金额"))
                    Else
                        newdr("其它") = GetNum(dr("金额"))
                    End If
                    newdt.Rows.Add(newdr)
                End If
            Next

            ' 车间汇总 is appended last, so its index is Columns.Count-1. The row sum below stops one
            ' column before it.
            newdt.Columns.Add("车间汇总")
            Dim sum As Single
            For r As Integer = 0 To newdt.Rows.Count - 1
                sum = 0
                ' Sums the columns from index 1 up to the one before 车间汇总: 车间, then 其它, then every
                ' material column. The total is kept in Single.
                For colIdx As Integer = 1 To newdt.Columns.Count - 2
                    sum = sum + GetNum(newdt.Rows(r)(colIdx))
                Next
                ' Every pivot row is labelled with the requested company, which is the only
                ' company the query returned.
                newdt.Rows(r)("公司") = companyname
                newdt.Rows(r)("车间汇总") = sum
            Next

            ' The 合计 row is added before the column totals are computed. The inner loop stops at
            ' Rows.Count-2 so it is excluded, and when that loop ends rowIdx equals Rows.Count-1,
            ' which is the 合计 row that receives the sum.
            newdr = newdt.NewRow
            newdr("车间") = "合计"
            newdt.Rows.Add(newdr)
            Dim rowIdx As Integer
            ' Totals start at index 2 (其它) and include 车间汇总. Example: workshop A has 其它 10 and
            ' 车间汇总 10, and B has 其它 5 and 车间汇总 5, so 合计 gets 其它 15 and 车间汇总 15. With no data rows,
            ' zeros go into the lone 合计 row.
            For colIdx As Integer = 2 To newdt.Columns.Count - 1
                sum = 0
                For rowIdx = 0 To newdt.Rows.Count - 2
                    sum = sum + GetNum(newdt.Rows(rowIdx)(colIdx))
                Next
                newdt.Rows(rowIdx)(colIdx) = sum
            Next

            Return newdt
        End If
    End Function


    ''''' <summary>
    ''''' 查找一段时间之内的领用信息
    ''''' </summary>
    ''''' <param name="time1"></param>
    ''''' <param name="time2"></param>
    ''''' <param name="theSign"></param>
    ''''' <param name="chejian"></param>
    ''''' <param name="companyname"></param>
    ''''' <returns></returns>
    ''''' <remarks></remarks>
    Public Function getInformation1(ByVal time1 As Date, ByVal time2 As Date, ByVal theSign As Integer, Optional ByVal chejian$ = "", Optional ByVal companyname$ = "") As DataTable
        ' Same report layout as getInformation, with two differences. The category column 材料用途 is
        ' looked up from 出库表's own 材料类型 under 费用类别编号 'LB0010'. And chejian may list several
        ' workshop codes separated by commas.
        If theSign = 1 Then '明细
            If chejian = "" Then
                If companyname = "" Then
                    strsql = "select a.公司,(select top 1 " & IIf(g_CurrentCultureName = "zh-CN", "cDeptName", "isnull( [" & g_CurrentCultureName & "] ,cDeptName)") & " from dbZhiBan.dbo.sb_Department where cDeptCode=a.车间)  as 车间,a.料号,b.物品名称,b.当地语言名称,b.规格,b.型号," &
                  "(SELECT " & IIf(g_CurrentCultureName = "zh-CN", "dbZhiBan.dbo.费用名称表.费用名称", "isnull(dbZhiBan.dbo.费用名称表.[" & g_CurrentCultureName & "],dbZhiBan.dbo.费用名称表.费用名称)") & " as 费用名称 FROM dbZhiBan.dbo.费用名称表 WHERE 当前节点编号 = a.材料类型 and 费用类别编号='LB0010') as 材料用途,b.单位,b.库房,a.出库数量,a.金额," &
                  " (select cPerFeature2 from dbZhiBan.dbo.sb_Person where cPerFeature1=a.领用人) as 领用人 from HD_StoreServer.dbStore.dbo.出库表 a left join HD_StoreServer.dbStore.dbo.库存表 b on a.料号=b.料号 " &
                  " where a.出库日期 between '" & time1 & "' and '" & time2 & "' order by a.公司,a.车间"
                Else
                    strsql = "select a.公司,(select top 1 " & IIf(g_CurrentCultureName = "zh-CN", "cDeptName", "isnull([" & g_CurrentCultureName & "],cDeptName)") & " from dbZhiBan.dbo.sb_Department where cDeptCode=a.车间)  as 车间,a.料号,b.物品名称,b.当地语言名称,b.规格,b.型号," &
                   "(SELECT " & IIf(g_CurrentCultureName = "zh-CN", "dbZhiBan.dbo.费用名称表.费用名称", "isnull(dbZhiBan.dbo.费用名称表.[" & g_CurrentCultureName & "],dbZhiBan.dbo.费用名称表.费用名称)") & " as 费用名称 FROM dbZhiBan.dbo.费用名称表 WHERE 当前节点编号 = a.材料类型 and 费用类别编号='LB0010') as 材料用途,b.单位,b.库房,a.出库数量,a.金额," &
                   " (select cPerFeature2 from dbZhiBan.dbo.sb_Person where cPerFeature1=a.领用人) as 领用人 from HD_StoreServer.dbStore.dbo.出库表 a left join HD_StoreServer.dbStore.dbo.库存表 b on a.料号=b.料号 " &
                   " where a.公司=N'" & Replace(companyname, "'", "''") & "' and a.出库日期 between '" & time1 & "' and '" & time2 & "' order by a.公司,a.车间"
                End If
            Else
                If companyname = "" Then
                    ' Apostrophes are doubled first, then each comma becomes ',', so an input of
                    ' A,B yields IN('A','B') and the quotes added by the second Replace are not
                    ' doubled.
                    strsql = "select a.公司,(select top 1 " & IIf(g_CurrentCultureName = "zh-CN", "cDeptName", "isnull([" & g_CurrentCultureName & "],cDeptName)") & " from dbZhiBan.dbo.sb_Department where cDeptCode=a.车间)  as 车间 ,a.料号,b.物品名称,b.当地语言名称,b.规格,b.型号," &
                    "(SELECT " & IIf(g_CurrentCultureName = "zh-CN", "dbZhiBan.dbo.费用名称表.费用名称", "isnull(dbZhiBan.dbo.费用名称表.[" & g_CurrentCultureName & "],dbZhiBan.dbo.费用名称表.费用名称)") & " as 费用名称 FROM dbZhiBan.dbo.费用名称表 WHERE 当前节点编号 = a.材料类型 and 费用类别编号='LB0010') as 材料用途,b.单位,b.库房,a.出库数量,a.金额," &
                    " (select cPerFeature2 from dbZhiBan.dbo.sb_Person where cPerFeature1=a.领用人) as 领用人 from HD_StoreServer.dbStore.dbo.出库表 a left join HD_StoreServer.dbStore.dbo.库存表 b on a.料号=b.料号 " &
                    " where a.车间 in('" & Replace(chejian, "'", "''").Replace(",", "','") & "') and  a.出库日期 between '" & time1 & "' and '" & time2 & "' order by a.公司,a.车间"
                Else
                    strsql = "select a.公司,(select top 1 " & IIf(g_CurrentCultureName = "zh-CN", "cDeptName", "isnull([" & g_CurrentCultureName & "],cDeptName)") & " from dbZhiBan.dbo.sb_Department where cDeptCode=a.车间)  as 车间,a.料号,b.物品名称,b.当地语言名称,b.规格,b.型号," &
                  "(SELECT " & IIf(g_CurrentCultureName = "zh-CN", "dbZhiBan.dbo.费用名称表.费用名称", "isnull(dbZhiBan.dbo.费用名称表.[" & g_CurrentCultureName & "],dbZhiBan.dbo.费用名称表.费用名称)") & " as 费用名称 FROM dbZhiBan.dbo.费用名称表 WHERE 当前节点编号 = a.材料类型 and 费用类别编号='LB0010') as 材料用途,b.单位,b.库房,a.出库数量,a.金额," &
                  "(select cPerFeature2 from dbZhiBan.dbo.sb_Person where cPerFeature1=a.领用人) as 领用人 from HD_StoreServer.dbStore.dbo.出库表 a left join HD_StoreServer.dbStore.dbo.库存表 b on a.料号=b.料号 " &
                  " where a.公司=N'" & Replace(companyname, "'", "''") & "' and a.车间 in('" & Replace(chejian, "'", "''").Replace(",", "','") & "') and  a.出库日期 between '" & time1 & "' and '" & time2 & "' order by a.公司,a.车间"
                End If

            End If

            ' The detail result runs through g_Data with fully qualified table names, as in
            ' getInformation.
            Return g_Data.GetDataTable(strsql)
        ElseIf theSign = 2 Then '汇总
            ' The pivot for this family comes from gather1, which uses 材料用途 as its column headers.
            Return gather1(time1, time2, "", chejian, companyname)
        ElseIf theSign = 3 Then
            If companyname = "" Then
                ' Totals per store and usage category. The category is taken from the 出库表 line,
                ' not from the item master.
                strsql = "select b.库房, (SELECT " & IIf(g_CurrentCultureName = "zh-CN", "dbZhiBan.dbo.费用名称表.费用名称", "isnull(dbZhiBan.dbo.费用名称表.[" & g_CurrentCultureName & "],dbZhiBan.dbo.费用名称表.费用名称)") & " as 费用名称 FROM dbZhiBan.dbo.费用名称表 WHERE 当前节点编号 = a.材料类型 and 费用类别编号='LB0010') as 材料用途,sum(a.金额) as 出库总金额" &
                " from HD_StoreServer.dbStore.dbo.出库表 a left join HD_StoreServer.dbStore.dbo.库存表 b on a.料号=b.料号" &
                " where a.出库日期 between '" & time1 & "' and '" & time2 & "'" & " group by b.库房,a.材料类型 "
            Else
                strsql = "select a.公司,b.库房, (SELECT " & IIf(g_CurrentCultureName = "zh-CN", "dbZhiBan.dbo.费用名称表.费用名称", "isnull(dbZhiBan.dbo.费用名称表.[" & g_CurrentCultureName & "],dbZhiBan.dbo.费用名称表.费用名称)") & " as 费用名称 FROM dbZhiBan.dbo.费用名称表 WHERE 当前节点编号 = a.材料类型 and 费用类别编号='LB0010') as 材料用途,sum(a.金额) as 出库总金额" &
               " from HD_StoreServer.dbStore.dbo.出库表 a left join HD_StoreServer.dbStore.dbo.库存表 b on a.料号=b.料号" &
               " where a.公司=N'" & Replace(companyname, "'", "''") & "' and a.出库日期 between '" & time1 & "' and '" & time2 & "'" & " group by a.公司,b.库房,a.材料类型 "
            End If

            Return g_Data.GetDataTable(strsql)
        ElseIf theSign = 4 Then
            If chejian = "" Then
                If companyname = "" Then
                    strsql = "select a.公司,(select top 1 " & IIf(g_CurrentCultureName = "zh-CN", "cDeptName", "isnull([" & g_CurrentCultureName & "],cDeptName)") & " from dbZhiBan.dbo.sb_Department where cDeptCode=a.车间)  as 车间,a.料号,b.物品名称,b.当地语言名称,b.规格,b.型号," &
                    "(SELECT " & IIf(g_CurrentCultureName = "zh-CN", "dbZhiBan.dbo.费用名称表.费用名称", "isnull(dbZhiBan.dbo.费用名称表.[" & g_CurrentCultureName & "],dbZhiBan.dbo.费用名称表.费用名称)") & " as 费用名称 FROM dbZhiBan.dbo.费用名称表 WHERE 当前节点编号 = a.材料类型 and 费用类别编号='LB0010') as 材料用途,b.单位,b.库房,sum(a.出库数量) as 出库数量,sum(a.金额) as 金额" &
                    " from HD_StoreServer.dbStore.dbo.出库表 a left join HD_StoreServer.dbStore.dbo.库存表 b on a.料号=b.料号 " &
                    " where a.出库日期 between '" & time1 & "' and '" & time2 & "'" &
                    " group by a.公司,a.车间,a.料号,b.物品名称,b.当地语言名称,b.规格,b.型号,a.材料类型,b.单位,b.库房 order by a.公司,a.车间"
                Else
                    strsql = "select a.公司,(select top 1 " & IIf(g_CurrentCultureName = "zh-CN", "cDeptName", "isnull([" & g_CurrentCultureName & "],cDeptName)") & " from dbZhiBan.dbo.sb_Department where cDeptCode=a.车间)  as 车间,a.料号,b.物品名称,b.当地语言名称,b.规格,b.型号," &
                   "(SELECT " & IIf(g_CurrentCultureName = "zh-CN", "dbZhiBan.dbo.费用名称表.费用名称", "isnull(dbZhiBan.dbo.费用名称表.[" & g_CurrentCultureName & "],dbZhiBan.dbo.费用名称表.费用名称)") & " as 费用名称 FROM dbZhiBan.dbo.费用名称表 WHERE 当前节点编号 = a.材料类型 and 费用类别编号='LB0010') as 材料用途,b.单位,b.库房,sum(a.出库数量) as 出库数量,sum(a.金额) as 金额" &
                   " from HD_StoreServer.dbStore.dbo.出库表 a left join HD_StoreServer.dbStore.dbo.库存表 b on a.料号=b.料号 " &
                   " where a.公司=N'" & Replace(companyname, "'", "''") & "' and a.出库日期 between '" & time1 & "' and '" & time2 & "'" &
                   " group by a.公司,a.车间,a.料号,b.物品名称,b.当地语言名称,b.规格,b.型号,a.材料类型,b.单位,b.库房 order by a.公司,a.车间"
                End If
            Else
                If companyname = "" Then
                    strsql = "select a.公司,(select top 1 " & IIf(g_CurrentCultureName = "zh-CN", "cDeptName", "isnull([" & g_CurrentCultureName & "],cDeptName)") & " from dbZhiBan.dbo.sb_Department where cDeptCode=a.车间)  as 车间,a.料号,b.物品名称,b.当地语言名称,b.规格,b.型号," &
                  "(SELECT " & IIf(g_CurrentCultureName = "zh-CN", "dbZhiBan.dbo.费用名称表.费用名称", "isnull(dbZhiBan.dbo.费用名称表.[" & g_CurrentCultureName & "],dbZhiBan.dbo.费用名称表.费用名称)") & " as 费用名称 FROM dbZhiBan.dbo.费用名称表 WHERE 当前节点编号 = a.材料类型 and 费用类别编号='LB0010') as 材料用途,b.单位,b.库房,sum(a.出库数量) as 出库数量,sum(a.金额) as 金额" &
                      " from HD_StoreServer.dbStore.dbo.出库表 a left join HD_StoreServer.dbStore.dbo.库存表 b on a.料号=b.料号 " &
                      " where a.出库日期 between '" & time1 & "' and '" & time2 & "' and a.车间 in('" & Replace(chejian, "'", "''").Replace(",", "','") & "')" &
                      " group by a.公司,a.车间,a.料号,b.物品名称,b.当地语言名称,b.规格,b.型号,a.材料类型,b.单位,b.库房 order by a.公司,a.车间"
                Else
                    strsql = "select a.公司,(select top 1 " & IIf(g_CurrentCultureName = "zh-CN", "cDeptName", "isnull([" & g_CurrentCultureName & "],cDeptName)") & " from dbZhiBan.dbo.sb_Department where cDeptCode=a.车间)  as 车间,a.料号,b.物品名称,b.当地语言名称,b.规格,b.型号," &
                 "(SELECT " & IIf(g_CurrentCultureName = "zh-CN", "dbZhiBan.dbo.费用名称表.费用名称", "isnull(dbZhiBan.dbo.费用名称表.[" & g_CurrentCultureName & "],dbZhiBan.dbo.费用名称表.费用名称)") & " as 费用名称 FROM dbZhiBan.dbo.费用名称表 WHERE 当前节点编号 = a.材料类型 and 费用类别编号='LB0010') as 材料用途,b.单位,b.库房,sum(a.出库数量) as 出库数量,sum(a.金额) as 金额" &
                  " from HD_StoreServer.dbStore.dbo.出库表 a left join HD_StoreServer.dbStore.dbo.库存表 b on a.料号=b.料号 " &
                  " where a.公司=N'" & Replace(companyname, "'", "''") & "' and a.出库日期 between '" & time1 & "' and '" & time2 & "' and a.车间 in('" & Replace(chejian, "'", "''").Replace(",", "','") & "')" &
                  " group by a.公司,a.车间,a.料号,b.物品名称,b.当地语言名称,b.规格,b.型号,a.材料类型,b.单位,b.库房 order by a.公司,a.车间"
                End If
            End If

            Return g_Data.GetDataTable(strsql)
        ElseIf theSign = 5 Then '结算时的库存信息
            ' Unlike sign 5 in getInformation, this lookup puts no 费用类别编号 condition on 费用名称表.
            strsql = "select 料号,物品名称,当地语言名称,(SELECT " & IIf(g_CurrentCultureName = "zh-CN", "dbZhiBan.dbo.费用名称表.费用名称", "isnull(dbZhiBan.dbo.费用名称表.[" & g_CurrentCultureName & "],dbZhiBan.dbo.费用名称表.费用名称)") & " as 费用名称 FROM dbZhiBan.dbo.费用名称表 WHERE 当前节点编号 = 材料类型) as 材料类型,单位,实物数量,账面数量,总额,平均单价,库房 from HD_StoreServer.dbStore.dbo.库存表"
            Return g_Data.GetDataTable(strsql)
        ElseIf theSign = 6 Then '统计某库房所有类料号的数量和金额
            strsql = "select (SELECT " & IIf(g_CurrentCultureName = "zh-CN", "dbZhiBan.dbo.费用名称表.费用名称", "isnull(dbZhiBan.dbo.费用名称表.[" & g_CurrentCultureName & "],dbZhiBan.dbo.费用名称表.费用名称)") & " as 费用名称 FROM dbZhiBan.dbo.费用名称表 WHERE 当前节点编号 = 材料类型) as 材料类型,库房,sum(总额) as 总额 from HD_StoreServer.dbStore.dbo.库存表 group by 材料类型,库房"
            Return g_Data.GetDataTable(strsql)
        ElseIf theSign = 7 Then
            ' Sign 7 returns the store and material-type totals of getInformation's sign 3, but
            ' runs them through g_Data.
            If companyname = "" Then
                strsql = "select b.库房, (SELECT " & IIf(g_CurrentCultureName = "zh-CN", "dbZhiBan.dbo.费用名称表.费用名称", "isnull(dbZhiBan.dbo.费用名称表.[" & g_CurrentCultureName & "],dbZhiBan.dbo.费用名称表.费用名称)") & " as 费用名称 FROM dbZhiBan.dbo.费用名称表 WHERE 当前节点编号 = b.材料类型 and 费用类别编号='LB0005') as 材料类型,sum(a.金额) as 出库总金额" &
                " from HD_StoreServer.dbStore.dbo.出库表 a left join HD_StoreServer.dbStore.dbo.库存表 b on a.料号=b.料号" &
                " where a.出库日期 between '" & time1 & "' and '" & time2 & "'" & " group by b.库房,b.材料类型 "
            Else
                strsql = "select a.公司,b.库房, (SELECT " & IIf(g_CurrentCultureName = "zh-CN", "dbZhiBan.dbo.费用名称表.费用名称", "isnull(dbZhiBan.dbo.费用名称表.[" & g_CurrentCultureName & "],dbZhiBan.dbo.费用名称表.费用名称)") & " as 费用名称 FROM dbZhiBan.dbo.费用名称表 WHERE 当前节点编号 = b.材料类型 and 费用类别编号='LB0005') as 材料类型,sum(a.金额) as 出库总金额" &
               " from HD_StoreServer.dbStore.dbo.出库表 a left join HD_StoreServer.dbStore.dbo.库存表 b on a.料号=b.料号" &
               " where a.公司=N'" & Replace(companyname, "'", "''") & "' and a.出库日期 between '" & time1 & "' and '" & time2 & "'" & " group by a.公司,b.库房,b.材料类型 "
            End If

            Return g_Data.GetDataTable(strsql)
        End If
    End Function

    ''' <summary>
    ''' Same pivot as gather, keyed on 材料用途 from 出库表.材料类型, with chejian accepted as a comma list.
    ''' </summary>
    Public Function gather1(ByVal startDate As DateTime,
                            ByVal endDate As DateTime,
                            Optional ByVal theStore$ = "",
                            Optional ByVal chejian$ = "",
                            Optional ByVal companyname$ = "") As DataTable

        ' The eight filter combinations mirror gather. The comma-list expansion is applied
        ' wherever chejian is present.
        If theStore = "" Then
            If chejian = "" Then
                If companyname = "" Then
                    strsql = "select a.公司,(select top 1 " & IIf(g_CurrentCultureName = "zh-CN", "cDeptName", "isnull([" & g_CurrentCultureName & "],cDeptName)") & " from dbZhiBan.dbo.sb_Department where cDeptCode=a.车间)  as 车间,(SELECT " & IIf(g_CurrentCultureName = "zh-CN", "dbZhiBan.dbo.费用名称表.费用名称", "isnull(dbZhiBan.dbo.费用名称表.[" & g_CurrentCultureName & "],dbZhiBan.dbo.费用名称表.费用名称)") & " as 费用名称 FROM dbZhiBan.dbo.费用名称表 WHERE 当前节点编号 = a.材料类型 and 费用类别编号='LB0010') as 材料用途,sum(金额) as 金额 from HD_StoreServer.dbStore.dbo.出库表 a left join HD_StoreServer.dbStore.dbo.库存表 b on a.料号=b.料号" &
                      " where a.出库日期 between '" & startDate & "' and '" & endDate & "' group by a.公司,a.车间,a.材料类型"
                Else
                    strsql = "select a.公司,(select top 1 " & IIf(g_CurrentCultureName = "zh-CN", "cDeptName", "isnull([" & g_CurrentCultureName & "],cDeptName)") & " from dbZhiBan.dbo.sb_Department where cDeptCode=a.车间)  as 车间,(SELECT " & IIf(g_CurrentCultureName = "zh-CN", "dbZhiBan.dbo.费用名称表.费用名称", "isnull(dbZhiBan.dbo.费用名称表.[" & g_CurrentCultureName & "],dbZhiBan.dbo.费用名称表.费用名称)") & " as 费用名称 FROM dbZhiBan.dbo.费用名称表 WHERE 当前节点编号 = a.材料类型 and 费用类别编号='LB0010') as 材料用途,sum(金额) as 金额 from HD_StoreServer.dbStore.dbo.出库表 a left join HD_StoreServer.dbStore.dbo.库存表 b on a.料号=b.料号" &
                    " where a.公司='" & Replace(companyname, "'", "''") & "' and a.出库日期 between '" & startDate & "' and '" & endDate & "' group by a.公司,a.车间,a.材料类型"
                End If
            Else
                If companyname = "" Then
                    strsql = "select a.公司,(select top 1 " & IIf(g_CurrentCultureName = "zh-CN", "cDeptName", "isnull([" & g_CurrentCultureName & "],cDeptName)") & " from dbZhiBan.dbo.sb_Department where cDeptCode=a.车间)  as 车间,(SELECT " & IIf(g_CurrentCultureName = "zh-CN", "dbZhiBan.dbo.费用名称表.费用名称", "isnull(dbZhiBan.dbo.费用名称表.[" & g_CurrentCultureName & "],dbZhiBan.dbo.费用名称表.费用名称)") & " as 费用名称 FROM dbZhiBan.dbo.费用名称表 WHERE 当前节点编号 = a.材料类型 and 费用类别编号='LB0010') as 材料用途,sum(金额) as 金额 from HD_StoreServer.dbStore.dbo.出库表 a left join HD_StoreServer.dbStore.dbo.库存表 b on a.料号=b.料号" &
                    " where a.车间 in('" & Replace(chejian, "'", "''").Replace(",", "','") & "') and a.出库日期 between '" & startDate & "' and '" & endDate & "' group by a.公司,a.车间,a.材料类型"
                Else
                    strsql = "select a.公司,(select top 1 " & IIf(g_CurrentCultureName = "zh-CN", "cDeptName", "isnull([" & g_CurrentCultureName & "],cDeptName)") & " from dbZhiBan.dbo.sb_Department where cDeptCode=a.车间)  as 车间,(SELECT " & IIf(g_CurrentCultureName = "zh-CN", "dbZhiBan.dbo.费用名称表.费用名称", "isnull(dbZhiBan.dbo.费用名称表.[" & g_CurrentCultureName & "],dbZhiBan.dbo.费用名称表.费用名称)") & " as 费用名称 FROM dbZhiBan.dbo.费用名称表 WHERE 当前节点编号 = a.材料类型 and 费用类别编号='LB0010') as 材料用途,sum(金额) as 金额 from HD_StoreServer.dbStore.dbo.出库表 a left join HD_StoreServer.dbStore.dbo.库存表 b on a.料号=b.料号" &
                   " where a.公司='" & Replace(companyname, "'", "''") & "' and a.车间 in('" & Replace(chejian, "'", "''").Replace(",", "','") & "') and a.出库日期 between '" & startDate & "' and '" & endDate & "' group by a.公司,a.车间,a.材料类型"
                End If
            End If
        Else
            If chejian = "" Then
                If companyname = "" Then
                    strsql = "select a.公司,(select top 1 " & IIf(g_CurrentCultureName = "zh-CN", "cDeptName", "isnull([" & g_CurrentCultureName & "],cDeptName)") & " from dbZhiBan.dbo.sb_Department where cDeptCode=a.车间)  as 车间,(SELECT " & IIf(g_CurrentCultureName = "zh-CN", "dbZhiBan.dbo.费用名称表.费用名称", "isnull(dbZhiBan.dbo.费用名称表.[" & g_CurrentCultureName & "],dbZhiBan.dbo.费用名称表.费用名称)") & " as 费用名称 FROM dbZhiBan.dbo.费用名称表 WHERE 当前节点编号 = a.材料类型 and 费用类别编号='LB0010') as 材料用途,sum(金额) as 金额 from HD_StoreServer.dbStore.dbo.出库表 a left join HD_StoreServer.dbStore.dbo.库存表 b on a.料号=b.料号" &
                    "  where  a.出库日期 between '" & startDate & "' and '" & endDate & "' and  b.库房='" & Replace(theStore, "'", "''") & "'group by a.公司,a.车间,a.材料类型"
                Else
                    strsql = "select a.公司,(select top 1 " & IIf(g_CurrentCultureName = "zh-CN", "cDeptName", "isnull([" & g_CurrentCultureName & "],cDeptName)") & " from dbZhiBan.dbo.sb_Department where cDeptCode=a.车间)  as 车间,(SELECT " & IIf(g_CurrentCultureName = "zh-CN", "dbZhiBan.dbo.费用名称表.费用名称", "isnull(dbZhiBan.dbo.费用名称表.[" & g_CurrentCultureName & "],dbZhiBan.dbo.费用名称表.费用名称)") & " as 费用名称 FROM dbZhiBan.dbo.费用名称表 WHERE 当前节点编号 = a.材料类型 and 费用类别编号='LB0010') as 材料用途,sum(金额) as 金额 from HD_StoreServer.dbStore.dbo.出库表 a left join HD_StoreServer.dbStore.dbo.库存表 b on a.料号=b.料号" &
                    "  where  a.公司='" & Replace(companyname, "'", "''") & "' and a.出库日期 between '" & startDate & "' and '" & endDate & "' and  b.库房='" & Replace(theStore, "'", "''") & "'group by a.公司,a.车间,a.材料类型"
                End If
            Else
                If companyname = "" Then
                    strsql = "select a.公司,(select top 1 " & IIf(g_CurrentCultureName = "zh-CN", "cDeptName", "isnull([" & g_CurrentCultureName & "],cDeptName)") & " from dbZhiBan.dbo.sb_Department where cDeptCode=a.车间)  as 车间,(SELECT " & IIf(g_CurrentCultureName = "zh-CN", "dbZhiBan.dbo.费用名称表.费用名称", "isnull(dbZhiBan.dbo.费用名称表.[" & g_CurrentCultureName & "],dbZhiBan.dbo.费用名称表.费用名称)") & " as 费用名称 FROM dbZhiBan.dbo.费用名称表 WHERE 当前节点编号 = a.材料类型 and 费用类别编号='LB0010') as 材料用途,sum(金额) as 金额 from HD_StoreServer.dbStore.dbo.出库表 a left join HD_StoreServer.dbStore.dbo.库存表 b on a.料号=b.料号" &
                    "  where  a.车间 in('" & Replace(chejian, "'", "''").Replace(",", "','") & "') and a.出库日期 between '" & startDate & "' and '" & endDate & "' and  b.库房='" & Replace(theStore, "'", "''") & "'group by a.公司,a.车间,a.材料类型"
                Else
                    strsql = "select a.公司,(select top 1 " & IIf(g_CurrentCultureName = "zh-CN", "cDeptName", "isnull([" & g_CurrentCultureName & "],cDeptName)") & " from dbZhiBan.dbo.sb_Department where cDeptCode=a.车间)  as 车间,(SELECT " & IIf(g_CurrentCultureName = "zh-CN", "dbZhiBan.dbo.费用名称表.费用名称", "isnull(dbZhiBan.dbo.费用名称表.[" & g_CurrentCultureName & "],dbZhiBan.dbo.费用名称表.费用名称)") & " as 费用名称 FROM dbZhiBan.dbo.费用名称表 WHERE 当前节点编号 = a.材料类型 and 费用类别编号='LB0010') as 材料用途,sum(金额) as 金额 from HD_StoreServer.dbStore.dbo.出库表 a left join HD_StoreServer.dbStore.dbo.库存表 b on a.料号=b.料号" &
                   "  where  a.公司='" & Replace(companyname, "'", "''") & "' and a.车间 in('" & Replace(chejian, "'", "''").Replace(",", "','") & "') and a.出库日期 between '" & startDate & "' and '" & endDate & "' and  b.库房='" & Replace(theStore, "'", "''") & "'group by a.公司,a.车间,a.材料类型"
                End If
            End If
        End If

        ' As in gather, the query runs before the company check, and an empty companyname discards
        ' the result.
        Dim dt As DataTable = g_Data.GetDataTable(strsql)
        Dim newdt As DataTable = New DataTable
        newdt.Columns.Add("公司")
        newdt.Columns.Add("车间")
        newdt.Columns.Add("其它")
        Dim newdr As DataRow
        If companyname = "" Then
            Return Nothing
        Else
            Dim dr As DataRow
            For srcIdx As Integer = 0 To dt.Rows.Count - 1
                dr = dt.Rows(srcIdx)
                ' Blank 材料用途 values get no column and are credited to 其它.
                If GetTxt(dr("材料用途")) <> "" Then
                    If Not newdt.Columns.Contains(GetTxt(dr("材料用途"))) Then
                        newdt.Columns.Add(GetTxt(dr("材料用途")))
                    End If
                End If

                Dim matchIdx As Integer
                ' Workshop rows are matched by displayed name. Named-usage cells are assigned, and
                ' 其它 accumulates.
                For matchIdx = 0 To newdt.Rows.Count - 1
                    If GetTxt(newdt.Rows(matchIdx)("车间")) = GetTxt(dr("车间")) Then
                        If GetTxt(dr("材料用途")) = "" Then
                            newdt.Rows(matchIdx)("其它") = GetNum(newdt.Rows(matchIdx)("其它")) + GetNum(dr("金额"))
                        Else
                            newdt.Rows(matchIdx)(GetTxt(dr("材料用途"))) = GetNum(dr("金额"))
                        End If
                        Exit For
                    End If
                Next


                ' matchIdx equal to Rows.Count after the loop means no existing row matched, so a
                ' new workshop row is created.
                If matchIdx > newdt.Rows.Count - 1 Then
                    newdr = newdt.NewRow
                    newdr("车间") = GetTxt(dr("车间"))
                    If GetTxt(dr("材料用途")) <> "" Then
                        newdr(GetTxt(dr("材料用途"))) = GetNum(dr("金额"))
                    Else
                        newdr("其它") = GetNum(dr("金额"))
                    End If
                    newdt.Rows.Add(newdr)
                End If
            Next

            ' The row totals run from index 1 to the column before 车间汇总, as in gather.
            newdt.Columns.Add("车间汇总")
            Dim sum As Single
            For r As Integer = 0 To newdt.Rows.Count - 1
                sum = 0
                For colIdx As Integer = 1 To newdt.Columns.Count - 2
                    sum = sum + GetNum(newdt.Rows(r)(colIdx))
                Next
                newdt.Rows(r)("公司") = companyname
                newdt.Rows(r)("车间汇总") = sum
            Next

            ' The 合计 row is added first, and the inner loop stops before it; afterwards rowIdx
            ' points at it to store each column total.
            newdr = newdt.NewRow
            newdr("车间") = "合计"
            newdt.Rows.Add(newdr)
            Dim rowIdx As Integer
            For colIdx As Integer = 2 To newdt.Columns.Count - 1
                sum = 0
                For rowIdx = 0 To newdt.Rows.Count - 2
                    sum = sum + GetNum(newdt.Rows(rowIdx)(colIdx))
                Next
                newdt.Rows(rowIdx)(colIdx) = sum
            Next

            Return newdt
        End If
    End Function
#End Region
#Region "删除"
    ''''' <summary>
    ''''' 删除一个时期的结算
    ''''' </summary>
    ''''' <returns>返回删除是否成功</returns>
    ''''' <remarks></remarks>
    Public Function deleteRecord(ByVal cmd As SqlCommand, ByVal time As Date) As Boolean
        ' Deletes every snapshot row for that month. The Date is embedded the same way settle
        ' stamped it.
        strsql = "delete from 库存月份统计表 where 月份='" & time & "'"
        ' Returns the helper's result converted to Boolean.
        Return g_DataStore.ExecuteNonQuery(cmd, strsql)
    End Function

#End Region
#Region "统计"
    ''''' <summary>
    ''''' 统计仓库在一段时间内的金额
    ''''' </summary>
    ''''' <returns></returns>
    ''''' <remarks></remarks>
    Public Function getMoney(ByVal thehouse As String, ByVal thetype As String, ByVal time1 As Date, ByVal time2 As Date, ByVal theSign As Integer) As DataTable
        ' Reads receipts from 财务入库表. theSign 1 totals per item, 2 totals per store and material
        ' type, and 3 lists each receipt line.
        If theSign = 1 Then
            ' With thehouse empty, neither store nor type is filtered, even if thetype is given.
            ' Otherwise both become LIKE '%…%', and an empty thetype then matches any non-null
            ' type.
            If thehouse = "" Then
                strsql = "select a.料号,b.物品名称,b.规格,b.型号,(SELECT " & IIf(g_CurrentCultureName = "zh-CN", "dbZhiBan.dbo.费用名称表.费用名称", "isnull(dbZhiBan.dbo.费用名称表.[" & g_CurrentCultureName & "],dbZhiBan.dbo.费用名称表.费用名称)") & " as 费用名称 FROM dbZhiBan.dbo.费用名称表 WHERE 当前节点编号 = b.材料类型) as 材料类型,b.库房,sum(a.入库数量) as 入库总数量,sum(a.金额) as 入库总金额" &
                        " from HD_StoreServer.dbStore.dbo.财务入库表 a left join HD_StoreServer.dbStore.dbo.库存表 b on a.料号=b.料号" &
                        "  where a.入库日期 between '" & time1 & "' and '" & time2 & "'" &
                        " group by a.料号,b.物品名称,b.规格,b.型号,b.材料类型,b.库房"
            Else
                strsql = "select a.料号,b.物品名称,b.规格,b.型号,(SELECT " & IIf(g_CurrentCultureName = "zh-CN", "dbZhiBan.dbo.费用名称表.费用名称", "isnull(dbZhiBan.dbo.费用名称表.[" & g_CurrentCultureName & "],dbZhiBan.dbo.费用名称表.费用名称)") & " as 费用名称 FROM dbZhiBan.dbo.费用名称表 WHERE 当前节点编号 = b.材料类型) as 材料类型,b.库房,sum(a.入库数量) as 入库总数量,sum(a.金额) as 入库总金额" &
                       " from HD_StoreServer.dbStore.dbo.财务入库表 a left join HD_StoreServer.dbStore.dbo.库存表 b on a.料号=b.料号" &
                       "  where a.入库日期 between '" & time1 & "' and '" & time2 & "' and b.库房 like N'%" & Replace(thehouse, "'", "''") & "%' and b.材料类型 like '%" & Replace(thetype, "'", "''") & "%' group by a.料号,b.物品名称,b.规格,b.型号,b.材料类型,b.库房"
            End If
        ElseIf theSign = 2 Then
            If thehouse = "" Then
                ' Totals by store and type code, then translated, so codes sharing a name give
                ' separate rows.
                strsql = "select b.库房, (SELECT " & IIf(g_CurrentCultureName = "zh-CN", "dbZhiBan.dbo.费用名称表.费用名称", "isnull(dbZhiBan.dbo.费用名称表.[" & g_CurrentCultureName & "],dbZhiBan.dbo.费用名称表.费用名称)") & " as 费用名称 FROM dbZhiBan.dbo.费用名称表 WHERE 当前节点编号 = b.材料类型) as 材料类型,sum(a.金额) as 入库总金额 from HD_StoreServer.dbStore.dbo.财务入库表 a left join HD_StoreServer.dbStore.dbo.库存表 b on a.料号=b.料号" &
                        " where a.入库日期 between '" & time1 & "' and '" & time2 & "' group by b.库房,b.材料类型 "
            Else
                strsql = "select b.库房,(SELECT " & IIf(g_CurrentCultureName = "zh-CN", "dbZhiBan.dbo.费用名称表.费用名称", "isnull(dbZhiBan.dbo.费用名称表.[" & g_CurrentCultureName & "],dbZhiBan.dbo.费用名称表.费用名称)") & " as 费用名称 FROM dbZhiBan.dbo.费用名称表 WHERE 当前节点编号 = b.材料类型) as 材料类型,sum(a.金额) as 入库总金额 from HD_StoreServer.dbStore.dbo.财务入库表 a left join HD_StoreServer.dbStore.dbo.库存表 b on a.料号=b.料号 " &
                       " where a.入库日期 between '" & time1 & "' and '" & time2 & "'and b.库房 like N'%" & Replace(thehouse, "'", "''") & "%' and b.材料类型 like '%" & Replace(thetype, "'", "''") & "%' group by b.库房, b.材料类型 "
            End If
        ElseIf theSign = 3 Then '显示金额明细
            If thehouse = "" Then
                ' Receipt lines include invoice, receipt number, unit price and the finance and
                ' purchasing columns as stored.
                strsql = "select a.料号,b.物品名称,b.规格,b.型号,(SELECT " & IIf(g_CurrentCultureName = "zh-CN", "dbZhiBan.dbo.费用名称表.费用名称", "isnull(dbZhiBan.dbo.费用名称表.[" & g_CurrentCultureName & "],dbZhiBan.dbo.费用名称表.费用名称)") & " as 费用名称 FROM dbZhiBan.dbo.费用名称表 WHERE 当前节点编号 = b.材料类型) as 材料类型,b.库房,a.入库日期,a.发票编号,a.入库单号,a.入库数量,a.金额,a.单价,a.财会,a.采购,a.供应商,a.备注" &
                        " from HD_StoreServer.dbStore.dbo.财务入库表 a left join HD_StoreServer.dbStore.dbo.库存表 b on a.料号=b.料号" &
                        "  where a.入库日期 between '" & time1 & "' and '" & time2 & "'"
            Else
                strsql = "select a.料号,b.物品名称,b.规格,b.型号,(SELECT " & IIf(g_CurrentCultureName = "zh-CN", "dbZhiBan.dbo.费用名称表.费用名称", "isnull(dbZhiBan.dbo.费用名称表.[" & g_CurrentCultureName & "],dbZhiBan.dbo.费用名称表.费用名称)") & " as 费用名称 FROM dbZhiBan.dbo.费用名称表 WHERE 当前节点编号 = b.材料类型) as 材料类型,b.库房,a.入库日期,a.发票编号,a.入库单号,a.入库数量,a.金额,a.单价,a.财会,a.采购,a.供应商,a.备注" &
                       " from HD_StoreServer.dbStore.dbo.财务入库表 a left join HD_StoreServer.dbStore.dbo.库存表 b on a.料号=b.料号" &
                       "  where a.入库日期 between '" & time1 & "' and '" & time2 & "' and b.库房 like N'%" & Replace(thehouse, "'", "''") & "%' and b.材料类型 like '%" & Replace(thetype, "'", "''") & "%'"
            End If
        End If

        ' Runs through g_Data against the linked-server names.
        Return g_Data.GetDataTable(strsql)
    End Function

    ''' <summary>
    ''' Sign 1 gives the per-item receipt-versus-issue comparison and 2 the per-type-and-store
    ''' comparison. Any other value returns Nothing.
    ''' </summary>
    Public Function getBanMoney(ByVal thehouse As String, ByVal thetype As String, ByVal time1 As Date, ByVal time2 As Date, ByVal theSign As Integer) As DataTable
        If theSign = 1 Then
            Return getBanMon1(thehouse, thetype, time1, time2)
        ElseIf theSign = 2 Then
            Return getBanMon2(thehouse, thetype, time1, time2)
        End If
    End Function
    Private Function getBanMon1(ByVal thehouse As String, ByVal thetype As String, ByVal time1 As Date, ByVal time2 As Date) As DataTable
        ' Receipt totals per item. Here the store and type LIKE filters are always applied, so
        ' empty filters become '%%' and exclude null values.
        strsql = "select a.料号,b.物品名称,b.规格,b.型号,(SELECT " & IIf(g_CurrentCultureName = "zh-CN", "dbZhiBan.dbo.费用名称表.费用名称", "isnull(dbZhiBan.dbo.费用名称表.[" & g_CurrentCultureName & "],dbZhiBan.dbo.费用名称表.费用名称)") & " as 费用名称 FROM dbZhiBan.dbo.费用名称表 WHERE 当前节点编号 = b.材料类型) as 材料类型,b.库房,sum(a.入库数量) as 入库总数量,sum(a.金额) as 入库总金额" &
            " from HD_StoreServer.dbStore.dbo.财务入库表 a left join HD_StoreServer.dbStore.dbo.库存表 b on a.料号=b.料号" &
            " where a.入库日期 between '" & time1 & "' and '" & time2 & "' and b.库房 like N'%" & Replace(thehouse, "'", "''") & "%' and b.材料类型 like '%" & Replace(thetype, "'", "''") & "%'" &
            "group by a.料号,b.物品名称,b.规格,b.型号,b.材料类型,b.库房"
        Dim inTbl As DataTable = g_Data.GetDataTable(strsql)
        '查询库存中在一段时间出库的数量、金额等信息
        strsql = "select a.料号,b.物品名称,b.规格,b.型号,(SELECT " & IIf(g_CurrentCultureName = "zh-CN", "dbZhiBan.dbo.费用名称表.费用名称", "isnull(dbZhiBan.dbo.费用名称表.[" & g_CurrentCultureName & "],dbZhiBan.dbo.费用名称表.费用名称)") & " as 费用名称 FROM dbZhiBan.dbo.费用名称表 WHERE 当前节点编号 = b.材料类型) as 材料类型,b.库房,sum(a.出库数量) as 出库总数量,sum(a.金额) as 出库总金额" &
           " from HD_StoreServer.dbStore.dbo.出库表 a left join HD_StoreServer.dbStore.dbo.库存表 b on a.料号=b.料号" &
           " where a.出库日期 between '" & time1 & "' and '" & time2 & "' and b.库房 like N'%" & Replace(thehouse, "'", "''") & "%' and b.材料类型 like '%" & Replace(thetype, "'", "''") & "%' group by a.料号,b.物品名称,b.规格,b.型号,b.材料类型,b.库房"
        ' Issue totals per item for the same range and filters. They are merged into the receipt
        ' table below.
        Dim outTbl As DataTable = g_Data.GetDataTable(strsql)
        '用一个实际用到的库存数据表格来填充 ，另加一列“数量差值”和“金额差值”
        inTbl.Columns.Add("出库总数量", System.Type.GetType("System.Single"))
        ' Four Single columns are added so that the receipt table becomes the combined result.
        ' Receipt rows that never match an issue keep these cells null.
        inTbl.Columns.Add("出库总金额", System.Type.GetType("System.Single"))
        inTbl.Columns.Add("数量差值", System.Type.GetType("System.Single"))
        inTbl.Columns.Add("金额差值", System.Type.GetType("System.Single"))

        Dim i As Integer
        Dim j As Integer
        Dim newRow As DataRow
        Dim outRow As DataRow
        Dim inRow As DataRow
        ' First pass: each received item looks up its issue totals by 料号 and fills the issue
        ' columns and differences. Example: received 10 worth 100 and issued 4 worth 45 gives 数量差值
        ' 6 and 金额差值 55.
        For i = 0 To inTbl.Rows.Count - 1
            inRow = inTbl.Rows(i)
            For j = 0 To outTbl.Rows.Count - 1
                outRow = outTbl.Rows(j)
                If outRow("料号") = inRow("料号") Then
                    inRow("出库总数量") = GetNum(outRow("出库总数量"))
                    inRow("出库总金额") = GetNum(outRow("出库总金额"))
                    inRow("数量差值") = GetNum(inRow("入库总数量")) - GetNum(outRow("出库总数量"))
                    inRow("金额差值") = GetNum(inRow("入库总金额")) - GetNum(outRow("出库总金额"))
                    Exit For
                End If
            Next
        Next

        '假设某种物品在时间段内只有出没有入，那么也将其记录添加到库存上
        For i = 0 To outTbl.Rows.Count - 1
            ' Second pass: adds items that were issued but never received in the range.
            outRow = outTbl.Rows(i)
            For j = 0 To inTbl.Rows.Count - 1
                inRow = inTbl.Rows(j)
                If inRow("料号") = outRow("料号") Then
                    Exit For
                End If
            Next
            ' j reaching Rows.Count means no receipt row matched. Example: issued 3 worth 30 with
            ' no receipt gives a row with zero receipts, 数量差值 -3 and 金额差值 -30.
            If j > inTbl.Rows.Count - 1 Then
                newRow = inTbl.NewRow
                newRow("料号") = GetTxt(outRow("料号"))
                newRow("物品名称") = GetTxt(outRow("物品名称"))
                newRow("规格") = GetTxt(outRow("规格"))
                newRow("型号") = GetTxt(outRow("型号"))
                newRow("材料类型") = GetTxt(outRow("材料类型"))
                newRow("入库总数量") = 0
                newRow("入库总金额") = 0
                newRow("出库总数量") = GetNum(outRow("出库总数量"))
                newRow("出库总金额") = GetNum(outRow("出库总金额"))
                newRow("数量差值") = GetNum(newRow("入库总数量")) - GetNum(newRow("出库总数量"))
                newRow("金额差值") = GetNum(newRow("入库总金额")) - GetNum(newRow("出库总金额"))
                inTbl.Rows.Add(newRow)
            End If
        Next

        ' The result holds one row per item seen on either side, with receipt rows first and
        ' issue-only rows after them.
        Return inTbl
    End Function
    ''' <summary>
    ''' The same comparison as getBanMon1, grouped by material type and store. It runs through
    ''' g_DataStore with unqualified table names.
    ''' </summary>
    Private Function getBanMon2(ByVal thehouse As String, ByVal thetype As String, ByVal time1 As Date, ByVal time2 As Date) As DataTable
        ' 时段数量、金额总计
        strsql = "select b.材料类型,b.库房,sum(a.入库数量) as 入库总数量,sum(a.金额) as 入库总金额 from 财务入库表 a left join 库存表  b on a.料号=b.料号" &
        " where a.入库日期 between '" & time1 & "' and '" & time2 & "' and b.库房 like N'%" & Replace(thehouse, "'", "''") & "%' and b.材料类型 like '%" & Replace(thetype, "'", "''") &
        "%' group by b.材料类型,b.库房"
        '查询库存中在一段时间入库的数量、金额等信息
        Dim inTbl As DataTable = g_DataStore.GetDataTable(strsql)
        '查询库存中在一段时间出库的数量、金额等信息
        strsql = "select b.材料类型,b.库房,sum(出库数量) as 出库总数量,sum(金额) as 出库总金额 from 出库表 a left join 库存表 b on a.料号=b.料号" &
       " where a.出库日期 between '" & time1 & "' and '" & time2 & "' and b.库房 like N'%" & Replace(thehouse, "'", "''") & "%' and b.材料类型 like '%" & Replace(thetype, "'", "''") & "%' group by b.材料类型,b.库房"
        ' Issue totals per type and store for the same range and LIKE filters.
        Dim outTbl As DataTable = g_DataStore.GetDataTable(strsql)
        '用一个实际用到的库存数据表格来填充 ，另加一列“数量差值”和“金额差值”
        inTbl.Columns.Add("出库总数量", System.Type.GetType("System.Single"))
        ' The same four Single columns as in getBanMon1 are added to the receipt table.
        inTbl.Columns.Add("出库总金额", System.Type.GetType("System.Single"))
        inTbl.Columns.Add("数量差值", System.Type.GetType("System.Single"))
        inTbl.Columns.Add("金额差值", System.Type.GetType("System.Single"))

        Dim i As Integer
        Dim j As Integer
        Dim newRow As DataRow
        Dim outRow As DataRow
        Dim inRow As DataRow
        ' First pass: rows are matched when both material type and store are equal. Values are
        ' copied as raw objects, without GetNum.
        For i = 0 To inTbl.Rows.Count - 1
            inRow = inTbl.Rows(i)
            For j = 0 To outTbl.Rows.Count - 1
                outRow = outTbl.Rows(j)
                If outRow("材料类型") = inRow("材料类型") And outRow("库房") = inRow("库房") Then
                    inRow("出库总数量") = outRow("出库总数量")
                    inRow("出库总金额") = outRow("出库总金额")
                    ' The subtraction runs on Object values through late binding, whereas
                    ' getBanMon1 converts each operand with GetNum first.
                    inRow("数量差值") = inRow("入库总数量") - outRow("出库总数量")
                    inRow("金额差值") = inRow("入库总金额") - outRow("出库总金额")
                    Exit For
                End If
            Next
        Next

        '假设某种物品在时间段内只有出没有入，那么也将其记录添加到库存上
        For i = 0 To outTbl.Rows.Count - 1
            ' Second pass: type-and-store groups that have issues but no receipts are appended.
            outRow = outTbl.Rows(i)
            For j = 0 To inTbl.Rows.Count - 1
                inRow = inTbl.Rows(j)
                If inRow("材料类型") = outRow("材料类型") And inRow("库房") = outRow("库房") Then
                    Exit For
                End If
            Next
            ' j equal to Rows.Count means the group had no receipt row. Its receipts are 0, so
            ' each difference is the negated issue total.
            If j > inTbl.Rows.Count - 1 Then
                newRow = inTbl.NewRow
                newRow("材料类型") = outRow("材料类型")
                newRow("库房") = outRow("库房")
                newRow("入库总数量") = 0
                newRow("入库总金额") = 0
                newRow("出库总数量") = outRow("出库总数量")
                newRow("出库总金额") = outRow("出库总金额")
                newRow("数量差值") = newRow("入库总数量") - newRow("出库总数量")
                newRow("金额差值") = newRow("入库总金额") - newRow("出库总金额")
                inTbl.Rows.Add(newRow)
            End If
        Next

        ' Returns the combined table. Receipt groups come first, then issue-only groups.
        Return inTbl
    End Function
#End Region
End Class
