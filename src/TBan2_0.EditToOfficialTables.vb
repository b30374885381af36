' Flattens a CBan2_0 object into the text fields and codes expected by the stored procedure
' HD_sp_SaveBan, then runs it on the caller's SqlCommand and returns its single result as a
' string. EditToOrigTable joins array members (colour sequence, sizes, plate materials, notch
' details, colours) into comma- or slash-separated strings, looks up a few display names through
' g_Data.GetOneResult, and maps flags to numeric codes. Ids placed inside those lookup queries
' first pass through ToSqlNumber, which gives NULL for anything non-numeric. The command object is
' handed straight to the procedure call, so its connection and any transaction stay under the
' caller's control.
Imports System.Data.SqlClient
Imports TELLEVAN.DataBase
Partial Public Class TBan2_0

#Region "保存版信息时，将班信息保存到数据库正式表中"
    '保存版信息时，将班信息保存到数据库正式表中
    '传入的参数为班信息，返回值是字符型。（用于返回数据库ID，值为0（或者“”）是失败，>0是单号）
    Private Function EditToOrigTable(ByVal ban As CBan2_0, ByVal cmd As SqlCommand) As String
        ' Holds the procedure's result; an empty result is turned into "0" just before returning.
        Dim successStatus As String

        '拼接信息
        Dim dygg, jcxWidth, qsys_tmp, jcchicun, xh_sx, dk_tmp As String, r_tmp As Integer
        Dim tzmc As String
        Dim dzmc, dmc, cyw_mc As String
        Dim namelist, jc, gd, gd_tuobai As String
        Dim zhong, qian As Integer
        Dim m_kx As String
        Dim hou As Integer
        Dim jcw As Integer
        Dim llcc As String
        Dim zidailiao_zs As Integer
        Dim zidailiao_xinghao, xinliao_status As String
        Dim zidailiao_wz, dutou As String
        Dim chcc As String
        Dim j_4 As Integer
        Dim lastX As Double
        Dim firstX As Double
        Dim pp As Integer
        Dim gd_s As String
        Dim i_6 As Integer

        '生成拼接文本
        '拼接色序和产品编号4bs
        xh_sx = ""
        qsys_tmp = ""
        dmc = ""
        dk_tmp = ""
        ' Index 0 always leaves xh_sx non-empty unless SeXu has a single entry, so the first
        ' branch only ever handles the first entry. xh_sx keeps one comma slot per entry, and an
        ' entry with empty xh or bs "0" leaves its slot empty. Commas inside xh become semicolons
        ' so they cannot split slots. Example: xh "A", "", "B,C" with valid bs on the first and
        ' last gives "A," then "A,," then "A,,B;C".
        For idx As Integer = 0 To ban.SeXu.Length - 1
            If xh_sx = "" Then
                If ban.SeXu(idx).xh <> "" And ban.SeXu(idx).bs <> "" And ban.SeXu(idx).bs <> "0" Then
                    If idx = ban.SeXu.Length - 1 Then
                        xh_sx = ban.SeXu(idx).xh.Replace(",", ";")
                    Else
                        xh_sx = ban.SeXu(idx).xh.Replace(",", ";") & ","
                    End If
                Else
                    If idx <> ban.SeXu.Length - 1 Then
                        xh_sx = ","
                    End If
                End If

                If ban.SeXu(idx).yanse <> "" Then
                    qsys_tmp = ban.SeXu(idx).yanse
                End If
                ' dmc and dk_tmp gain one item for every entry, so their positions line up with
                ' the SeXu order; qsys_tmp only gains items for entries that have a colour.
                dmc = Tools.GetTxt(ban.SeXu(idx).ddgycode)
                dk_tmp = ban.SeXu(idx).dksd.ToString
            Else
                If ban.SeXu(idx).xh <> "" And ban.SeXu(idx).bs <> "" And ban.SeXu(idx).bs <> "0" Then
                    If idx = ban.SeXu.Length - 1 Then
                        xh_sx = xh_sx & ban.SeXu(idx).xh.Replace(",", ";")
                    Else
                        xh_sx = xh_sx & ban.SeXu(idx).xh.Replace(",", ";") & ","
                    End If
                Else
                    If idx <> ban.SeXu.Length - 1 Then
                        xh_sx = xh_sx & ","
                    End If
                End If

                If ban.SeXu(idx).yanse <> "" Then
                    qsys_tmp = qsys_tmp & "," & ban.SeXu(idx).yanse
                End If
                dmc = dmc & "," & Tools.GetTxt(ban.SeXu(idx).ddgycode)
                dk_tmp = dk_tmp & "," & ban.SeXu(idx).dksd.ToString
            End If
        Next

        '拼接成品长与成品宽(4bs)
        llcc = ""
        chcc = ""
        ' llcc and chcc get one item per chicun, in the same order.
        ' An empty array leaves both "".
        For idx As Integer = 0 To ban.chicun.Length - 1
            If llcc = "" Then
                llcc = ban.chicun(idx).llcc.ToString
            Else
                llcc = llcc & "," & ban.chicun(idx).llcc.ToString
            End If
            If chcc = "" Then
                chcc = ban.chicun(idx).chcc.ToString
            Else
                chcc = chcc & "," & ban.chicun(idx).chcc.ToString
            End If

        Next

        '------------------------------------处理版信息------------------------------------
        '拼接印刷辅料
        dzmc = g_Data.GetOneResult("select isnull(ZDT07,'') from sb_ZhiDai where ZDT01 = " & ToSqlNumber(ban.daixingbh) & "")
        '拼接订单长与宽
        cyw_mc = g_Data.GetOneResult("select isnull(CYW07,'') from sb_ChengYinWu where CYW01 = " & ToSqlNumber(ban.chengyinwubh) & "")
        ' Name and width are joined as "name/width".
        cyw_mc = Tools.GetTxt(cyw_mc) + "/" + Tools.GetTxt(ban.chengyinwukd)

        ' Horizontal and vertical counts joined with "*", e.g. 4 and 6 give "4*6".
        dygg = System.Convert.ToString(ban.dygg_hx) & "*" & System.Convert.ToString(ban.dygg_zx)
        namelist = ""
        ' Each entry becomes name, full-width colon, number and unit, with entries separated by
        ' the full-width comma.
        For j_4 = 0 To ban.zhibanziliao.Length - 1
            If namelist = "" Then
                namelist = ban.zhibanziliao(j_4).name & "：" & ban.zhibanziliao(j_4).num & ban.zhibanziliao(j_4).unitName
            Else
                namelist = namelist & "，" & ban.zhibanziliao(j_4).name & "：" & ban.zhibanziliao(j_4).num & ban.zhibanziliao(j_4).unitName
            End If
        Next

        '拼接自带料编号
        xinliao_status = "0"

        ' This combined count is what decides xinliao_status below.
        zidailiao_zs = ban.yuangun_zs + ban.zidailiao_zs

        zidailiao_xinghao = ""
        zidailiao_wz = ""
        ' Only the non-empty values are kept; when both are present the yuangun value comes first,
        ' e.g. "X" and "Y" give "X,Y". The position string below follows the same rule.
        If (ban.yuangun_xh = "" And ban.zidailiao_bs <> "") Then
            zidailiao_xinghao = ban.zidailiao_bs.ToString
        ElseIf (ban.yuangun_xh <> "" And ban.zidailiao_bs = "") Then
            zidailiao_xinghao = ban.yuangun_xh.ToString
        ElseIf (ban.zidailiao_bs = "" And ban.yuangun_xh = "") Then
            zidailiao_xinghao = ""
        Else
            zidailiao_xinghao = System.Convert.ToString(ban.yuangun_xh) & "," & System.Convert.ToString(ban.zidailiao_bs)
        End If

        '拼接自带料位置
        If (ban.yuangun_wz = "" And ban.zidailiao_wz <> "") Then
            zidailiao_wz = ban.zidailiao_wz.ToString
        ElseIf (ban.yuangun_wz <> "" And ban.zidailiao_wz = "") Then
            zidailiao_wz = ban.yuangun_wz.ToString
        ElseIf (ban.yuangun_wz = "" And ban.zidailiao_wz = "") Then
            zidailiao_wz = ""
        Else
            zidailiao_wz = ban.yuangun_wz.ToString & "," & ban.zidailiao_wz.ToString
        End If


        '拼接自带料参数,包含是否有新料
        If (ban.xinliao_zs = 0 And zidailiao_zs <> 0) Then
            xinliao_status = "1"
        End If
        If (ban.xinliao_zs <> 0 And zidailiao_zs <> 0) Then
            xinliao_status = "2"
        End If

        '拼接头矩尺寸和牙矩尺寸
        dutou = System.Convert.ToString(ban.dutou_waijing) & "," & System.Convert.ToString(ban.dutou_neijing) & "," & System.Convert.ToString(ban.dutou_xiedu) & "," & System.Convert.ToString(ban.dutou_houdu)

        ' Format is "width*height/a/b": a is 1 to 3 from the first true flag of jcsj, jcdz, jcdy,
        ' otherwise 4; b is "5" when jczj is true, otherwise empty. Example: 10, 20, jcdz and jczj
        ' give "10*20/2/5"; no flags give "10*20/4/".
        jcchicun = System.Convert.ToString(ban.jcWidth) + "*" + System.Convert.ToString(ban.jcheight)
        If ban.jcsj = True Then
            jcchicun = jcchicun & "/1"
        ElseIf ban.jcdz = True Then
            jcchicun = jcchicun & "/2"
        ElseIf ban.jcdy = True Then
            jcchicun = jcchicun & "/3"
        Else
            jcchicun = jcchicun & "/4"
        End If
        If ban.jczj = True Then
            jcchicun = jcchicun & "/5"
        Else
            jcchicun = jcchicun & "/"
        End If

        r_tmp = 0
        pp = 0
        jcw = 0

        ' guileiCode sets r_tmp plus the pp and jcw flags; any code outside 0 to 5 leaves all
        ' three at 0.
        If ban.guileiCode = 0 Then
            ''普通
            r_tmp = 0
        ElseIf ban.guileiCode = 1 Then
            '跳号
            r_tmp = 1
        ElseIf ban.guileiCode = 2 Then
            '跳铲
            r_tmp = 1
            pp = 1
        ElseIf ban.guileiCode = 3 Then
            '齿口
            r_tmp = 0
            jcw = 1
        ElseIf ban.guileiCode = 4 Then
            ''奇偶跳号
            r_tmp = 2
        ElseIf ban.guileiCode = 5 Then
            '预裁
            r_tmp = 3
        End If

        '看样
        If ban.kanyang = 1 Then
            ' kanyang 1 overrides r_tmp with 5 whatever guileiCode chose, while pp and jcw keep
            ' their values.
            r_tmp = 5
        End If


        '缺嘴孔
        m_kx = ""
        '小缺嘴
        If ban.qmkx = 1 Then
            ' The type comes from the first detail entry of the first kind present, checked in the
            ' order q, h, z; later lookups run only while m_kx is still empty. Each lookup reads
            ' element 0, so a set flag needs at least one detail entry.
            m_kx = g_Data.GetOneResult("select MKX03 from sb_CustomerMKX where MKX01 = " & ToSqlNumber(ban.qmkxDetail(0).MarkType) & "")
        End If
        ''横直大缺需取嘴口孔类型
        If m_kx = "" And ban.hmkx <> 0 Then
            m_kx = g_Data.GetOneResult("select MKX03 from sb_CustomerMKX where MKX01 = " & ToSqlNumber(ban.hmkxDetail(0).MarkType) & "")
        End If
        ''正标大缺嘴口孔取类型
        If m_kx = "" And ban.zmkx <> 0 Then
            m_kx = g_Data.GetOneResult("select MKX03 from sb_CustomerMKX where MKX01 = " & ToSqlNumber(ban.zmkxDetail(0).MarkType) & "")
        End If

        '缺烂口方向处理
        jc = ""
        qian = 0
        zhong = 0
        hou = 0
        ' Or on these numeric flags is bitwise, so the block runs when any of the three is
        ' non-zero.
        If ban.qmkx Or ban.hmkx Or ban.zmkx Then
            ' Needs at least one dy entry. A position below firstX counts as front, one strictly
            ' between firstX and lastX as middle, and anything else, including exactly firstX or
            ' lastX, as back; e.g. with firstX 0 and lastX 100, -5 is front, 50 middle, 0 back.
            firstX = ban.dy(0).unitX
            lastX = ban.dy(ban.dy.Length - 1).unitX
            If ban.qmkx Then
                For j_4 = 0 To ban.qmkxDetail.Length - 1
                    If ban.qmkxDetail(j_4).posX < firstX Then
                        ''前烂口
                        qian = 1
                    ElseIf ban.qmkxDetail(j_4).posX > firstX And ban.qmkxDetail(j_4).posX < lastX Then
                        ''中烂口
                        zhong = 1
                    Else
                        ''后烂口
                        hou = 1
                    End If
                Next
            End If

            If ban.hmkx Then
                For j_4 = 0 To ban.hmkxDetail.Length - 1
                    If ban.hmkxDetail(j_4).posX < firstX Then
                        ''前烂口
                        qian = 1
                    ElseIf ban.hmkxDetail(j_4).posX > firstX And ban.hmkxDetail(j_4).posX < lastX Then
                        ''中烂口
                        zhong = 1
                    Else
                        ''后烂口
                        hou = 1
                    End If
                Next
            End If

            If ban.zmkx Then
                For j_4 = 0 To ban.zmkxDetail.Length - 1
                    If ban.zmkxDetail(j_4).posX < firstX Then
                        ''前烂口
                        qian = 1
                    ElseIf ban.zmkxDetail(j_4).posX > firstX And ban.zmkxDetail(j_4).posX < lastX Then
                        ''中烂口
                        zhong = 1
                    Else
                        ''后烂口
                        hou = 1
                    End If
                Next
            End If

            ' Directions are appended in the fixed order front, middle, back, so front plus back
            ' gives "前后".
            If qian = 1 And jc = "" Then
                jc = "前"
            End If
            If zhong = 1 Then
                If jc = "" Then
                    jc = "中"
                Else
                    jc = jc & "中"
                End If
            End If
            If hou = 1 Then
                If jc = "" Then
                    jc = "后"
                Else
                    jc = jc & "后"
                End If
            End If

        End If
        ' Result is "type/direction"; with no notch flags both parts are empty and the field is
        ' "/".
        m_kx = m_kx & "/" & jc


        jcxWidth = ""
        tzmc = ""

        '加大夹持
        If ban.jcx = 1 Then

            ' Only the first jcxDetail entry is used. A colour of "0" is replaced by "全色" on the
            ' ban object itself, so the caller sees the change.
            jcxWidth = Convert.ToString(ban.jcxDetail(0).width)
            If ban.jcxDetail(0).color = "0" Then ban.jcxDetail(0).color = "全色"
            ' Convert.ToInt32 acts as a numeric test: a numeric colour id is placed into the
            ' sb_color query to fetch its name, while text such as "全色" throws and the Catch keeps
            ' the text itself.
            Try
                Convert.ToInt32(ban.jcxDetail(0).color)
                tzmc = g_Data.GetOneResult("select COL04 from sb_color where COL01=" & ban.jcxDetail(0).color & "")
            Catch
                tzmc = ban.jcxDetail(0).color
            End Try

        End If

        '工艺
        gd = ""
        gd_tuobai = ""
        gd_s = ""
        If ban.gd = 1 Then
            gd = Convert.ToString(ban.gdDetail.width) + "*" + Convert.ToString(ban.gdDetail.height)
            ' Only colours whose status is True are listed, each resolved with the same numeric
            ' test and lookup as above and joined by commas.
            If ban.gdDetail.color(0).name = "0" Then ban.gdDetail.color(0).name = "全色"
            For i_6 = 0 To ban.gdDetail.color.Length - 1
                If ban.gdDetail.color(i_6).status = True Then
                    If gd_s = "" Then
                        Try
                            Convert.ToInt32(ban.gdDetail.color(i_6).name)
                            gd_s = g_Data.GetOneResult("select COL04 from sb_color where COL01=" & ban.gdDetail.color(i_6).name & "")
                        Catch
                            gd_s = ban.gdDetail.color(i_6).name
                        End Try
                    Else
                        Try
                            Convert.ToInt32(ban.gdDetail.color(i_6).name)
                            gd_s = gd_s & "," & g_Data.GetOneResult("select COL04 from sb_color where COL01=" & ban.gdDetail.color(i_6).name & "")
                        Catch
                            gd_s = gd_s & "," & ban.gdDetail.color(i_6).name
                        End Try
                    End If

                End If
            Next
            ' gd_s holds the colour list and gd_tuobai the yes/no flag. Example: 300*20, colours
            ' 红,蓝, tuobai true gives "300*20/红,蓝/是". When gd is not 1 the field is "//".
            If ban.gdDetail.tuobai = True Then
                gd_tuobai = "是"
            Else
                gd_tuobai = "否"
            End If
        End If
        gd = gd & "/" & gd_s & "/" & gd_tuobai

        Dim procedureCmdString As String = "HD_sp_SaveBan"

        ' The built strings and raw ban fields are tied to their slots only by their order in this
        ' call, so adding or removing an argument shifts every value after it. Some values appear
        ' twice, such as zhshu and ywybh, and the save time comes from toolsfrm.GetServerTime.
        successStatus = g_Data.GetOneResultByProcedure(cmd, procedureCmdString, "修改", "网上登记", ban.zhshu, r_tmp, ban.libian, dk_tmp, _
                                                       ban.diaokekuandu, llcc, chcc, dmc, "" _
                                                       , "", toolsfrm.GetServerTime(), "", ban.kanyang, "", "", ban.ywybh, ban.ywy, ban.hetongbh _
                                                       , ban.fenleiCode, ban.banleiCode, ban.banhao, ban.yuanbanhao, ban.KHID, ban.lianxiren, ban.dianhua _
                                                       , ban.pming, ban.jgrqi, ban.jiaohuofscode, ban.yfrqi, ban.zhshu, ban.xllZbh, ban.yinshualbcode, ban.pzs _
                                                       , dzmc, ban.xilieLbcode, dygg, "" _
                                                       , ban.zhangli, pp, qsys_tmp, xh_sx, ban.qsys, ban.yinshufs, cyw_mc, ban.youme, namelist _
                                                       , ban.shejilxcode, ban.shejirenbh, ban.tiaomabh, ban.zhenghao, jcxWidth _
                                                       , tzmc, "" _
                                                       , m_kx, "", ban.bmpl_hx, ban.bmpl_zx, "", "", "", "", "" _
                                                       , gd, "", "" _
                                                       , ban.PaiBanTu, ban.bchang, ban.zhchang, ban.dizeng, xinliao_status, zidailiao_zs, zidailiao_xinghao, zidailiao_wz _
                                                       , dutou, jcchicun, ban.xinliao_gbh, ban.dongpinghengyq, ban.zhijing, ban.banleibiecode, ban.tuzhihao, ban.ywybh, jcw _
                                                       , 0, ban.zuogaoyq, ban.diaokeyq, ban.jijiayq, ban.dutongyq, ban.dugeyq, ban.dayangyq, ban.fabanyq, ban.zuotufangshi, ban.zuogaofangshi, Nothing _
                                                       , 0, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, "")

        ' Normalising an empty result to "0" means callers only have to test for "0".
        If successStatus = "" Then successStatus = "0"

        Return successStatus


    End Function

    '将编号转换为SQL数值文本，非数值时返回NULL
    Private Shared Function ToSqlNumber(ByVal value As Object) As String
        ' Under NumberStyles.Number, surrounding spaces, a sign, a decimal point and thousands
        ' separators are accepted. Nothing converts to an empty string and fails the parse.
        Dim number As Decimal
        If Decimal.TryParse(System.Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture), System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture, number) Then
            ' Output is rebuilt in invariant form, e.g. " 1,234 " gives "1234" and "12.50" stays
            ' "12.50", so only a parsed number or NULL reaches the query text.
            Return number.ToString(System.Globalization.CultureInfo.InvariantCulture)
        End If
        Return "NULL"
    End Function
#End Region


End Class
