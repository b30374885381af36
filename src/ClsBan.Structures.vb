' Holds the value structures that carry plate data between callers, together with three routines
' that query through the shared g_Data object. GetUnitFile2 and GetTSUnitFile each read PRDIFL
' rows for one banhao and turn them into a single string: a comma-separated code list and a
' bracketed size pair. MatchJiuLiao reads a plate's open positions from PRDIFD and ranks stock in
' 旧料登记表 by fit. It returns insert and update statements that reserve one stock piece per unmatched
' position, but runs none of them. The struBan class at the end embeds five of these structures as
' public fields, and clearData resets part of its state.
Imports TELLEVAN.DataBase
Partial Public Class ClsBan
    ''' <summary>
    ''' yanse, StruHj and StruscTj are plain value structures with no behavior, so assigning one to
    ''' another variable copies all of its fields.
    ''' </summary>
    Public Structure yanse
        Dim a As String
        Dim xh As String
        Dim banshu As Integer
        Dim diaoke As Double
        Dim llcc As Double
    End Structure
    Public Structure StruHj
        Dim zs As Double
        Dim zhzs As Double
        Dim ts As Double
    End Structure
    Public Structure StruscTj
        Dim xiangmu As String
        Dim dazs As Double
        Dim xiaozs As Double
        Dim tbzs As Double ''桶板张数
        Dim hjzs As Double
        Dim zhzs As Double '全部展孔张数
        Dim zhzs5500 As Double
        Dim tui As Double
        Dim fan As Double
        Dim riqi As Date
        Dim mb As Double '密报

        Dim mblv As Double '密报率

        Dim mj As Double '密胶
    End Structure
    ''' <summary>
    ''' gongxu nests itself through the subgongxu array, so a step description can form a tree of
    ''' any depth; the array is Nothing until a caller allocates it.
    ''' </summary>
    Public Structure gongxu
        Dim e As String
        Dim sx As Integer
        Dim subgongxu() As gongxu
    End Structure
    ''' <summary>
    ''' Each gw entry carries its own gunLc array of gongxu trees, separate from the gunLc array on
    ''' GunWei.
    ''' </summary>
    Public Structure gw
        Dim yanse As String
        Dim xh As String
        Dim sx As Double
        Dim d As String
        Dim gwsx As Integer
        Dim subgw As String
        Dim creatTime As DateTime
        Dim diaokeshendu As String
        Dim ddgy As String
        Dim gunLc() As gongxu '''''''''工序描述
        Dim cliao As String
        Dim thd As Double
        Dim ghd As Double
        Dim llcc As Double
        Dim chcc As Double
        Dim ggcc As Double
        Dim gxgx As String
    End Structure

    ''' <summary>
    ''' GunWei gathers gw entries in gwcolle and yanse entries in yanseColle, and has a gunLc array
    ''' of its own; all three arrays stay Nothing until filled.
    ''' </summary>
    Public Structure GunWei
        Dim banhao As String
        Dim count As Integer
        Dim xh As String
        Dim yanse As String
        Dim gwcolle() As gw
        Dim yanseColle() As yanse
        Dim gunLc() As gongxu '''''''''工序描述'
    End Structure

    Public Structure queryTj
        Dim banlei As String
        Dim guile As String
        Dim feilei As String
        Dim ktbzhi As String
        Dim pwzhi As String
        Dim gwzhi As String
        Dim zt As String
        Dim financeBshi As String
    End Structure
    ''' <summary>
    ''' Builds the code list from PRDIFL rows with IFL02 = banhao and IFL18 zero or null. For each
    ''' distinct IFL09 it adds banhao &amp; IFL09 &amp; H for an IFL07 of 1, then banhao &amp; IFL09
    ''' &amp; B for 2. It also adds a bare banhao &amp; IFL09 when that IFL09 has no 1 or 2 rows, or
    ''' has any row above 2. Example: banhao A1, with empty IFL09 at IFL07 1 and 2 and IFL09 X at
    ''' IFL07 3, gives A1H,A1B,A1X.
    ''' </summary>
    Public Shared Function GetUnitFile2(ByVal banhao As String) As String ''根据拼版要求生成处理，分多个文件时的码
        Dim sql As String
        Dim subIFL09 As String
        Dim rs As System.Data.DataTable
        Dim rs2 As System.Data.DataTable
        Dim Rs3 As System.Data.DataTable
        Dim i As Integer
        Dim j As Integer
        Dim subRs As System.Data.DataRow()
        Dim subrs2 As System.Data.DataRow()
        Dim IFL09Unit As String = ""
        ' rs3 supplies the distinct IFL09 values that drive the outer loop; rs and rs2 use the
        ' same banhao and IFL18 filter, so every IFL09 in rs3 also appears in rs.
        sql = "select distinct IFL09 from PRDIFL where IFL02= '" + Replace(banhao, "'", "''") + "' and isnull(IFL18,0)=0"
        rs3 = g_Data.GetDataTable(sql)
        ' IFL07 is mapped to H for 1, B for 2 and '0' otherwise, while 顺序 keeps the raw number so
        ' the later Select can sort H before B.
        sql = "select distinct IFL09,(case when IFL07=1 then 'H' when IFL07=2 then 'B' else '0' end) as IFL07,IFL07 as 顺序 from PRDIFL where IFL02= '" + Replace(banhao, "'", "''") + "' and isnull(IFL18,0)=0 order by IFL09,顺序"
        rs = g_Data.GetDataTable(sql)

        ' rs2 holds only rows with IFL07 above 2; any such row under an IFL09 forces the bare code
        ' for it in the second branch below.
        sql = "select * from PRDIFL where IFL02= '" + Replace(banhao, "'", "''") + "' and isnull(IFL18,0)=0 and IFL07>2"
        rs2 = g_Data.GetDataTable(sql)

        ' rs and rs3 share their filter, so an empty rs means the plate has no qualifying rows,
        ' and the plain banhao is returned as the only code.
        If rs.Rows.Count = 0 Then
            IFL09Unit = banhao
        Else

            ' Each IFL09 value can add up to three codes: the H one, the B one and the bare one.
            For i = 0 To rs3.Rows.Count - 1
                subIFL09 = rs3.Rows(i).Item("IFL09").ToString
                ' The DataTable.Select filter drops the '0' rows, and rs was selected distinct, so
                ' subRs holds at most one H row and one B row per IFL09.
                subRs = rs.Select("IFL09 = '" & subIFL09 & "' and IFL07 <> '0'", "顺序")
                ' subrs2 only serves to test whether this IFL09 has any row with IFL07 above 2.
                subrs2 = rs2.Select("IFL09 = '" & subIFL09 & "'")
                If subRs.Length <> 0 Then
                    For j = 0 To subRs.Length - 1
                        ' The first code is written without a leading comma and later ones are
                        ' appended after a comma; an empty IFL09 puts nothing between banhao and
                        ' the letter.
                        If IFL09Unit = "" Then
                            If subIFL09 = "" Then
                                IFL09Unit = banhao & subRs(j).Item("IFL07")
                            Else
                                IFL09Unit = banhao + subIFL09 & subRs(j).Item("IFL07")
                            End If
                        Else
                            If subIFL09 = "" Then
                                IFL09Unit = IFL09Unit + "," & banhao & subRs(j).Item("IFL07")
                            Else
                                IFL09Unit = IFL09Unit + "," & banhao & subIFL09 & subRs(j).Item("IFL07")
                            End If

                        End If

                    Next
                End If
                ' An IFL09 with IFL07 values 1 and 3 takes both branches and yields banhao&IFL09&H
                ' followed by banhao&IFL09.
                If subRs.Length = 0 OrElse subrs2.Length <> 0 Then
                    If IFL09Unit = "" Then
                        If subIFL09 = "" Then
                            IFL09Unit = banhao
                        Else
                            IFL09Unit = banhao + subIFL09
                        End If
                    Else
                        If subIFL09 = "" Then
                            IFL09Unit = IFL09Unit + "," & banhao
                        Else
                            IFL09Unit = IFL09Unit + "," & banhao + subIFL09
                        End If

                    End If

                End If

            Next
        End If
        GetUnitFile2 = IFL09Unit
    End Function
    ''' <summary>
    ''' Returns the size pair of the plate's PRDIFL row with IFL18 = 1 as text such as [12.5,30].
    ''' The cast to float before varchar drops trailing zeros, so a decimal 12.50 prints as 12.5.
    ''' </summary>
    Public Shared Function GetTSUnitFile(ByVal banhao As String) As String
        Dim TSUnitFile As String = ""
        Dim rs As New System.Data.DataTable
        Dim sql As String

        sql = "select '[' + cast(cast(IFL13 as float) as varchar(20)) + ',' +  cast(cast(IFL14 as float) as varchar(20)) + ']' as 大小 from PRDIFL where IFL02= '" + Replace(banhao, "'", "''") + "' and isnull(IFL18,0)=1"
        rs = g_Data.GetDataTable(sql)
        ' When no row has IFL18 = 1 the result stays empty; when several do, only the first
        ' returned row is read.
        If rs.Rows.Count > 0 Then
            TSUnitFile = rs.Rows(0).Item("大小").ToString
        End If
        GetTSUnitFile = TSUnitFile
    End Function
    ''' <summary>
    ''' struBanZt is embedded in struBan as zt, so its members are read and set through that field.
    ''' </summary>
    Public Structure struBanZt
        Dim ywtj As String
        Dim ktbzhi As Boolean
        Dim fgbzhi As Boolean
        Dim kybzhi As Boolean
        Dim teji As String
        Dim gwzhi As String
        Dim subgwzhi As String
        Dim pwzhi As String

        Dim subpwzhi As String
        Dim gwsx As Integer
        Dim pwsx As Integer
        Dim ddbzhi As Boolean
        Dim gdbzhi As Boolean
        Dim reprint As Boolean
        Dim allowFaban As Boolean '是否允许发版

        Dim JijiaPrint As Boolean

    End Structure
    ''' <summary>
    ''' struBanJh is embedded in struBan as jh; every member is a String, so any member no caller
    ''' has assigned holds Nothing rather than an empty string.
    ''' </summary>
    Public Structure struBanJh
        Dim lkjh As String
        Dim jbjh As String
        Dim chchjh As String
        Dim mchjh As String
        Dim jjjh As String
        Dim dtjh As String
        Dim dtgxjh As String ''倒头工序交货时间

        Dim ymjh As String
        Dim cmjh As String
        Dim tpjh As String
        Dim lpjh As String
        Dim ddjh As String
        Dim gdjh As String
        Dim guajjh As String
        Dim gkjh As String
        Dim fsjh As String
        Dim dljh As String
        Dim dlgxjh As String ''倒拉工序完成时间
        Dim tljh As String
        Dim dlxjh As String
        Dim wyjh As String
        Dim zjjh As String
        Dim bzjh As String
        Dim fbjh As String
        Dim bzfbjh As String
        Dim gjjh As String
        Dim zzbjh As String
        Dim hgjh As String
        Dim txjh As String
        Dim dfjh As String
        Dim pbjh As String
        Dim pjjh As String
        Dim tjh As String ''排版单头金额/40
        Dim xjh As String ''排版单行金额/40
        Dim JjxlJh As String ''基架定额交货时间

        Dim JjjbJh As String ''基板定额交货时间

        Dim JjpdJh As String ''配钉定额交货时间

        Dim JjjcJh As String ''基板扫描定额交货时间

        Dim JjmcJh As String ''木板定额交货时间

        Dim JjgjJh As String ''固架定额交货时间

        Dim JjxgJh As String ''下钢板定额交货时间

        Dim JjgdJh As String ''刚度定额交货时间

        Dim JjywJh As String ''油墨销售定额交货时间

        Dim JjcjJh As String ''次级定额交货时间

        Dim JjmhhJh As String ''木浑画定额交货时间

        Dim JjnwjmJh As String ''蓝图定额交货时间

        Dim JjjyJh As String ''基胶列定额交货时间

        Dim JjjjJh As String ''基架重量折克交货时间

        Dim JjpjlJh As String '白个数定额铺架时间

        Dim JjcdkJh As String '出度孔定额时间

        Dim JjcdyJh As String '出度眼定额时间

        Dim JjhdJh As String '回点定额时间

        Dim JjyikJh As String '易开孔定额时间

        Dim JjbjJh As String '孔边距定额时间

        Dim JjdphJh As String '电片叠数定额时间

    End Structure

    ''' <summary>
    ''' struBanjincj is embedded in struBan as jincj and, like jh, holds only String members.
    ''' </summary>
    Public Structure struBanjincj
        Dim lk As String
        Dim jb As String
        Dim chch As String
        Dim mch As String
        Dim jj As String
        Dim dt As String
        Dim dtgx As String
        Dim ym As String
        Dim tp As String
        Dim dd As String
        Dim gd As String
        Dim dl As String
        Dim dlgx As String
        Dim tl As String ''固底1+固底2+固底3
        Dim dlx As String ''倒拉线1+倒拉线2+倒拉线3
        Dim lp As String
        Dim wy As String
        Dim zj As String
        Dim bz As String
        Dim fb As String
        Dim bzfb As String
        Dim gj As String
        Dim zzb As String
        Dim hg As String
        Dim tx As String
        Dim df As String
        Dim pb As String
        Dim pj As String '配件


        Dim jjxl As String '基价项目
        Dim jjjb As String '基价金额

        Dim jjpd As String

        Dim jjjc As String '基价扫描

        Dim jjmc As String '木基

        Dim jjgj As String '固基

        Dim gdgk As String '固定钢扣

        Dim gdfs As String '固定发色

        Dim gdgj As String '固定固基

        Dim dlxb As String '倒拉下边
    End Structure
    ''' <summary>
    ''' struBanwc is embedded in struBan as wancheng; clearData empties 16 of its 27 members and
    ''' leaves the others, such as tpwc and dfwc, as they were.
    ''' </summary>
    Public Structure struBanwc
        Dim lkwc As String
        Dim jbwc As String
        Dim chchwc As String
        Dim mchwc As String ''木品

        Dim jjwc As String
        Dim dtwc As String
        Dim dtgxwc As String ''倒头工序时间

        Dim ymwc As String ''压膜
        Dim tpwc As String ''贴片时间
        Dim ddwc As String '钉底时间
        Dim gdwc As String '固底时间
        Dim dlwc As String '倒拉时间
        Dim dlgxwc As String
        Dim tlwc As String
        Dim dlxwc As String ''下线时间
        Dim lpwc As String ''拉片时间
        Dim wywc As String
        Dim zjwc As String
        Dim bzwc As String
        Dim fbwc As String
        Dim bzfbwc As String
        Dim gjwc As String
        Dim zzbwc As String
        Dim hgwc As String
        Dim txwc As String
        Dim dfwc As String
        Dim pbwc As String '品留白时间
    End Structure
    ''' <summary>
    ''' struBanGongxi is embedded in struBan as bangongyi, and clearData never touches it.
    ''' </summary>
    Public Structure struBanGongxi
        Dim tx As String
        Dim hg As String
        Dim pb As String
        Dim jj As String
        Dim dt As String '倒头
        Dim ym As String
        Dim tp As String
        Dim dd As String
        Dim dl As String
        Dim lp As String
        Dim wy As String '上光油
        Dim zj As String
    End Structure
    ''' <summary>
    ''' Returns SQL text only, and the caller decides whether to execute it. An empty list means the
    ''' plate has no listed positions, no stock qualified, or every position already had a
    ''' reservation.
    ''' </summary>
    Public Function MatchJiuLiao(ByVal banhao As String, ByVal xuhao As String) As ArrayList
        Dim sqlList As ArrayList = New ArrayList
        Dim sql As String
        Dim rs As DataTable
        Dim rs1 As DataTable
        Dim twomin As Decimal
        Dim twomax As Decimal
        Dim threemin As Decimal
        Dim threemax As Decimal
        Dim bchang As String
        Dim maxPlugDiameter As String
        Dim sqldailiaochang As String

        Dim compName As String

        Dim maxCandidates As String
        Dim lengthTolerance As String

        Dim Jguan As String
        Dim Jfei As String
        Dim twolunnum As Integer
        Dim onerownum As Integer
        Dim xuhaoList As String = ""
        If xuhao IsNot Nothing Then
            ' xuhao is expected as items joined by the separator quote-comma-quote, so it fits
            ' inside the quotes of the IN list. Splitting on that separator, doubling quotes in
            ' each item and rejoining keeps 1','2 intact and turns an item O'K into O''K. When
            ' xuhao is Nothing the list becomes IN(''), which matches only an empty 序号.
            xuhaoList = String.Join("','", Array.ConvertAll(xuhao.Split(New String() {"','"}, StringSplitOptions.None), Function(s As String) Replace(s, "'", "''")))
        End If
        ' Each row is a PRDIFD position of the plate with IFD16 of 1, 2 or 3. The left join yields
        ' ID 0 for positions with no 旧料待使用表 row whose bdel is 0 or null, and only those positions
        ' are matched later.
        sql = "select IFD02 版号,IFD03 序号,B.版长,B.周长,B.旧料编号,B.iCK 仓库,B.iHW 货位,isnull(B.ID,0) ID from PRDIFD A left join HD_StoreServer.dbstore.dbo.旧料待使用表 B on A.IFD02=B.版号 and A.IFD03=B.序号 and isnull(B.bdel,0)=0 left join sb_Company C on B.公司=C.cCompName and C.sysCompID=1 where IFD02='" + Replace(banhao, "'", "''") + "' and IFD03 in('" + xuhaoList + "') and IFD16 in(1,2,3) order by IFD03"
        rs = g_Data.GetDataTable(sql)
        ' Both a Nothing result from GetDataTable and an empty table return the empty list before
        ' any further query runs.
        If rs Is Nothing Then
            Return sqlList
        Else
            If rs.Rows.Count = 0 Then
                Return sqlList
            End If
        End If
        ' Both range parameters are text of the form min~max, added to the plate's required
        ' diameter; a missing one falls back to 0~1.5 for the 钢管 range and 0~0.8 for the 非钢管
        ' range.
        sql = "select 参数 from 参数表 where 参数名称='旧料加工范围（钢管）'"
        Jguan = g_Data.GetOneResult(sql)
        sql = "select 参数 from 参数表 where 参数名称='旧料加工范围（非钢管）'"
        Jfei = g_Data.GetOneResult(sql)
        ' In VB, comparing Nothing with "" is true, so a Nothing from GetOneResult also takes the
        ' default.
        If Jguan = "" Then
            Jguan = "0~1.5"
        End If
        If Jfei = "" Then
            Jfei = "0~0.8"
        End If
        ' Split on ~ must yield two parts: a value without a tilde makes the index 1 read throw,
        ' and a non-numeric part makes Convert.ToDecimal throw. Example: 0~1.5 gives twomin 0 and
        ' twomax 1.5.
        twomin = Convert.ToDecimal(Jguan.Split("~")(0))
        twomax = Convert.ToDecimal(Jguan.Split("~")(1))
        threemin = Convert.ToDecimal(Jfei.Split("~")(0))
        threemax = Convert.ToDecimal(Jfei.Split("~")(1))

        ' Reads the plate's required dimensions from PRDIFJ. The two 参数表 rows are joined on a
        ' constant condition, so each row carries 版长公差 (0 when absent) and 旧料最多匹配个数 (1 when
        ' absent).
        sqldailiaochang = "select A.*,isnull(C.参数,0) 版长公差,ISNULL(D.参数,1) 匹配个数 from (select isnull(IFJ03,0) 版长,isnull(IFJ04,0) 周长,isnull(IFJ05,0) 直径,isnull(IFJ17,0) 堵孔外径,isnull(IFJ20,0) 斜度,isnull(IFJ23,0) 键宽 from prdifj where IFJ02='" + Replace(banhao, "'", "''") + "')"
        sqldailiaochang = sqldailiaochang + " A left join 参数表 C on C.参数名称='版长公差' left join 参数表 D on D.参数名称='旧料最多匹配个数'"
        rs1 = g_Data.GetDataTable(sqldailiaochang)
        ' These String variables receive numbers, so VB stores them as text such as "0" and "1";
        ' they keep these defaults when PRDIFJ has no row for the plate.
        bchang = 0
        maxPlugDiameter = 0
        maxCandidates = 1
        lengthTolerance = 0
        ' These values are pasted straight into the next query.
        If rs1.Rows.Count > 0 Then
            ' Only the first PRDIFJ row supplies the length, plug diameter, candidate count and
            ' tolerance.
            bchang = rs1.Rows(0).Item("版长")
            maxPlugDiameter = rs1.Rows(0).Item("堵孔外径")
            maxCandidates = rs1.Rows(0).Item("匹配个数")
            lengthTolerance = rs1.Rows(0).Item("版长公差")
        End If
        ' At most maxCandidates candidate stock rows are fetched. When that number is smaller than
        ' the count of open positions, some positions get no stock.
        sql = "select top " & maxCandidates & " 材料编号,C.cText 材料名称,支数,版长,周长,直径,单价,D.cStorageName 仓库,E.cStorageName 货位,B.iCK,B.iHW,B.材料名称 CLMC from PRDIFJ A "
        ' A stock row qualifies when its diameter, rounded to two places, lies in IFJ05 plus the
        ' 钢管 range for iGG = 1, or plus the 非钢管 range for iGG = 0. Its 堵孔外径 must be at most the
        ' plate's, and its 版长 must exceed the plate's by 0 up to the tolerance. Example: IFJ05
        ' 100, iGG 1, range 0~1.5, plate length 500 and tolerance 10 accept diameters 100 to 101.5
        ' and lengths 500 to 510.
        sql = sql & " inner join HD_StoreServer.dbstore.dbo.旧料登记表 B on A.ifj02='" & Replace(banhao, "'", "''") & "' and ((isnull(iGG,0)=1 and round(ISNULL(直径,0),2)>=ISNULL(IFJ05,0)+(" & twomin & ") and round(ISNULL(直径,0),2)<=ISNULL(IFJ05,0)+(" & twomax & ")) or (isnull(iGG,0)=0 and round(ISNULL(直径,0),2)>=ISNULL(IFJ05,0)+(" & threemin & ") and round(ISNULL(直径,0),2)<=ISNULL(IFJ05,0)+(" & threemax & "))) and ( cast(B.堵孔外径 as float)<=" & maxPlugDiameter & " and B.版长-" & bchang & "<=" & lengthTolerance & " and B.版长-" & bchang & ">=0 )"
        sql = sql & " left join dbzhiban.dbo.sb_NormalType C on B.材料名称 = C.cCode and cType = 'CaiLiao' left join HD_StoreServer.dbstore.dbo.sb_Warehouse D on B.iCK = D.sysStorageID left join HD_StoreServer.dbstore.dbo.sb_Warehouse E on B.iHW = E.sysStorageID"
        sql = sql & " left join  PRDIFB F on F.IFB02=A.IFJ02  "
        sql = sql & " left join sb_CompInfo K on F.IFB03=K.CIN02  "
        ' Only stock with bDel 0, 材料名称 4 and positive 支数 is considered, and only while the PRDIFJ
        ' row's IFJ27 is not 1. Sorting by diameter excess, then length excess, puts the closest
        ' fit first, which the matching loop tries first.
        sql = sql & " where A.IFJ02 ='" & Replace(banhao, "'", "''") & "' and A.IFJ27<>1 and B.bDel=0 and B.材料名称=4 and B.支数>0  order by isnull(B.直径,0)-ISNULL(IFJ05,0) asc, B.版长-" & bchang & " asc"
        rs1 = g_Data.GetDataTable(sql)
        If rs1 Is Nothing Then
            Return sqlList
        Else
            If rs1.Rows.Count = 0 Then
                Return sqlList
            End If
        End If
        onerownum = 0
        twolunnum = 0
        ' The company name with sysCompID 1 is written to the 公司 column of every reservation row
        ' built below.
        sql = "select cCompName from sb_Company where sysCompID =1"
        compName = g_Data.GetOneResult(sql)
        ' Positions are taken in 序号 order from the first query, so when stock runs short the
        ' earlier 序号 values get the better-fitting pieces.
        For twolunnum = 0 To rs.Rows.Count - 1
            ' A non-zero ID means the position already has a reservation, so it is skipped.
            If Convert.ToInt64(rs.Rows(twolunnum).Item("ID")) = 0 Then
                ' The inner loop scans candidates from the best fit and takes the first one that
                ' still holds stock.
                For onerownum = 0 To rs1.Rows.Count - 1
                    If Convert.ToInt16(rs1.Rows(onerownum).Item("支数")) > 0 Then
                        ' InitcomposeStr comes before the Set calls and ComposetoStr after them;
                        ' together they build one insert statement from the fields set in between.
                        TELLEVAN.DataBase.Tools.InitcomposeStr()
                        TELLEVAN.DataBase.Tools.SetTxtValue("版号", rs.Rows(twolunnum).Item("版号").ToString)
                        TELLEVAN.DataBase.Tools.SetTxtValue("序号", rs.Rows(twolunnum).Item("序号").ToString)
                        TELLEVAN.DataBase.Tools.SetNumValue("版长", TELLEVAN.DataBase.Tools.GetNum(rs1.Rows(onerownum).Item("版长").ToString))
                        TELLEVAN.DataBase.Tools.SetNumValue("周长", TELLEVAN.DataBase.Tools.GetNum(rs1.Rows(onerownum).Item("周长").ToString))
                        TELLEVAN.DataBase.Tools.SetTxtValue("旧料编号", rs1.Rows(onerownum).Item("材料编号").ToString)
                        TELLEVAN.DataBase.Tools.SetTxtValue("材料名称", "4")
                        TELLEVAN.DataBase.Tools.SetTxtValue("数量", 1)
                        ' 金额 is one piece times the stock row's 单价, matching the 数量 of 1.
                        TELLEVAN.DataBase.Tools.SetNumValue("金额", 1 * TELLEVAN.DataBase.Tools.GetNum(rs1.Rows(onerownum).Item("单价").ToString))
                        TELLEVAN.DataBase.Tools.SetNumValue("iCK", TELLEVAN.DataBase.Tools.GetNum(rs1.Rows(onerownum).Item("iCK").ToString))
                        TELLEVAN.DataBase.Tools.SetNumValue("iHW", TELLEVAN.DataBase.Tools.GetNum(rs1.Rows(onerownum).Item("iHW").ToString))
                        TELLEVAN.DataBase.Tools.SetTxtValue("公司", compName)
                        TELLEVAN.DataBase.Tools.SetNumValue("bDel", 0)
                        TELLEVAN.DataBase.Tools.SetValue("匹配时间", "getdate()")
                        TELLEVAN.DataBase.Tools.SetValue("dModifyDate", "getdate()")
                        sql = TELLEVAN.DataBase.Tools.ComposetoStr("insert", "[dbstore].dbo.[旧料待使用表]", "")
                        sqlList.Add(sql)
                        ' Lowering the in-memory 支数 lets later positions in this call see the
                        ' reduced stock, so a row with 支数 1 is handed out only once.
                        rs1.Rows(onerownum).Item("支数") = Convert.ToInt16(rs1.Rows(onerownum).Item("支数")) - 1
                        ' The paired update finds the stock row by 材料编号, iCK and iHW and lowers
                        ' its 支数 by one in the database.
                        sql = "update [dbstore].dbo.[旧料登记表] set 支数=支数-1,dModifyDate=getdate() where 材料编号='" & Replace(rs1.Rows(onerownum).Item("材料编号").ToString, "'", "''") & "' and iCK=" & rs1.Rows(onerownum).Item("iCK").ToString & " and iHW=" & rs1.Rows(onerownum).Item("iHW").ToString & ""
                        sqlList.Add(sql)
                        ' Exit For stops after one piece, so each unmatched position gets at most
                        ' one reservation; a position gets none when every candidate is used up.
                        Exit For
                    End If
                Next
            End If
        Next
        ' Statements come in pairs, an insert then an update, one pair per reserved position.
        Return sqlList
    End Function

End Class

''' <summary>
''' A mutable record for one plate: most members are public fields, and five ClsBan structures are
''' embedded as zt, jh, jincj, wancheng and bangongyi. These are fields, not properties, so a caller
''' can assign a member such as zt.teji directly and the change stays in this object.
''' </summary>
Public Class struBan
    Public lb As String
    Public yuanbanhao As String
    Public hetongbh As String, banhao As String, zhshu As Integer, yanse As String, xh As String, ddgy As String, qsys As String
    Public pming As String, khming As String, gongyi As String, diaokegongyi As String
    Public guilei As String, banlei As String, fenlei As String, scb As String, bsc As String, ywy As String
    Public zhuangtai As String, jgrqi As String, yfrqi As String, rukurqi As String, fbrqi As String, ywtjrqi As String
    Public jiaohuofs As String, yinshualb As String, ccxtzs As String, zhangli As Double
    Public daixing As String, yinshufs As String, chengyinwu As String, youme As String, shejilx As String, shejiren As String
    Public tiaomabh As String, danyuancc As String, toumingbian As String
    Public makexian As String
    Public zhibanziliao As String
    Public ptbtz As Boolean, bchang As Double, zhchang As Double
    Public dizeng As Double, zhjing As Double
    Public bangunly As String
    Public zidailiaozs As String, zidailiaoxh As String, zidailiaowz As String
    Public dutou As String
    Public jiancao As String
    Public bihouyq As String, dongpinghengqy As String
    Public banleibie As String
    Public tuzhihao As String, libian As String, shidiaokuaiwz As String, beizhu As String
    Public zuogaoqy As String
    Public diaokeyq As String, jijiayq As String, dutongqy As String, dugeyq As String, dayangyq As String
    Public fabanyq As String
    Public hengpai As Integer, shupai As Integer, paibancx As Double, paibancx1 As String
    Public chuxueyanse As String
    Public jiancexian As String, jiancexianwz As String, makexianjl As String, guangdian As String, guangdian1 As String
    Public jcxkuandu1 As String
    Public shidiaokuai As String
    Public wufengsm As String
    Public paibanneicx As Double
    Public yblb As String ''样本类别-用于输出
    Public pb As Boolean ''批版标准(1=是，0=否)
    Public czb As Boolean '' 厂制版,下版放回下版库
    Public chongzhi As Boolean '' 重制标准(1=是，0=否)
    Public duopinzhong As Double
    Public xilieLb As String
    Public jiezhou As Boolean
    Public djbm As String
    ''' <summary>
    ''' In VB, names that share one As clause share its type, so fgyy and tdyy are both String; the
    ''' same holds for zhuyishixiang with khyaoqiu and for sebiaok with sebiaojl.
    ''' </summary>
    Public fgyy, tdyy As String
    Public paibantu As String
    Public paibantuLb As String
    Public lianxiren As String
    Public dianhua As String
    Public zhizuofs As String
    Public diaokeshendu As String
    Public diaokekuandu As String
    Public ywybh As String
    Public shgr As String
    Public jshr As String
    Public dtj As String
    Public cliao As String
    Public teshugongyi As String
    Public dlbz As String
    Public hgxs As Double, txxs As Double, dfxs As Double
    Public hg As String, tx As String, df As String
    Public hgbh As String, txbh As String, dfbh As String
    Public hgxz As String, txxz As String, dfxz As String
    Public ztfs As String
    Public zgfs As String
    Public DayangReason As String
    Public zhuyishixiang, khyaoqiu As String ''注意事项，客户要求
    Public sebiaok, sebiaojl As Double ''色标块，色标块角距
    Public quanmianA As Double '全面锣版
    Public quanmianB As Double '全面锣版
    Public quanmianC As Double '全面锣版
    Public quanmianD As Double '全面锣版
    Public bangunA As Double
    Public bangunB As Double
    Public bangunC As Double

    Public llcc As String '理论尺寸
    Public chcc As String '出血
    Public thd As String '铁厚度
    Public ghd As String '钢厚度
    Public bz As String '版纸
    Public zt As ClsBan.struBanZt
    Public jh As ClsBan.struBanJh
    Public jincj As ClsBan.struBanjincj
    Public wancheng As ClsBan.struBanwc
    Public bangongyi As ClsBan.struBanGongxi
    Public bhscfs As String '样本照相方式
    Public wjlj As String
    Public sysTime As String
    Public zhenghao As String
    ''' <summary>
    ''' The four byte arrays are Nothing until assigned, and clearData does not reset them.
    ''' </summary>
    Public dgPbt() As Byte
    Public dgCdm() As Byte
    Public dgPdf() As Byte
    Public dgHtm() As Byte

    ''' <summary>
    ''' CarveWidth, EngraveRemark and ColorInfo start empty when a struBan is created, but clearData
    ''' leaves them as they are.
    ''' </summary>
    Public CarveWidth As String = "" '刻度宽度
    Public EngraveRemark As String = "" '刻度说明
    Public ColorInfo As String = ""
    Public xiliehuo As String ''版序列号
    Public BanType As Integer ''项目类型 0印刷，1特价 版，2,裸放，3加入系列版
    Public DDBz As String '版单备注
    ''' <summary>
    ''' Resets the common fields so the object can be reused, setting strings to empty, numbers to 0
    ''' and flags to False. Fields it does not name, including lb, zhangli, BanType, xiliehuo and
    ''' the byte arrays, keep their earlier values, so a caller that needs them cleared must set
    ''' them itself.
    ''' </summary>
    Sub clearData()
        djbm = ""
        hetongbh = ""
        yuanbanhao = ""
        banhao = ""
        zhshu = 0
        yanse = ""
        xh = ""
        guilei = ""
        banlei = ""
        pming = ""
        khming = ""
        scb = ""
        bsc = ""
        ywy = ""
        bchang = 0
        zhchang = 0
        zhjing = 0
        dutou = ""
        dtj = ""
        dizeng = 0
        cliao = ""
        chcc = ""
        llcc = ""
        ' Ten zt members are reset here and below; gwsx, pwsx, subgwzhi, subpwzhi, allowFaban and
        ' JijiaPrint keep their values.
        zt.teji = ""
        zt.reprint = False
        duopinzhong = 0
        jiezhou = False
        teshugongyi = ""
        dlbz = ""
        banleibie = ""
        DDBz = ""
        hgxs = 0
        txxs = 0
        dfxs = 0
        hg = ""
        tx = ""
        df = ""
        shgr = ""
        ccxtzs = ""
        yblb = ""
        pb = False
        czb = False '' 厂制版,下版放回下版库
        chongzhi = False
        zt.ktbzhi = False
        zt.fgbzhi = False
        zt.kybzhi = False
        zt.ywtj = ""
        ywtjrqi = ""
        zt.gwzhi = ""
        zt.pwzhi = ""
        zt.ddbzhi = False
        zt.gdbzhi = False
        jgrqi = ""
        yfrqi = ""
        rukurqi = ""
        fbrqi = ""
        zhuyishixiang = ""
        chengyinwu = ""
        yinshufs = ""
        youme = ""
        daixing = ""
        makexian = ""
        guangdian = ""
        guangdian = ""
        toumingbian = ""
        zhibanziliao = ""
        khyaoqiu = ""
        chuxueyanse = ""
        chengyinwu = ""
        sebiaok = 0
        sebiaojl = 0
        jiancexian = ""
        ' makexianjl is a String, so assigning 0 stores the text "0", not an empty string.
        makexianjl = 0
        quanmianA = 0
        quanmianB = 0
        quanmianC = 0
        quanmianD = 0
        bangunA = 0
        bangunB = 0
        bangunC = 0
        paibantu = ""
        bz = ""
        sysTime = ""
        tdyy = ""
        ' Sixteen distinct jh members are emptied in this block; the rest, such as tljh and all
        ' the Jj members, are left as they were.
        jh.hgjh = ""
        jh.lkjh = ""
        jh.jbjh = ""
        jh.chchjh = ""
        jh.mchjh = ""
        jh.jjjh = ""
        jh.dtjh = ""
        jh.ymjh = ""
        jh.ddjh = ""
        jh.dljh = ""
        jh.wyjh = ""
        jh.zjjh = ""
        jh.gjjh = ""
        jh.zzbjh = ""
        jh.hgjh = ""
        jh.txjh = ""
        jh.pbjh = ""
        ' Sixteen jincj members are emptied here; members such as dtgx, tl, dlx and the jj ones
        ' keep their values.
        jincj.lk = ""
        jincj.jb = ""
        jincj.chch = ""
        jincj.mch = ""
        jincj.jj = ""
        jincj.dt = ""
        jincj.ym = ""
        jincj.dd = ""
        jincj.dl = ""
        jincj.wy = ""
        jincj.zj = ""
        jincj.gj = ""
        jincj.zzb = ""
        jincj.hg = ""
        jincj.tx = ""
        jincj.pb = ""
        wancheng.lkwc = ""
        wancheng.jbwc = ""
        wancheng.chchwc = ""
        wancheng.mchwc = ""
        wancheng.jjwc = ""
        wancheng.dtwc = ""
        wancheng.ymwc = ""
        wancheng.ddwc = ""
        wancheng.dlwc = ""
        wancheng.wywc = ""
        wancheng.zjwc = ""
        wancheng.gjwc = ""
        wancheng.zzbwc = ""
        wancheng.hgwc = ""
        wancheng.txwc = ""
        wancheng.pbwc = ""
        diaokeshendu = ""
        ptbtz = False
    End Sub

End Class
