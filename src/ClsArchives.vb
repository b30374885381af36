Imports TELLEVAN.DataBase

Public Class ClsArchives
	''' <summary>
	''' strSql, strsql2 and dt hold only the statement and result of the current call. Each public
	''' method sets strSql before it uses it.
	''' </summary>
	Dim strSql As String
	Dim strsql2 As String
	Dim dt As DataTable

	Public Sub New()

	End Sub

	''' <summary>
	''' Returns the 100 newest live rows (State 0 or null) of one of four archive tables. Customer
	''' and person ids are replaced by display names through left joins. 档案_档案袋 is sorted by 入档时间
	''' and the other three tables by 存档时间.
	''' </summary>
	Public Function ListDangAn(TName As String) As DataTable

		If TName = "档案_档案袋" Then
			' Every join casts both sides to nvarchar(50), so rows match on their text form
			' whatever the column types are. A row with no matching customer or person still
			' appears, with a null name.
			strSql = "select top 100 a.id,a.版号,a.支数,a.品名,b.客户名称,a.入库时间,a.入档资料,a.入档时间,c.cPerFeature2 as 入档人,a.是否在档,a.存放位置 from " + TName +
" a left join dbo.[权限_客户管理表] b on cast(a.客户名称 as nvarchar(50))=cast(b.id as nvarchar(50)) " +
" left join dbo.[sb_Person] c on cast(a.入档人 as nvarchar(50))=cast(c.cPerFeature1 as nvarchar(50)) " +
" where (a.[State] =0 or a.[State] is null) order by 入档时间 desc"
		ElseIf TName = "档案_工作站" Then
			' 画稿人 and 存档人 both hold sb_Person keys, so sb_Person is joined twice, once as c and
			' once as d.
			strSql = "select top 100 a.id,a.版号,a.支数,a.品名,b.客户名称,a.入库时间,d.cPerFeature2 as 画稿人, a.硬盘编号,a.存档时间,c.cPerFeature2 as 存档人,a.备注 from " + TName +
" a left join dbo.[权限_客户管理表] b on cast(a.客户名称 as nvarchar(50))=cast(b.id as nvarchar(50)) left join dbo.[sb_Person] c on cast(a.存档人 as nvarchar(50))=cast(c.cPerFeature1  as nvarchar(50))" +
" left join dbo.[sb_Person] d on cast(a.画稿人 as nvarchar(50))=cast(d.cPerFeature1 as nvarchar(50)) where (a.[State] =0 or a.[State] is null) order by 存档时间 desc"
		ElseIf TName = "档案_烟版" Then
			' Only this table adds 色数 and 文件个数, the two extra columns that AddYb and UpdateYb
			' write.
			strSql = "select top 100 a.id,a.版号,a.支数,a.品名,b.客户名称,a.色数,a.文件个数,a.入库时间,d.cPerFeature2 as 画稿人, a.硬盘编号,a.存档时间,c.cPerFeature2 as 存档人,a.备注 from " + TName +
" a left join dbo.[权限_客户管理表] b on cast(a.客户名称 as nvarchar(50))=cast(b.id as nvarchar(50)) left join dbo.[sb_Person] c on cast(a.存档人 as nvarchar(50))=cast(c.cPerFeature1 as nvarchar(50)) " +
" left join dbo.[sb_Person] d on cast(a.画稿人 as nvarchar(50))=cast(d.cPerFeature1 as nvarchar(50))  " +
" where (a.[State] =0 or a.[State] is null) order by 存档时间 desc"
		ElseIf TName = "档案_画稿" Then
			strSql = "select top 100 a.id,a.版号,a.支数,a.品名,b.客户名称,a.入库时间,d.cPerFeature2 as 画稿人, a.硬盘编号,a.存档时间,c.cPerFeature2 as 存档人,a.备注 from " + TName +
" a left join dbo.[权限_客户管理表] b on cast(a.客户名称 as nvarchar(50))=cast(b.id  as nvarchar(50)) left join dbo.[sb_Person] c on cast(a.存档人 as nvarchar(50))=cast(c.cPerFeature1 as nvarchar(50)) " +
" left join dbo.[sb_Person] d on cast(a.画稿人 as nvarchar(50))=cast(d.cPerFeature1 as nvarchar(50))  " +
" where (a.[State] =0 or a.[State] is null) order by 存档时间 desc"
		End If

		dt = g_Data.GetDataTable(strSql)
		Return dt
	End Function

	''' <summary>
	''' 获取生产单信息
	''' </summary>
	Public Function ShowInfoByBh(bh As String) As DataTable
		' ClsCommon.getHistoryDBName picks the database for this 版号, and its name becomes the
		' prefix of the table. The same query therefore reads whichever database the 版号 belongs
		' to.
		Dim ZhanhaoDBName = ClsCommon.getHistoryDBName(bh)
		' Only live rows whose 版号 equals bh exactly are returned. SqlText doubles any quote in bh
		' so it stays inside the literal.
		strSql = "select * from " + ZhanhaoDBName + ".dbo.生产_产品资料主表 a where a.版号='" + SqlText(bh) + "' And (a.[State] =0 or a.[State] is null)"
		dt = g_Data.GetDataTable(strSql)
		Return dt
	End Function

	''' <summary>
	''' 获取档案信息
	''' </summary>
	Public Function ShowDangAnByBh(bh As String, TName As String) As DataTable
		Dim ZhanhaoDBName = ClsCommon.getHistoryDBName(bh)
		' Unlike ShowInfoByBh, this query has no State filter. Rows of any State with this 版号 come
		' back from TName in the database chosen for bh.
		strSql = "select * from " + ZhanhaoDBName + ".dbo." + TName + " where 版号='" + SqlText(bh) + "'"
		dt = g_Data.GetDataTable(strSql)
		Return dt
	End Function

	''' <summary>
	''' 按版号更新档案袋的入档信息
	''' </summary>
	Public Sub UpdateDad(struA As struArchives)
		' Every write here follows the same order: InitcomposeStr, then one SetTxtValue or
		' SetTxtValueN per column, then ComposetoStr with the verb, the table and the where text.
		' The where text matches on 版号, so every row with that 版号 is updated. 是否在档 and 存放位置 are
		' not set, so they keep their values.
		Call Tools.InitcomposeStr()

		Call Tools.SetTxtValue("版号", struA.bh)
		Call Tools.SetTxtValue("支数", struA.zhshu)
		Call Tools.SetTxtValue("品名", struA.pming)
		Call Tools.SetTxtValue("客户名称", struA.khmc)
		Call Tools.SetTxtValue("入库时间", struA.rksj)

		Call Tools.SetTxtValue("入档资料", struA.rdzl)
		Call Tools.SetTxtValue("入档时间", struA.rdsj)
		Call Tools.SetTxtValue("入档人", struA.rdren)

		strSql = Tools.ComposetoStr("update", "档案_档案袋", "版号='" + SqlText(struA.bh) + "'")

		g_Data.ExecuteNonQuery(strSql)
	End Sub

	''' <summary>
	''' 按版号更新画稿的存档信息
	''' </summary>
	Public Sub UpdateHg(struA As struArchives)
		Call Tools.InitcomposeStr()

		' 存档时间 and 存档人 take struA.rdsj and struA.rdren, the same fields that UpdateDad writes to
		' 入档时间 and 入档人.
		Call Tools.SetTxtValue("版号", struA.bh)
		Call Tools.SetTxtValue("支数", struA.zhshu)
		Call Tools.SetTxtValue("品名", struA.pming)
		Call Tools.SetTxtValue("客户名称", struA.khmc)

		Call Tools.SetTxtValue("画稿人", struA.hgren)
		Call Tools.SetTxtValue("硬盘编号", struA.ypbh)
		Call Tools.SetTxtValue("存档时间", struA.rdsj)
		Call Tools.SetTxtValue("存档人", struA.rdren)
		Call Tools.SetTxtValue("备注", struA.bz)

		strSql = Tools.ComposetoStr("update", "档案_画稿", "版号='" + SqlText(struA.bh) + "'")

		g_Data.ExecuteNonQuery(strSql)
	End Sub

	''' <summary>
	''' 按版号更新工作站的存档信息
	''' </summary>
	Public Sub UpdateGzz(struA As struArchives)
		' Sets the same columns as UpdateHg, but on 档案_工作站. All rows carrying this 版号 change.
		Call Tools.InitcomposeStr()

		Call Tools.SetTxtValue("版号", struA.bh)
		Call Tools.SetTxtValue("支数", struA.zhshu)
		Call Tools.SetTxtValue("品名", struA.pming)
		Call Tools.SetTxtValue("客户名称", struA.khmc)

		Call Tools.SetTxtValue("画稿人", struA.hgren)
		Call Tools.SetTxtValue("硬盘编号", struA.ypbh)
		Call Tools.SetTxtValue("存档时间", struA.rdsj)
		Call Tools.SetTxtValue("存档人", struA.rdren)
		Call Tools.SetTxtValue("备注", struA.bz)

		strSql = Tools.ComposetoStr("update", "档案_工作站", "版号='" + SqlText(struA.bh) + "'")

		g_Data.ExecuteNonQuery(strSql)
	End Sub

	''' <summary>
	''' 按版号更新烟版的存档信息
	''' </summary>
	Public Sub UpdateYb(struA As struArchives)
		' Sets the UpdateHg columns plus 色数 and 文件个数. These are the columns that ListDangAn and
		' QueryDangAn show for 档案_烟版.
		Call Tools.InitcomposeStr()

		Call Tools.SetTxtValue("版号", struA.bh)
		Call Tools.SetTxtValue("支数", struA.zhshu)
		Call Tools.SetTxtValue("品名", struA.pming)
		Call Tools.SetTxtValue("客户名称", struA.khmc)

		Call Tools.SetTxtValue("色数", struA.sshu)
		Call Tools.SetTxtValue("文件个数", struA.wjgs)
		Call Tools.SetTxtValue("画稿人", struA.hgren)
		Call Tools.SetTxtValue("硬盘编号", struA.ypbh)
		Call Tools.SetTxtValue("存档时间", struA.rdsj)
		Call Tools.SetTxtValue("存档人", struA.rdren)
		Call Tools.SetTxtValue("备注", struA.bz)

		strSql = Tools.ComposetoStr("update", "档案_烟版", "版号='" + SqlText(struA.bh) + "'")

		g_Data.ExecuteNonQuery(strSql)
	End Sub

	''' <summary>
	''' 添加档案袋信息
	''' </summary>
	Public Sub AddDad(struA As struArchives)
		' For 品名, 入档资料 and 存放位置 the insert uses SetTxtValueN, while UpdateDad uses SetTxtValue.
		' 是否在档 starts at 1. AddDiaoDang later sets it to 0 and HuanDiaoDang sets it back to 1.
		Call Tools.InitcomposeStr()

		Call Tools.SetTxtValue("版号", struA.bh)
		Call Tools.SetTxtValue("支数", struA.zhshu)
		Call Tools.SetTxtValueN("品名", struA.pming)
		Call Tools.SetTxtValue("客户名称", struA.khmc)
		Call Tools.SetTxtValue("入库时间", struA.rksj)

		Call Tools.SetTxtValueN("入档资料", struA.rdzl)
		Call Tools.SetTxtValue("入档时间", struA.rdsj)
		Call Tools.SetTxtValue("入档人", struA.rdren)
		Call Tools.SetTxtValue("是否在档", 1)
		Call Tools.SetTxtValueN("存放位置", struA.cfwz)

		' The where text is empty because an insert has no row condition.
		strSql = Tools.ComposetoStr("insert", "档案_档案袋", "")

		g_Data.ExecuteNonQuery(strSql)
	End Sub

	''' <summary>
	''' 添加档案画稿信息
	''' </summary>
	Public Sub AddHg(struA As struArchives)
		' 品名 and 备注 go through SetTxtValueN here, the same two columns that AddGzz and AddYb treat
		' this way.
		Call Tools.InitcomposeStr()

		Call Tools.SetTxtValue("版号", struA.bh)
		Call Tools.SetTxtValue("支数", struA.zhshu)
		Call Tools.SetTxtValueN("品名", struA.pming)
		Call Tools.SetTxtValue("客户名称", struA.khmc)

		Call Tools.SetTxtValue("画稿人", struA.hgren)
		Call Tools.SetTxtValue("硬盘编号", struA.ypbh)
		Call Tools.SetTxtValue("存档时间", struA.rdsj)
		Call Tools.SetTxtValue("存档人", struA.rdren)
		Call Tools.SetTxtValueN("备注", struA.bz)

		strSql = Tools.ComposetoStr("insert", "档案_画稿", "")

		g_Data.ExecuteNonQuery(strSql)
	End Sub

	''' <summary>
	''' 添加档案工作站信息
	''' </summary>
	Public Sub AddGzz(struA As struArchives)
		' Writes the AddHg columns into 档案_工作站. No check stops a second insert with a 版号 that
		' already exists, and UpdateGzz would then change every such row.
		Call Tools.InitcomposeStr()

		Call Tools.SetTxtValue("版号", struA.bh)
		Call Tools.SetTxtValue("支数", struA.zhshu)
		Call Tools.SetTxtValueN("品名", struA.pming)
		Call Tools.SetTxtValue("客户名称", struA.khmc)

		Call Tools.SetTxtValue("画稿人", struA.hgren)
		Call Tools.SetTxtValue("硬盘编号", struA.ypbh)
		Call Tools.SetTxtValue("存档时间", struA.rdsj)
		Call Tools.SetTxtValue("存档人", struA.rdren)
		Call Tools.SetTxtValueN("备注", struA.bz)

		strSql = Tools.ComposetoStr("insert", "档案_工作站", "")

		g_Data.ExecuteNonQuery(strSql)
	End Sub

	''' <summary>
	''' 添加档案烟版信息
	''' </summary>
	Public Sub AddYb(struA As struArchives)
		' Writes the AddHg columns plus 色数 and 文件个数 into 档案_烟版.
		Call Tools.InitcomposeStr()

		Call Tools.SetTxtValue("版号", struA.bh)
		Call Tools.SetTxtValue("支数", struA.zhshu)
		Call Tools.SetTxtValueN("品名", struA.pming)
		Call Tools.SetTxtValue("客户名称", struA.khmc)
		Call Tools.SetTxtValue("色数", struA.sshu)
		Call Tools.SetTxtValue("文件个数", struA.wjgs)
		Call Tools.SetTxtValue("画稿人", struA.hgren)
		Call Tools.SetTxtValue("硬盘编号", struA.ypbh)
		Call Tools.SetTxtValue("存档时间", struA.rdsj)
		Call Tools.SetTxtValue("存档人", struA.rdren)
		Call Tools.SetTxtValueN("备注", struA.bz)

		strSql = Tools.ComposetoStr("insert", "档案_烟版", "")

		g_Data.ExecuteNonQuery(strSql)
	End Sub

	''' <summary>
	''' 删除档案
	''' </summary>
	Public Sub DelDangAn(bh As String, TName As String)
		' Rows are removed outright instead of being marked through State. Every row of TName with
		' this 版号 goes. The table has no database prefix, so only the current database is
		' affected.
		strSql = "delete from " + TName + " where 版号='" + SqlText(bh) + "'"
		g_Data.ExecuteNonQuery(strSql)
	End Sub

	''' <summary>
	''' 按版号、品名、客户名称查询工作站、烟版或画稿档案（flag 为真时再按时间段筛选），最多100条
	''' </summary>
	Public Function QueryDangAn(flag As Boolean, strq As DateTime, edrq As DateTime, bh As String, pming As String, khmc As String, TName As String) As DataTable
		' The 客户名称 test is always added. With an empty khmc the pattern is '%%', which keeps only
		' rows whose 客户名称 is an id found in 权限_客户管理表. Example: bh "A1" with empty pming and khmc
		' gives a.版号 like '%A1%' and a.品名 like N'%%' and a.客户名称 in (select id … like N'%%').
		Dim tj As String = "where a.版号 like '%" + SqlText(bh) + "%' and a.品名 like  N'%" + SqlText(pming) + "%' and a.客户名称 in ( select id from 权限_客户管理表 where 客户名称 like  N'%" + SqlText(khmc) + "%') "

		' When flag is set, the range applies to 入档时间 for 档案_档案袋 and to 存档时间 otherwise. The dates
		' become text through VB's implicit Date-to-String conversion before being quoted, and
		' between includes both ends.
		If (flag) Then
			If TName = "档案_档案袋" Then
				tj = tj + " and a.入档时间 between '" + strq + "' and '" + edrq + "' "
			Else
				tj = tj + " and a.存档时间 between '" + strq + "' and '" + edrq + "' "
			End If
		End If

		' 档案_档案袋 and any table name not listed reach Return Nothing, so a caller can get Nothing
		' instead of a DataTable.
		If TName = "档案_档案袋" Then

		ElseIf TName = "档案_工作站" Then
			' Unlike ListDangAn, these joins compare the columns directly without casts, and the
			' result is sorted by 版号 instead of by time.
			strSql = "select top 100 a.id,a.版号,a.支数,a.品名,b.客户名称,a.入库时间,d.cPerFeature2 as 画稿人, a.硬盘编号,a.存档时间,c.cPerFeature2 as 存档人,a.备注 from " + TName +
" a left join dbo.[权限_客户管理表] b on a.客户名称=b.id left join dbo.[sb_Person] c on a.存档人=c.cPerFeature1  left join dbo.[sb_Person] d on a.画稿人=d.cPerFeature1 "
			strSql = strSql + " " + tj + " and  (a.[State] =0 or a.[State] is null)  order by a.版号 asc"

			dt = g_Data.GetDataTable(strSql)
			Return dt
		ElseIf TName = "档案_烟版" Then
			strSql = "select top 100 a.id,a.版号,a.支数,a.品名,b.客户名称,a.色数,a.文件个数,a.入库时间,d.cPerFeature2 as 画稿人, a.硬盘编号,a.存档时间,c.cPerFeature2 as 存档人,a.备注 from " + TName +
" a left join dbo.[权限_客户管理表] b on a.客户名称=b.id left join dbo.[sb_Person] c on a.存档人=c.cPerFeature1  left join dbo.[sb_Person] d on a.画稿人=d.cPerFeature1 "
			strSql = strSql + " " + tj + " and  (a.[State] =0 or a.[State] is null)  order by a.版号 asc"

			dt = g_Data.GetDataTable(strSql)
			Return dt
		ElseIf TName = "档案_画稿" Then
			strSql = "select top 100 a.id,a.版号,a.支数,a.品名,b.客户名称,a.入库时间,d.cPerFeature2 as 画稿人, a.硬盘编号,a.存档时间,c.cPerFeature2 as 存档人,a.备注 from " + TName +
" a left join dbo.[权限_客户管理表] b on a.客户名称=b.id left join dbo.[sb_Person] c on a.存档人=c.cPerFeature1  left join dbo.[sb_Person] d on a.画稿人=d.cPerFeature1 "
			strSql = strSql + " " + tj + " and  (a.[State] =0 or a.[State] is null)  order by a.版号 asc"

			dt = g_Data.GetDataTable(strSql)
			Return dt
		End If
		Return Nothing
	End Function

	''' <summary>
	''' 按版号、硬盘编号查询当前库和各历史库的工作站、烟版或画稿档案；客户名称不为空时再按客户名称筛选，flag 为真时再按时间段筛选
	''' </summary>
	Public Function QueryDangAn(flag As Boolean, strq As Date, edrq As Date, bh As String, pming As String, khmc As String, harddisk As String, TName As String) As DataTable
		Dim tj As String

		' The customer subquery is added only for a non-empty khmc. With an empty khmc, rows whose
		' customer id has no match are kept.
		If khmc <> "" Then
			tj = "where a.版号 like '%" + SqlText(bh) + "%' and a.客户名称 in ( select id from 权限_客户管理表 where 客户名称 like  N'%" + SqlText(khmc) + "%') and a.硬盘编号 like '%" + SqlText(harddisk) + "%'"
		Else
			tj = "where a.版号 like '%" + SqlText(bh) + "%' and a.硬盘编号 like '%" + SqlText(harddisk) + "%'"
		End If

		If (flag) Then
			If TName = "档案_档案袋" Then
				tj = tj + " and a.入档时间 between '" + strq + "' and '" + edrq + "' "
			Else
				tj = tj + " and a.存档时间 between '" + strq + "' and '" + edrq + "' "
			End If
		End If

		If TName = "档案_档案袋" Then

		ElseIf TName = "档案_工作站" Then
			Dim dtdbname As DataTable
			Dim n As Integer
			strSql = "select top 100 a.id,a.版号,a.支数,a.品名,b.客户名称,a.入库时间,d.cPerFeature2 as 画稿人, a.硬盘编号,a.存档时间,c.cPerFeature2 as 存档人,a.备注 from " + TName +
" a left join dbo.[权限_客户管理表] b on a.客户名称=b.id left join dbo.[sb_Person] c on a.存档人=c.cPerFeature1  left join dbo.[sb_Person] d on a.画稿人=d.cPerFeature1 "
			strSql = strSql + " " + tj + "  and  (a.[State] =0 or a.[State] is null) "
			' BKODD grouped by BDD07 yields one database name per row. For each name the loop
			' appends a union all select against that database's copy of TName with the same tj
			' text. One statement thus reads the current database and every listed one.
			dtdbname = g_Data.GetDataTable("select BDD07 from BKODD group by BDD07")
			For n = 0 To dtdbname.Rows.Count - 1
				' top 100 applies to each select on its own. With two names from BKODD, the union
				' can return up to 300 rows. The joins name dbo without a database, so customer
				' and person names always come from the current database.
				strSql = strSql + " union all select top 100 a.id,a.版号,a.支数,a.品名,b.客户名称,a.入库时间,d.cPerFeature2 as 画稿人, a.硬盘编号,a.存档时间,c.cPerFeature2 as 存档人,a.备注 from " & dtdbname.Rows(n)(0) & ".dbo." & TName &
" a left join dbo.[权限_客户管理表] b on a.客户名称=b.id left join dbo.[sb_Person] c on a.存档人=c.cPerFeature1  left join dbo.[sb_Person] d on a.画稿人=d.cPerFeature1 "
				strSql = strSql + " " + tj + "  and  (a.[State] =0 or a.[State] is null) "
			Next
			' The order by is appended once, after the loop, so it sorts the whole union.
			strSql = strSql + " order by a.版号 asc"
			dt = g_Data.GetDataTable(strSql)
			Return dt
		ElseIf TName = "档案_烟版" Then
			Dim dtdbname As DataTable
			Dim n As Integer
			strSql = "select top 100 a.id,a.版号,a.支数,a.品名,b.客户名称,a.色数,a.文件个数,a.入库时间,d.cPerFeature2 as 画稿人, a.硬盘编号,a.存档时间,c.cPerFeature2 as 存档人,a.备注 from " + TName +
" a left join dbo.[权限_客户管理表] b on a.客户名称=b.id left join dbo.[sb_Person] c on a.存档人=c.cPerFeature1  left join dbo.[sb_Person] d on a.画稿人=d.cPerFeature1 "
			strSql = strSql + " " + tj + "  and  (a.[State] =0 or a.[State] is null) "

			dtdbname = g_Data.GetDataTable("select BDD07 from BKODD group by BDD07")
			For n = 0 To dtdbname.Rows.Count - 1
				strSql = strSql + " union all select top 100 a.id,a.版号,a.支数,a.品名,b.客户名称,a.色数,a.文件个数,a.入库时间,d.cPerFeature2 as 画稿人, a.硬盘编号,a.存档时间,c.cPerFeature2 as 存档人,a.备注 from " & dtdbname.Rows(n)(0) & ".dbo." & TName &
" a left join dbo.[权限_客户管理表] b on a.客户名称=b.id left join dbo.[sb_Person] c on a.存档人=c.cPerFeature1  left join dbo.[sb_Person] d on a.画稿人=d.cPerFeature1 "
				strSql = strSql + " " + tj + "  and  (a.[State] =0 or a.[State] is null) "
			Next
			strSql = strSql + " order by a.版号 asc"
			dt = g_Data.GetDataTable(strSql)
			Return dt
		ElseIf TName = "档案_画稿" Then
			Dim dtdbname As DataTable
			Dim n As Integer
			strSql = "select top 100 a.id,a.版号,a.支数,a.品名,b.客户名称,a.入库时间,d.cPerFeature2 as 画稿人, a.硬盘编号,a.存档时间,c.cPerFeature2 as 存档人,a.备注 from " + TName +
" a left join dbo.[权限_客户管理表] b on a.客户名称=b.id left join dbo.[sb_Person] c on a.存档人=c.cPerFeature1  left join dbo.[sb_Person] d on a.画稿人=d.cPerFeature1 "
			strSql = strSql + " " + tj + "  and  (a.[State] =0 or a.[State] is null) "

			dtdbname = g_Data.GetDataTable("select BDD07 from BKODD group by BDD07")
			For n = 0 To dtdbname.Rows.Count - 1
				strSql = strSql + " union all select top 100 a.id,a.版号,a.支数,a.品名,b.客户名称,a.入库时间,d.cPerFeature2 as 画稿人, a.硬盘编号,a.存档时间,c.cPerFeature2 as 存档人,a.备注 from " & dtdbname.Rows(n)(0) & ".dbo." & TName &
" a left join dbo.[权限_客户管理表] b on a.客户名称=b.id left join dbo.[sb_Person] c on a.存档人=c.cPerFeature1  left join dbo.[sb_Person] d on a.画稿人=d.cPerFeature1 "
				strSql = strSql + " " + tj + "  and  (a.[State] =0 or a.[State] is null) "
			Next
			strSql = strSql + " order by a.版号 asc"
			dt = g_Data.GetDataTable(strSql)
			Return dt
		End If
		Return Nothing
	End Function

	''' <summary>
	''' 查询和筛选档案袋，根据所有条件
	''' </summary>
	Public Function QueryDad(flag As Boolean, strq As Date, edrq As Date, bh As String, pming As String, khmc As String) As DataTable
		Dim dtdbname As DataTable
		Dim n As Integer
		Dim tj As String = ""
		Dim tjDiaodang As String
		Dim tjDiaodangCode As String = ""

		' Maketj and MaketjN add nothing for empty input and insert "and " only between
		' conditions. tj is therefore built without a leading where, which is prefixed once all
		' conditions are known.
		Maketj("a.版号", bh, tj)
		MaketjN("a.品名", pming, tj)

		If khmc <> "" Then
			If tj <> "" Then
				tj = tj + "and a.客户名称 in ( select id from 权限_客户管理表 where 客户名称 like  N'%" + SqlText(khmc) + "%') "
			Else
				tj = tj + "a.客户名称 in ( select id from 权限_客户管理表 where 客户名称 like  N'%" + SqlText(khmc) + "%') "
			End If
		End If

		' With flag set, 入档时间 must fall in the range. tjDiaodangCode also limits the 档案_调档 rows
		' used for the latest-row join to those with 调档时间 after strq.
		If (flag) Then
			If tj <> "" Then
				tj = tj + "and 入档时间 between '" + strq + "' and '" + edrq + "' "
			Else
				tj = tj + "入档时间 between '" + strq + "' and '" + edrq + "' "
			End If
			tjDiaodangCode = " where 调档时间>'" + strq + "' "
		End If

		If tj <> "" Then
			tj = " where " & tj
		End If
		'还档时间只显示最后一笔
		tjDiaodang = " left join (select * from 档案_调档 a where (a.[State] =0 or a.[State] is null) and  id in (select max(id) from 档案_调档 " & tjDiaodangCode & " group by 版号) ) t on a.版号=t.版号 "

		' The derived table t holds, for each 版号, the 档案_调档 row with the highest id. max(id) is
		' taken before the State filter, so a 版号 whose highest-id row is not live gets no t row
		' and shows a null 还档时间.
		Dim tjCustom As String
		Dim tjPerson As String

		tjCustom = " left join 权限_客户管理表 b on a.客户名称=b.id "
		tjPerson = " left join dbo.[sb_Person] c on a.入档人=c.cPerFeature1 "
		strSql = "select a.id,a.版号,a.支数,a.品名,b.客户名称,a.入库时间,a.入档资料,a.入档时间,c.cPerFeature2 as 入档人,a.是否在档,a.存放位置,t.还档时间 from 档案_档案袋 a " &
				 tjCustom & tjPerson & tjDiaodang & tj & " and (a.[State] =0 or a.[State] is null) "

		'同时查询各历史库的档案袋
		dtdbname = g_Data.GetDataTable("select BDD07 from BKODD group by BDD07")
		For n = 0 To dtdbname.Rows.Count - 1
			' Each history database's t join reads that database's own 档案_调档. The latest 调档 row is
			' therefore looked up where the 档案袋 row lives.
			tjDiaodang = " left join (select * from " & dtdbname.Rows(n)(0) & ".dbo.档案_调档 a where (a.[State] =0 or a.[State] is null) and  id in (select max(id) from " & dtdbname.Rows(n)(0) & ".dbo.档案_调档 " & tjDiaodangCode & " group by 版号) ) t on a.版号=t.版号 "
			strSql = strSql + " union all select a.id,a.版号,a.支数,a.品名,b.客户名称,a.入库时间,a.入档资料,a.入档时间,c.cPerFeature2 as 入档人,a.是否在档,a.存放位置,t.还档时间 from " & dtdbname.Rows(n)(0) & ".dbo.档案_档案袋 a " &
				 tjCustom & tjPerson & tjDiaodang & tj & " and (a.[State] =0 or a.[State] is null) "
		Next
		' Added after the loop, so the order by sorts the combined rows of all databases.
		strSql = strSql + " order by a.版号 asc"
		dt = g_Data.GetDataTable(strSql)
		Return dt
	End Function
	''' <summary>
	''' 查询和筛选档案袋当前投档和已经还档的
	''' </summary>
	Public Function QueryDad(flag As Boolean, strq As Date, edrq As Date, bh As String, pming As String, khmc As String, type As Int16) As DataTable
		Dim dtdbname As DataTable
		Dim n As Integer
		Dim tj As String = ""
		Dim tjDiaodang As String
		Dim tjDiaodangCode As String = ""

		Maketj("a.版号", bh, tj)
		MaketjN("a.品名", pming, tj)

		If khmc <> "" Then
			If tj <> "" Then
				tj = tj + " and a.客户名称 in ( select id from 权限_客户管理表 where 客户名称 like  N'%" + SqlText(khmc) + "%') "
			Else
				tj = tj + " a.客户名称 in ( select id from 权限_客户管理表 where 客户名称 like  N'%" + SqlText(khmc) + "%') "
			End If
		End If

		' Here flag limits 调档时间, which is a column of t. A where test on t drops rows without a t
		' row, so with flag set only 档案袋 rows whose latest 调档 falls in the range come back.
		If (flag) Then
			If tj <> "" Then
				tj = tj + " and 调档时间 between '" + strq + "' and '" + edrq + "' "
			Else
				tj = tj + "调档时间 between '" + strq + "' and '" + edrq + "' "
			End If
			tjDiaodangCode = " where 调档时间>'" + strq + "' "
		End If

		If tj <> "" Then
			tj = " where " & tj
		End If
		'还档时间只显示最后一笔
		tjDiaodang = " left join (select * from 档案_调档 a where (a.[State] =0 or a.[State] is null) and  id in (select max(id) from 档案_调档 " & tjDiaodangCode & " group by 版号) ) t on a.版号=t.版号 "

		Dim tjCustom As String

		' Names for 入档人 and 调档人 come from correlated subqueries on sb_Person instead of joins.
		' Each subquery gives null when nothing matches, and SQL Server rejects the statement if
		' one returns more than one row.
		tjCustom = " left join 权限_客户管理表 b on a.客户名称=b.id "
		'入档人、调档人按 sb_Person 的 cPerFeature1 取名称
		strSql = "select a.id,a.版号,a.支数,a.品名,b.客户名称,a.入库时间,a.入档资料,a.入档时间,(select cPerFeature2 from dbo.[sb_Person] where cPerFeature1=a.入档人) as 入档人,a.是否在档,a.存放位置,t.还档时间,t.调档时间,(select cPerFeature2 from dbo.[sb_Person] where cPerFeature1=t.调档人) as 调档人 from 档案_档案袋 a " &
				 tjCustom & tjDiaodang & tj & "  and  (a.[State] =0 or a.[State] is null) "

		'同时查询各历史库的档案袋
		dtdbname = g_Data.GetDataTable("select BDD07 from BKODD group by BDD07")
		For n = 0 To dtdbname.Rows.Count - 1
			tjDiaodang = " left join (select * from " & dtdbname.Rows(n)(0) & ".dbo.档案_调档 a where (a.[State] =0 or a.[State] is null) and  id in (select max(id) from " & dtdbname.Rows(n)(0) & ".dbo.档案_调档 " & tjDiaodangCode & " group by 版号) ) t on a.版号=t.版号 "
			strSql = strSql + " union all select a.id,a.版号,a.支数,a.品名,b.客户名称,a.入库时间,a.入档资料,a.入档时间,(select cPerFeature2 from dbo.[sb_Person] where cPerFeature1=a.入档人) as 入档人,a.是否在档,a.存放位置,t.还档时间,t.调档时间,(select cPerFeature2 from dbo.[sb_Person] where cPerFeature1=t.调档人) as 调档人 from " & dtdbname.Rows(n)(0) & ".dbo.档案_档案袋 a " &
					 tjCustom & tjDiaodang & tj & "  and  (a.[State] =0 or a.[State] is null) "
		Next
		strSql = strSql + " order by a.版号 asc"
		dt = g_Data.GetDataTable(strSql)
		Return dt
	End Function

	''' <summary>
	''' Appends one like '%Value%' test and leaves whereText unchanged for an empty Value. Example:
	''' whereText "" and Value "12" give " a.版号 like '%12%' ". A following MaketjN call with 品名 and
	''' "x" then yields " a.版号 like '%12%' and  a.品名 like N'%x%' ".
	''' </summary>
	Private Sub Maketj(ByVal Name As String, ByVal Value As String, ByRef whereText As String)
		If Value <> "" Then
			If whereText <> "" Then
				whereText = whereText + "and "
			End If
			whereText = whereText + " " + Name + " like '%" + SqlText(Value) + "%' "
		End If
	End Sub

	''' <summary>
	''' N is nvarcahr
	''' </summary>
	Private Sub MaketjN(ByVal Name As String, ByVal Value As String, ByRef whereText As String)
		' Works like Maketj, except that the pattern gets the N prefix and is sent as a Unicode
		' literal, so Chinese text in Value keeps its characters.
		If Value <> "" Then
			If whereText <> "" Then
				whereText = whereText + "and "
			End If
			whereText = whereText + " " + Name + " like N'%" + SqlText(Value) + "%' "
		End If
	End Sub

	''' <summary>
	''' Doubles each single quote so the value stays one literal inside its surrounding quotes; for
	''' example, a'b becomes a''b. Nothing is returned unchanged, and VB concatenation treats it as
	''' an empty string.
	''' </summary>
	Private Function SqlText(ByVal Value As String) As String
		If Value Is Nothing Then
			Return Value
		End If
		Return Value.Replace("'", "''")
	End Function

	''' <summary>
	''' 显示调档信息
	''' </summary>
	Public Function ShowDiaoDangByBh(bh As String) As DataTable
		' 档案_档案袋 and 档案_调档 are read from the database chosen for bh, while 权限_客户管理表 and sb_Person
		' come from the current one. The d.[State] test also passes when no 调档 row exists, so a
		' 档案袋 without any 调档 still returns one row, with null 调档 columns.
		Dim ZhanhaoDBName = ClsCommon.getHistoryDBName(bh)
		strSql = "select a.版号,a.支数,a.品名,b.客户名称,a.入库时间,a.入档资料,a.入档时间,c.cPerFeature2 as 入档人,a.是否在档,a.存放位置"
		strSql = strSql + ",d.id,d.调档时间,d.调档原因,d.还档时间,(select cPerFeature2 from dbo.[sb_Person] where cPerFeature1=调档人) as 调档人,(select cPerFeature2 from dbo.[sb_Person] where cPerFeature1=还档人) as 还档人"
		strSql = strSql + " from " + ZhanhaoDBName + ".dbo.档案_档案袋 a left join dbo.[权限_客户管理表] b on a.客户名称=b.id left join dbo.[sb_Person] c on a.入档人=c.cPerFeature1 "
		strSql = strSql + " left join " + ZhanhaoDBName + ".dbo.档案_调档 d on a.版号=d.版号 "
		' Returns one row per 调档 record of this 版号, newest 调档时间 first.
		strSql = strSql + " where (d.[State] =0 or d.[State] is null) and  (a.[State] =0 or a.[State] is null) and  a.版号='" + SqlText(bh) + "' order by d.调档时间 desc "
		dt = g_Data.GetDataTable(strSql)
		Return dt
	End Function

	''' <summary>
	''' Records a 调档 and marks the 档案袋 as out (是否在档 = 0). Both statements go to ExecuteNonQueryMulti
	''' in one call, insert first. InitcomposeStr is called again before the second statement, so it
	''' starts the same way as every other statement built here.
	''' </summary>
	Public Sub AddDiaoDang(bh As String, ddyy As String, ddsj As DateTime, ddren As String)
		Call Tools.InitcomposeStr()
		Call Tools.SetTxtValue("版号", bh)
		Call Tools.SetTxtValueN("调档原因", ddyy)
		Call Tools.SetTxtValue("调档时间", ddsj)
		Call Tools.SetTxtValue("调档人", ddren)
		strSql = Tools.ComposetoStr("insert", "档案_调档", "")
		Call Tools.InitcomposeStr()
		Call Tools.SetTxtValue("是否在档", 0)
		strsql2 = Tools.ComposetoStr("update", "档案_档案袋", "版号='" + SqlText(bh) + "'")
		Dim sqlList(1) As String
		sqlList(0) = strSql
		sqlList(1) = strsql2
		g_Data.ExecuteNonQueryMulti(sqlList)
	End Sub

	''' <summary>
	''' Edits one 调档 row by id, including its 版号. 是否在档 on 档案_档案袋 is not touched, so moving a record
	''' to another 版号 leaves both 档案袋 flags as they were.
	''' </summary>
	Public Sub UpdateDiaoDang(id As Integer, bh As String, ddyy As String, ddsj As DateTime, ddren As String)
		Call Tools.InitcomposeStr()
		Call Tools.SetTxtValue("版号", bh)
		Call Tools.SetTxtValueN("调档原因", ddyy)
		Call Tools.SetTxtValue("调档时间", ddsj)
		Call Tools.SetTxtValue("调档人", ddren)
		strSql = Tools.ComposetoStr("update", "档案_调档", "id=" & id)
		g_Data.ExecuteNonQuery(strSql)
	End Sub

	''' <summary>
	''' Closes the 调档 row given by id and restores the 档案袋: 是否在档 goes back to 1 and 存放位置 takes cfwz.
	''' id and bh are applied separately, so they must name the same record for the two updates to
	''' agree.
	''' </summary>
	Public Sub HuanDiaoDang(id As Integer, bh As String, hdsj As DateTime, hdren As String, cfwz As String)
		Call Tools.InitcomposeStr()
		Call Tools.SetTxtValue("还档时间", hdsj)
		Call Tools.SetTxtValue("还档人", hdren)
		strSql = Tools.ComposetoStr("update", "档案_调档", "id=" & id)
		Call Tools.InitcomposeStr()
		Call Tools.SetTxtValue("是否在档", 1)
		Call Tools.SetTxtValue("存放位置", cfwz)
		strsql2 = Tools.ComposetoStr("update", "档案_档案袋", "版号='" + SqlText(bh) + "'")
		Dim sqlList(1) As String
		sqlList(0) = strSql
		sqlList(1) = strsql2
		g_Data.ExecuteNonQueryMulti(sqlList)
	End Sub

	''' <summary>
	''' Deletes the row outright without changing 是否在档, so deleting an open 调档 leaves its 档案袋 marked
	''' as out.
	''' </summary>
	Public Sub DelDiaoDang(id As Integer)
		strSql = "delete from 档案_调档 where id=" & id & ""
		g_Data.ExecuteNonQuery(strSql)
	End Sub

	''' <summary>
	''' Passes dtTemp and a select statement to g_Data.updateDataset. Only 档案_档案袋 sets that select
	''' here: top 100 * ordered by 入档时间 desc.
	''' </summary>
	Public Sub UpdateDangAn(dtTemp As DataTable, TName As String)
		If TName = "档案_档案袋" Then
			strSql = "select top 100 * from " + TName + " order by 入档时间 desc"
		End If
		g_Data.updateDataset(dtTemp, strSql)
	End Sub

	''' <summary>
	''' Uses between from rksj to one day later, which includes both ends. For a midnight rksj this
	''' covers the whole day plus the next midnight. Rows are ordered by the stored 做稿操作 id, not by
	''' the name shown.
	''' </summary>
	Public Function ShowInfoByRksj(rksj As DateTime) As DataTable
		strSql = "select a.版号,a.支数,a.品名,b.客户名称,a.入库时间,c.cPerFeature2 as 做稿操作,d.cPerFeature2 as 图像操作,e.cPerFeature2 as 电分操作 from 生产_产品资料主表 a "
		strSql = strSql + " left join dbo.[权限_客户管理表] b on a.客户名称=b.id "
		strSql = strSql + " left join dbo.[sb_Person] c on a.做稿操作=c.cPerFeature1 "
		strSql = strSql + " left join dbo.[sb_Person] d on a.图像操作=d.cPerFeature1 "
		strSql = strSql + " left join dbo.[sb_Person] e on a.电分操作=e.cPerFeature1 "
		strSql = strSql + " where a.入库时间 between '" + rksj + "' and '" + rksj.AddDays(1) + "'and (a.[State] =0 or a.[State] is null) order by a.做稿操作 "
		dt = g_Data.GetDataTable(strSql)
		Return dt
	End Function
End Class
