' Removes the records of a plate number from the production, finance, file and image tables, and
' flattens an in-memory plate object into the long positional argument list of the HD_sp_SaveBan
' stored procedure. deleteban builds one delete statement per table, plus one update that clears
' design references, and passes the whole list to a single multi-statement call. SaveToOrigTable
' joins the plate's arrays into comma-, slash- or star-separated text and looks up display text
' for codes through single-value queries. It then calls the procedure on the caller's command and
' returns its result. ToSqlInteger turns keys into integer text before they are concatenated into
' those lookups.
Imports TELLEVAN.DataBase
Imports System.Data.SqlClient
Imports System.Globalization
Partial Public Class TBan2_0
    ''' <summary>
    ''' Returns 1 when the batch call finishes without an exception and 0 when it throws; the
    ''' exception itself is dropped, so callers only see the flag.
    ''' </summary>
    Public Function deleteban(ByVal banhao As String) As Integer
        ' Doubles single quotes so that a plate number containing an apostrophe stays inside the
        ' quoted literal in every statement built below.
        banhao = Replace(banhao, "'", "''")
        Dim sql = "", arr = New ArrayList
        sql = "delete from PRDIFA where IFA02 = '" & banhao & "'"
        arr.Add(sql)
        sql = "delete from PRDIFB where IFB02 = '" & banhao & "'"
        arr.Add(sql)
        sql = "delete from PRDIFC where IFC02 = '" & banhao & "'"
        arr.Add(sql)
        sql = "delete from PRDIFD where IFD02 = '" & banhao & "'"
        arr.Add(sql)
        sql = "delete from PRDIFE where IFE02 = '" & banhao & "'"
        arr.Add(sql)
        sql = "delete from PRDIFF where IFF02 = '" & banhao & "'"
        arr.Add(sql)
        sql = "delete from PRDIFG where IFG02 = '" & banhao & "'"
        arr.Add(sql)
        sql = "delete from PRDIFH where IFH02 = '" & banhao & "'"
        arr.Add(sql)
        sql = "delete from PRDIFI where IFI02 = '" & banhao & "'"
        arr.Add(sql)
        sql = "delete from PRDIFJ where IFJ02 = '" & banhao & "'"
        arr.Add(sql)
        sql = "delete from PRDIFK where IFK02 = '" & banhao & "'"
        arr.Add(sql)
        sql = "delete from PRDIFL where IFL02 = '" & banhao & "'"
        arr.Add(sql)
        sql = "delete from PRDIFM where IFM02 = '" & banhao & "'"
        arr.Add(sql)
        sql = "delete from PRDIFO where IFO02 = '" & banhao & "'"
        arr.Add(sql)
        sql = "delete from PRDIFR where IFR02 = '" & banhao & "'"
        arr.Add(sql)
        sql = "delete from 生产_产品资料表 where 版号='" & banhao & "'"
        arr.Add(sql)
        sql = "delete from 生产_产品资料主表 where 版号='" & banhao & "' "
        arr.Add(sql)
        sql = "delete from 版号表 where 版号='" & banhao & "' "
        arr.Add(sql)
        sql = "delete from 生产_生产进度表 where 版号='" & banhao & "' "
        arr.Add(sql)
        sql = "delete from 生产_辊位置表 where 版号='" & banhao & "' "
        arr.Add(sql)
        sql = "delete from 生产_生产记录表 where 版号='" & banhao & "' "
        arr.Add(sql)
        sql = "delete from 生产_流程 where 版号='" & banhao & "'"
        arr.Add(sql)
        sql = "delete from [财务表] where 版号='" & banhao & "' "
        arr.Add(sql)
        sql = "delete from [版费明细表] where 版号='" & banhao & "' "
        arr.Add(sql)
        sql = "delete from [预排版文件] where 版号='" & banhao & "' "
        arr.Add(sql)
        sql = "delete from [sa_BanJpg] where iBanID='" & banhao & "'"
        arr.Add(sql)
        ' The design table is not deleted from; rows that pointed at this plate keep existing,
        ' with SheJi004 set to an empty string.
        sql = "update [PRD_SheJi] set SheJi004='' where SheJi004='" & banhao & "'"
        arr.Add(sql)
        Dim res As Integer
        Try
            ' All 27 statements go to ExecuteNonQueryMulti in one call, in the order they were
            ' added.
            g_Data.ExecuteNonQueryMulti(arr)
            res = 1
        Catch ex As Exception
            res = 0
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Returns the stored procedure's result as text, or "0" when it comes back empty. The
    ''' SqlCommand comes from the caller and is passed straight to the procedure call, so its
    ''' connection and any transaction belong to the caller.
    ''' </summary>
    Private Function SaveToOrigTable(ByVal ban As CBan2_0, ByVal cmd As SqlCommand) As String
        '开始保存
        Dim qita As String
        Dim liubiyaojin As String
        Dim jiaoxue As String
        Dim jcbaoluliang As String
        Dim jcchicun As String
        Dim zhiban As String
        Dim hebinggongxu As Integer
        Dim xinliao_bs As String
        Dim xinliao_wz As String
        Dim dutou As String
        Dim chicun As String
        Dim gyg As String
        Dim gdxinxi As String
        Dim yanse As String = ""
        Dim xhList As String = ""
        Dim ddgyCodes As String = ""
        Dim dksd As String = ""
        Dim i As Integer = 0

        ' Builds parallel comma lists, one slot per SeXu entry. xhList keeps an empty slot for entries
        ' with no xh, no bs or bs "0", and changes commas inside xh to semicolons so they cannot
        ' split slots. For example, entries ("A,B", bs 2), (empty), ("C", bs 1) give "A;B,,C".
        ' ddgyCodes and dksd also keep one slot per entry, but yanse skips empty colours.
        For i = 0 To ban.SeXu.Length - 1
            ' xhList is only empty before the first entry, or when there is a single entry,
            ' because a non-empty xh or a placeholder comma is written on the first pass. So this
            ' branch initialises yanse, ddgyCodes and dksd from entry 0, and every later entry
            ' appends with a comma. For example, dksd values 5, 0 and 8 give "5,0,8".
            If xhList = "" Then
                If ban.SeXu(i).xh <> "" And ban.SeXu(i).bs <> "" And ban.SeXu(i).bs <> "0" Then
                    If i = ban.SeXu.Length - 1 Then
                        xhList = ban.SeXu(i).xh.Replace(",", ";")
                    Else
                        xhList = ban.SeXu(i).xh.Replace(",", ";") & ","
                    End If
                Else
                    If i <> ban.SeXu.Length - 1 Then
                        xhList = ","
                    End If
                End If
                If ban.SeXu(i).yanse <> "" Then
                    yanse = ban.SeXu(i).yanse
                End If
                ddgyCodes = Tools.GetTxt(ban.SeXu(i).ddgycode)
                dksd = ban.SeXu(i).dksd.ToString
            Else
                If ban.SeXu(i).xh <> "" And ban.SeXu(i).bs <> "" And ban.SeXu(i).bs <> "0" Then
                    If i = ban.SeXu.Length - 1 Then
                        xhList &= ban.SeXu(i).xh.Replace(",", ";")
                    Else
                        xhList &= ban.SeXu(i).xh.Replace(",", ";") & ","
                    End If
                Else
                    If i <> ban.SeXu.Length - 1 Then
                        xhList &= ","
                    End If
                End If
                ' Colours are appended only when present. If entry 0 has no colour and entry 1 is
                ' "红", yanse becomes ",红".
                If ban.SeXu(i).yanse <> "" Then
                    yanse &= "," & ban.SeXu(i).yanse
                End If
                ddgyCodes &= "," & Tools.GetTxt(ban.SeXu(i).ddgycode)
                dksd &= "," & ban.SeXu(i).dksd.ToString
            End If
        Next

        Dim llcc As String = ""
        Dim chcc As String = ""
        ' Joins the llcc and chcc values of every chicun entry into two separate comma lists. For
        ' example, entries (100, 20) and (120, 25) give llcc "100,120" and chcc "20,25".
        For i = 0 To ban.chicun.Length - 1
            If llcc = "" Then
                llcc = ban.chicun(i).llcc.ToString
            Else
                llcc &= "," & ban.chicun(i).llcc.ToString
            End If
            If chcc = "" Then
                chcc = ban.chicun(i).chcc.ToString
            Else
                chcc &= "," & ban.chicun(i).chcc.ToString
            End If
        Next
        ' ToSqlInteger keeps the concatenated key numeric. A value that does not parse becomes
        ' NULL, and an equality test against NULL matches no row under SQL Server's default
        ' settings.
        Dim pzsx As String = g_Data.GetOneResult("select isnull(ZDT07,'') from sb_ZhiDai where ZDT01 = " & ToSqlInteger(ban.daixingbh) & "")
        ' Produces "<CYW07 text>/<chengyinwukd>". The left part comes from the ChengYinWu row
        ' matching chengyinwubh.
        Dim paiguan As String = Tools.GetTxt(g_Data.GetOneResult("select isnull(CYW07,'') from sb_ChengYinWu where CYW01 = " & ToSqlInteger(ban.chengyinwubh) & "")) & "/" & Tools.GetTxt(ban.chengyinwukd)
        Dim gygbh As String = Convert.ToString(ban.dygg_hx) & "*" & Convert.ToString(ban.dygg_zx)
        Dim shejiyq As String = "" '设计要求

        ' Joins the entries as name：num unit, using full-width colons and commas. Two entries
        ' ("宽", 3, "mm") and ("高", 5, "mm") give "宽：3mm，高：5mm".
        For i = 0 To ban.zhibanziliao.Length - 1
            If shejiyq = "" Then
                shejiyq = ban.zhibanziliao(i).name & "：" & ban.zhibanziliao(i).num & ban.zhibanziliao(i).unitName
            Else
                shejiyq &= "，" & ban.zhibanziliao(i).name & "：" & ban.zhibanziliao(i).num & ban.zhibanziliao(i).unitName
            End If
        Next

        ' liubiyaojin ends up as text "0", "1" or "2". It is "0" when hebinggongxu is zero, "1"
        ' when only hebinggongxu is nonzero, and "2" when both xinliao_zs and hebinggongxu are
        ' nonzero.
        liubiyaojin = 0  '掏刀槽
        hebinggongxu = ban.yuangun_zs + ban.zidailiao_zs '合并工序
        xinliao_bs = ""
        xinliao_wz = ""
        ' Uses whichever of the two values is non-empty, or "xh,bs" when both are set. For
        ' example, yuangun_xh "A" and zidailiao_bs "3" give "A,3".
        If ban.yuangun_xh = "" And ban.zidailiao_bs <> "" Then
            xinliao_bs = ban.zidailiao_bs.ToString
        ElseIf ban.yuangun_xh <> "" And ban.zidailiao_bs = "" Then
            xinliao_bs = ban.yuangun_xh.ToString
        ElseIf ban.zidailiao_bs = "" And ban.yuangun_xh = "" Then
            xinliao_bs = ""
        Else
            xinliao_bs = Convert.ToString(ban.yuangun_xh) & "," & Convert.ToString(ban.zidailiao_bs)
        End If

        If ban.yuangun_wz = "" And ban.zidailiao_wz <> "" Then
            xinliao_wz = ban.zidailiao_wz.ToString
        ElseIf ban.yuangun_wz <> "" And ban.zidailiao_wz = "" Then
            xinliao_wz = ban.yuangun_wz.ToString
        ElseIf ban.yuangun_wz = "" And ban.zidailiao_wz = "" Then
            xinliao_wz = ""
        Else
            xinliao_wz = ban.yuangun_wz.ToString & "," & ban.zidailiao_wz.ToString
        End If

        If ban.xinliao_zs = 0 And hebinggongxu <> 0 Then
            liubiyaojin = 1
        End If
        If ban.xinliao_zs <> 0 And hebinggongxu <> 0 Then
            liubiyaojin = 2
        End If

        ' Four values joined by commas in a fixed order: outer diameter field, inner, xiedu, then
        ' houdu.
        dutou = Convert.ToString(ban.dutou_waijing) & "," & Convert.ToString(ban.dutou_neijing) & "," & Convert.ToString(ban.dutou_xiedu) & "," & Convert.ToString(ban.dutou_houdu)
        jcchicun = Convert.ToString(ban.jcWidth) & "*" & Convert.ToString(ban.jcheight)
        ' The first true flag picks the code, checked as jcsj=1, jcdz=2, jcdy=3, with 4 when none
        ' is set. jczj then adds "/5" or a bare "/". Width 10, height 20, jcdz and jczj true give
        ' "10*20/2/5".
        If ban.jcsj = True Then
            jcchicun &= "/1"
        ElseIf ban.jcdz = True Then
            jcchicun &= "/2"
        ElseIf ban.jcdy = True Then
            jcchicun &= "/3"
        Else
            jcchicun &= "/4"
        End If
        If ban.jczj = True Then
            jcchicun &= "/5"
        Else
            jcchicun &= "/"
        End If

        Dim guilei1 As Integer = 0 '空白，空位，通槽
        Dim guilei2 As Integer = 0 '坑条
        Dim guilei3 As Integer = 0 '掏刀槽
        ' guileiCode 0 to 5 sets the three category flags as shown. Any other code leaves all
        ' three at 0.
        If ban.guileiCode = 0 Then guilei1 = 0 ' 空白
        If ban.guileiCode = 1 Then guilei1 = 1  '坑位
        If ban.guileiCode = 2 Then guilei1 = 1 : guilei2 = 1 '坑位，坑条
        If ban.guileiCode = 3 Then guilei1 = 0 : guilei3 = 1 '空白，掏刀槽

        If ban.guileiCode = 4 Then guilei1 = 2 ' 通尺位
        If ban.guileiCode = 5 Then guilei1 = 3  '通槽
        ' Checked last, so kanyang 1 overrides guilei1 with 5 but leaves guilei2 and guilei3 as
        ' the code set them.
        If ban.kanyang = 1 Then guilei1 = 5    '刊样

        qita = ""

        ' Takes MKX03 for the first mark list that yields non-empty text, using only entry 0's
        ' MarkType, so that detail array must have at least one entry. The front list is tested
        ' for exactly 1, the other two for any nonzero value.
        If ban.qmkx = 1 Then
            qita = g_Data.GetOneResult("select MKX03 from sb_CustomerMKX where MKX01 = " & "" & ToSqlInteger(ban.qmkxDetail(0).MarkType) & "")
        End If
        If qita = "" And ban.hmkx <> 0 Then
            qita = g_Data.GetOneResult("select MKX03 from sb_CustomerMKX where MKX01 = " & "" & ToSqlInteger(ban.hmkxDetail(0).MarkType) & "")
        End If
        If qita = "" And ban.zmkx <> 0 Then
            qita = g_Data.GetOneResult("select MKX03 from sb_CustomerMKX where MKX01 = " & "" & ToSqlInteger(ban.zmkxDetail(0).MarkType) & "")
        End If

        Dim posText As String = ""
        Dim qian As Integer = 0
        Dim hou As Integer = 0
        Dim zhong As Integer = 0

        ' Marks are placed relative to the first and last dy unitX, so dy must not be empty. A
        ' position exactly equal to pos1 or pos2 counts as after. posText always lists 前, 中, 后 in that
        ' order, whichever mark list set them.
        If ban.qmkx <> 0 Or ban.hmkx <> 0 Or ban.zmkx <> 0 Then
            ' qian, zhong and hou are flags, so repeated hits in the same region change nothing.
            ' With pos1 10 and pos2 50, marks at 5 and 50 set qian and hou, giving posText "前后".
            Dim pos1 As Double
            Dim pos2 As Double
            pos1 = ban.dy(0).unitX
            pos2 = ban.dy(ban.dy.Length - 1).unitX

            If ban.qmkx <> 0 Then
                For i = 0 To ban.qmkxDetail.Length - 1
                    If ban.qmkxDetail(i).posX < pos1 Then
                        qian = 1
                    ElseIf ban.qmkxDetail(i).posX > pos1 And ban.qmkxDetail(i).posX < pos2 Then
                        zhong = 1
                    Else
                        hou = 1
                    End If
                Next
            End If

            If ban.hmkx <> 0 Then
                For i = 0 To ban.hmkxDetail.Length - 1
                    If ban.hmkxDetail(i).posX < pos1 Then
                        qian = 1
                    ElseIf ban.hmkxDetail(i).posX > pos1 And ban.hmkxDetail(i).posX < pos2 Then
                        zhong = 1
                    Else
                        hou = 1
                    End If
                Next
            End If

            If ban.zmkx <> 0 Then
                For i = 0 To ban.zmkxDetail.Length - 1
                    If ban.zmkxDetail(i).posX < pos1 Then
                        qian = 1
                    ElseIf ban.zmkxDetail(i).posX > pos1 And ban.zmkxDetail(i).posX < pos2 Then
                        zhong = 1
                    Else
                        hou = 1
                    End If
                Next
            End If

            If qian = 1 Then
                If posText = "" Then posText = "前"
            End If

            If zhong = 1 Then
                If posText = "" Then
                    posText = "中"
                Else
                    posText &= "中"
                End If
            End If

            If hou = 1 Then
                If posText = "" Then
                    posText = "后"
                Else
                    posText &= "后"
                End If
            End If

        End If

        ' The slash is always added, so with no mark text and no positions qita is "/". With MKX03
        ' "X" and the example above, it is "X/前后".
        qita = qita & "/" & posText
        jiaoxue = ""
        zhiban = ""
        ' Only the first jcx detail is used, so it must exist when jcx is 1.
        If ban.jcx = 1 Then
            jiaoxue = Convert.ToString(ban.jcxDetail(0).width)
            ' A colour of "0" is replaced with "全色". That text fails the integer parse, so the
            ' catch keeps it literally. Numeric codes are replaced with COL04 from the matching
            ' sb_color row.
            If ban.jcxDetail(0).color = "0" Then ban.jcxDetail(0).color = "全色"
            Try
                Convert.ToInt32(ban.jcxDetail(0).color)
                ' Convert.ToInt32 has just succeeded on this color, so the concatenated text is a
                ' plain integer.
                zhiban = g_Data.GetOneResult("select COL04 from sb_color where COL01=" & ban.jcxDetail(0).color & "")
            Catch
                zhiban = ban.jcxDetail(0).color
            End Try
        End If

        chicun = ""
        gyg = ""
        jcbaoluliang = ""

        ' Only when gd is 1 are the size, colours and tuobai flag filled in. Otherwise gdxinxi is
        ' just "//".
        If ban.gd = 1 Then
            chicun = Convert.ToString(ban.gdDetail.width) & "*" & Convert.ToString(ban.gdDetail.height)
            Dim ys1 As String = ""
            ' Reads color(0) unconditionally, so gdDetail.color needs at least one entry when gd
            ' is 1. Only entries whose status is True are joined.
            If ban.gdDetail.color(0).name = "0" Then ban.gdDetail.color(0).name = "全色"
            For i = 0 To ban.gdDetail.color.Length - 1
                If ban.gdDetail.color(i).status = True Then
                    If ys1 = "" Then
                        Try
                            ' Each numeric colour code becomes its COL04 text, and non-numeric
                            ' names are kept as they are. For example, enabled codes "2" and "全色"
                            ' give "<COL04 of 2>,全色".
                            Convert.ToInt32(ban.gdDetail.color(i).name)
                            ys1 = g_Data.GetOneResult("select COL04 from sb_color where COL01=" & ban.gdDetail.color(i).name & "")
                        Catch
                            ys1 = ban.gdDetail.color(i).name
                        End Try
                    Else
                        Try
                            Convert.ToInt32(ban.gdDetail.color(i).name)
                            ys1 &= "," & g_Data.GetOneResult("select COL04 from sb_color where COL01=" & ban.gdDetail.color(i).name & "")
                        Catch
                            ys1 &= "," & ban.gdDetail.color(i).name
                        End Try

                    End If
                End If
            Next
            gyg = ys1
            If ban.gdDetail.tuobai = True Then
                jcbaoluliang = "是"
            Else
                jcbaoluliang = "否"
            End If

        End If

        ' Always three slash-separated parts, for example "30*40/红,蓝/是".
        gdxinxi = chicun & "/" & gyg & "/" & jcbaoluliang

        Dim procedureName As String = "HD_sp_SaveBan"

        ' Arguments are matched to the procedure's parameters by position only. Inserting,
        ' removing or reordering any value, including the empty strings, 0s and Nothing
        ' placeholders, shifts every later parameter. zhshu and ywybh are each passed twice, in
        ' two separate positions.
        Dim rtn As String = g_Data.GetOneResultByProcedure(cmd, procedureName, "创建", "网上登记", ban.zhshu, guilei1, ban.libian, dksd, ban.diaokekuandu, llcc, chcc, ddgyCodes, _
                      "", "", toolsfrm.GetServerTime(), "", ban.kanyang, "", "", ban.ywybh, ban.ywy, ban.hetongbh, ban.fenleiCode, ban.banleiCode, ban.banhao, ban.yuanbanhao, ban.KHID, ban.lianxiren, _
                      ban.dianhua, ban.pming, ban.jgrqi, ban.jiaohuofscode, ban.yfrqi, ban.zhshu, ban.xllZbh, ban.yinshualbcode, ban.pzs, pzsx, ban.xilieLbcode, gygbh, "", _
                      ban.zhangli, guilei2, yanse, xhList, ban.qsys, ban.yinshufs, paiguan, ban.youme, shejiyq, ban.shejilxcode, ban.shejirenbh, ban.tiaomabh, ban.zhenghao, _
                      jiaoxue, zhiban, "", qita, "", _
                      ban.bmpl_hx, ban.bmpl_zx, "", "", "", "", "", gdxinxi, "", "", ban.PaiBanTu, ban.bchang, ban.zhchang, ban.dizeng, liubiyaojin, hebinggongxu, xinliao_bs, xinliao_wz, dutou, _
                      jcchicun, _
                      ban.xinliao_gbh, ban.dongpinghengyq, ban.zhijing, ban.banleibiecode, ban.tuzhihao, ban.ywybh, guilei3, 0, ban.zuogaoyq, ban.diaokeyq, _
                       ban.jijiayq, ban.dutongyq, ban.dugeyq, ban.dayangyq, ban.fabanyq, ban.zuotufangshi, ban.zuogaofangshi, Nothing, 0, Nothing, Nothing, _
                        Nothing, Nothing, Nothing, Nothing, "")

        ' Maps an empty procedure result to "0", so callers always get non-empty text.
        If rtn = "" Then rtn = "0"
        Return rtn
        '保存结束
    End Function

    ''' <summary>
    ''' Returns the value as invariant-culture integer text, or the literal NULL when it does not
    ''' parse as a Long. Surrounding spaces and a leading sign are accepted, so " -12 " becomes
    ''' "-12", while "1.5", "1,000" and Nothing become NULL.
    ''' </summary>
    Private Shared Function ToSqlInteger(ByVal value As Object) As String
        Dim n As Long
        If Long.TryParse(Convert.ToString(value, CultureInfo.InvariantCulture), NumberStyles.Integer, CultureInfo.InvariantCulture, n) Then
            Return n.ToString(CultureInfo.InvariantCulture)
        End If
        Return "NULL"
    End Function

End Class
