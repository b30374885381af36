' Builds one SQL UPDATE statement for the WorkSystem table from the fields of a CBan2_0 object and
' returns it as text. The per-colour SeXu array, the size table, the side-line and light-spot
' details and the marker-line details are each flattened into comma-joined strings, and some of
' them are turned into display text through g_Data lookups. The PRDIFL, PRDIFE, PRDIFM, PRDIFR and
' PRDIFJ rows for the plate number are combined into an HTML-style summary held in mark. Every
' value is then registered with SetTxtValue or SetNumValue after InitcomposeStr, and ComposetoStr
' produces the statement, keyed by banhao and the company name.
Imports TELLEVAN.DataBase

Partial Public Class TBan2_0
    ''' <summary>
    ''' jiehuoren is written to the ywy column, while ban.ywy is written to ywName. The object
    ''' passed in is also changed: any side-line colour "0" and a first light-spot colour "0" are
    ''' rewritten to "全色" before the statement is built.
    ''' </summary>
    Public Function GetUpdateSql(ByVal ban As CBan2_0, ByVal jiehuoren As String, ByVal zzbPlanTime As String) As String
        Dim xhStr As String = "", yanse As String = "", ddgy As String = "", dksdList As String = ""
        Dim chengyinwu As String = "", dygg As String = "", makexian As String = ""
        Dim chicun As String = "", qianhoufukou As String = ""
        Dim gybhList As String = ""
        Dim zhibanziliao As String = "", dutou As String = "", jiancao As String = ""
        Dim bangunly As String = "", jiancexian As String = ""
        Dim guangdian As String = "", jiancexianwz As String = ""
        Dim guangdianys As String = ""
        Dim bangnbl As String = ""
        Dim makexianweiz As String = "", ysfsList As String = ""
        Dim jcxTuobai As String = "", jcxWangCheng As String = ""
        Dim dt As DataTable, dt_ban As DataTable, dt_dizeng As DataTable
        Dim YWY As String = ""
        Dim TxGongyi As Double = 0
        Dim zhzbXs As Double = 0
        Dim IsImage As Integer = 0

        Dim guangdianTuobai As String = ""

        '将控件中的值的不要在字符中先有逗号。
        Dim i As Integer = 0
        ' Builds xhStr with one comma-separated slot per SeXu element and no trailing comma. A
        ' slot holds xh, with its commas turned into semicolons, only when xh is non-empty and bs
        ' is neither empty nor "0"; otherwise the slot is left empty. Example: xh "1","2","3" with
        ' bs "1","0","2" gives "1," then "1,," then "1,,3".
        For i = 0 To ban.SeXu.Length - 1
            ' After the first element xhStr is never empty again (it holds a value, a value and a
            ' comma, or a lone comma), so this branch runs only at i = 0. With a single unusable
            ' element it runs then and xhStr stays "".
            If xhStr = "" Then '在字符串中如果已有,
                If ban.SeXu(i).xh <> "" And ban.SeXu(i).bs <> "" And ban.SeXu(i).bs <> "0" Then
                    If i = ban.SeXu.Length - 1 Then
                        xhStr = ban.SeXu(i).xh.Replace(",", ";")
                    Else
                        xhStr = ban.SeXu(i).xh.Replace(",", ";") & ","
                    End If
                Else
                    If i <> ban.SeXu.Length - 1 Then
                        xhStr = ","
                    End If
                End If
                ' yanse and ddgy take only non-empty values, so their positions can drift from
                ' SeXu. dksdList, gybhList, qianhoufukou and ysfsList always get one entry per SeXu
                ' element.
                If ban.SeXu(i).yanse <> "" Then
                    yanse = ban.SeXu(i).yanse
                End If
                If ban.SeXu(i).ddgy <> "" Then
                    ddgy = ban.SeXu(i).ddgy
                End If
                ' In the first pass the per-element lists are assigned rather than appended, so
                ' they carry no leading comma.
                dksdList = ban.SeXu(i).dksd.ToString
                gybhList = ban.SeXu(i).gybh.ToString
                qianhoufukou = ban.SeXu(i).hxsf.ToString
                ysfsList = ban.SeXu(i).yinshuafsh.ToString

            Else
                If ban.SeXu(i).xh <> "" And ban.SeXu(i).bs <> "" And ban.SeXu(i).bs <> "0" Then
                    If i = ban.SeXu.Length - 1 Then
                        xhStr = xhStr + ban.SeXu(i).xh.Replace(",", ";")
                    Else
                        xhStr = xhStr + ban.SeXu(i).xh.Replace(",", ";") & ","
                    End If
                Else
                    If i <> ban.SeXu.Length - 1 Then
                        xhStr = xhStr + ","
                    End If
                End If
                If ban.SeXu(i).yanse <> "" Then
                    yanse = yanse + "," + ban.SeXu(i).yanse
                End If
                If ban.SeXu(i).ddgy <> "" Then
                    ddgy = ddgy + "," + ban.SeXu(i).ddgy
                End If
                dksdList = dksdList + "," + ban.SeXu(i).dksd.ToString
                gybhList = gybhList + "," + ban.SeXu(i).gybh.ToString
                qianhoufukou = qianhoufukou + "," + ban.SeXu(i).hxsf.ToString

                ysfsList = ysfsList + "," + ban.SeXu(i).yinshuafsh.ToString
            End If
        Next

        ' Turning the semicolons back into commas splits an xh that held several numbers into
        ' separate tokens. Example: "1;2,,3" becomes the tokens "1", "2", "" and "3", and empty
        ' tokens are skipped below.
        Dim xhmyz = xhStr.Replace(";", ",")

        Dim str As String() = xhmyz.Split(New Char() {","c}) '用 , 分隔号后的排序 

        Dim m As Integer = 0
        Dim m1 As Integer = 0


        Dim bangnbl1, chicun1 As String
        bangnbl1 = ""
        chicun1 = ""

        '循环色序数组
        For m = 0 To str.Length - 1
            '为不同的色序找到不同的布色
            If str(m) <> "" Then
                ' Every chicun entry whose xh equals the token adds its llcc and chcc, so
                ' duplicate entries add several values. A token with no match adds nothing, so
                ' these lists need not line up with the slots of xhStr.
                For m1 = 0 To ban.chicun.Length - 1

                    If str(m) = ban.chicun(m1).xh Then
                        If bangnbl1 = "" Then
                            bangnbl1 = ban.chicun(m1).llcc.ToString
                        Else
                            bangnbl1 = bangnbl1 + "," + ban.chicun(m1).llcc.ToString
                        End If
                        If chicun1 = "" Then
                            chicun1 = ban.chicun(m1).chcc.ToString
                        Else
                            chicun1 = chicun1 + "," + ban.chicun(m1).chcc.ToString
                        End If

                    End If
                Next
            End If
        Next

        bangnbl = bangnbl1
        chicun = chicun1


        ' Gives "substrate/width" and "horizontal*vertical" strings, for example "PET/20" and
        ' "300*400".
        chengyinwu = System.Convert.ToString(ban.chengyinwu) + "/" + System.Convert.ToString(ban.chengyinwukd)  '承印物
        dygg = System.Convert.ToString(ban.dygg_hx) + "*" + System.Convert.ToString(ban.dygg_zx)  '成品规格
        Dim i1 As Integer
        zhibanziliao = ""
        ' Entries are joined with the full-width comma "，". Each entry reads as name, "：", number
        ' and unit, with no space between the number and the unit.
        For i1 = 0 To ban.zhibanziliao.Length - 1
            If zhibanziliao = "" Then
                zhibanziliao = ban.zhibanziliao(i1).name & "：" & ban.zhibanziliao(i1).num & ban.zhibanziliao(i1).unitName
            Else
                zhibanziliao = zhibanziliao & "，" & ban.zhibanziliao(i1).name & "：" & ban.zhibanziliao(i1).num & ban.zhibanziliao(i1).unitName
            End If
        Next
        ' Both counts zero keeps "新料". Only yuangun_zs non-zero gives "原辊", and both non-zero
        ' gives "新+原".
        bangunly = "新料"
        If ban.xinliao_zs = 0 And ban.yuangun_zs <> 0 Then
            bangunly = "原辊"
        End If
        If (ban.xinliao_zs <> 0 And ban.yuangun_zs <> 0) Then
            bangunly = "新+原"
        End If
        ' Joins the four blade dimensions in the order outer, inner, slope, thickness.
        dutou = System.Convert.ToString(ban.dutou_waijing) + "," + System.Convert.ToString(ban.dutou_neijing) + "," + System.Convert.ToString(ban.dutou_xiedu) + "," + System.Convert.ToString(ban.dutou_houdu)  '刀头

        '检糙纸

        jiancao = System.Convert.ToString(ban.jcWidth) + "*" + System.Convert.ToString(ban.jcheight)
        ' jcsj wins over jcdz, and jcdz over jcdy. The straight-key part always adds a slash, so
        ' 10 by 20 with jcdz set and jczj not set gives "10*20/单左/".
        If ban.jcsj = True Then
            jiancao = jiancao & "/双键"
        ElseIf ban.jcdz = True Then
            jiancao = jiancao & "/单左"
        ElseIf ban.jcdy = True Then
            jiancao = jiancao & "/单右"
        Else
            jiancao = jiancao & "/无键"
        End If
        If (ban.jczj = True) Then ' 直键
            jiancao = jiancao & "/直键"
        Else
            jiancao = jiancao & "/"
        End If


        '判断有无版图
        If ban.zuotufangshi = "无" Then
            IsImage = 0
        Else
            IsImage = 1
        End If

        TxGongyi = 0
        zhzbXs = 0
        ' Both lookups take the same arguments except the final "H" or "P". pzs and zhshu are
        ' passed as strings. If either call throws, the empty Catch keeps 0 for any value not yet
        ' set.
        Try
            zhzbXs = getZhiZuoBuXS(ban.guilei, ban.shejilx, ban.zuotufangshi, ban.zuogaofangshi, ban.yinshualb, ban.xilieLb, "" & System.Convert.ToString(ban.pzs), "" & System.Convert.ToString(ban.zhshu), ban.khming, "H")
            If IsImage = 1 Then
                TxGongyi = getZhiZuoBuXS(ban.guilei, ban.shejilx, ban.zuotufangshi, ban.zuogaofangshi, ban.yinshualb, ban.xilieLb, "" & System.Convert.ToString(ban.pzs), "" & System.Convert.ToString(ban.zhshu), ban.khming, "P")
            End If
        Catch
        End Try

        'qmkx 
        makexian = ""

        ' The first set flag whose lookup gives a non-empty MKX03, taken in the order front, back,
        ' middle, supplies the text. Only element 0 of each detail array is looked up. The front
        ' flag must equal 1, while the other two only need to be non-zero.
        If ban.qmkx = 1 Then
            makexian = g_Data.GetOneResult("select MKX03 from sb_CustomerMKX where MKX01 = '" & System.Convert.ToString(ban.qmkxDetail(0).MarkType).Replace("'", "''") & "'")
        End If

        If makexian = "" And ban.hmkx <> 0 Then
            makexian = g_Data.GetOneResult("select MKX03 from sb_CustomerMKX where MKX01 = '" & System.Convert.ToString(ban.hmkxDetail(0).MarkType).Replace("'", "''") & "'")
        End If

        If makexian = "" And ban.zmkx <> 0 Then
            makexian = g_Data.GetOneResult("select MKX03 from sb_CustomerMKX where MKX01 = '" & System.Convert.ToString(ban.zmkxDetail(0).MarkType).Replace("'", "''") & "'")
        End If

        makexianweiz = ""
        Dim qian As Integer = 0, zheng As Integer = 0, hou As Integer = 0 '各图下的唛克线为兼具型时，要在布色部位上表示出来

        ' Positions are compared with unitX of the first and last dy entries. A point left of the
        ' first counts as front and a point strictly between counts as middle. Anything else,
        ' including a point exactly on either edge, counts as back. Example: edges 100 and 400
        ' with posX 100 count as back.
        If ban.qmkx <> 0 OrElse ban.hmkx <> 0 OrElse ban.zmkx <> 0 Then '唛克线的布的前中后明加！

            Dim danyuanLeftX As Double = ban.dy(0).unitX
            Dim danyuanRightX As Double = ban.dy(ban.dy.Length - 1).unitX

            If ban.qmkx <> 0 Then
                For i = 0 To ban.qmkxDetail.Length - 1
                    If ban.qmkxDetail(i).posX < danyuanLeftX Then
                        qian = 1
                    ElseIf ban.qmkxDetail(i).posX > danyuanLeftX And ban.qmkxDetail(i).posX < danyuanRightX Then
                        zheng = 1
                    Else
                        hou = 1
                    End If
                Next
            End If

            If ban.hmkx <> 0 Then
                For i = 0 To ban.hmkxDetail.Length - 1
                    If ban.hmkxDetail(i).posX < danyuanLeftX Then
                        qian = 1
                    ElseIf ban.hmkxDetail(i).posX > danyuanLeftX And ban.hmkxDetail(i).posX < danyuanRightX Then
                        zheng = 1
                    Else
                        hou = 1
                    End If
                Next
            End If

            If ban.zmkx <> 0 Then
                For i = 0 To ban.zmkxDetail.Length - 1
                    If ban.zmkxDetail(i).posX < danyuanLeftX Then
                        qian = 1
                    ElseIf ban.zmkxDetail(i).posX > danyuanLeftX And ban.zmkxDetail(i).posX < danyuanRightX Then
                        zheng = 1
                    Else
                        hou = 1
                    End If
                Next
            End If

            ' Labels join in the fixed order 前, 中, 后 with no separator, so front and back lines
            ' together give "前后".
            If qian = 1 AndAlso makexianweiz = "" Then
                makexianweiz = "前"
            End If

            If zheng = 1 Then
                If makexianweiz = "" Then
                    makexianweiz = "中"
                Else
                    makexianweiz = makexianweiz & "中"
                End If
            End If

            If hou = 1 Then
                If makexianweiz = "" Then
                    makexianweiz = "后"
                Else
                    makexianweiz = makexianweiz & "后"
                End If
            End If
        End If

        ' With no marker lines at all this yields "/", and with positions but no lookup text it
        ' yields, for example, "/中".
        makexian = makexian + "/" + makexianweiz


        '检侧线
        jiancexian = ""
        jiancexianwz = ""
        jcxTuobai = ""
        jcxWangCheng = ""

        ' x holds indices into jcxDetail, and the bubble sort reorders only those indices by
        ' ascending posX, leaving jcxDetail itself unchanged. The strict > keeps equal positions
        ' in their original order. Example: posX 30, 10, 20 gives x = 1, 2, 0.
        If ban.jcx = 1 Then
            '对检测线排序.
            '创建一个数组
            Dim x() As Integer = New Integer(ban.jcxDetail.Length - 1) {}

            '记录上数据值与下标的对应. 
            '排序后值可能会改变，但对应的下标不能变。
            Dim k As Integer = 0
            For k = 0 To x.Length - 1
                x(k) = k
            Next

            '"冒泡法"排序,将检测线的位置信息放入x[j]中.
            Dim k2 As Integer = 0
            For k2 = 0 To x.Length - 1
                Dim f As Integer = 0
                ' The upper bound shrinks by one on each pass because the largest remaining posX
                ' has already settled at the end. For an empty or one-element array the loop body
                ' never runs.
                For f = 0 To x.Length - 1 - k2 - 1
                    If ban.jcxDetail(x(f)).posX > ban.jcxDetail(x(f + 1)).posX Then
                        Dim t As Integer = x(f)
                        x(f) = x(f + 1)
                        x(f + 1) = t
                    End If
                Next
            Next

            '确定检测线的宽度.
            Dim k1 As Integer = 0
            ' Four parallel lists are filled in sorted-position order, one entry per side line:
            ' width, the COL04 colour text, 是 or 否 for tuobai, and wangc.
            For k1 = 0 To x.Length - 1
                If jiancexian = "" Then
                    jiancexian = System.Convert.ToString(ban.jcxDetail(x(k1)).width)
                Else
                    jiancexian = jiancexian & "," & System.Convert.ToString(ban.jcxDetail(x(k1)).width)
                End If
                ' The rewrite is made on the caller's object, so the lookup below uses "全色" as the
                ' COL01 key.
                If ban.jcxDetail(x(k1)).color = "0" Then
                    ban.jcxDetail(x(k1)).color = "全色"
                End If
                If jiancexianwz = "" Then
                    jiancexianwz = g_Data.GetOneResult("select COL04 from sb_color where COL01='" & System.Convert.ToString(ban.jcxDetail(x(k1)).color).Replace("'", "''") & "'")
                Else
                    jiancexianwz = jiancexianwz & "," & g_Data.GetOneResult("select COL04 from sb_color where COL01='" & System.Convert.ToString(ban.jcxDetail(x(k1)).color).Replace("'", "''") & "'")
                End If
                If ban.jcxDetail(x(k1)).tuobai = True Then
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
                    jcxWangCheng = System.Convert.ToString(ban.jcxDetail(x(k1)).wangc)
                Else
                    jcxWangCheng = jcxWangCheng & "," & System.Convert.ToString(ban.jcxDetail(x(k1)).wangc)
                End If


            Next
        End If


        '光点

        guangdian = ""
        guangdianys = ""
        guangdianTuobai = ""
        ' All four light-spot strings stay empty unless gd equals 1.
        If ban.gd = 1 Then
            guangdian = System.Convert.ToString(ban.gdDetail.width) & "*" & System.Convert.ToString(ban.gdDetail.height)  '光点

            Dim yanseStr As String = ""
            ' Only the first colour entry gets the "0" to "全色" rewrite.
            If ban.gdDetail.color(0).name = "0" Then
                ban.gdDetail.color(0).name = "全色"
            End If

            ' Only entries with status True are listed. A name that parses as an Int32 is looked
            ' up in sb_color and replaced by its COL04 text. A name that does not parse, or whose
            ' lookup throws, is used as it stands. Example: "3" and "全色" give the COL04 text for
            ' 3, then a comma, then "全色".
            For j As Integer = 0 To ban.gdDetail.color.Length - 1
                If ban.gdDetail.color(j).status = True Then
                    If yanseStr = "" Then
                        Try
                            Convert.ToInt32(ban.gdDetail.color(j).name)
                            yanseStr = g_Data.GetOneResult("select COL04 from sb_color where COL01=" & ban.gdDetail.color(j).name & "")
                        Catch ex As Exception
                            yanseStr = ban.gdDetail.color(j).name
                        End Try
                    Else
                        Try
                            Convert.ToInt32(ban.gdDetail.color(j).name)
                            yanseStr = yanseStr & "," & g_Data.GetOneResult("select COL04 from sb_color where COL01=" & ban.gdDetail.color(j).name & "")
                        Catch ex As Exception
                            yanseStr = yanseStr & "," & ban.gdDetail.color(j).name
                        End Try
                    End If
                End If
            Next
            guangdianys = yanseStr
            If ban.gdDetail.tuobai = True Then
                guangdianTuobai = "是"
            Else
                guangdianTuobai = "否"
            End If
        End If

        Dim sql As String = ""
        Dim mark As String = ""
        Dim DanYuanDaXiao As String = ""

        '得到版号.

        sql = "select distinct IFL09 from PRDIFL where IFL02= '" & System.Convert.ToString(ban.banhao).Replace("'", "''") & "' and isnull(IFL18,0)=0"
        dt_ban = g_Data.GetDataTable(sql)

        sql = "select distinct IFL09,(case when IFL07=1 then 'H' when IFL07=2 then 'B' else '0' end) as IFL07,IFL07 as 顺序 from PRDIFL where IFL02= '" & System.Convert.ToString(ban.banhao).Replace("'", "''") & "' and isnull(IFL18,0)=0 order by IFL09,顺序"
        dt = g_Data.GetDataTable(sql)
        sql = "select * from PRDIFL where IFL02= '" & System.Convert.ToString(ban.banhao).Replace("'", "''") & "' and isnull(IFL18,0)=0 and IFL07>2"
        dt_dizeng = g_Data.GetDataTable(sql)

        Dim dr(), dr_dizeng() As DataRow


        Dim banA As String = ""


        '读到大版的参数

        If dt.Rows.Count = 0 Then
            '背景单元的大小,单元下有多少个单元,背景单元的名称
            '查询是否有背景单元
            '这里不用进行
            '如果有背景种近得到品名().
            banA = ban.banhao
        Else
            '横排序图文

            Dim xBan As String = ""
            For i = 0 To dt_ban.Rows.Count - 1
                xBan = dt_ban.Rows(i).Item("IFL09").ToString
                ' The filters run in memory on the tables already loaded. The sort on 顺序 puts H
                ' before B within each group.
                dr = dt.Select("IFL09 = '" & xBan & "' and IFL07 <> '0'", "顺序")
                dr_dizeng = dt_dizeng.Select("IFL09 = '" & xBan & "'")
                If dr.Length <> 0 Then
                    For j As Integer = 0 To dr.Length - 1
                        If banA = "" Then
                            If xBan = "" Then
                                banA = ban.banhao & dr(j)("IFL07")
                            Else
                                banA = System.Convert.ToString(ban.banhao) & xBan & dr(j)("IFL07")
                            End If
                        Else
                            If xBan = "" Then
                                banA = banA & "," & System.Convert.ToString(ban.banhao) & dr(j)("IFL07")
                            Else
                                banA = banA & "," & System.Convert.ToString(ban.banhao) & xBan & dr(j)("IFL07")
                            End If
                        End If
                    Next
                End If
                ' A plain "plate + group" name is added when the group has no H or B row, or when
                ' it also has rows with IFL07 above 2. Example: plate A1, group X with IFL07
                ' values 1 and 3 gives "A1XH,A1X".
                If dr.Length = 0 OrElse dr_dizeng.Length <> 0 Then
                    If banA = "" Then
                        If xBan = "" Then
                            banA = ban.banhao
                        Else
                            banA = System.Convert.ToString(ban.banhao) & xBan
                        End If
                    Else
                        If xBan = "" Then
                            banA = banA & "," & System.Convert.ToString(ban.banhao) & ""
                        Else
                            banA = banA & "," & System.Convert.ToString(ban.banhao) & xBan
                        End If
                    End If
                End If
            Next
        End If

        Dim wsize As String = ""
        ' Reads the unit size as "[IFE03,IFE04]".
        sql = "select '[' + cast(cast(IFE03 as float) as varchar(20)) + ',' +  cast(cast(IFE04 as float) as varchar(20)) + ']' from PRDIFE where IFE02= '" & System.Convert.ToString(ban.banhao).Replace("'", "''") & "'"
        wsize = g_Data.GetOneResult(sql)

        ' Sections of mark are separated by "<br>", so the infor column holds HTML-style line
        ' breaks.
        mark = "名称:" & banA & "<br>单元:" & wsize

        '判断是否有背景单元,如果有,得到背景单元的名称,和纸张大小,

        sql = "select '[' + cast(cast(IFL13 as float) as varchar(20)) + ',' +  cast(cast(IFL14 as float) as varchar(20)) + ']' as 大小 from PRDIFL where IFL02= '" & System.Convert.ToString(ban.banhao).Replace("'", "''") & "' and isnull(IFL18,0)=1"
        DanYuanDaXiao = g_Data.GetOneResult(sql)

        If DanYuanDaXiao <> "" Then
            mark = mark & "<br>背景单元:" & System.Convert.ToString(ban.banhao) & "BJ,大小:" & DanYuanDaXiao
        End If


        ' Each PRDIFM row adds name, size and position lines, ordered by IFM08, which is also the
        ' first position coordinate.
        sql = "select IFM05 as 名称,"
        sql = sql & " '[' + cast(cast(IFM06 as float) as varchar(20)) + ',' +  cast(cast(IFM07 as float) as varchar(20)) + ']' as 大小, "
        sql = sql & " '[' + cast(cast(IFM08 as float) as varchar(20)) + ',' +  cast(cast(IFM09 as float) as varchar(20)) + ']' as 位置 "
        sql = sql & " from PRDIFM where IFM02= '" & System.Convert.ToString(ban.banhao).Replace("'", "''") & "' order by IFM08"

        dt = g_Data.GetDataTable(sql)

        Dim itema As String
        Dim i11 As Integer = 0
        For i11 = 0 To dt.Rows.Count - 1
            itema = "<br>名称:" & dt.Rows(i11).Item("名称").ToString
            itema = itema & "<br>大小:" & dt.Rows(i11).Item("大小").ToString
            itema = itema & "<br>位置:" & dt.Rows(i11).Item("位置").ToString
            mark = mark & itema
        Next

        ' The size of each PRDIFR row pairs its own IFR05 with IFJ04 taken from the PRDIFJ row of
        ' the same plate. The rows are ordered by IFR06.
        sql = "select IFR04 as 名称,"
        sql = sql & "  '[' + cast(cast(IFR05 as float) as varchar(20)) + ',' +  (select cast(cast(IFJ04 as float) as varchar(20)) from PRDIFJ where IFJ02='" & System.Convert.ToString(ban.banhao).Replace("'", "''") & "') + ']' as 大小, "
        sql = sql & "  '[' + cast(cast(IFR06 as float) as varchar(20)) + ',' +  cast(cast(IFR07 as float) as varchar(20)) + ']' as 位置  "
        sql = sql & "  from PRDIFR where IFR02= '" & System.Convert.ToString(ban.banhao).Replace("'", "''") & "' order by IFR06"
        dt = g_Data.GetDataTable(sql)

        Dim itemb As String
        Dim i12 As Integer = 0
        For i12 = 0 To dt.Rows.Count - 1
            itemb = "<br>名称:" & dt.Rows(i12).Item("名称").ToString
            itemb = itemb & "<br>大小:" & dt.Rows(i12).Item("大小").ToString
            itemb = itemb & "<br>位置:" & dt.Rows(i12).Item("位置").ToString
            mark = mark & itemb
        Next


        Dim jgxh As String = ""
        Dim jgzs As Integer = 0
        Dim pdte As Integer = 0
        ' jgxh collects the xh of every entry with bs neither empty nor "0" and ddgycode 2, 3 or 4,
        ' and jgzs sums their bs.
        ' Example: bs "2" and "3" with codes 2 and 4 give jgzs 5.
        For pdte = 0 To ban.SeXu.Length - 1
            If ban.SeXu(pdte).bs <> "0" And ban.SeXu(pdte).bs <> "" Then
                If ban.SeXu(pdte).ddgycode = 2 OrElse ban.SeXu(pdte).ddgycode = 3 OrElse ban.SeXu(pdte).ddgycode = 4 Then
                    If jgxh = "" Then
                        jgxh = ban.SeXu(pdte).xh
                    Else
                        jgxh = jgxh + "," + ban.SeXu(pdte).xh
                    End If
                    ' bs must be an integer string here; any other text makes Convert.ToInt32
                    ' throw out of the method.
                    jgzs = jgzs + System.Convert.ToInt32(ban.SeXu(pdte).bs)
                End If
            End If
        Next

        Dim gsbh As String '公司

        ' The name of department '001' is used as the company value in the WHERE clause of the
        ' returned statement.
        gsbh = g_Data.GetOneResult("select [cDeptName] from [sb_Department] where [cDeptCode]='001'")
        Dim scb As String = ""

        ' The salesperson text comes from cFeature30 of the person whose sysPerID is ywybh, and it
        ' is written to the bsc column.
        YWY = g_Data.GetOneResult("select [cFeature30] from [sb_Person2_0] where [sysPerID]='" & System.Convert.ToString(ban.ywybh).Replace("'", "''") & "'")  '业务员

        Dim yinshuafs As String '印刷方式
        ' Only "0" maps to "里印"; every other value, including an empty one, maps to "表印".
        If ban.yinshufs = "0" Then
            yinshuafs = "里印"
        Else
            yinshuafs = "表印"
        End If


        '一个对象包括占位符和实际替换值
        Call InitcomposeStr()


        '确定的值不可更改
        Call SetTxtValue("hetongbh", ban.hetongbh)
        Call SetTxtValue("yuanbanhao", ban.yuanbanhao) '原版号
        Call SetNumValue("zhshu", ban.zhshu) '帧数
        ' xhStr keeps one slot per SeXu element, including empty slots, so the column lines up
        ' with diaokeshendu, gybh, hxsf and ysfs.
        Call SetTxtValue("xh", xhStr) '序号
        Call SetTxtValue("yanse", yanse) '颜色
        Call SetNumValue("gongyi", zhzbXs)
        Call SetTxtValue("diaokegongyi", ddgy) '雕刻工艺
        Call SetTxtValue("pming", ban.pming) '品名
        Call SetTxtValue("khming", ban.khming)  '客户名称


        Call SetTxtValue("banlei", ban.banlei) '板类
        Call SetTxtValue("guilei", ban.guilei)  '规类
        Call SetTxtValue("fenlei", ban.fenlei) '粉类
        Call SetTxtValue("scb", scb) '生产部
        Call SetTxtValue("bsc", YWY) '业务员
        Call SetTxtValue("jgrqi", ban.jgrqi) '交工日期
        Call SetTxtValue("yfrqi", ban.yfrqi) '要发日期
        Call SetTxtValue("jiaohuofs", ban.jiaohuofs) '交货方式
        Call SetTxtValue("yinshualb", ban.yinshualb) '印刷类别
        Call SetTxtValue("daixing", ban.daixing) '代型


        Call SetTxtValue("yinshuafs", yinshuafs) '印刷方式  
        Call SetTxtValue("chengyinwu", chengyinwu) '承印物名称，克数
        Call SetTxtValue("youme", ban.youme) '有没有页码
        Call SetTxtValue("shejilx", ban.shejilx) '设计类型
        Call SetTxtValue("shejiren", ban.shejiren) '设计人
        Call SetTxtValue("tiaomabh", ban.tiaomabh) '条码编号
        Call SetTxtValue("zhenghao", ban.zhenghao) '证号
        Call SetTxtValue("danyuancc", dygg) '单元成品规格
        Call SetTxtValue("makexian", makexian) '唛克线

        Call SetTxtValue("zhibanziliao", zhibanziliao) '制版材料
        Call SetNumValue("bchang", ban.bchang) '版长
        Call SetNumValue("zhchang", ban.zhchang) '印张长
        Call SetNumValue("dizeng", ban.dizeng) '底针
        Call SetNumValue("zhjing", ban.zhijing) '针距

        Call SetTxtValue("bangunly", bangunly) '版辊来源
        Call SetNumValue("zidailiaozs", ban.zidailiao_zs)
        Call SetTxtValue("zidailiaoxh", ban.zidailiao_bs)
        Call SetTxtValue("zidailiaowz", ban.zidailiao_wz)
        Call SetTxtValue("dutou", dutou)  '刀头
        Call SetTxtValue("jiancao", jiancao) '检糙
        Call SetNumValue("bihouyq", ban.xinliao_gbh)

        Call SetTxtValue("dongpinghegqy", ban.dongpinghengyq)
        Call SetTxtValue("banleibie", ban.banleibie) '版类别
        Call SetTxtValue("tuzhihao", ban.tuzhihao) '图纸号

        Call SetTxtValue("zuogaoqy", ban.zuogaoyq) '作稿要求
        Call SetTxtValue("diaokeyq", ban.diaokeyq) '雕刻要求
        Call SetTxtValue("jijiayq", ban.jijiayq) '基价要求
        Call SetTxtValue("dutongqy", ban.dutongyq)  '对统要求
        Call SetTxtValue("dugeyq", ban.dugeyq) '对格要求
        Call SetTxtValue("dayangyq", ban.dayangyq) '打样要求
        Call SetTxtValue("fabanyq", ban.fabanyq)  '发版要求
        Call SetNumValue("hengpai", ban.bmpl_hx) '横排
        Call SetNumValue("shupai", ban.bmpl_zx) '竖排
        Call SetTxtValue("jiancexian", jiancexian) '检侧线
        Call SetTxtValue("jiancexianwz", jiancexianwz) '检侧线位置
        Call SetTxtValue("guangdian", guangdian) '光点
        Call SetNumValue("duopinzhong", ban.pzs) '多品种
        ' Single quotes in PaiBanTu are doubled before the value is passed on.
        Call SetTxtValue("paibantu", ban.PaiBanTu.Replace("'", "''")) '版图字段
        Call SetTxtValue("lianxiren", ban.lianxiren)
        Call SetTxtValue("dianhua", ban.dianhua)
        Call SetTxtValue("ywy", jiehuoren)
        Call SetTxtValue("diaokeshendu", dksdList)
        Call SetTxtValue("llcc", bangnbl)
        Call SetTxtValue("chcc", chicun)
        Call SetNumValue("zhangli", ban.zhangli)
        Call SetNumValue("libian", ban.libian)
        ' ywTel and dianhua both receive ban.dianhua.
        Call SetTxtValue("ywName", ban.ywy)
        Call SetTxtValue("ywTel", ban.dianhua)

        ' IsImage is passed as the text "0" or "1", not as a number.
        Call SetTxtValue("isImage", IsImage.ToString)
        Call SetNumValue("IsKanYang", ban.kanyang)
        Call SetNumValue("TxGongyi", TxGongyi)
        Call SetTxtValue("ZuoTuFangShi", ban.zuotufangshi)
        Call SetTxtValue("ZuoGaoFanShi", ban.zuogaofangshi)
        Call SetTxtValue("xiliehuoMain", ban.xllZbh)
        Call SetNumValue("xinliaozs", ban.xinliao_zs)
        Call SetTxtValue("gybh", gybhList)
        Call SetTxtValue("guangdianys", guangdianys)
        Call SetTxtValue("guangdiantb", guangdianTuobai)
        Call SetTxtValue("infor", mark)

        '新增字段.
        Call SetNumValue("yuangunzs", ban.yuangun_zs)
        Call SetTxtValue("yuangunxh", ban.yuangun_xh)
        Call SetTxtValue("yuangunwz", ban.yuangun_wz)

        ' Like diaokeshendu and gybh, these lists carry one entry per SeXu element, even where bs
        ' is empty or "0".
        Call SetTxtValue("hxsf", qianhoufukou)
        Call SetTxtValue("ysfs", ysfsList)

        ' jcxwidth and jcxColor are given the same strings as jiancexian and jiancexianwz, so
        ' those column pairs always hold equal values.
        Call SetTxtValue("jcxwidth", jiancexian)
        Call SetTxtValue("jcxColor", jiancexianwz)
        Call SetTxtValue("jcxTuoBai", jcxTuobai)
        Call SetTxtValue("jcxWangCheng", jcxWangCheng)

        Call SetTxtValue("jgxh", jgxh)
        ' jgzs stays 0 and jgxh stays empty when no SeXu element has a code of 2, 3 or 4 and a
        ' usable bs.
        Call SetNumValue("jgzs", jgzs)

        ' The WHERE clause matches on both banhao and the company name, with single quotes doubled
        ' in each.
        Return ComposetoStr("update", "WorkSystem", "banhao='" & System.Convert.ToString(ban.banhao).Replace("'", "''") & "' and company='" & gsbh.Replace("'", "''") & "'")
    End Function
End Class
