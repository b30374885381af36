' Builds the SQL text that inserts one work order into "WorkSystem" from a CBan2_0 object, and can
' add a second insert into sa_jeiyong. GetInsertSql first flattens the SeXu and chicun arrays into
' comma lists and formats several size and option strings. It then runs SELECT lookups through
' g_Data for marks, detection-line colours, unit names, images and barcodes, and gathers them into
' SheetInfo. Finally it calls Tools.InitcomposeStr, sets every field with SetTxtValue or
' SetNumValue, and calls ComposetoStr last. The method also writes to ban: colour codes "0" in
' jcxDetail and in the first gdDetail colour become "全色".
Imports TELLEVAN.DataBase
Imports System.Data.SqlClient
Partial Public Class TBan2_0

   Public Function GetInsertSql(ByVal ban As CBan2_0, ByVal jiehuoren As String, ByVal zzbPlanTime As String) As String
        Dim gybhList, yanseList, bangunly As String
        Dim sql As String
        Dim ddgyList As String
        Dim xhs() As String
        Dim chengyinwu, dutou, jiancao, dxgg As String
        Dim dksdList As String
        Dim dtProduct As DataTable
        Dim isImage As Integer '是否有版图
        Dim Gdwh As String '光电单元的文字(光电的大小和位置)
        Dim SheetInfo, GdFashe As String
        Dim TxGongYi As Double  '套线工艺
        Dim sqlstr As String
        Dim zhzbXs As Double
        Dim TuoBaiqk As String
        Dim i As Integer
        Dim jgzs As Integer
        Dim jgxh As String
        Dim ysfs, hxsf As String
        Dim xhList As String
        Dim chccs As String
        Dim llccList As String
        ' Every list starts as "" because the loops below test for "" to choose between starting a
        ' list and appending ", item". With an empty SeXu the first loop never runs, so all these
        ' lists stay "".
        xhList = ""
        ddgyList = ""
        dksdList = ""
        gybhList = ""
        yanseList = ""
        ysfs = ""
        hxsf = ""
        llccList = ""
        chccs = ""
        ' Builds xhList with one comma-separated slot per SeXu entry. Entries with empty xh, or bs
        ' empty or "0", leave an empty slot, so slot positions still match SeXu indexes. Example:
        ' xh "1", "", "2,3" (the second skipped) gives "1,,2;3".
        For jjj As Integer = 0 To ban.SeXu.Length - 1
            ' xhList is only empty before the first slot is written, so this branch starts each list
            ' and the Else branch appends to it.
            If xhList = "" Then
                If ban.SeXu(jjj).xh <> "" And ban.SeXu(jjj).bs <> "" And ban.SeXu(jjj).bs <> "0" Then
                    If jjj = ban.SeXu.Length - 1 Then
                        xhList = ban.SeXu(jjj).xh.Replace(",", ";")
                    Else
                        xhList = ban.SeXu(jjj).xh.Replace(",", ";") + ","
                    End If
                Else
                    If jjj <> ban.SeXu.Length - 1 Then
                        xhList = ","
                    End If
                End If
                ' yanse and ddgy are added only when non-empty, so their positions do not have to
                ' line up with SeXu indexes the way xhList slots do.
                If ban.SeXu(jjj).yanse <> "" Then
                    yanseList = ban.SeXu(jjj).yanse
                End If
                If ban.SeXu(jjj).ddgy <> "" Then
                    ddgyList = ban.SeXu(jjj).ddgy
                End If

                ' xhList can only be "" when jjj is 0, because any earlier pass writes either an
                ' xh or a ",". So dksd, gybh, hxsf and yinshuafsh each add one item for every SeXu
                ' entry.
                dksdList = ban.SeXu(jjj).dksd.ToString
                gybhList = ban.SeXu(jjj).gybh.ToString
                hxsf = ban.SeXu(jjj).hxsf.ToString
                ysfs = ban.SeXu(jjj).yinshuafsh.ToString
            Else
                If ban.SeXu(jjj).xh <> "" And ban.SeXu(jjj).bs <> "" And ban.SeXu(jjj).bs <> "0" Then
                    If jjj = ban.SeXu.Length - 1 Then
                        xhList = xhList + ban.SeXu(jjj).xh.Replace(",", ";")
                    Else
                        xhList = xhList + ban.SeXu(jjj).xh.Replace(",", ";") + ","
                    End If
                Else
                    If jjj <> ban.SeXu.Length - 1 Then
                        xhList = xhList + ","
                    End If
                End If
                If ban.SeXu(jjj).yanse <> "" Then
                    yanseList = yanseList + "," + ban.SeXu(jjj).yanse
                End If
                If ban.SeXu(jjj).ddgy <> "" Then
                    ddgyList = ddgyList + "," + ban.SeXu(jjj).ddgy
                End If
                dksdList = dksdList + "," + ban.SeXu(jjj).dksd.ToString
                gybhList = gybhList + "," + ban.SeXu(jjj).gybh.ToString
                hxsf = hxsf + "," + ban.SeXu(jjj).hxsf.ToString
                ysfs = ysfs + "," + ban.SeXu(jjj).yinshuafsh.ToString
            End If


        Next
        ' Semicolons go back to commas so that each xh of a multi-value entry is matched
        ' separately. Empty slots become "" elements, which the check below skips. For example,
        ' "1,,2;3" splits into "1", "", "2", "3".
        xhs = xhList.Replace(";", ",").Split(",")
        For I = 0 To xhs.Length - 1
            If xhs(I) <> "" Then
                ' Every chicun entry whose xh matches adds one llcc and one chcc, in xhList order. A
                ' repeated xh adds its sizes again.
                For J As Integer = 0 To ban.chicun.Length - 1
                    If xhs(I) = ban.chicun(J).xh Then
                        If llccList = "" Then
                            llccList = ban.chicun(J).llcc.ToString
                        Else
                            llccList = llccList + "," + ban.chicun(J).llcc.ToString
                        End If
                        If chccs = "" Then
                            chccs = ban.chicun(J).chcc.ToString
                        Else
                            chccs = chccs + "," + ban.chicun(J).chcc.ToString
                        End If
                    End If
                Next
            End If
        Next
        ' Joins the two values with "/"; for example, "PE" and 30 give "PE/30".
        chengyinwu = System.Convert.ToString(ban.chengyinwu) & "/" & System.Convert.ToString(ban.chengyinwukd)

        Dim zhibanziliao As String

        ' The horizontal and vertical values are joined with "*"; for example, 100 and 200 give
        ' "100*200".
        dxgg = System.Convert.ToString(ban.dygg_hx) & "*" & System.Convert.ToString(ban.dygg_zx)
        ' Picks one of three labels from the two counts. xinliao_zs 0 with yuangun_zs 5 gives
        ' "原辊", both non-zero gives "新+原", and any other case, including both zero, keeps "新料".
        bangunly = "新料"
        If ban.xinliao_zs = 0 And ban.yuangun_zs <> 0 Then
            bangunly = "原辊"
        End If
        If ban.xinliao_zs <> 0 And ban.yuangun_zs <> 0 Then
            bangunly = "新+原"
        End If
        zhibanziliao = ""
        ' Each item is name, a full-width colon, then num and unitName written together. Items are
        ' joined by the full-width comma "，", not the ASCII comma used elsewhere. An empty array
        ' leaves "".
        For I = 0 To ban.zhibanziliao.Length - 1
            If zhibanziliao = "" Then
                zhibanziliao = ban.zhibanziliao(I).name & "：" & ban.zhibanziliao(I).num & ban.zhibanziliao(I).unitName
            Else
                zhibanziliao = zhibanziliao + "，" + ban.zhibanziliao(I).name & "：" & ban.zhibanziliao(I).num & ban.zhibanziliao(I).unitName
            End If
        Next

        ' The four values always appear in the order waijing, neijing, xiedu, houdu, separated by
        ' commas.
        dutou = System.Convert.ToString(ban.dutou_waijing) + "," + System.Convert.ToString(ban.dutou_neijing) + "," + System.Convert.ToString(ban.dutou_xiedu) + "," + System.Convert.ToString(ban.dutou_houdu)
        jiancao = System.Convert.ToString(ban.jcWidth) & "*" & System.Convert.ToString(ban.jcheight)
        ' jcsj is checked first, then jcdz, then jcdy, so only one of the four labels is added.
        ' The jczj part then always adds either "/直键" or a bare "/". For example, width 10, height
        ' 5, jcdz only: "10*5/单左/".
        If ban.jcsj = True Then
            jiancao = jiancao & "/双键"
        ElseIf ban.jcdz = True Then
            jiancao = jiancao & "/单左"
        ElseIf ban.jcdy = True Then
            jiancao = jiancao & "/单右"
        Else
            jiancao = jiancao & "/无键"
        End If
        If ban.jczj = True Then
            jiancao = jiancao & "/直键"
        Else
            jiancao = jiancao & "/"
        End If

        ' isImage is 1 for any drawing method other than 无. It also decides below whether the "P"
        ' factor is read.
        If ban.zuotufangshi = "无" Then
            isImage = 0
        Else
            isImage = 1
        End If
        TxGongYi = 0
        zhzbXs = 0
        ' Any failure leaves a factor at 0. If only the "P" call fails, zhzbXs keeps its "H" value
        ' and TxGongYi stays 0.
        Try
            ' Both calls pass the same arguments except for the last one, "H" or "P". pzs and
            ' zhshu are passed as strings. The "H" result goes to the "gongyi" field and the "P"
            ' result to "TxGongyi".
            zhzbXs = getZhiZuoBuXS(ban.guilei, ban.shejilx, ban.zuotufangshi, ban.zuogaofangshi, ban.yinshualb, ban.xilieLb, "" & System.Convert.ToString(ban.pzs), "" & System.Convert.ToString(ban.zhshu), ban.khming, "H")
            If isImage = 1 Then
                TxGongYi = getZhiZuoBuXS(ban.guilei, ban.shejilx, ban.zuotufangshi, ban.zuogaofangshi, ban.yinshualb, ban.xilieLb, "" & System.Convert.ToString(ban.pzs), "" & System.Convert.ToString(ban.zhshu), ban.khming, "P")
            End If
        Catch

        End Try

        ' Only the first detail entry of a mark group is looked up. Groups are tried in the order
        ' qmkx, hmkx, zmkx, and the next one runs only while the result so far is "". qmkx must
        ' equal 1 here, while the other two only need to be non-zero.
        Dim makexMain As String
        makexMain = ""
        If ban.qmkx = 1 Then
            makexMain = ModCommonVariable.g_Data.GetOneResult("select MKX03 from sb_CustomerMKX where MKX01 = '" & Replace(System.Convert.ToString(ban.qmkxDetail(0).MarkType), "'", "''") & "'")
        End If
        If makexMain = "" And ban.hmkx <> 0 Then
            makexMain = ModCommonVariable.g_Data.GetOneResult("select MKX03 from sb_CustomerMKX where MKX01 = '" & Replace(System.Convert.ToString(ban.hmkxDetail(0).MarkType), "'", "''") & "'")
        End If
        If makexMain = "" And ban.zmkx <> 0 Then
            makexMain = ModCommonVariable.g_Data.GetOneResult("select MKX03 from sb_CustomerMKX where MKX01 = '" & Replace(System.Convert.ToString(ban.zmkxDetail(0).MarkType), "'", "''") & "'")
        End If

        '码刻线位置
        Dim makexpo As String
        Dim mkxQian, mkxZhong, mkxHou As Integer
        Dim firstX, lastX As Double
        makexpo = ""
        mkxQian = 0
        mkxHou = 0
        mkxZhong = 0
        ' Any non-zero flag, qmkx included, enters this block. Each mark posX is compared with the
        ' unitX of the first and last dy entries. A value below firstX sets the first flag, and a
        ' value strictly between firstX and lastX sets the middle flag. Anything else, including a
        ' value exactly equal to firstX or lastX, sets the last flag. For example, with firstX 10
        ' and lastX 90, posX 5, 50 and 10 give 前, 中 and 后.
        If ban.qmkx <> 0 OrElse ban.hmkx <> 0 OrElse ban.zmkx <> 0 Then
            firstX = ban.dy(0).unitX
            lastX = ban.dy(ban.dy.Length - 1).unitX
            If ban.qmkx <> 0 Then
                For index As Integer = 0 To ban.qmkxDetail.Length - 1
                    If ban.qmkxDetail(index).posX < firstX Then
                        mkxQian = 1
                    ElseIf ban.qmkxDetail(index).posX > firstX And ban.qmkxDetail(index).posX < lastX Then
                        mkxZhong = 1
                    Else
                        mkxHou = 1
                    End If
                Next
            End If
            If ban.hmkx <> 0 Then
                For index As Integer = 0 To ban.hmkxDetail.Length - 1
                    If ban.hmkxDetail(index).posX < firstX Then
                        mkxQian = 1
                    ElseIf ban.hmkxDetail(index).posX > firstX And ban.hmkxDetail(index).posX < lastX Then
                        mkxZhong = 1
                    Else
                        mkxHou = 1
                    End If
                Next
            End If
            If ban.zmkx <> 0 Then
                For index As Integer = 0 To ban.zmkxDetail.Length - 1
                    If ban.zmkxDetail(index).posX < firstX Then
                        mkxQian = 1
                    ElseIf ban.zmkxDetail(index).posX > firstX And ban.zmkxDetail(index).posX < lastX Then
                        mkxZhong = 1
                    Else
                        mkxHou = 1
                    End If
                Next
            End If
            ' The labels are always written in the fixed order 前, 中, 后, each at most once,
            ' whatever order the marks are in. For example, flags for first and last give "前后".
            If mkxQian = 1 AndAlso makexpo = "" Then
                makexpo = "前"
            End If
            If mkxZhong = 1 Then
                If makexpo = "" Then
                    makexpo = "中"
                Else
                    makexpo = makexpo & "中"
                End If
            End If
            If mkxHou = 1 Then
                If makexpo = "" Then
                    makexpo = "后"
                Else
                    makexpo = makexpo & "后"
                End If
            End If
        End If
        ' The "/" is always added, so when there are no marks, or the lookups return "", the field
        ' is just "/" or "/前" and so on.
        makexMain = makexMain + "/" + makexpo

        Dim jcxwidth As String        '检测宽度
        Dim jcxColor As String
        Dim jcxTuobai As String
        Dim jcxWangCheng As String
        jcxwidth = ""
        jcxColor = ""
        jcxTuobai = ""
        jcxWangCheng = ""

        ' indexArr holds the positions of jcxDetail sorted by posX with a bubble sort; jcxDetail
        ' itself is not reordered. Equal posX values are never swapped, so they keep their
        ' original order. For example, posX 30, 10, 20 give indexArr 1, 2, 0. An empty jcxDetail
        ' makes indexArr empty, and all the lists stay "".
        If ban.jcx = 1 Then
            Dim indexArr(ban.jcxDetail.Length - 1) As Integer
            For index As Integer = 0 To indexArr.Length - 1
                indexArr(index) = index
            Next
            For index As Integer = 0 To indexArr.Length - 1
                For index2 As Integer = 0 To indexArr.Length - 1 - index - 1
                    If ban.jcxDetail(indexArr(index2)).posX > ban.jcxDetail(indexArr(index2 + 1)).posX Then
                        Dim t As Integer = indexArr(index2)
                        indexArr(index2) = indexArr(index2 + 1)
                        indexArr(index2 + 1) = t
                    End If
                Next
            Next
            For index As Integer = 0 To indexArr.Length - 1
                If jcxwidth = "" Then
                    jcxwidth = System.Convert.ToString(ban.jcxDetail(indexArr(index)).width)
                Else
                    jcxwidth = jcxwidth + "," + System.Convert.ToString(ban.jcxDetail(indexArr(index)).width)
                End If
                ' The colour is overwritten on the caller's object before the lookup, so sb_color
                ' is then queried with "全色" instead of "0".
                If ban.jcxDetail(indexArr(index)).color = "0" Then
                    ban.jcxDetail(indexArr(index)).color = "全色"
                End If
                ' Width, colour, tuobai and wangc are each appended in the sorted posX order, one
                ' comma-separated item per detection line.
                If jcxColor = "" Then
                    '检测线颜色
                    jcxColor = g_Data.GetOneResult("select COL04 from sb_color where COL01='" & Replace(System.Convert.ToString(ban.jcxDetail(indexArr(index)).color), "'", "''") & "'")
                Else
                    jcxColor = jcxColor + "," + g_Data.GetOneResult("select COL04 from sb_color where COL01='" & Replace(System.Convert.ToString(ban.jcxDetail(indexArr(index)).color), "'", "''") & "'")
                End If
                ' Each detection line adds "是" when tuobai is True and "否" otherwise.
                If ban.jcxDetail(indexArr(index)).tuobai = True Then
                    If jcxTuobai = "" Then
                        jcxTuobai = "是"
                    Else
                        jcxTuobai = jcxTuobai & ",是"
                    End If
                Else
                    If jcxTuobai = "" Then
                        jcxTuobai = "否"
                    Else
                        jcxTuobai = jcxTuobai & ",否"
                    End If
                End If
                If jcxWangCheng = "" Then
                    jcxWangCheng = System.Convert.ToString(ban.jcxDetail(indexArr(index)).wangc)
                Else
                    jcxWangCheng = jcxWangCheng + "," + System.Convert.ToString(ban.jcxDetail(indexArr(index)).wangc)
                End If
            Next
        End If
        Gdwh = ""
        SheetInfo = ""
        GdFashe = ""
        TuoBaiqk = ""
        ' Gdwh is "width*height". Only the first colour has "0" replaced, so a "0" in any later
        ' colour is still looked up as the number 0.
        If ban.gd = 1 Then
            Gdwh = System.Convert.ToString(ban.gdDetail.width) & "*" & System.Convert.ToString(ban.gdDetail.height)
            Dim str1 As String = ""
            If ban.gdDetail.color(0).name = "0" Then
                ban.gdDetail.color(0).name = "全色"
            End If
            ' Only colours whose status is True are listed. Convert.ToInt32 is used as a numeric
            ' test. A numeric name is looked up in sb_color without quotes. A name that fails to
            ' convert, such as "全色", throws and is used as written, and so does a name whose
            ' lookup throws.
            For i = 0 To ban.gdDetail.color.Length - 1
                If ban.gdDetail.color(i).status Then
                    If str1 = "" Then
                        Try
                            Convert.ToInt32(ban.gdDetail.color(i).name)
                            str1 = g_Data.GetOneResult("select COL04 from sb_color where COL01=" & ban.gdDetail.color(i).name & "")
                        Catch ex As Exception
                            str1 = ban.gdDetail.color(i).name
                        End Try
                    Else
                        Try
                            Convert.ToInt32(ban.gdDetail.color(i).name)
                            str1 = str1 & "," & g_Data.GetOneResult("select COL04 from sb_color where COL01=" & ban.gdDetail.color(i).name & "")
                        Catch ex As Exception
                            str1 = str1 & "," & ban.gdDetail.color(i).name
                        End Try
                    End If
                End If
            Next
            GdFashe = str1
            If ban.gdDetail.tuobai = True Then
                TuoBaiqk = "是"
            Else
                TuoBaiqk = "否"
            End If
        End If

        ' The plate number has its single quotes doubled once, and this value is reused in every
        ' query below.
        Dim banhaoSql As String = Replace(System.Convert.ToString(ban.banhao), "'", "''")
        ' dtProduct lists each distinct IFL09 group among rows whose IFL18 is null or 0. The next
        ' query maps IFL07 1 to 'H', 2 to 'B' and any other value to '0'. It keeps the raw IFL07
        ' as 顺序 so that names come out in IFL07 order within each group.
        sqlstr = "select distinct IFL09 from PRDIFL where IFL02= '" & banhaoSql & "' and isnull(IFL18,0)=0"
        dtProduct = ModCommonVariable.g_Data.GetDataTable(sqlstr)
        Dim dr2() As DataRow
        Dim dr3() As DataRow
        Dim strTmp As String
        Dim dtPrDetail As DataTable
        Dim dtBgDetail As DataTable
        sqlstr = "select distinct IFL09,(case when IFL07=1 then 'H' when IFL07=2 then 'B' else '0' end) as IFL07,IFL07 as 顺序 from PRDIFL where IFL02= '" & banhaoSql & "' and isnull(IFL18,0)=0 order by IFL09,顺序"
        dtPrDetail = ModCommonVariable.g_Data.GetDataTable(sqlstr)
        ' Rows with IFL07 above 2 show whether a group also has other units, which adds an
        ' unlettered name below.
        sqlstr = "select * from PRDIFL where IFL02= '" & banhaoSql & "' and isnull(IFL18,0)=0 and IFL07>2"
        dtBgDetail = ModCommonVariable.g_Data.GetDataTable(sqlstr)
        Dim ProductInfo As String
        Dim Product As DataRow
        Dim jcstr As String
        ProductInfo = ""
        ' dtProduct and dtPrDetail use the same filter, so an empty dtPrDetail means there are no
        ' units at all, and the name is just the plate number.
        If dtPrDetail.Rows.Count = 0 Then '只有单个单元的情况
            ProductInfo = ban.banhao
        Else
            ' For each group, every H or B row adds banhao & IFL09 & letter. The group then adds
            ' banhao & IFL09 with no letter when it has no H or B rows, or when it has IFL07 > 2
            ' rows. For example, banhao "A1" and group "2" with IFL07 values 1 and 3 give
            ' "A12H,A12".
            For Each Product In dtProduct.Rows
                dr2 = dtPrDetail.Select("IFL09 = '" & Replace(Product("IFL09").ToString, "'", "''") & "' and IFL07 <> '0'", "顺序")
                dr3 = dtBgDetail.Select("IFL09 = '" & Replace(Product("IFL09").ToString, "'", "''") & "'")
                If dr2.Length <> 0 Then
                    For i2 As Integer = 0 To dr2.Length - 1
                        If ProductInfo = "" Then '第一个单元
                            If Product("IFL09").ToString = "" Then 'IFL09 为空，只有单元只有一个的时候
                                ProductInfo = ban.banhao & dr2(i2)("IFL07")
                            Else
                                ProductInfo = System.Convert.ToString(ban.banhao) & Product("IFL09").ToString & System.Convert.ToString(dr2(i2)("IFL07"))
                            End If
                        Else '第二个单元
                            If Product("IFL09").ToString = "" Then 'IFL09 为空，只有单元只有一个的时候
                                ProductInfo = ProductInfo & "," & System.Convert.ToString(ban.banhao) & System.Convert.ToString(dr2(i2)("IFL07"))
                            Else
                                ProductInfo = ProductInfo & "," & System.Convert.ToString(ban.banhao) & Product("IFL09").ToString & System.Convert.ToString(dr2(i2)("IFL07"))
                            End If
                        End If
                    Next
                End If
                If dr2.Length = 0 OrElse dr3.Length <> 0 Then
                    If ProductInfo = "" Then '包含背景单元的情况只有一个单元的时候
                        If Product("IFL09").ToString = "" Then 'IFL09 为空，只有单元只有一个的时候
                            ProductInfo = ban.banhao
                        Else
                            ProductInfo = System.Convert.ToString(ban.banhao) & Product("IFL09").ToString
                        End If
                    Else
                        If Product("IFL09").ToString = "" Then 'IFL09 为空，只有单元只有一个的时候
                            ProductInfo = ProductInfo & "," & System.Convert.ToString(ban.banhao)
                        Else
                            ProductInfo = ProductInfo & "," & System.Convert.ToString(ban.banhao) & Product("IFL09").ToString
                        End If
                    End If
                End If
            Next
        End If

        ' Builds one "[IFE03,IFE04]" pair, with both values cast through float to text. It is
        ' placed after "单元:" in SheetInfo.
        sqlstr = "select '[' + cast(cast(IFE03 as float) as varchar(20)) + ',' +  cast(cast(IFE04 as float) as varchar(20)) + ']' from PRDIFE where IFE02= '" & banhaoSql & "'"
        jcstr = g_Data.GetOneResult(sqlstr)

        ' SheetInfo is one string whose sections are separated by "<br>" tags, starting with the
        ' unit names and the unit size.
        SheetInfo = "名称:" & ProductInfo & "<br>单元:" & jcstr

        ' The background-unit section is added only when the IFL18 = 1 query returns non-empty
        ' text. It is named with the plate number followed by "BJ".
        sqlstr = "select '[' + cast(cast(IFL13 as float) as varchar(20)) + ',' +  cast(cast(IFL14 as float) as varchar(20)) + ']' as 大小 from PRDIFL where IFL02= '" & banhaoSql & "' and isnull(IFL18,0)=1"
        strTmp = g_Data.GetOneResult(sqlstr)
        If strTmp <> "" Then
            SheetInfo = SheetInfo & "<br>背景单元:" & System.Convert.ToString(ban.banhao) & "BJ" & ",大小:" & strTmp
        End If

        '图片
        sqlstr = "select IFM05 as 名称,"
        ' Each image row adds a name, a "[w,h]" size and an "[x,y]" position, each after its own
        ' "<br>". Rows are ordered by IFM08, the first position value, and ProductInfo is reused
        ' here only as a temporary.
        sqlstr = sqlstr & " '[' + cast(cast(IFM06 as float) as varchar(20)) + ',' +  cast(cast(IFM07 as float) as varchar(20)) + ']' as 大小, "
        sqlstr = sqlstr & " '[' + cast(cast(IFM08 as float) as varchar(20)) + ',' +  cast(cast(IFM09 as float) as varchar(20)) + ']' as 位置 "
        sqlstr = sqlstr & " from PRDIFM where IFM02= '" & banhaoSql & "' order by IFM08"
        dtProduct = g_Data.GetDataTable(sqlstr)
        For i = 0 To dtProduct.Rows.Count - 1
            ProductInfo = "<br>名称:" & dtProduct.Rows(i).Item("名称").ToString
            ProductInfo = ProductInfo & "<br>大小:" & dtProduct.Rows(i).Item("大小").ToString
            ProductInfo = ProductInfo & "<br>位置:" & dtProduct.Rows(i).Item("位置").ToString
            SheetInfo = SheetInfo & ProductInfo
        Next i

        '条形码
        sqlstr = "select IFR04 as 名称,"
        ' For barcodes the first size value comes from IFR05, and the second comes from a PRDIFJ
        ' subquery on the same plate number. Rows are ordered by IFR06.
        sqlstr = sqlstr & "  '[' + cast(cast(IFR05 as float) as varchar(20)) + ',' +  (select cast(cast(IFJ04 as float) as varchar(20)) from PRDIFJ where IFJ02='" & banhaoSql & "') + ']' as 大小, "
        sqlstr = sqlstr & "  '[' + cast(cast(IFR06 as float) as varchar(20)) + ',' +  cast(cast(IFR07 as float) as varchar(20)) + ']' as 位置  "
        sqlstr = sqlstr & "  from PRDIFR where IFR02= '" & banhaoSql & "' order by IFR06"
        dtProduct = g_Data.GetDataTable(sqlstr)
        For i = 0 To dtProduct.Rows.Count - 1
            ProductInfo = "<br>名称:" & dtProduct.Rows(i).Item("名称").ToString
            ProductInfo = ProductInfo & "<br>大小:" & dtProduct.Rows(i).Item("大小").ToString
            ProductInfo = ProductInfo & "<br>位置:" & dtProduct.Rows(i).Item("位置").ToString
            SheetInfo = SheetInfo & ProductInfo
        Next i

        jgxh = ""
        jgzs = 0

        For I = 0 To ban.SeXu.Length - 1
            If ban.SeXu(I).bs <> "0" AndAlso ban.SeXu(I).bs <> "" Then
                ' Collects xh of entries whose ddgycode is 2, 3 or 4 and sums their bs. Here an
                ' empty xh is not skipped, and bs must parse as an integer, since only "0" and
                ' empty are excluded.
                If ban.SeXu(I).ddgycode = 2 OrElse ban.SeXu(I).ddgycode = 3 OrElse ban.SeXu(I).ddgycode = 4 Then
                    If jgxh = "" Then
                        jgxh = ban.SeXu(I).xh
                    Else
                        jgxh = jgxh + "," + ban.SeXu(I).xh
                    End If
                    ' For example, entries with bs "2" and "3" whose ddgycode is 2 and 4 give jgzs
                    ' 5 and two xh items in jgxh.
                    jgzs = jgzs + System.Convert.ToInt32(ban.SeXu(I).bs)
                End If
            End If
        Next

        Dim sCompany As String
        ' The department name with code '001' fills the "company" field. It is also written into
        ' the sa_jeiyong insert below.
        sCompany = g_Data.GetOneResult("select [cDeptName] from [sb_Department] where [cDeptCode]='001'")
        Dim scb As String = ""
        Dim bsc As String
        ' bsc comes from the salesperson record matching ban.ywybh, while scb is always sent as
        ' "".
        bsc = g_Data.GetOneResult("select [cFeature30] from [sb_Person2_0] where [sysPerID]='" & Replace(System.Convert.ToString(ban.ywybh), "'", "''") & "'")


        Dim yinshuafs2_0 As String

        ' Only "0" gives "里印"; any other value, including "", gives "表印".
        If ban.yinshufs = "0" Then
            yinshuafs2_0 = "里印"
        Else
            yinshuafs2_0 = "表印"
        End If

        ' Every field is set between this call and ComposetoStr below. Fields with no source are
        ' passed Nothing, or 0 for numeric fields.
        Tools.InitcomposeStr()
        Tools.SetTxtValue("banhao", ban.banhao)
        Tools.SetTxtValue("hetongbh", ban.hetongbh)
        Tools.SetTxtValue("yuanbanhao", ban.yuanbanhao)
        Tools.SetNumValue("zhshu", System.Convert.ToDouble(ban.zhshu))
        Tools.SetTxtValue("xh", xhList)
        Tools.SetTxtValue("yanse", yanseList)
        Tools.SetNumValue("gongyi", zhzbXs)
        Tools.SetTxtValue("diaokegongyi", ddgyList)
        Tools.SetTxtValue("pming", ban.pming)
        Tools.SetTxtValue("khming", ban.khming)
        Tools.SetTxtValue("banlei", ban.banlei)
        Tools.SetTxtValue("guilei", ban.guilei)
        Tools.SetTxtValue("fenlei", ban.fenlei)
        Tools.SetTxtValue("scb", scb)
        Tools.SetTxtValue("bsc", bsc)
        Tools.SetTxtValue("zhuangtai", "在制")
        ' The send time is taken from the server when the SQL is built, not when it is run.
        Tools.SetTxtValue("sendpttime", toolsfrm.GetServerTime())
        Tools.SetTxtValue("jgrqi", ban.jgrqi)
        Tools.SetTxtValue("yfrqi", ban.yfrqi)
        Tools.SetTxtValue("rukurqi", Nothing)
        Tools.SetTxtValue("fbrqi", Nothing)
        Tools.SetTxtValue("ywtjrqi", Nothing)
        Tools.SetTxtValue("jiaohuofs", ban.jiaohuofs)
        Tools.SetTxtValue("yinshualb", ban.yinshualb)
        Tools.SetTxtValue("ccxtzs", Nothing)
        Tools.SetTxtValue("daixing", ban.daixing)
        Tools.SetTxtValue("yinshuafs", yinshuafs2_0)
        Tools.SetTxtValue("chengyinwu", chengyinwu)
        Tools.SetTxtValue("youme", ban.youme)
        Tools.SetTxtValue("shejilx", ban.shejilx)
        Tools.SetTxtValue("shejiren", ban.shejiren)
        Tools.SetTxtValue("tiaomabh", ban.tiaomabh)
        Tools.SetTxtValue("zhenghao", ban.zhenghao)
        Tools.SetTxtValue("danyuancc", dxgg)
        Tools.SetTxtValue("toumingbian", Nothing)
        Tools.SetTxtValue("makexian", makexMain)
        Tools.SetTxtValue("zhibanziliao", zhibanziliao)
        Tools.SetNumValue("bchang", ban.bchang)
        Tools.SetNumValue("zhchang", ban.zhchang)
        Tools.SetNumValue("dizeng", ban.dizeng)
        Tools.SetNumValue("zhjing", ban.zhijing)
        Tools.SetTxtValue("bangunly", bangunly)
        Tools.SetNumValue("zidailiaozs", System.Convert.ToDouble(ban.zidailiao_zs))
        Tools.SetTxtValue("zidailiaoxh", ban.zidailiao_bs)
        Tools.SetTxtValue("zidailiaowz", ban.zidailiao_wz)
        Tools.SetTxtValue("dutou", dutou)
        Tools.SetTxtValue("jiancao", jiancao)
        Tools.SetNumValue("bihouyq", ban.xinliao_gbh)
        Tools.SetTxtValue("dongpinghegqy", ban.dongpinghengyq)
        Tools.SetTxtValue("banleibie", ban.banleibie)
        Tools.SetTxtValue("tuzhihao", ban.tuzhihao)
        Tools.SetTxtValue("zuogaoqy", ban.zuogaoyq)
        Tools.SetTxtValue("diaokeyq", ban.diaokeyq)
        Tools.SetTxtValue("jijiayq", ban.jijiayq)
        Tools.SetTxtValue("dutongqy", ban.dutongyq)
        Tools.SetTxtValue("dugeyq", ban.dugeyq)
        Tools.SetTxtValue("dayangyq", ban.dayangyq)
        Tools.SetTxtValue("fabanyq", ban.fabanyq)
        Tools.SetNumValue("hengpai", System.Convert.ToDouble(ban.bmpl_hx))
        Tools.SetNumValue("shupai", System.Convert.ToDouble(ban.bmpl_zx))
        Tools.SetTxtValue("paibancx", Nothing)
        Tools.SetTxtValue("chuxueyanse", Nothing)
        Tools.SetTxtValue("jiancexian", jcxwidth)
        Tools.SetTxtValue("jiancexianwz", jcxColor)
        Tools.SetTxtValue("makexianjl", Nothing)
        Tools.SetTxtValue("guangdian", Gdwh)
        Tools.SetTxtValue("shidiaokuai", Nothing)
        Tools.SetTxtValue("wufengsm", Nothing)
        Tools.SetTxtValue("paibanneicx", Nothing)
        Tools.SetTxtValue("yblb", Nothing)
        Tools.SetNumValue("pb", 0)
        Tools.SetNumValue("czb", 0)
        Tools.SetNumValue("chongzhi", 0)
        Tools.SetNumValue("duopinzhong", System.Convert.ToDouble(ban.pzs))
        Tools.SetNumValue("jiezhou", 0)
        Tools.SetTxtValue("djbm", "网上登记")
        Tools.SetTxtValue("fgyy", Nothing)
        Tools.SetTxtValue("tdyy", Nothing)
        ' Here the text has its single quotes doubled before it is passed to SetTxtValue; the
        ' other text fields are passed as they are.
        Tools.SetTxtValue("paibantu", ban.PaiBanTu.Replace("'", "''"))
        Tools.SetTxtValue("lianxiren", ban.lianxiren)
        Tools.SetTxtValue("dianhua", ban.dianhua)
        ' "ywy" gets the jiehuoren argument, while "ywName" below gets ban.ywy.
        Tools.SetTxtValue("ywy", jiehuoren)
        Tools.SetTxtValue("shgr", Nothing)
        Tools.SetTxtValue("jshr", Nothing)
        Tools.SetTxtValue("hg", Nothing)
        Tools.SetTxtValue("tx", Nothing)
        Tools.SetTxtValue("Gytx", Nothing)
        ' ban.zuogaoyq fills both "zuogaoqy" and "gyhg".
        Tools.SetTxtValue("gyhg", ban.zuogaoyq)
        Tools.SetTxtValue("gypb", Nothing)
        Tools.SetTxtValue("gyjj", Nothing)
        Tools.SetTxtValue("gydt", Nothing)
        Tools.SetTxtValue("gyym", Nothing)
        Tools.SetTxtValue("gytp", Nothing)
        Tools.SetTxtValue("gydd", Nothing)
        Tools.SetTxtValue("gydl", Nothing)
        Tools.SetTxtValue("gylp", Nothing)
        Tools.SetTxtValue("wygy", Nothing)
        Tools.SetTxtValue("zjgy", Nothing)
        Tools.SetTxtValue("diaokeshendu", dksdList)
        Tools.SetTxtValue("company", sCompany)

        Tools.SetTxtValue("llcc", llccList)
        Tools.SetTxtValue("chcc", chccs)
        Tools.SetNumValue("zhangli", ban.zhangli)
        Tools.SetNumValue("libian", ban.libian)
        Tools.SetTxtValue("shidiaokuaiwz", Nothing)
        Tools.SetTxtValue("beizhu", Nothing)
        Tools.SetTxtValue("tj", Nothing)
        Tools.SetTxtValue("dengji", Nothing)
        Tools.SetTxtValue("ywName", ban.ywy)
        Tools.SetTxtValue("ywTel", ban.dianhua)
        ' Sent as the text "0" or "1", matching the drawing-method test above.
        Tools.SetTxtValue("isImage", isImage.ToString())
        Tools.SetNumValue("IsKanYang", ban.kanyang)
        Tools.SetNumValue("TxGongyi", TxGongYi)
        Tools.SetTxtValue("ZuoTuFangShi", ban.zuotufangshi)
        Tools.SetTxtValue("ZuoGaoFanShi", ban.zuogaofangshi)
        Tools.SetTxtValue("xiliehuoMain", ban.xllZbh)
        ' When jiehuoren is "", Sfjh is set as text Nothing rather than the number 0.
        If jiehuoren <> "" Then
            Tools.SetNumValue("Sfjh", 1)
        Else
            Tools.SetTxtValue("Sfjh", Nothing)
        End If
        Tools.SetNumValue("BanType", 1)
        Tools.SetNumValue("xinliaozs", ban.xinliao_zs)
        Tools.SetTxtValue("gybh", gybhList)
        Tools.SetTxtValue("guangdianys", GdFashe)
        Tools.SetTxtValue("guangdiantb", TuoBaiqk)
        Tools.SetTxtValue("infor", SheetInfo)
        Tools.SetTxtValue("zzbPlanTime", zzbPlanTime)
        Tools.SetNumValue("yuangunzs", ban.yuangun_zs)
        Tools.SetTxtValue("yuangunxh", ban.yuangun_xh)
        Tools.SetTxtValue("yuangunwz", ban.yuangun_wz)
        Tools.SetTxtValue("hxsf", hxsf)
        Tools.SetTxtValue("ysfs", ysfs)
        ' The detection-line width and colour lists go out twice, here and earlier under
        ' "jiancexian" and "jiancexianwz".
        Tools.SetTxtValue("jcxwidth", jcxwidth)
        Tools.SetTxtValue("jcxColor", jcxColor)
        Tools.SetTxtValue("jcxTuoBai", jcxTuobai)
        Tools.SetTxtValue("jcxWangCheng", jcxWangCheng)
        Tools.SetTxtValue("jgxh", jgxh)
        Tools.SetNumValue("jgzs", jgzs)
        ' Everything set since InitcomposeStr is turned into one insert statement for the
        ' "WorkSystem" table.
        sql = Tools.ComposetoStr("insert", "WorkSystem", "")
        ' With a JieYongBH, the work-order insert and an insert into sa_jeiyong are wrapped in one
        ' "begin ... end" block inside a single string. The second insert stores the plate number,
        ' JieYongBH and the company name, each with single quotes doubled.
        If ban.JieYongBH <> "" Then

            sql = "begin " & sql & " "

            sql = sql & " insert into [sa_jeiyong]([banhao],[jeiyongbanhao],[company]) values('" & banhaoSql & "', '" & Replace(System.Convert.ToString(ban.JieYongBH), "'", "''") & "', '" & Replace(sCompany, "'", "''") & "')"

            sql = sql + " end"
        End If
        ' The caller gets one plain insert, or the begin/end block when JieYongBH is non-empty.
        Return sql
    End Function

End Class
