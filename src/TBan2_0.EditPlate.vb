' Saves the edits to one plate, keyed by ban.banhao, across the PRDIF* tables and a few related
' tables, all in one transaction. EditBan first builds every statement as text into sqlList. Each
' statement is made by calling InitcomposeStr, then one SetTxtValue or SetNumValue per column,
' then ComposetoStr. Single-row tables are updated in place, while detail tables are deleted and
' then re-inserted from the arrays on the CBan2_0. It then opens a connection, runs
' EditToOrigTable on the same command and transaction, and executes the queued list in order and
' commits only when that call returns "1". The g_Data lookups run immediately and outside that
' transaction.
Imports System.Data.SqlClient
Imports TELLEVAN.DataBase.Tools

Partial Public Class TBan2_0

    ''' <summary>
    ''' Returns the string result of EditToOrigTable parsed as an Integer: 1 after a successful
    ''' commit, otherwise whatever value made it roll back. Any exception rolls back the transaction
    ''' and is rethrown.
    ''' </summary>
    Public Function EditBan(ByVal ban As CBan2_0) As Integer
        Dim sqlList As ArrayList
        Dim cmd As SqlCommand
        Dim conn As SqlConnection
        Dim retStr As String = "0"
        ' i is the index for every array loop. j counts PRDIFD rows across all colour entries. k
        ' is the split-piece index and is later reused as the IFH08 flag value.
        Dim i As Integer, j As Integer, k As Integer
        Dim splitstring() As String, splitchar() As Char
        Dim sql As String = ""

        ' Statements are only collected here; nothing is written until the transaction block at
        ' the end, so the database is untouched if building the list throws.
        sqlList = New ArrayList
        ' Every statement starts with InitcomposeStr and ends with ComposetoStr, whose returned
        ' text is appended to sqlList; the column values set between those two calls belong to
        ' that statement.
        InitcomposeStr()

        SetTxtValue("IFA02", ban.banhao)
        SetTxtValue("IFA03", ban.yuanbanhao)
        SetTxtValue("IFA04", ban.gbjc)
        SetTxtValue("IFA05", ban.JieYongBH)
        SetNumValue("IFA06", ban.guileiCode)
        SetTxtValue("IFA07", ban.fenleiCode)
        SetTxtValue("IFA08", ban.fenlei)
        SetTxtValue("IFA09", ban.banleiCode)
        SetTxtValue("IFA10", ban.banlei)
        SetTxtValue("IFA11", ban.pming)
        SetNumValue("IFA12", ban.seshu)
        ' A code of "0" means no coded value was chosen, so the free text qsys is stored in IFA13
        ' instead. The same code-or-text fallback is used for IFA34, IFA35 and IFD05.
        If ban.qsyscode <> "0" Then
            SetTxtValue("IFA13", ban.qsyscode)
        Else
            SetTxtValue("IFA13", ban.qsys)
        End If
        SetNumValue("IFA14", ban.chengyinwubh)
        SetNumValue("IFA15", ban.chengyinwukd)
        SetNumValue("IFA16", ban.chengyinwuhd)
        SetTxtValue("IFA17", ban.youme)
        SetNumValue("IFA18", ban.yinshualbcode)
        SetNumValue("IFA19", ban.daixingbh)
        SetTxtValue("IFA20", ban.daixingFile)
        SetNumValue("IFA21", ban.xilieLbcode)
        SetTxtValue("IFA22", ban.xllZbh)

        SetNumValue("IFA23", ban.shejilxcode)
        SetTxtValue("IFA24", ban.shejirenbh)
        SetTxtValue("IFA25", ban.shejiren)

        SetNumValue("IFA26", ban.zuogaofangshicode)
        ' Boolean members are stored as numeric 1 or 0 here and in every other flag column of this
        ' method.
        If ban.miaotu Then SetNumValue("IFA27", 1) Else SetNumValue("IFA27", 0)
        If ban.chase Then SetNumValue("IFA28", 1) Else SetNumValue("IFA28", 0)
        SetNumValue("IFA29", ban.zuotufangshicode)

        If ban.dianfenzhuiyang Then SetNumValue("IFA30", 1) Else SetNumValue("IFA30", 0)
        SetNumValue("IFA31", ban.kanyang)
        SetTxtValue("IFA32", ban.tiaomabh)
        SetTxtValue("IFA33", ban.zhenghao)

        ' A numeric code of 0 falls back to the text of fileFormat; fileUseSoft below follows the
        ' same rule.
        If ban.fileFormatcode <> 0 Then
            SetTxtValue("IFA34", ban.fileFormatcode.ToString)
        Else
            SetTxtValue("IFA34", ban.fileFormat.ToString)
        End If

        If ban.fileUseSoftcode <> 0 Then
            SetTxtValue("IFA35", ban.fileUseSoftcode.ToString)
        Else
            SetTxtValue("IFA35", ban.fileUseSoft.ToString)
        End If

        ' Only the exact string "0" stores 0; any other value, including an empty string, stores
        ' 1.
        If ban.yinshufs = "0" Then
            SetNumValue("IFA36", 0)
        Else
            SetNumValue("IFA36", 1)
        End If

        SetNumValue("IFA37", ban.manbanbai)
        SetTxtValue("IFA38", ban.manbanbaiFile)

        ' PRDIFA is updated in place, matched on IFA02 equal to the plate number. No insert is
        ' queued for it, so a plate with no existing PRDIFA row gets no header change.
        sql = ComposetoStr("update", "PRDIFA", "IFA02='" & QuoteSqlText(ban.banhao) & "'")

        sqlList.Add(sql)

        InitcomposeStr()

        ' PRDIFB is likewise updated in place, keyed on IFB02.
        SetTxtValue("IFB02", ban.banhao)

        SetNumValue("IFB03", ban.KHID)
        SetTxtValue("IFB04", ban.khming)
        SetTxtValue("IFB05", ban.lianxiren)
        SetTxtValue("IFB06", ban.dianhua)
        SetTxtValue("IFB07", ban.ywybh)
        SetTxtValue("IFB08", ban.ywy)
        SetTxtValue("IFB09", ban.hetongbh)
        SetTxtValue("IFB10", ban.khBanhao)

        sql = ComposetoStr("update", "PRDIFB", "IFB02='" & QuoteSqlText(ban.banhao) & "'")
        sqlList.Add(sql)

        ' Detail tables are replaced wholesale. The delete for the plate is queued before its
        ' inserts, and the list runs in order, so the new rows are never removed by their own
        ' delete.
        sql = "delete from PRDIFC where IFC02 = '" & QuoteSqlText(ban.banhao) & "'"
        sqlList.Add(sql)

        ' One PRDIFC row per zhibanziliao element; an empty array leaves the plate with no PRDIFC
        ' rows.
        For i = 0 To ban.zhibanziliao.Length - 1

            InitcomposeStr()
            SetTxtValue("IFC02", ban.banhao)
            SetNumValue("IFC03", ban.zhibanziliao(i).id)
            SetTxtValue("IFC04", ban.zhibanziliao(i).name)
            SetTxtValue("IFC05", ban.zhibanziliao(i).unit)
            SetNumValue("IFC06", ban.zhibanziliao(i).num)
            sql = ComposetoStr("insert", "PRDIFC")
            sqlList.Add(sql)

        Next

        sql = "delete from PRDIFD where IFD02 = '" & QuoteSqlText(ban.banhao) & "'"
        sqlList.Add(sql)
        j = 0
        ' Each SeXu entry can produce several PRDIFD rows, one per ";"-separated piece of its xh,
        ' and all of them share that entry's colour data.
        For i = 0 To ban.SeXu.Length - 1
            ReDim splitchar(0)
            splitchar(0) = Convert.ToChar(";")
            ' For example, xh "1;2" yields two rows with IFD03 "1" and "2", and an xh with no ";"
            ' yields a single row.
            splitstring = ban.SeXu(i).xh.Split(splitchar)

            For k = 0 To splitstring.Length - 1
                InitcomposeStr()
                SetTxtValue("IFD02", ban.banhao)
                SetTxtValue("IFD03", splitstring(k))
                SetTxtValue("IFD04", ban.SeXu(i).sexu)
                If ban.SeXu(i).yansecode <> "0" Then
                    SetTxtValue("IFD05", ban.SeXu(i).yansecode)
                Else
                    SetTxtValue("IFD05", ban.SeXu(i).yanse)
                End If
                SetNumValue("IFD06", ban.SeXu(i).ddgycode)
                SetNumValue("IFD07", ban.SeXu(i).dksd)
                SetNumValue("IFD08", ban.SeXu(i).yinshuafshcode)
                SetTxtValue("IFD09", ban.SeXu(i).gybh)
                SetNumValue("IFD10", ban.SeXu(i).gd)
                ' chicun is indexed by the running counter j, not by i, so it needs one entry per
                ' split piece across all SeXu entries. With xh "1;2" followed by "3", the pieces
                ' use chicun(0), chicun(1) and chicun(2).
                SetNumValue("IFD11", ban.chicun(j).llcc)
                SetNumValue("IFD12", ban.chicun(j).chcc)
                ' An empty or "0" bs stores 0; anything else stores 1.
                If ban.SeXu(i).bs = "" OrElse ban.SeXu(i).bs = "0" Then SetNumValue("IFD13", 0) Else SetNumValue("IFD13", 1)
                SetNumValue("IFD15", ban.SeXu(i).hxsf)


                sql = ComposetoStr("insert", "PRDIFD")
                sqlList.Add(sql)

                j = j + 1

            Next

        Next

        InitcomposeStr()
        SetTxtValue("IFE02", ban.banhao)
        SetNumValue("IFE03", ban.dygg_hx)
        SetNumValue("IFE04", ban.dygg_zx)
        SetNumValue("IFE05", ban.bmpl_hx)
        SetNumValue("IFE06", ban.bmpl_zx)
        SetNumValue("IFE07", ban.pzs)
        SetNumValue("IFE08", ban.dycx)
        SetNumValue("IFE09", ban.pbcw)
        SetNumValue("IFE10", ban.xd)
        ' When xdDetail is non-empty, both elements 0 and 1 are read, so a non-empty array must
        ' hold at least two entries.
        If ban.xdDetail.Length > 0 Then
            SetNumValue("IFE11", ban.xdDetail(0).num)
            SetNumValue("IFE12", ban.xdDetail(1).num)
        End If
        ' Any nonzero qmkx, zmkx or hmkx stores 1, into IFE13, IFE38 and IFE15 respectively. Their
        ' detail rows go to PRDIFM as types 1, 2 and 3.
        If ban.qmkx = 0 Then SetNumValue("IFE13", 0) Else SetNumValue("IFE13", 1)
        If ban.zmkx = 0 Then SetNumValue("IFE38", 0) Else SetNumValue("IFE38", 1)
        If ban.hmkx = 0 Then SetNumValue("IFE15", 0) Else SetNumValue("IFE15", 1)
        SetNumValue("IFE14", ban.jcx)
        SetNumValue("IFE16", ban.gd)

        ' The gdDetail columns are set only when gd is 1. Otherwise this update leaves IFE17
        ' through IFE27, IFE35 and IFE37 out of the statement.
        If ban.gd = 1 Then
            SetNumValue("IFE17", ban.gdDetail.width)
            SetNumValue("IFE18", ban.gdDetail.height)
            ' Only the first gdDetail colour's status goes into IFE19. Every enabled gdDetail
            ' colour is also written as a PRDIFF type 4 row further down.
            If ban.gdDetail.color(0).status Then SetNumValue("IFE19", 1) Else SetNumValue("IFE19", 0)
            SetNumValue("IFE35", ban.gdDetail.cx)
            If ban.gdDetail.zx Then SetNumValue("IFE20", 1) Else SetNumValue("IFE20", 0)
            If ban.gdDetail.yx Then SetNumValue("IFE21", 1) Else SetNumValue("IFE21", 0)
            If ban.gdDetail.zs Then SetNumValue("IFE22", 1) Else SetNumValue("IFE22", 0)
            If ban.gdDetail.ys Then SetNumValue("IFE23", 1) Else SetNumValue("IFE23", 0)
            If ban.gdDetail.all Then SetNumValue("IFE24", 1) Else SetNumValue("IFE24", 0)
            SetNumValue("IFE25", ban.gdDetail.posX)
            SetNumValue("IFE26", ban.gdDetail.posY)
            If ban.gdDetail.tuobai Then SetNumValue("IFE27", 1) Else SetNumValue("IFE27", 0)
            SetNumValue("IFE37", ban.gdDetail.py)
        End If

        SetTxtValue("IFE30", ban.dsNote)
        SetNumValue("IFE31", ban.zhangli)
        SetNumValue("IFE32", ban.fenduan)
        SetTxtValue("IFE39", ban.zhangliqujian)
        SetNumValue("IFE33", ban.diaokekuandu)
        SetNumValue("IFE34", ban.libian)
        SetNumValue("IFE36", ban.wfjz)
        SetTxtValue("IFEA0", ban.PaiBanTu)


        ' PRDIFE is updated in place, keyed on IFE02.
        sql = ComposetoStr("update", "PRDIFE", "IFE02='" & QuoteSqlText(ban.banhao) & "'")
        sqlList.Add(sql)

        ' PRDIFF holds four kinds of colour rows told apart by IFF03: 1 for enabled pbcx_color
        ' entries, 2 for the inner dycxDetail entries, 3 for gdcx entries and 4 for enabled
        ' gdDetail colours.
        sql = "delete from PRDIFF where IFF02 = '" & QuoteSqlText(ban.banhao) & "'"
        sqlList.Add(sql)

        ' Disabled pbcx_color entries are skipped, and these rows carry no IFF04 position.
        For i = 0 To ban.pbcx_color.Length - 1
            If ban.pbcx_color(i).status Then
                InitcomposeStr()
                SetTxtValue("IFF02", ban.banhao)
                SetNumValue("IFF03", 1)
                SetTxtValue("IFF05", ban.pbcx_color(i).name)
                sql = ComposetoStr("insert", "PRDIFF")
                sqlList.Add(sql)
            End If
        Next

        ' Starting at 1 and stopping at Length-2 skips the first and last dycxDetail entries,
        ' which carry no colour row here. With Length 4 only i = 1 and 2 are written; with Length
        ' 2 or less, none.
        For i = 1 To ban.dycxDetail.Length - 2
            InitcomposeStr()
            SetTxtValue("IFF02", ban.banhao)
            SetNumValue("IFF03", 2)
            SetNumValue("IFF04", i)
            SetTxtValue("IFF05", ban.dycxDetail(i).color)
            sql = ComposetoStr("insert", "PRDIFF")
            sqlList.Add(sql)
        Next

        ' gdcx colour rows are written only when gd is 1 and gdDetail.cx is 1, with IFF04 set to
        ' the zero-based index.
        If ban.gd = 1 And ban.gdDetail.cx = 1 Then
            For i = 0 To ban.gdDetail.gdcx.Length - 1

                InitcomposeStr()
                SetTxtValue("IFF02", ban.banhao)
                SetNumValue("IFF03", 3)
                SetNumValue("IFF04", i)
                SetTxtValue("IFF05", ban.gdDetail.gdcx(i).color)

                sql = ComposetoStr("insert", "PRDIFF")
                sqlList.Add(sql)

            Next
        End If

        If ban.gd = 1 Then
            ' Type 4 rows are queued only for gdDetail colours whose status is True.
            For i = 0 To ban.gdDetail.color.Length - 1

                If ban.gdDetail.color(i).status Then

                    InitcomposeStr()
                    SetTxtValue("IFF02", ban.banhao)
                    SetNumValue("IFF03", 4)
                    SetTxtValue("IFF05", ban.gdDetail.color(i).name)

                    sql = ComposetoStr("insert", "PRDIFF")
                    sqlList.Add(sql)

                End If

            Next
        End If
        '判别橡皮位置跟离缝

        sql = "delete from PRDIFG where IFG02 = '" & QuoteSqlText(ban.banhao) & "'"
        ' PRDIFG is rebuilt next, after the delete just queued for it.
        sqlList.Add(sql)
        ' With pzs of 0 or 1, a single row with no IFG03 sequence is added first, carrying the
        ' dygg_hx/dygg_zx sizes. Any pzsDetail rows are still appended after it.
        If ban.pzs <= 1 Then

            InitcomposeStr()
            SetTxtValue("IFG02", ban.banhao)
            SetNumValue("IFG05", ban.dygg_hx)
            SetNumValue("IFG06", ban.dygg_zx)

            sql = ComposetoStr("insert", "PRDIFG")
            sqlList.Add(sql)

        End If


        For i = 0 To ban.pzsDetail.Length - 1
            InitcomposeStr()
            SetTxtValue("IFG02", ban.banhao)
            ' IFG03 is a one-based sequence stored as text: the first pzsDetail entry gets "1".
            SetTxtValue("IFG03", System.Convert.ToString(i + 1))
            SetTxtValue("IFG04", ban.pzsDetail(i).name)
            SetNumValue("IFG05", ban.pzsDetail(i).heng)
            SetNumValue("IFG06", ban.pzsDetail(i).gao)
            SetNumValue("IFG07", ban.pzsDetail(i).pailie)
            sql = ComposetoStr("insert", "PRDIFG")
            sqlList.Add(sql)

        Next

        sql = "delete from PRDIFH where IFH02 = '" & QuoteSqlText(ban.banhao) & "'"
        ' PRDIFH mirrors the PRDIFF grouping with IFH03 (1 for pbcx, 2 for dycx, 3 for gdcx) and
        ' stores the numeric values for each position.
        sqlList.Add(sql)

        InitcomposeStr()
        SetTxtValue("IFH02", ban.banhao)
        SetNumValue("IFH03", 1)
        SetNumValue("IFH05", ban.pbcx_Left)
        SetNumValue("IFH07", ban.pbcx_Right)
        ' k is reused as the flag. It stays 1 unless the first pbcx_color entry is disabled, so
        ' pbcx_color must have at least one element.
        k = 1
        If ban.pbcx_color(0).status = False Then k = 0
        SetNumValue("IFH08", k)
        sql = ComposetoStr("insert", "PRDIFH")
        sqlList.Add(sql)

        ' dycxDetail is written as a first row, the inner rows and a last row. For Length 4 the
        ' rows get IFH04 = 0, 1, 2 and 3.
        If ban.dycxDetail.Length > 0 Then

            InitcomposeStr()
            SetTxtValue("IFH02", ban.banhao)
            SetNumValue("IFH03", 2)
            SetNumValue("IFH04", 0)
            ' The first entry stores its single num.num in IFH05, and a colour of "0" sets IFH08
            ' to 1.
            SetNumValue("IFH05", ban.dycxDetail(0).num.num)
            If ban.dycxDetail(0).color = "0" Then
                SetNumValue("IFH08", 1)
            Else
                SetNumValue("IFH08", 0)
            End If
            sql = ComposetoStr("insert", "PRDIFH")
            sqlList.Add(sql)

            ' Inner entries store the three values num1, num2 and num3 in IFH05 to IFH07.
            For i = 1 To ban.dycxDetail.Length - 2
                InitcomposeStr()
                SetTxtValue("IFH02", ban.banhao)
                SetNumValue("IFH03", 2)
                SetNumValue("IFH04", i)
                SetNumValue("IFH05", ban.dycxDetail(i).num.num1)
                SetNumValue("IFH06", ban.dycxDetail(i).num.num2)
                SetNumValue("IFH07", ban.dycxDetail(i).num.num3)
                If ban.dycxDetail(i).color = "0" Then
                    SetNumValue("IFH08", 1)
                Else
                    SetNumValue("IFH08", 0)
                End If
                sql = ComposetoStr("insert", "PRDIFH")
                sqlList.Add(sql)
            Next

            InitcomposeStr()
            SetTxtValue("IFH02", ban.banhao)
            SetNumValue("IFH03", 2)
            ' The last entry stores its num.num in IFH07 instead of IFH05. With Length 1, both the
            ' first and last rows come from element 0 and both have IFH04 = 0.
            SetNumValue("IFH04", ban.dycxDetail.Length - 1)
            SetNumValue("IFH07", ban.dycxDetail(ban.dycxDetail.Length - 1).num.num)
            If ban.dycxDetail(ban.dycxDetail.Length - 1).color = "0" Then
                SetNumValue("IFH08", 1)
            Else
                SetNumValue("IFH08", 0)
            End If
            sql = ComposetoStr("insert", "PRDIFH")
            sqlList.Add(sql)

        End If

        If ban.gd = 1 And ban.gdDetail.cx = 1 Then
            For i = 0 To ban.gdDetail.gdcx.Length - 1

                InitcomposeStr()
                SetTxtValue("IFH02", ban.banhao)
                SetNumValue("IFH03", 3)
                SetNumValue("IFH04", i)
                ' The first gdcx entry fills IFH05 and the last fills IFH07, each from num.num;
                ' inner entries fill both from num1 and num2. With one element, only the i = 0
                ' branch runs.
                If i = 0 Then
                    SetNumValue("IFH05", ban.gdDetail.gdcx(i).num.num)
                ElseIf i = ban.gdDetail.gdcx.Length - 1 Then
                    SetNumValue("IFH07", ban.gdDetail.gdcx(i).num.num)
                Else
                    SetNumValue("IFH05", ban.gdDetail.gdcx(i).num.num1)
                    SetNumValue("IFH07", ban.gdDetail.gdcx(i).num.num2)
                End If
                If ban.gdDetail.gdcx(i).color = "0" Then
                    SetNumValue("IFH08", 1)
                Else
                    SetNumValue("IFH08", 0)
                End If
                sql = ComposetoStr("insert", "PRDIFH")
                sqlList.Add(sql)

            Next
        End If

        '判别压线


        sql = "delete from PRDIFI where IFI02 = '" & QuoteSqlText(ban.banhao) & "'"
        ' PRDIFI is rebuilt from two arrays, told apart by IFI03.
        sqlList.Add(sql)


        For i = 0 To ban.pbcwzhouxiang.Length - 1
            InitcomposeStr()
            SetTxtValue("IFI02", ban.banhao)
            SetNumValue("IFI03", 1)

            ' Type 1 rows take their position from each entry's weizhi.
            SetNumValue("IFI04", ban.pbcwzhouxiang(i).weizhi)
            SetNumValue("IFI05", ban.pbcwzhouxiang(i).num)
            sql = ComposetoStr("insert", "PRDIFI")
            sqlList.Add(sql)


        Next

        For i = 0 To ban.pbcwhengxiang.Length - 1
            InitcomposeStr()
            SetTxtValue("IFI02", ban.banhao)
            SetNumValue("IFI03", 2)

            ' Type 2 rows number their position from 1 by array order.
            SetNumValue("IFI04", i + 1)
            SetNumValue("IFI05", ban.pbcwhengxiang(i).num)
            sql = ComposetoStr("insert", "PRDIFI")
            sqlList.Add(sql)


        Next

        ' PRDIFJ is updated in place, keyed on IFJ02. Its IFJ03 and IFJ04 receive the new bchang
        ' and zhchang, which the Operate = 2 branch compares against the stored values.
        InitcomposeStr()
        SetTxtValue("IFJ02", ban.banhao)


        SetNumValue("IFJ03", ban.bchang)
        SetNumValue("IFJ04", ban.zhchang)
        SetNumValue("IFJ05", ban.zhijing)
        SetNumValue("IFJ06", ban.gunzs)
        SetNumValue("IFJ07", ban.dizeng)

        SetNumValue("IFJ08", ban.xinliao_zs)
        SetNumValue("IFJ09", ban.xinliao_gbh)
        If ban.xinliao_gg Then SetNumValue("IFJ10", 1) Else SetNumValue("IFJ10", 0)

        SetNumValue("IFJ11", ban.yuangun_zs)
        SetTxtValue("IFJ12", ban.yuangun_xh)
        SetTxtValue("IFJ13", ban.yuangun_wz)

        SetNumValue("IFJ14", ban.zidailiao_zs)
        SetTxtValue("IFJ15", ban.zidailiao_bs)
        SetTxtValue("IFJ16", ban.zidailiao_wz)

        SetNumValue("IFJ17", ban.dutou_waijing)
        SetNumValue("IFJ18", ban.dutou_neijing)
        SetNumValue("IFJ19", ban.dutou_houdu)
        SetNumValue("IFJ20", ban.dutou_xiedu)

        SetNumValue("IFJ21", ban.jccode)
        ' IFJ22 to IFJ25 are set only when jccode is 1.
        If ban.jccode = 1 Then
            SetNumValue("IFJ22", ban.jcheight)
            SetNumValue("IFJ23", ban.jcWidth)
            Dim jcxs As Integer
            jcxs = 0
            ' The flags are checked in priority order: jcsj gives 1, then jcdz gives 2, then jcdy
            ' gives 3, and none of them gives 0.
            If ban.jcsj = True Then
                jcxs = 1
            ElseIf ban.jcdz = True Then
                jcxs = 2
            ElseIf ban.jcdy = True Then
                jcxs = 3
            End If
            SetNumValue("IFJ24", jcxs)
            If ban.jczj Then SetNumValue("IFJ25", 1) Else SetNumValue("IFJ25", 0)
        End If

        SetTxtValue("IFJ26", ban.dongpinghengyq)
        SetNumValue("IFJ27", ban.banleibiecode)
        SetTxtValue("IFJ28", ban.tuzhihao)
        sql = ComposetoStr("update", "PRDIFJ", "IFJ02='" & QuoteSqlText(ban.banhao) & "'")
        sqlList.Add(sql)

        '%%%修改下料要求

        InitcomposeStr()
        ' PRDIFK is updated in place, keyed on IFK02.
        SetTxtValue("IFK02", ban.banhao)
        SetTxtValue("IFK03", ban.zuogaoyq)
        SetTxtValue("IFK04", ban.diaokeyq)
        SetTxtValue("IFK05", ban.dayangyq)
        SetTxtValue("IFK06", ban.jijiayq)
        SetTxtValue("IFK07", ban.dutongyq)
        SetTxtValue("IFK08", ban.dugeyq)
        SetTxtValue("IFK09", ban.fabanyq)

        sql = ComposetoStr("update", "PRDIFK", "IFK02='" & QuoteSqlText(ban.banhao) & "'")
        sqlList.Add(sql)

        '*********************修改定位线信息**********************

        sql = "delete from PRDIFL where IFL02 = '" & QuoteSqlText(ban.banhao) & "'"
        ' PRDIFL is rebuilt after this delete.
        sqlList.Add(sql)

        For i = 0 To ban.dy.Length - 1

            InitcomposeStr()
            SetTxtValue("IFL02", ban.banhao)
            ' Ordinary dy rows get a one-based IFL03 and IFL18 = 0.
            SetNumValue("IFL03", i + 1)
            SetNumValue("IFL04", ban.dy(i).unitX)
            SetNumValue("IFL05", ban.dy(i).unitY)
            SetNumValue("IFL06", ban.dy(i).arrow)
            SetNumValue("IFL07", ban.dy(i).zb)

            SetNumValue("IFL08", ban.dy(i).breedId)
            SetTxtValue("IFL09", ban.dy(i).breedName)
            SetNumValue("IFL10", ban.dy(i).breedFold)

            SetNumValue("IFL11", ban.dy(i).left)
            SetNumValue("IFL12", ban.dy(i).top)
            SetNumValue("IFL13", ban.dy(i).width)
            SetNumValue("IFL14", ban.dy(i).height)
            SetTxtValue("IFL15", ban.dy(i).id)
            SetNumValue("IFL16", ban.dy(i).Mirror)
            SetNumValue("IFL17", ban.dy(i).standard)
            SetNumValue("IFL18", 0)
            sql = ComposetoStr("insert", "PRDIFL")
            sqlList.Add(sql)
        Next

        ' When tsdy is 1, one extra row is added with IFL18 = 1, no IFL03 and only position and
        ' size, which sets it apart from the dy rows.
        If ban.tsdy = 1 Then
            InitcomposeStr()
            SetTxtValue("IFL02", ban.banhao)
            SetNumValue("IFL04", ban.tsdy_x)
            SetNumValue("IFL05", ban.tsdy_y)
            SetNumValue("IFL13", ban.tsdy_w)
            SetNumValue("IFL14", ban.tsdy_h)
            SetNumValue("IFL18", 1)
            sql = ComposetoStr("insert", "PRDIFL")
            sqlList.Add(sql)
        End If

        sql = "delete from PRDIFM where IFM02 = '" & QuoteSqlText(ban.banhao) & "'"
        ' PRDIFM is rebuilt from the three mark arrays, stored as IFM03 types 1, 2 and 3, with a
        ' one-based IFM04 within each type.
        sqlList.Add(sql)


        For i = 0 To ban.qmkxDetail.Length - 1
            InitcomposeStr()
            SetTxtValue("IFM02", ban.banhao)
            SetNumValue("IFM03", 1)
            SetNumValue("IFM04", i + 1)
            SetTxtValue("IFM05", ban.qmkxDetail(i).name)
            SetNumValue("IFM06", ban.qmkxDetail(i).width)
            SetNumValue("IFM07", ban.qmkxDetail(i).height)
            SetNumValue("IFM08", ban.qmkxDetail(i).posX)
            SetNumValue("IFM09", ban.qmkxDetail(i).posY)
            SetNumValue("IFM10", ban.qmkxDetail(i).markP)

            ' markP selects which offsets are stored: 1 stores only juyou in IFM12, 2 stores juzuo
            ' and juyou, and any other value stores only juzuo in IFM11.
            If ban.qmkxDetail(i).markP = 1 Then
                SetNumValue("IFM12", ban.qmkxDetail(i).juyou)
            ElseIf ban.qmkxDetail(i).markP = 2 Then
                SetNumValue("IFM11", ban.qmkxDetail(i).juzuo)
                SetNumValue("IFM12", ban.qmkxDetail(i).juyou)
            Else
                SetNumValue("IFM11", ban.qmkxDetail(i).juzuo)
            End If
            SetTxtValue("IFM13", ban.qmkxDetail(i).Type)
            SetNumValue("IFM14", ban.qmkxDetail(i).bsposX)
            SetNumValue("IFM15", ban.qmkxDetail(i).bsposY)
            SetTxtValue("IFM16", ban.qmkxDetail(i).bstext)
            SetNumValue("IFM17", ban.qmkxDetail(i).SeBiao)
            SetNumValue("IFM18", ban.qmkxDetail(i).MarkType)
            SetNumValue("IFM19", ban.qmkxDetail(i).index)
            SetNumValue("IFM20", ban.qmkxDetail(i).SeBiaoX)
            SetNumValue("IFM21", ban.qmkxDetail(i).SeBiaoY)
            SetNumValue("IFM22", ban.qmkxDetail(i).bstextZ)
            SetNumValue("IFM23", ban.qmkxDetail(i).bstextB)
            SetNumValue("IFM24", ban.qmkxDetail(i).bstextJ)
            SetTxtValue("IFM25", ban.qmkxDetail(i).bstextN)
            SetTxtValue("IFM26", ban.qmkxDetail(i).bsZiTi)
            SetTxtValue("IFM27", ban.qmkxDetail(i).bsZiHao)
            SetTxtValue("IFM28", ban.qmkxDetail(i).bsColorCode)
            SetNumValue("IFM29", ban.qmkxDetail(i).bsChD)
            SetNumValue("IFM30", ban.qmkxDetail(i).SZshizi)
            SetNumValue("IFM31", ban.qmkxDetail(i).SZwidth)
            SetNumValue("IFM32", ban.qmkxDetail(i).SZheight)
            SetNumValue("IFM33", ban.qmkxDetail(i).SZheng)
            SetNumValue("IFM34", ban.qmkxDetail(i).SZzong)
            SetTxtValue("IFM35", ban.qmkxDetail(i).SZColorCode)
            SetNumValue("IFM36", ban.qmkxDetail(i).SZJuZhong)
            SetNumValue("IFM37", ban.qmkxDetail(i).SZJuZuo)
            SetNumValue("IFM38", ban.qmkxDetail(i).SZPositionY)

            sql = ComposetoStr("insert", "PRDIFM")
            sqlList.Add(sql)
        Next

        ' Same column layout as the type 1 rows, including the markP rule.
        For i = 0 To ban.zmkxDetail.Length - 1
            InitcomposeStr()
            SetTxtValue("IFM02", ban.banhao)
            SetNumValue("IFM03", 2)
            SetNumValue("IFM04", i + 1)
            SetTxtValue("IFM05", ban.zmkxDetail(i).name)
            SetNumValue("IFM06", ban.zmkxDetail(i).width)
            SetNumValue("IFM07", ban.zmkxDetail(i).height)
            SetNumValue("IFM08", ban.zmkxDetail(i).posX)
            SetNumValue("IFM09", ban.zmkxDetail(i).posY)
            SetNumValue("IFM10", ban.zmkxDetail(i).markP)
            If ban.zmkxDetail(i).markP = 1 Then
                SetNumValue("IFM12", ban.zmkxDetail(i).juyou)
            ElseIf ban.zmkxDetail(i).markP = 2 Then
                SetNumValue("IFM11", ban.zmkxDetail(i).juzuo)
                SetNumValue("IFM12", ban.zmkxDetail(i).juyou)
            Else
                SetNumValue("IFM11", ban.zmkxDetail(i).juzuo)
            End If
            SetTxtValue("IFM13", ban.zmkxDetail(i).Type)

            SetNumValue("IFM14", ban.zmkxDetail(i).bsposX)
            SetNumValue("IFM15", ban.zmkxDetail(i).bsposY)
            SetTxtValue("IFM16", ban.zmkxDetail(i).bstext)
            SetNumValue("IFM17", ban.zmkxDetail(i).SeBiao)
            SetNumValue("IFM18", ban.zmkxDetail(i).MarkType)
            SetNumValue("IFM19", ban.zmkxDetail(i).index)
            SetNumValue("IFM20", ban.zmkxDetail(i).SeBiaoX)
            SetNumValue("IFM21", ban.zmkxDetail(i).SeBiaoY)
            SetNumValue("IFM22", ban.zmkxDetail(i).bstextZ)
            SetNumValue("IFM23", ban.zmkxDetail(i).bstextB)
            SetNumValue("IFM24", ban.zmkxDetail(i).bstextJ)
            SetTxtValue("IFM25", ban.zmkxDetail(i).bstextN)
            SetTxtValue("IFM26", ban.zmkxDetail(i).bsZiTi)
            SetTxtValue("IFM27", ban.zmkxDetail(i).bsZiHao)
            SetTxtValue("IFM28", ban.zmkxDetail(i).bsColorCode)
            SetNumValue("IFM29", ban.zmkxDetail(i).bsChD)
            SetNumValue("IFM30", ban.zmkxDetail(i).SZshizi)
            SetNumValue("IFM31", ban.zmkxDetail(i).SZwidth)
            SetNumValue("IFM32", ban.zmkxDetail(i).SZheight)
            SetNumValue("IFM33", ban.zmkxDetail(i).SZheng)
            SetNumValue("IFM34", ban.zmkxDetail(i).SZzong)
            SetTxtValue("IFM35", ban.zmkxDetail(i).SZColorCode)
            SetNumValue("IFM36", ban.zmkxDetail(i).SZJuZhong)
            SetNumValue("IFM37", ban.zmkxDetail(i).SZJuZuo)
            SetNumValue("IFM38", ban.zmkxDetail(i).SZPositionY)

            sql = ComposetoStr("insert", "PRDIFM")
            sqlList.Add(sql)
        Next

        ' Same column layout again, for type 3.
        For i = 0 To ban.hmkxDetail.Length - 1
            InitcomposeStr()
            SetTxtValue("IFM02", ban.banhao)
            SetNumValue("IFM03", 3)
            SetNumValue("IFM04", i + 1)
            SetTxtValue("IFM05", ban.hmkxDetail(i).name)
            SetNumValue("IFM06", ban.hmkxDetail(i).width)
            SetNumValue("IFM07", ban.hmkxDetail(i).height)
            SetNumValue("IFM08", ban.hmkxDetail(i).posX)
            SetNumValue("IFM09", ban.hmkxDetail(i).posY)
            SetNumValue("IFM10", ban.hmkxDetail(i).markP)

            If ban.hmkxDetail(i).markP = 1 Then
                SetNumValue("IFM12", ban.hmkxDetail(i).juyou)
            ElseIf ban.hmkxDetail(i).markP = 2 Then
                SetNumValue("IFM11", ban.hmkxDetail(i).juzuo)
                SetNumValue("IFM12", ban.hmkxDetail(i).juyou)
            Else
                SetNumValue("IFM11", ban.hmkxDetail(i).juzuo)
            End If

            SetTxtValue("IFM13", ban.hmkxDetail(i).Type)
            SetNumValue("IFM14", ban.hmkxDetail(i).bsposX)
            SetNumValue("IFM15", ban.hmkxDetail(i).bsposY)
            SetTxtValue("IFM16", ban.hmkxDetail(i).bstext)
            SetNumValue("IFM17", ban.hmkxDetail(i).SeBiao)
            SetNumValue("IFM18", ban.hmkxDetail(i).MarkType)
            SetNumValue("IFM19", ban.hmkxDetail(i).index)
            SetNumValue("IFM20", ban.hmkxDetail(i).SeBiaoX)
            SetNumValue("IFM21", ban.hmkxDetail(i).SeBiaoY)
            SetNumValue("IFM22", ban.hmkxDetail(i).bstextZ)
            SetNumValue("IFM23", ban.hmkxDetail(i).bstextB)
            SetNumValue("IFM24", ban.hmkxDetail(i).bstextJ)
            SetTxtValue("IFM25", ban.hmkxDetail(i).bstextN)
            SetTxtValue("IFM26", ban.hmkxDetail(i).bsZiTi)
            SetTxtValue("IFM27", ban.hmkxDetail(i).bsZiHao)
            SetTxtValue("IFM28", ban.hmkxDetail(i).bsColorCode)
            SetNumValue("IFM29", ban.hmkxDetail(i).bsChD)
            SetNumValue("IFM30", ban.hmkxDetail(i).SZshizi)
            SetNumValue("IFM31", ban.hmkxDetail(i).SZwidth)
            SetNumValue("IFM32", ban.hmkxDetail(i).SZheight)
            SetNumValue("IFM33", ban.hmkxDetail(i).SZheng)
            SetNumValue("IFM34", ban.hmkxDetail(i).SZzong)
            SetTxtValue("IFM35", ban.hmkxDetail(i).SZColorCode)
            SetNumValue("IFM36", ban.hmkxDetail(i).SZJuZhong)
            SetNumValue("IFM37", ban.hmkxDetail(i).SZJuZuo)
            SetNumValue("IFM38", ban.hmkxDetail(i).SZPositionY)

            sql = ComposetoStr("insert", "PRDIFM")
            sqlList.Add(sql)
        Next

        InitcomposeStr()
        ' PRDIFO is updated in place, keyed on IFO02.
        SetTxtValue("IFO02", ban.banhao)
        SetTxtValue("IFO03", ban.djTime)
        SetTxtValue("IFO05", ban.user)
        ' This name lookup runs at once through g_Data, outside the transaction built here.
        SetTxtValue("IFO06", g_Data.GetOneResult("select cUserName from sb_User where sysUserID = '" & QuoteSqlText(ban.user) & "'"))
        ' The server's time is stored as text in the "G" general date/time format.
        SetTxtValue("IFO07", toolsfrm.GetServerTime().ToString("G"))
        SetTxtValue("IFO08", ban.jgrqi)
        SetTxtValue("IFO09", ban.yfrqi)
        SetNumValue("IFO12", ban.jiaohuofscode)
        SetNumValue("IFO14", 0)
        SetTxtValue("IFO15", ban.jgrqi)
        SetNumValue("IFO17", 0)
        SetNumValue("IFO18", 1)

        sql = ComposetoStr("update", "PRDIFO", "IFO02='" & QuoteSqlText(ban.banhao) & "'")
        sqlList.Add(sql)

        sql = "delete from PRDIFR where IFR02 = '" & QuoteSqlText(ban.banhao) & "'"
        sqlList.Add(sql)
        ' PRDIFR is rebuilt with one row per jcxDetail entry, numbered from 1.
        For i = 0 To ban.jcxDetail.Length - 1
            InitcomposeStr()
            SetTxtValue("IFR02", ban.banhao)
            SetNumValue("IFR03", i + 1)
            SetTxtValue("IFR04", ban.jcxDetail(i).name)
            SetNumValue("IFR05", ban.jcxDetail(i).width)
            SetNumValue("IFR06", ban.jcxDetail(i).posX)
            SetNumValue("IFR07", ban.jcxDetail(i).posY)
            SetNumValue("IFR08", ban.jcxDetail(i).markP)

            ' The same markP rule as PRDIFM applies, with IFR09 receiving juzuo and IFR10
            ' receiving juyou.
            If ban.jcxDetail(i).markP = 1 Then
                SetNumValue("IFR10", ban.jcxDetail(i).juyou)
            ElseIf ban.jcxDetail(i).markP = 2 Then
                SetNumValue("IFR09", ban.jcxDetail(i).juzuo)
                SetNumValue("IFR10", ban.jcxDetail(i).juyou)
            Else
                SetNumValue("IFR09", ban.jcxDetail(i).juzuo)
            End If
            SetTxtValue("IFR11", ban.jcxDetail(i).color)
            SetNumValue("IFR12", ban.jcxDetail(i).bsposX)
            SetNumValue("IFR13", ban.jcxDetail(i).bsposY)
            SetNumValue("IFR14", ban.jcxDetail(i).index)
            SetNumValue("IFR15", ban.jcxDetail(i).bstextSZ)
            SetNumValue("IFR16", ban.jcxDetail(i).bstextWidth)
            SetNumValue("IFR17", ban.jcxDetail(i).bstextHeight)
            SetNumValue("IFR18", ban.jcxDetail(i).bstextHeng)
            SetNumValue("IFR19", ban.jcxDetail(i).bstextZong)
            SetNumValue("IFR20", ban.jcxDetail(i).bstextLeft)
            SetNumValue("IFR21", ban.jcxDetail(i).bstextTop)
            SetNumValue("IFR22", ban.jcxDetail(i).bstextRight)
            SetNumValue("IFR23", ban.jcxDetail(i).bstextBottom)
            SetTxtValue("IFR26", ban.jcxDetail(i).bstextColor)
            SetNumValue("IFR24", ban.jcxDetail(i).wangc)
            SetNumValue("IFR25", ban.jcxDetail(i).JCXType)
            If ban.jcxDetail(i).tuobai Then SetNumValue("IFR27", 1) Else SetNumValue("IFR27", 0)
            sql = ComposetoStr("insert", "PRDIFR")
            sqlList.Add(sql)
        Next

        ' For guileiCode 0 or 3, the plate is relinked to the design named shejiName.
        If ban.guileiCode = 0 OrElse ban.guileiCode = 3 Then
            ' The plate number is first cleared from any design row that points to it, then
            ' written onto shejiName's row. This order leaves at most the named design holding it,
            ' as far as these two statements go.
            sql = "update PRD_SheJi set SheJi004 = '' where SheJi004 = '" & QuoteSqlText(ban.banhao) & "'"
            sqlList.Add(sql)
            sql = "update PRD_SheJi set SheJi004 = '" & QuoteSqlText(ban.banhao) & "' where SheJi001 = '" & QuoteSqlText(ban.shejiName) & "'"
            sqlList.Add(sql)
            sql = "delete from  PRD_SheJi3 where SheJi3002 = '" & QuoteSqlText(ban.banhao) & "'"
            sqlList.Add(sql)
            ' The PRD_SheJi3 link is replaced by deleting and then inserting, with the database's
            ' current time.
            sql = "insert into PRD_SheJi3 (SheJi3001,SheJi3002,SheJi3003) values ('" & QuoteSqlText(ban.shejiName) & "','" & QuoteSqlText(ban.banhao) & "',getdate())"
            sqlList.Add(sql)
        End If

        ' Operate = 2 adds a charge row, a production record and a log entry on top of the edit.
        If ban.Operate = 2 Then
            '耳机修改版信息,需要在费用明细表中添加修改记录

            Dim dBc, dZc As Double
            Dim shuliang1, shuliang2 As String
            Dim modifyer, modifyerName As String
            Dim deptCode As String

            Dim XuHao As String


            modifyer = ban.user
            ' Both lookups run immediately, outside the transaction.
            modifyerName = g_Data.GetOneResult("select cUserName from sb_User where sysUserID = '" & QuoteSqlText(modifyer) & "'")
            deptCode = g_Data.GetOneResult("select cDeptCode from sb_User A where sysUserID = '" & QuoteSqlText(modifyer) & "'")


            ' XuHao gets one comma-separated slot per SeXu entry; qualifying entries fill their
            ' slot with xh, with commas turned into ";". For xh "1,2" (bs "1"), "3" (bs "0") and
            ' "4" (bs "2") the result is "1;2,,4". A single non-qualifying entry leaves it empty.
            XuHao = ""
            For i = 0 To ban.SeXu.Length - 1
                If XuHao = "" Then
                    If ban.SeXu(i).xh <> "" And ban.SeXu(i).bs <> "" And ban.SeXu(i).bs <> "0" Then
                        If i = ban.SeXu.Length - 1 Then
                            XuHao = ban.SeXu(i).xh.Replace(",", ";")
                        Else
                            XuHao = ban.SeXu(i).xh.Replace(",", ";") & ","
                        End If
                    Else
                        If i <> ban.SeXu.Length - 1 Then
                            XuHao = ","
                        End If
                    End If

                Else
                    If ban.SeXu(i).xh <> "" And ban.SeXu(i).bs <> "" And ban.SeXu(i).bs <> "0" Then
                        If i = ban.SeXu.Length - 1 Then
                            XuHao = XuHao & ban.SeXu(i).xh.Replace(",", ";")
                        Else
                            XuHao = XuHao & ban.SeXu(i).xh.Replace(",", ";") & ","
                        End If
                    Else
                        If i <> ban.SeXu.Length - 1 Then
                            XuHao = XuHao & ","
                        End If
                    End If

                End If

            Next
            ' These reads run before the transaction, so they return the stored IFJ03 and IFJ04
            ' from before this edit's PRDIFJ update.
            shuliang1 = g_Data.GetOneResult("select IFJ03 from PRDIFJ where IFJ02='" & QuoteSqlText(ban.banhao) & "'")
            shuliang2 = g_Data.GetOneResult("select IFJ04 from PRDIFJ where IFJ02='" & QuoteSqlText(ban.banhao) & "'")

            dBc = ban.bchang
            dZc = ban.zhchang

            Dim guicount As String
            ' Counts the finished-work rows for this plate in workshop '0111'. The count comes
            ' back as text.
            guicount = g_Data.GetOneResult("SELECT COUNT(1) FROM [生产_车间完成记录表] WHERE 车间 = '0111' and 版号 = '" & QuoteSqlText(ban.banhao) & "'")


            ' A charge is queued only when that count is not "0" and either the new bchang or
            ' zhchang differs from the stored value.
            If guicount <> "0" And (Convert.ToDouble(shuliang1) <> dBc OrElse Convert.ToDouble(shuliang2) <> dZc) Then

                ' The unit price is fixed at 100 and the amount is 100 times the count; a count of
                ' "3" gives 300. The fixed note text is stored with the row.
                sql = "insert into 版费明细表(版号,项目,序号,支数,单价,金额,备注,修改人,修改时间) values('" & QuoteSqlText(ban.banhao) & "','修改辊尺寸','" & QuoteSqlText(XuHao) & "'," & System.Convert.ToString(ban.zhshu) & ",100," & 100 * Convert.ToDouble(guicount) & ",'此套版下料后，客户要求修改了辊子尺寸。','" & QuoteSqlText(modifyerName) & "',getdate())"
                sqlList.Add(sql)
                ' Adds the same amount to the plate's total in the finance table.
                sql = "update 财务表 set 总价=总价+" & 100 * Convert.ToDouble(guicount) & " where 版号='" & QuoteSqlText(ban.banhao) & "'"
                sqlList.Add(sql)
            End If

            '********************添加起始
            Try
                ' Queues a production record carrying XuHao and zhshu, with empty department
                ' fields and the current date. The Try covers only building and queuing the text;
                ' the insert itself runs later.
                sql = "insert into [生产_生产记录表]([版号],[序号],[生产支数],[出活部门],[接活部门],[日期],[备注]) values('" & QuoteSqlText(ban.banhao) & "', '" & QuoteSqlText(XuHao) & "'," & System.Convert.ToString(ban.zhshu) & ", '', '', getdate(), '厂内修改版信息')"
                sqlList.Add(sql)
            Catch
                '更新工艺信息后，写入生产记录表失败！
            End Try
            '********************添加结束

            '********************添加起始

            Try
                Dim strLog As String

                strLog = "修改版号：" & System.Convert.ToString(ban.banhao) & "的版信息!"

                ' The log row records the first address that DNS resolves for this machine's host
                ' name. If building it throws, the catch drops only this row and the edit goes on.
                sql = "insert into [日志表]([日期],[部门],[人员],[人员编号],[日志],[ip地址]) values(getdate(),'" & QuoteSqlText(deptCode) & "','" & QuoteSqlText(modifyerName) & "','" & QuoteSqlText(modifyer) & "','" & QuoteSqlText(strLog) & "','" & System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName).AddressList(0).ToString() & "')"
                sqlList.Add(sql)
            Catch
                '更新工艺信息成功！写入日志失败！
            End Try

            '********************添加结束

        End If


        Dim strFile As String


        '&&&&&&&&&&&保存设计图片到数据库
        strFile = ban.tuzhi
        ' The picture ID is the file name between the last "/" and the last ".": "a/b/123.jpg"
        ' gives "123". An empty tuzhi stores 1 instead.
        If strFile <> "" Then
            Dim nPosBegin, nPosEnd As Integer
            Dim strPicID As String
            nPosBegin = strFile.LastIndexOf("/") + 1
            nPosEnd = strFile.LastIndexOf(".")
            strPicID = strFile.Substring(nPosBegin, nPosEnd - nPosBegin)
            sql = "update sa_BanJPG set iJpgID= '" & QuoteSqlText(strPicID) & "'  where iBanID='" & QuoteSqlText(ban.banhao) & "'"
        Else
            sql = "update sa_BanJPG set iJpgID = 1  where iBanID='" & QuoteSqlText(ban.banhao) & "'"
        End If
        sqlList.Add(sql)


        ' A new connection is used for the write, on g_Data's connection string.
        conn = New SqlClient.SqlConnection
        conn.ConnectionString = g_Data.ConnectionString

        cmd = conn.CreateCommand
        ' A Timeout of 0 leaves the command's default timeout in place.
        If g_Data.Timeout <> 0 Then
            cmd.CommandTimeout = g_Data.Timeout
        End If

        Try
            conn.Open()
            ' EditToOrigTable and every queued statement share this command, so all of them commit
            ' or roll back together.
            cmd.Transaction = conn.BeginTransaction
            retStr = EditToOrigTable(ban, cmd)
            ' Any result other than "1" rolls back whatever EditToOrigTable did and skips the
            ' queued statements. The result is still returned below.
            If retStr <> "1" Then
                cmd.Transaction.Rollback()
                Exit Try
            Else

                ' Statements run in the order they were queued, which keeps each delete ahead of
                ' its inserts.
                For i = 0 To sqlList.Count - 1
                    cmd.CommandText = sqlList(i).ToString
                    cmd.ExecuteNonQuery()
                Next

                cmd.Transaction.Commit()
            End If

        Catch ex As Exception
            ' The transaction is rolled back only if it was started. If Open fails, there is none
            ' to roll back.
            If cmd.Transaction IsNot Nothing Then cmd.Transaction.Rollback()
            Throw ex
        Finally
            If conn.State = ConnectionState.Open Then conn.Close()
        End Try
        ' Reached only when no exception was thrown, so retStr always holds EditToOrigTable's
        ' result here.
        Return Integer.Parse(retStr)
    End Function

    ''' <summary>
    ''' Converts any value to a string and doubles each single quote so it can sit inside a '...'
    ''' SQL literal; for example, O'Neil becomes O''Neil. A Nothing value becomes an empty string.
    ''' </summary>
    Private Shared Function QuoteSqlText(ByVal value As Object) As String
        Return System.Convert.ToString(value).Replace("'", "''")
    End Function
End Class
