' Saves one plate, passed in as CBan2_0, by turning its header fields and its many detail arrays
' into a list of SQL statements, then running them in one database transaction. Each row is built
' through the shared DataBase.Tools composer and appended to listSql in a fixed order. A few
' statements are written as literal SQL, with single quotes in values doubled. While the list is
' being built, the only reads are toolsfrm.GetServerTime and an existence check on sa_BanJpg
' through g_Data, and both happen outside the transaction. SaveToOrigTable then runs on the same
' command and transaction, and only its "1" result lets the list execute and commit.
Imports TELLEVAN.DataBase
Imports System.Data.SqlClient

Partial Public Class TBan2_0


    ''' <summary>
    ''' Returns the integer form of SaveToOrigTable's result string. A result other than "1" rolls
    ''' back before any statement in listSql runs, and an exception rolls back and is rethrown, so
    ''' the listSql statements are committed all together or not at all. Every detail array on ban
    ''' is read through .Length or by index, so each must be non-null even when it is empty, or a
    ''' NullReferenceException is raised.
    ''' </summary>
    Public Function saveban(ByVal ban As CBan2_0) As Integer
        Dim tuzhiPath As String

        ' realFileName, startInt and endint are used only to pull the numeric file name out of
        ' ban.tuzhi near the end.
        Dim realFileName As String
        Dim startInt As Integer
        Dim endint As Integer
        ' The connection and command are created only after every statement has been built, so an
        ' exception while building the list never opens a connection.
        Dim cmd As SqlClient.SqlCommand
        Dim cnn As SqlClient.SqlConnection
        ' i is reused as the loop index in many sections and, once, as the value of the IFH08
        ' flag.
        Dim i As Integer

        ' The "0" default is never what gets returned: any path that reaches the Return has
        ' assigned reflag from SaveToOrigTable, and every earlier failure is rethrown instead.
        Dim reflag As String = "0"

        ' Statements run in the order they are added here, so each detail table's rows are
        ' inserted in the same order as the source arrays.
        Dim listSql As ArrayList = New ArrayList
        Dim stmt As String = ""

        ' Each record follows the same pattern: InitcomposeStr, the Set calls for that record's
        ' columns, then ComposetoStr to produce the insert text, which goes into listSql.
        DataBase.Tools.InitcomposeStr()
        ' The PRDIFA row is the plate's main record. Every later record sets its own 02 column to
        ' the same banhao, which is what ties the detail rows back to this plate.
        DataBase.Tools.SetTxtValue("IFA02", ban.banhao)
        DataBase.Tools.SetTxtValue("IFA03", ban.yuanbanhao)
        DataBase.Tools.SetTxtValue("IFA04", ban.gbjc)
        DataBase.Tools.SetTxtValue("IFA05", ban.JieYongBH)
        DataBase.Tools.SetNumValue("IFA06", ban.guileiCode)
        DataBase.Tools.SetTxtValue("IFA07", ban.fenleiCode)
        DataBase.Tools.SetTxtValue("IFA08", ban.fenlei)
        DataBase.Tools.SetTxtValue("IFA09", ban.banleiCode)
        DataBase.Tools.SetTxtValue("IFA10", ban.banlei)
        DataBase.Tools.SetTxtValue("IFA11", ban.pming)
        DataBase.Tools.SetNumValue("IFA12", ban.seshu)
        ' When qsyscode is exactly "0", the text in qsys is stored in IFA13 instead, so that
        ' column can hold either the code or the name.
        If ban.qsyscode <> "0" Then
            DataBase.Tools.SetTxtValue("IFA13", ban.qsyscode)
        Else
            DataBase.Tools.SetTxtValue("IFA13", ban.qsys)
        End If
        DataBase.Tools.SetNumValue("IFA14", ban.chengyinwubh)
        DataBase.Tools.SetNumValue("IFA15", ban.chengyinwukd)
        DataBase.Tools.SetNumValue("IFA16", ban.chengyinwuhd)
        DataBase.Tools.SetTxtValue("IFA17", ban.youme)
        DataBase.Tools.SetNumValue("IFA18", ban.yinshualbcode)
        DataBase.Tools.SetNumValue("IFA19", ban.daixingbh)
        DataBase.Tools.SetTxtValue("IFA20", ban.daixingFile)
        DataBase.Tools.SetNumValue("IFA21", ban.xilieLbcode)
        DataBase.Tools.SetTxtValue("IFA22", ban.xllZbh)
        DataBase.Tools.SetNumValue("IFA23", ban.shejilxcode)
        DataBase.Tools.SetTxtValue("IFA24", ban.shejirenbh)
        DataBase.Tools.SetTxtValue("IFA25", ban.shejiren)
        DataBase.Tools.SetNumValue("IFA26", ban.zuogaofangshicode)
        ' Boolean fields are stored as the numbers 1 and 0 through SetNumValue, here and in every
        ' flag below.
        If ban.miaotu Then
            DataBase.Tools.SetNumValue("IFA27", 1)
        Else
            DataBase.Tools.SetNumValue("IFA27", 0)
        End If
        If ban.chase Then
            DataBase.Tools.SetNumValue("IFA28", 1)
        Else
            DataBase.Tools.SetNumValue("IFA28", 0)
        End If
        DataBase.Tools.SetNumValue("IFA29", ban.zuotufangshicode)
        If ban.dianfenzhuiyang Then
            DataBase.Tools.SetNumValue("IFA30", 1)
        Else
            DataBase.Tools.SetNumValue("IFA30", 0)
        End If
        DataBase.Tools.SetNumValue("IFA31", ban.kanyang)
        DataBase.Tools.SetTxtValue("IFA32", ban.tiaomabh)
        DataBase.Tools.SetTxtValue("IFA33", ban.zhenghao)
        ' A fileFormatcode of 0 falls back to fileFormat's text. IFA35 follows the same rule with
        ' fileUseSoftcode and fileUseSoft, so both columns receive text even when they hold a
        ' numeric code.
        If ban.fileFormatcode <> 0 Then
            DataBase.Tools.SetTxtValue("IFA34", ban.fileFormatcode.ToString)
        Else
            DataBase.Tools.SetTxtValue("IFA34", ban.fileFormat.ToString)
        End If

        If ban.fileUseSoftcode <> 0 Then
            DataBase.Tools.SetTxtValue("IFA35", ban.fileUseSoftcode.ToString)
        Else
            DataBase.Tools.SetTxtValue("IFA35", ban.fileUseSoft.ToString)
        End If
        ' Only the exact text "0" stores 0. Any other value, including an empty string, stores 1.
        If ban.yinshufs = "0" Then
            DataBase.Tools.SetNumValue("IFA36", 0)
        Else
            DataBase.Tools.SetNumValue("IFA36", 1)
        End If
        DataBase.Tools.SetNumValue("IFA37", ban.manbanbai)
        DataBase.Tools.SetTxtValue("IFA38", ban.manbanbaiFile)

        ' Turns the values set since the last InitcomposeStr into insert text for PRDIFA. Because
        ' the composer's state lives inside DataBase.Tools, no other record may be composed
        ' between these calls.
        stmt = DataBase.Tools.ComposetoStr("insert", "PRDIFA", "")
        listSql.Add(stmt)

        DataBase.Tools.InitcomposeStr()
        ' One PRDIFB row per plate, keyed by banhao like every other record.
        DataBase.Tools.SetTxtValue("IFB02", ban.banhao)
        DataBase.Tools.SetNumValue("IFB03", ban.KHID)
        DataBase.Tools.SetTxtValue("IFB04", ban.khming)
        DataBase.Tools.SetTxtValue("IFB05", ban.lianxiren)
        DataBase.Tools.SetTxtValue("IFB06", ban.dianhua)
        DataBase.Tools.SetTxtValue("IFB07", ban.ywybh)
        DataBase.Tools.SetTxtValue("IFB08", ban.ywy)
        DataBase.Tools.SetTxtValue("IFB09", ban.hetongbh)
        DataBase.Tools.SetTxtValue("IFB10", ban.khBanhao)

        stmt = DataBase.Tools.ComposetoStr("insert", "PRDIFB", "")
        listSql.Add(stmt)

        ' One PRDIFC row per zhibanziliao entry. An empty array adds no rows, but the array must
        ' not be Nothing.
        For i = 0 To ban.zhibanziliao.Length - 1
            DataBase.Tools.InitcomposeStr()
            DataBase.Tools.SetTxtValue("IFC02", ban.banhao)
            DataBase.Tools.SetNumValue("IFC03", ban.zhibanziliao(i).id)
            DataBase.Tools.SetTxtValue("IFC04", ban.zhibanziliao(i).name)
            DataBase.Tools.SetTxtValue("IFC05", ban.zhibanziliao(i).unit)
            DataBase.Tools.SetNumValue("IFC06", ban.zhibanziliao(i).num)

            stmt = DataBase.Tools.ComposetoStr("insert", "PRDIFC", "")
            listSql.Add(stmt)
        Next

        ' j indexes ban.chicun across all SeXu entries and all their split parts, unlike k and p,
        ' which restart. ban.chicun must therefore hold at least as many entries as the total
        ' number of parts, or an IndexOutOfRangeException is raised.
        Dim j As Integer = 0
        Dim separator(0) As Char
        Dim k As Integer
        ' Example: SeXu(0).xh = "1;2" and SeXu(1).xh = "3" give three PRDIFD rows. Their IFD03
        ' values are "1", "2" and "3", and they read chicun(0), chicun(1) and chicun(2) in turn.
        For k = 0 To ban.SeXu.Length - 1
            separator(0) = ";"c
            ' String.Split keeps empty parts, so an empty xh still yields one part and one row,
            ' and ";;" yields three rows with empty IFD03.
            Dim strXuHao As String() = ban.SeXu(k).xh.Split(separator)
            For p As Integer = 0 To strXuHao.Length - 1
                DataBase.Tools.InitcomposeStr()
                DataBase.Tools.SetTxtValue("IFD02", ban.banhao)
                DataBase.Tools.SetTxtValue("IFD03", strXuHao(p))
                DataBase.Tools.SetTxtValue("IFD04", ban.SeXu(k).sexu)
                ' Same code-or-name fallback as IFA13: a yansecode of "0" stores the yanse text
                ' instead.
                If ban.SeXu(k).yansecode <> "0" Then
                    DataBase.Tools.SetTxtValue("IFD05", ban.SeXu(k).yansecode)
                Else
                    DataBase.Tools.SetTxtValue("IFD05", ban.SeXu(k).yanse)
                End If
                DataBase.Tools.SetNumValue("IFD06", ban.SeXu(k).ddgycode)
                DataBase.Tools.SetNumValue("IFD07", ban.SeXu(k).dksd)
                DataBase.Tools.SetNumValue("IFD08", ban.SeXu(k).yinshuafshcode)

                DataBase.Tools.SetTxtValue("IFD09", ban.SeXu(k).gybh)
                DataBase.Tools.SetNumValue("IFD10", ban.SeXu(k).gd)
                DataBase.Tools.SetNumValue("IFD11", ban.chicun(j).llcc)
                DataBase.Tools.SetNumValue("IFD12", ban.chicun(j).chcc)
                ' Both an empty bs and "0" store 0, and any other text stores 1.
                If ban.SeXu(k).bs = "" Or ban.SeXu(k).bs = "0" Then
                    DataBase.Tools.SetNumValue("IFD13", 0)
                Else
                    DataBase.Tools.SetNumValue("IFD13", 1)
                End If
                DataBase.Tools.SetNumValue("IFD15", ban.SeXu(k).hxsf)
                stmt = DataBase.Tools.ComposetoStr("insert", "PRDIFD", "")
                listSql.Add(stmt)
                j = j + 1
            Next

        Next


        ' A single PRDIFE row per plate holds the layout settings. Some of its columns are filled
        ' only under the conditions below and are otherwise left unset.
        DataBase.Tools.InitcomposeStr()
        DataBase.Tools.SetTxtValue("IFE02", ban.banhao)
        DataBase.Tools.SetNumValue("IFE03", ban.dygg_hx)
        DataBase.Tools.SetNumValue("IFE04", ban.dygg_zx)
        DataBase.Tools.SetNumValue("IFE05", ban.bmpl_hx)
        DataBase.Tools.SetNumValue("IFE06", ban.bmpl_zx)
        DataBase.Tools.SetNumValue("IFE07", ban.pzs)
        DataBase.Tools.SetNumValue("IFE08", ban.dycx)
        DataBase.Tools.SetNumValue("IFE09", ban.pbcw)
        DataBase.Tools.SetNumValue("IFE10", ban.xd)
        ' When xdDetail has any entries, it must have at least two, because entries 0 and 1 are
        ' both read.
        If ban.xdDetail.Length > 0 Then
            DataBase.Tools.SetNumValue("IFE11", ban.xdDetail(0).num)
            DataBase.Tools.SetNumValue("IFE12", ban.xdDetail(1).num)
        End If


        ' Any nonzero qmkx, zmkx or hmkx is stored as 1. The zmkx flag goes to IFE38, not a column
        ' between IFE13 and IFE15.
        If ban.qmkx = 0 Then
            DataBase.Tools.SetNumValue("IFE13", 0)
        Else
            DataBase.Tools.SetNumValue("IFE13", 1)
        End If

        If ban.zmkx = 0 Then
            DataBase.Tools.SetNumValue("IFE38", 0)
        Else
            DataBase.Tools.SetNumValue("IFE38", 1)
        End If

        If ban.hmkx = 0 Then
            DataBase.Tools.SetNumValue("IFE15", 0)
        Else
            DataBase.Tools.SetNumValue("IFE15", 1)
        End If

        DataBase.Tools.SetNumValue("IFE14", ban.jcx)
        DataBase.Tools.SetNumValue("IFE16", ban.gd)

        ' The gdDetail columns IFE17 to IFE27, IFE35 and IFE37 are set only when gd is exactly 1.
        ' In that case gdDetail.color must have at least one entry, because entry 0's status feeds
        ' IFE19.
        If ban.gd = 1 Then
            DataBase.Tools.SetNumValue("IFE17", ban.gdDetail.width)
            DataBase.Tools.SetNumValue("IFE18", ban.gdDetail.height)
            If ban.gdDetail.color(0).status Then
                DataBase.Tools.SetNumValue("IFE19", 1)
            Else
                DataBase.Tools.SetNumValue("IFE19", 0)
            End If
            DataBase.Tools.SetNumValue("IFE35", ban.gdDetail.cx)
            If ban.gdDetail.zx Then
                DataBase.Tools.SetNumValue("IFE20", 1)
            Else
                DataBase.Tools.SetNumValue("IFE20", 0)
            End If
            If ban.gdDetail.yx Then
                DataBase.Tools.SetNumValue("IFE21", 1)
            Else
                DataBase.Tools.SetNumValue("IFE21", 0)
            End If
            If ban.gdDetail.zs Then
                DataBase.Tools.SetNumValue("IFE22", 1)
            Else
                DataBase.Tools.SetNumValue("IFE22", 0)
            End If
            If ban.gdDetail.ys Then
                DataBase.Tools.SetNumValue("IFE23", 1)
            Else
                DataBase.Tools.SetNumValue("IFE23", 0)
            End If
            If ban.gdDetail.all Then
                DataBase.Tools.SetNumValue("IFE24", 1)
            Else
                DataBase.Tools.SetNumValue("IFE24", 0)
            End If
            DataBase.Tools.SetNumValue("IFE25", ban.gdDetail.posX)
            DataBase.Tools.SetNumValue("IFE26", ban.gdDetail.posY)
            If ban.gdDetail.tuobai Then
                DataBase.Tools.SetNumValue("IFE27", 1)
            Else
                DataBase.Tools.SetNumValue("IFE27", 0)
            End If


            DataBase.Tools.SetNumValue("IFE37", ban.gdDetail.py)
        End If
        ' These columns are set whatever gd holds.
        DataBase.Tools.SetTxtValue("IFE30", ban.dsNote)
        DataBase.Tools.SetNumValue("IFE31", ban.zhangli)
        DataBase.Tools.SetNumValue("IFE32", ban.fenduan)
        DataBase.Tools.SetTxtValue("IFE39", ban.zhangliqujian)
        DataBase.Tools.SetNumValue("IFE33", ban.diaokekuandu)
        DataBase.Tools.SetNumValue("IFE34", ban.libian)
        DataBase.Tools.SetNumValue("IFE36", ban.wfjz)
        DataBase.Tools.SetTxtValue("IFEA0", ban.PaiBanTu)

        stmt = DataBase.Tools.ComposetoStr("insert", "PRDIFE", "")
        listSql.Add(stmt)

        ' PRDIFF rows are told apart by IFF03: 1 for selected pbcx_color names, 2 for dycxDetail
        ' colours, 3 for gdcx colours and 4 for selected gdDetail colours. Types 1 and 4 leave
        ' IFF04 unset.
        For i = 0 To ban.pbcx_color.Length - 1
            If ban.pbcx_color(i).status Then
                DataBase.Tools.InitcomposeStr()
                DataBase.Tools.SetTxtValue("IFF02", ban.banhao)
                DataBase.Tools.SetNumValue("IFF03", 1)
                DataBase.Tools.SetTxtValue("IFF05", ban.pbcx_color(i).name)
                stmt = DataBase.Tools.ComposetoStr("insert", "PRDIFF", "")
                listSql.Add(stmt)
            End If
        Next
        ' Only the interior dycxDetail entries are written, skipping the first and last. With 4
        ' entries, i runs 1 and 2 and sets IFF04 to 1 and 2. With 2 or fewer entries, no row is
        ' added.
        For i = 1 To ban.dycxDetail.Length - 2
            DataBase.Tools.InitcomposeStr()
            DataBase.Tools.SetTxtValue("IFF02", ban.banhao)
            DataBase.Tools.SetNumValue("IFF03", 2)
            DataBase.Tools.SetNumValue("IFF04", i)
            DataBase.Tools.SetTxtValue("IFF05", ban.dycxDetail(i).color)
            stmt = DataBase.Tools.ComposetoStr("insert", "PRDIFF", "")
            listSql.Add(stmt)
        Next
        ' Unlike dycxDetail, every gdcx entry, including both ends, gets a type-3 colour row, and
        ' IFF04 is 0-based.
        If ban.gd = 1 And ban.gdDetail.cx = 1 Then
            For i = 0 To ban.gdDetail.gdcx.Length - 1
                DataBase.Tools.InitcomposeStr()
                DataBase.Tools.SetTxtValue("IFF02", ban.banhao)
                DataBase.Tools.SetNumValue("IFF03", 3)
                DataBase.Tools.SetNumValue("IFF04", i)
                DataBase.Tools.SetTxtValue("IFF05", ban.gdDetail.gdcx(i).color)
                stmt = DataBase.Tools.ComposetoStr("insert", "PRDIFF", "")
                listSql.Add(stmt)
            Next
        End If
        If ban.gd = 1 Then
            For i = 0 To ban.gdDetail.color.Length - 1
                If ban.gdDetail.color(i).status Then
                    DataBase.Tools.InitcomposeStr()
                    DataBase.Tools.SetTxtValue("IFF02", ban.banhao)
                    DataBase.Tools.SetNumValue("IFF03", 4)
                    DataBase.Tools.SetTxtValue("IFF05", ban.gdDetail.color(i).name)
                    stmt = DataBase.Tools.ComposetoStr("insert", "PRDIFF", "")
                    listSql.Add(stmt)
                End If
            Next
        End If

        ' When pzs is 0 or 1, an extra PRDIFG row carries only the overall dygg_hx and dygg_zx
        ' sizes, with no IFG03 sequence number. The pzsDetail rows below are added as well.
        If ban.pzs <= 1 Then
            DataBase.Tools.InitcomposeStr()
            DataBase.Tools.SetTxtValue("IFG02", ban.banhao)
            DataBase.Tools.SetNumValue("IFG05", ban.dygg_hx)
            DataBase.Tools.SetNumValue("IFG06", ban.dygg_zx)
            stmt = DataBase.Tools.ComposetoStr("insert", "PRDIFG", "")
            listSql.Add(stmt)
        End If

        ' IFG03 is stored as text numbered from "1", so the third entry gets "3".
        For i = 0 To ban.pzsDetail.Length - 1
            DataBase.Tools.InitcomposeStr()
            DataBase.Tools.SetTxtValue("IFG02", ban.banhao)
            DataBase.Tools.SetTxtValue("IFG03", Convert.ToString(i + 1))
            DataBase.Tools.SetTxtValue("IFG04", ban.pzsDetail(i).name)
            DataBase.Tools.SetNumValue("IFG05", ban.pzsDetail(i).heng)
            DataBase.Tools.SetNumValue("IFG06", ban.pzsDetail(i).gao)
            DataBase.Tools.SetNumValue("IFG07", ban.pzsDetail(i).pailie)
            stmt = DataBase.Tools.ComposetoStr("insert", "PRDIFG", "")
            listSql.Add(stmt)
        Next
        ' PRDIFH rows are typed by IFH03: 1 for the single pbcx row, 2 for dycxDetail and 3 for
        ' gdcx. pbcx_color must have at least one entry, because entry 0 decides IFH08.
        DataBase.Tools.InitcomposeStr()
        DataBase.Tools.SetTxtValue("IFH02", ban.banhao)
        DataBase.Tools.SetNumValue("IFH03", 1)
        DataBase.Tools.SetNumValue("IFH05", ban.pbcx_Left)
        DataBase.Tools.SetNumValue("IFH07", ban.pbcx_Right)

        ' i is borrowed here as a 1/0 flag and is reset by the next For loop that uses it.
        i = 1
        If Not ban.pbcx_color(0).status Then
            i = 0
        End If
        DataBase.Tools.SetNumValue("IFH08", i)
        stmt = DataBase.Tools.ComposetoStr("insert", "PRDIFH", "")
        listSql.Add(stmt)
        ' dycxDetail becomes one row for the first entry, with its single value in IFH05; one row
        ' per interior entry, with three values; and one row for the last entry, with its value in
        ' IFH07. Example: 4 entries give rows with IFH04 = 0, 1, 2 and 3.
        If ban.dycxDetail.Length > 0 Then
            DataBase.Tools.InitcomposeStr()
            DataBase.Tools.SetTxtValue("IFH02", ban.banhao)
            DataBase.Tools.SetNumValue("IFH03", 2)
            DataBase.Tools.SetNumValue("IFH04", 0)
            DataBase.Tools.SetNumValue("IFH05", ban.dycxDetail(0).num.num)
            ' A colour of exactly "0" stores IFH08 = 1, and any other colour stores 0. The same
            ' inversion is used in every IFH08 below.
            If ban.dycxDetail(0).color = "0" Then
                DataBase.Tools.SetNumValue("IFH08", 1)
            Else
                DataBase.Tools.SetNumValue("IFH08", 0)
            End If
            stmt = DataBase.Tools.ComposetoStr("insert", "PRDIFH", "")
            listSql.Add(stmt)
            ' Interior entries read num1 to num3 rather than num, matching the 1 to Length-2 range
            ' of the PRDIFF type-2 rows.
            For i = 1 To ban.dycxDetail.Length - 2
                DataBase.Tools.InitcomposeStr()
                DataBase.Tools.SetTxtValue("IFH02", ban.banhao)
                DataBase.Tools.SetNumValue("IFH03", 2)
                DataBase.Tools.SetNumValue("IFH04", i)
                DataBase.Tools.SetNumValue("IFH05", ban.dycxDetail(i).num.num1)
                DataBase.Tools.SetNumValue("IFH06", ban.dycxDetail(i).num.num2)
                DataBase.Tools.SetNumValue("IFH07", ban.dycxDetail(i).num.num3)
                If ban.dycxDetail(i).color = "0" Then
                    DataBase.Tools.SetNumValue("IFH08", 1)
                Else
                    DataBase.Tools.SetNumValue("IFH08", 0)
                End If
                stmt = DataBase.Tools.ComposetoStr("insert", "PRDIFH", "")
                listSql.Add(stmt)
            Next
            ' The last entry's row uses IFH04 = Length-1. With a single entry, both this row and
            ' the first row come from entry 0 and both carry IFH04 = 0.
            DataBase.Tools.InitcomposeStr()
            DataBase.Tools.SetTxtValue("IFH02", ban.banhao)
            DataBase.Tools.SetNumValue("IFH03", 2)
            DataBase.Tools.SetNumValue("IFH04", ban.dycxDetail.Length - 1)
            DataBase.Tools.SetNumValue("IFH07", ban.dycxDetail(ban.dycxDetail.Length - 1).num.num)
            If ban.dycxDetail(ban.dycxDetail.Length - 1).color = "0" Then
                DataBase.Tools.SetNumValue("IFH08", 1)
            Else
                DataBase.Tools.SetNumValue("IFH08", 0)
            End If
            stmt = DataBase.Tools.ComposetoStr("insert", "PRDIFH", "")
            listSql.Add(stmt)
        End If
        ' gdcx follows the same first, middle and last layout as dycxDetail, but in one loop. With
        ' one entry, only the i = 0 branch runs, so IFH07 is left unset.
        If ban.gd = 1 And ban.gdDetail.cx = 1 Then
            For i = 0 To ban.gdDetail.gdcx.Length - 1
                DataBase.Tools.InitcomposeStr()
                DataBase.Tools.SetTxtValue("IFH02", ban.banhao)
                DataBase.Tools.SetNumValue("IFH03", 3)
                DataBase.Tools.SetNumValue("IFH04", i)
                ' The first entry fills only IFH05 and the last only IFH07, while middle entries
                ' fill both from num1 and num2.
                If i = 0 Then
                    DataBase.Tools.SetNumValue("IFH05", ban.gdDetail.gdcx(i).num.num)
                ElseIf i = ban.gdDetail.gdcx.Length - 1 Then
                    DataBase.Tools.SetNumValue("IFH07", ban.gdDetail.gdcx(i).num.num)
                Else
                    DataBase.Tools.SetNumValue("IFH05", ban.gdDetail.gdcx(i).num.num1)
                    DataBase.Tools.SetNumValue("IFH07", ban.gdDetail.gdcx(i).num.num2)
                End If


                If ban.gdDetail.gdcx(i).color = "0" Then
                    DataBase.Tools.SetNumValue("IFH08", 1)
                Else
                    DataBase.Tools.SetNumValue("IFH08", 0)
                End If
                stmt = DataBase.Tools.ComposetoStr("insert", "PRDIFH", "")
                listSql.Add(stmt)
            Next
        End If
        ' Both PRDIFI loops write to the same table. Axial rows (IFI03 = 1) store each entry's own
        ' weizhi in IFI04, while lateral rows (IFI03 = 2) store the 1-based position i + 1.
        For i = 0 To ban.pbcwzhouxiang.Length - 1
            DataBase.Tools.InitcomposeStr()
            DataBase.Tools.SetTxtValue("IFI02", ban.banhao)
            DataBase.Tools.SetNumValue("IFI03", 1)
            DataBase.Tools.SetNumValue("IFI04", ban.pbcwzhouxiang(i).weizhi)
            DataBase.Tools.SetNumValue("IFI05", ban.pbcwzhouxiang(i).num)
            stmt = DataBase.Tools.ComposetoStr("insert", "PRDIFI", "")
            listSql.Add(stmt)
        Next
        For i = 0 To ban.pbcwhengxiang.Length - 1
            DataBase.Tools.InitcomposeStr()
            DataBase.Tools.SetTxtValue("IFI02", ban.banhao)
            DataBase.Tools.SetNumValue("IFI03", 2)
            DataBase.Tools.SetNumValue("IFI04", i + 1)
            DataBase.Tools.SetNumValue("IFI05", ban.pbcwhengxiang(i).num)
            stmt = DataBase.Tools.ComposetoStr("insert", "PRDIFI", "")
            listSql.Add(stmt)
        Next

        ' A single PRDIFJ row per plate. The jccode detail columns are filled only when jccode is
        ' exactly 1.
        DataBase.Tools.InitcomposeStr()
        DataBase.Tools.SetTxtValue("IFJ02", ban.banhao)
        DataBase.Tools.SetNumValue("IFJ03", ban.bchang)
        DataBase.Tools.SetNumValue("IFJ04", ban.zhchang)
        DataBase.Tools.SetNumValue("IFJ05", ban.zhijing)
        DataBase.Tools.SetNumValue("IFJ06", ban.gunzs)
        DataBase.Tools.SetNumValue("IFJ07", ban.dizeng)
        DataBase.Tools.SetNumValue("IFJ08", ban.xinliao_zs)
        DataBase.Tools.SetNumValue("IFJ09", ban.xinliao_gbh)
        If ban.xinliao_gg Then
            DataBase.Tools.SetNumValue("IFJ10", 1)
        Else
            DataBase.Tools.SetNumValue("IFJ10", 0)
        End If

        DataBase.Tools.SetNumValue("IFJ11", ban.yuangun_zs)
        DataBase.Tools.SetTxtValue("IFJ12", ban.yuangun_xh)
        DataBase.Tools.SetTxtValue("IFJ13", ban.yuangun_wz)

        DataBase.Tools.SetNumValue("IFJ14", ban.zidailiao_zs)
        DataBase.Tools.SetTxtValue("IFJ15", ban.zidailiao_bs)
        DataBase.Tools.SetTxtValue("IFJ16", ban.zidailiao_wz)

        DataBase.Tools.SetNumValue("IFJ17", ban.dutou_waijing)
        DataBase.Tools.SetNumValue("IFJ18", ban.dutou_neijing)
        DataBase.Tools.SetNumValue("IFJ19", ban.dutou_houdu)
        DataBase.Tools.SetNumValue("IFJ20", ban.dutou_xiedu)

        DataBase.Tools.SetNumValue("IFJ21", ban.jccode)
        If ban.jccode = 1 Then
            DataBase.Tools.SetNumValue("IFJ22", ban.jcheight)
            DataBase.Tools.SetNumValue("IFJ23", ban.jcWidth)
            ' Only one of jcsj, jcdz and jcdy is recorded, checked in that order: if jcsj and jcdz
            ' are both true, jcbs is 1. If none is true, 0 is stored.
            Dim jcbs As Integer = 0
            If ban.jcsj Then
                jcbs = 1
            ElseIf ban.jcdz Then
                jcbs = 2
            ElseIf ban.jcdy Then
                jcbs = 3
            End If

            DataBase.Tools.SetNumValue("IFJ24", jcbs)
            If ban.jczj Then
                DataBase.Tools.SetNumValue("IFJ25", 1)
            Else
                DataBase.Tools.SetNumValue("IFJ25", 0)
            End If
        End If

        DataBase.Tools.SetTxtValue("IFJ26", ban.dongpinghengyq)

        DataBase.Tools.SetNumValue("IFJ27", ban.banleibiecode)
        DataBase.Tools.SetTxtValue("IFJ28", ban.tuzhihao)

        stmt = DataBase.Tools.ComposetoStr("insert", "PRDIFJ", "")
        listSql.Add(stmt)

        ' A single PRDIFK row of free-text fields per plate.
        DataBase.Tools.InitcomposeStr()
        DataBase.Tools.SetTxtValue("IFK02", ban.banhao)
        DataBase.Tools.SetTxtValue("IFK03", ban.zuogaoyq)
        DataBase.Tools.SetTxtValue("IFK04", ban.diaokeyq)

        DataBase.Tools.SetTxtValue("IFK05", ban.dayangyq)
        DataBase.Tools.SetTxtValue("IFK06", ban.jijiayq)
        DataBase.Tools.SetTxtValue("IFK07", ban.dutongyq)
        DataBase.Tools.SetTxtValue("IFK08", ban.dugeyq)
        DataBase.Tools.SetTxtValue("IFK09", ban.fabanyq)
        stmt = DataBase.Tools.ComposetoStr("insert", "PRDIFK", "")
        listSql.Add(stmt)

        ' One PRDIFL row per dy entry. IFL03 is 1-based, and IFL18 = 0 marks these rows as regular
        ' units.
        For i = 0 To ban.dy.Length - 1
            DataBase.Tools.InitcomposeStr()
            DataBase.Tools.SetTxtValue("IFL02", ban.banhao)
            DataBase.Tools.SetNumValue("IFL03", i + 1)
            DataBase.Tools.SetNumValue("IFL04", ban.dy(i).unitX)
            DataBase.Tools.SetNumValue("IFL05", ban.dy(i).unitY)
            DataBase.Tools.SetNumValue("IFL06", ban.dy(i).arrow)
            DataBase.Tools.SetNumValue("IFL07", ban.dy(i).zb)
            DataBase.Tools.SetNumValue("IFL08", ban.dy(i).breedId)
            DataBase.Tools.SetTxtValue("IFL09", ban.dy(i).breedName)
            DataBase.Tools.SetNumValue("IFL10", ban.dy(i).breedFold)
            DataBase.Tools.SetNumValue("IFL11", ban.dy(i).left)
            DataBase.Tools.SetNumValue("IFL12", ban.dy(i).top)
            DataBase.Tools.SetNumValue("IFL13", ban.dy(i).width)
            DataBase.Tools.SetNumValue("IFL14", ban.dy(i).height)
            DataBase.Tools.SetTxtValue("IFL15", ban.dy(i).id)
            DataBase.Tools.SetNumValue("IFL16", ban.dy(i).Mirror)
            DataBase.Tools.SetNumValue("IFL17", ban.dy(i).standard)
            DataBase.Tools.SetNumValue("IFL18", 0)
            stmt = DataBase.Tools.ComposetoStr("insert", "PRDIFL", "")
            listSql.Add(stmt)
        Next
        ' When tsdy is 1, an extra PRDIFL row with IFL18 = 1 stores the tsdy box. It has no IFL03
        ' sequence number.
        If ban.tsdy = 1 Then
            DataBase.Tools.InitcomposeStr()
            DataBase.Tools.SetTxtValue("IFL02", ban.banhao)
            DataBase.Tools.SetNumValue("IFL04", ban.tsdy_x)
            DataBase.Tools.SetNumValue("IFL05", ban.tsdy_y)
            DataBase.Tools.SetNumValue("IFL13", ban.tsdy_w)
            DataBase.Tools.SetNumValue("IFL14", ban.tsdy_h)
            DataBase.Tools.SetNumValue("IFL18", 1)
            stmt = DataBase.Tools.ComposetoStr("insert", "PRDIFL", "")
            listSql.Add(stmt)
        End If

        ' The qmkx, zmkx and hmkx detail arrays share PRDIFM and the same column layout. They are
        ' told apart by IFM03 = 1, 2 and 3, with IFM04 numbering the entries from 1 within each
        ' array.
        For i = 0 To ban.qmkxDetail.Length - 1
            DataBase.Tools.InitcomposeStr()
            DataBase.Tools.SetTxtValue("IFM02", ban.banhao)
            DataBase.Tools.SetNumValue("IFM03", 1)
            DataBase.Tools.SetNumValue("IFM04", i + 1)
            DataBase.Tools.SetTxtValue("IFM05", ban.qmkxDetail(i).name)
            DataBase.Tools.SetNumValue("IFM06", ban.qmkxDetail(i).width)
            DataBase.Tools.SetNumValue("IFM07", ban.qmkxDetail(i).height)
            DataBase.Tools.SetNumValue("IFM08", ban.qmkxDetail(i).posX)
            DataBase.Tools.SetNumValue("IFM09", ban.qmkxDetail(i).posY)
            DataBase.Tools.SetNumValue("IFM10", ban.qmkxDetail(i).markP)
            ' markP selects which offsets are kept: 1 stores only IFM12 (juyou), 2 stores both,
            ' and any other value stores only IFM11 (juzuo).
            If ban.qmkxDetail(i).markP = 1 Then
                DataBase.Tools.SetNumValue("IFM12", ban.qmkxDetail(i).juyou)
            ElseIf ban.qmkxDetail(i).markP = 2 Then
                DataBase.Tools.SetNumValue("IFM11", ban.qmkxDetail(i).juzuo)
                DataBase.Tools.SetNumValue("IFM12", ban.qmkxDetail(i).juyou)
            Else
                DataBase.Tools.SetNumValue("IFM11", ban.qmkxDetail(i).juzuo)
            End If
            DataBase.Tools.SetTxtValue("IFM13", ban.qmkxDetail(i).Type)
            DataBase.Tools.SetNumValue("IFM14", ban.qmkxDetail(i).bsposX)
            DataBase.Tools.SetNumValue("IFM15", ban.qmkxDetail(i).bsposY)
            DataBase.Tools.SetTxtValue("IFM16", ban.qmkxDetail(i).bstext)
            DataBase.Tools.SetNumValue("IFM17", ban.qmkxDetail(i).SeBiao)
            DataBase.Tools.SetNumValue("IFM18", ban.qmkxDetail(i).MarkType)
            DataBase.Tools.SetNumValue("IFM19", ban.qmkxDetail(i).index)
            DataBase.Tools.SetNumValue("IFM20", ban.qmkxDetail(i).SeBiaoX)
            DataBase.Tools.SetNumValue("IFM21", ban.qmkxDetail(i).SeBiaoY)
            DataBase.Tools.SetNumValue("IFM22", ban.qmkxDetail(i).bstextZ)
            DataBase.Tools.SetNumValue("IFM23", ban.qmkxDetail(i).bstextB)
            DataBase.Tools.SetNumValue("IFM24", ban.qmkxDetail(i).bstextJ)
            DataBase.Tools.SetTxtValue("IFM25", ban.qmkxDetail(i).bstextN)
            DataBase.Tools.SetTxtValue("IFM26", ban.qmkxDetail(i).bsZiTi)
            DataBase.Tools.SetTxtValue("IFM27", ban.qmkxDetail(i).bsZiHao)
            DataBase.Tools.SetTxtValue("IFM28", ban.qmkxDetail(i).bsColorCode)
            DataBase.Tools.SetNumValue("IFM29", ban.qmkxDetail(i).bsChD)

            DataBase.Tools.SetNumValue("IFM30", ban.qmkxDetail(i).SZshizi)
            DataBase.Tools.SetNumValue("IFM31", ban.qmkxDetail(i).SZwidth)
            DataBase.Tools.SetNumValue("IFM32", ban.qmkxDetail(i).SZheight)
            DataBase.Tools.SetNumValue("IFM33", ban.qmkxDetail(i).SZheng)
            DataBase.Tools.SetNumValue("IFM34", ban.qmkxDetail(i).SZzong)
            DataBase.Tools.SetTxtValue("IFM35", ban.qmkxDetail(i).SZColorCode)
            DataBase.Tools.SetNumValue("IFM36", ban.qmkxDetail(i).SZJuZhong)
            DataBase.Tools.SetNumValue("IFM37", ban.qmkxDetail(i).SZJuZuo)
            DataBase.Tools.SetNumValue("IFM38", ban.qmkxDetail(i).SZPositionY)
            stmt = DataBase.Tools.ComposetoStr("insert", "PRDIFM", "")
            listSql.Add(stmt)
        Next

        ' Same layout as the qmkxDetail loop, with IFM03 = 2.
        For i = 0 To ban.zmkxDetail.Length - 1
            DataBase.Tools.InitcomposeStr()
            DataBase.Tools.SetTxtValue("IFM02", ban.banhao)
            DataBase.Tools.SetNumValue("IFM03", 2)
            DataBase.Tools.SetNumValue("IFM04", i + 1)
            DataBase.Tools.SetTxtValue("IFM05", ban.zmkxDetail(i).name)
            DataBase.Tools.SetNumValue("IFM06", ban.zmkxDetail(i).width)
            DataBase.Tools.SetNumValue("IFM07", ban.zmkxDetail(i).height)
            DataBase.Tools.SetNumValue("IFM08", ban.zmkxDetail(i).posX)
            DataBase.Tools.SetNumValue("IFM09", ban.zmkxDetail(i).posY)
            DataBase.Tools.SetNumValue("IFM10", ban.zmkxDetail(i).markP)
            If ban.zmkxDetail(i).markP = 1 Then
                DataBase.Tools.SetNumValue("IFM12", ban.zmkxDetail(i).juyou)
            ElseIf ban.zmkxDetail(i).markP = 2 Then
                DataBase.Tools.SetNumValue("IFM11", ban.zmkxDetail(i).juzuo)
                DataBase.Tools.SetNumValue("IFM12", ban.zmkxDetail(i).juyou)
            Else
                DataBase.Tools.SetNumValue("IFM11", ban.zmkxDetail(i).juzuo)
            End If
            DataBase.Tools.SetTxtValue("IFM13", ban.zmkxDetail(i).Type)
            DataBase.Tools.SetNumValue("IFM14", ban.zmkxDetail(i).bsposX)
            DataBase.Tools.SetNumValue("IFM15", ban.zmkxDetail(i).bsposY)
            DataBase.Tools.SetTxtValue("IFM16", ban.zmkxDetail(i).bstext)
            DataBase.Tools.SetNumValue("IFM17", ban.zmkxDetail(i).SeBiao)
            DataBase.Tools.SetNumValue("IFM18", ban.zmkxDetail(i).MarkType)
            DataBase.Tools.SetNumValue("IFM19", ban.zmkxDetail(i).index)
            DataBase.Tools.SetNumValue("IFM20", ban.zmkxDetail(i).SeBiaoX)
            DataBase.Tools.SetNumValue("IFM21", ban.zmkxDetail(i).SeBiaoY)
            DataBase.Tools.SetNumValue("IFM22", ban.zmkxDetail(i).bstextZ)
            DataBase.Tools.SetNumValue("IFM23", ban.zmkxDetail(i).bstextB)
            DataBase.Tools.SetNumValue("IFM24", ban.zmkxDetail(i).bstextJ)
            DataBase.Tools.SetTxtValue("IFM25", ban.zmkxDetail(i).bstextN)
            DataBase.Tools.SetTxtValue("IFM26", ban.zmkxDetail(i).bsZiTi)
            DataBase.Tools.SetTxtValue("IFM27", ban.zmkxDetail(i).bsZiHao)
            DataBase.Tools.SetTxtValue("IFM28", ban.zmkxDetail(i).bsColorCode)
            DataBase.Tools.SetNumValue("IFM29", ban.zmkxDetail(i).bsChD)

            DataBase.Tools.SetNumValue("IFM30", ban.zmkxDetail(i).SZshizi)
            DataBase.Tools.SetNumValue("IFM31", ban.zmkxDetail(i).SZwidth)
            DataBase.Tools.SetNumValue("IFM32", ban.zmkxDetail(i).SZheight)
            DataBase.Tools.SetNumValue("IFM33", ban.zmkxDetail(i).SZheng)
            DataBase.Tools.SetNumValue("IFM34", ban.zmkxDetail(i).SZzong)
            DataBase.Tools.SetTxtValue("IFM35", ban.zmkxDetail(i).SZColorCode)
            DataBase.Tools.SetNumValue("IFM36", ban.zmkxDetail(i).SZJuZhong)
            DataBase.Tools.SetNumValue("IFM37", ban.zmkxDetail(i).SZJuZuo)
            DataBase.Tools.SetNumValue("IFM38", ban.zmkxDetail(i).SZPositionY)
            stmt = DataBase.Tools.ComposetoStr("insert", "PRDIFM", "")
            listSql.Add(stmt)
        Next
        ' Same layout again, with IFM03 = 3.
        For i = 0 To ban.hmkxDetail.Length - 1
            DataBase.Tools.InitcomposeStr()
            DataBase.Tools.SetTxtValue("IFM02", ban.banhao)
            DataBase.Tools.SetNumValue("IFM03", 3)
            DataBase.Tools.SetNumValue("IFM04", i + 1)
            DataBase.Tools.SetTxtValue("IFM05", ban.hmkxDetail(i).name)
            DataBase.Tools.SetNumValue("IFM06", ban.hmkxDetail(i).width)
            DataBase.Tools.SetNumValue("IFM07", ban.hmkxDetail(i).height)
            DataBase.Tools.SetNumValue("IFM08", ban.hmkxDetail(i).posX)
            DataBase.Tools.SetNumValue("IFM09", ban.hmkxDetail(i).posY)
            DataBase.Tools.SetNumValue("IFM10", ban.hmkxDetail(i).markP)
            If ban.hmkxDetail(i).markP = 1 Then
                DataBase.Tools.SetNumValue("IFM12", ban.hmkxDetail(i).juyou)
            ElseIf ban.hmkxDetail(i).markP = 2 Then
                DataBase.Tools.SetNumValue("IFM11", ban.hmkxDetail(i).juzuo)
                DataBase.Tools.SetNumValue("IFM12", ban.hmkxDetail(i).juyou)
            Else
                DataBase.Tools.SetNumValue("IFM11", ban.hmkxDetail(i).juzuo)
            End If
            DataBase.Tools.SetTxtValue("IFM13", ban.hmkxDetail(i).Type)
            DataBase.Tools.SetNumValue("IFM14", ban.hmkxDetail(i).bsposX)
            DataBase.Tools.SetNumValue("IFM15", ban.hmkxDetail(i).bsposY)
            DataBase.Tools.SetTxtValue("IFM16", ban.hmkxDetail(i).bstext)
            DataBase.Tools.SetNumValue("IFM17", ban.hmkxDetail(i).SeBiao)
            DataBase.Tools.SetNumValue("IFM18", ban.hmkxDetail(i).MarkType)
            DataBase.Tools.SetNumValue("IFM19", ban.hmkxDetail(i).index)
            DataBase.Tools.SetNumValue("IFM20", ban.hmkxDetail(i).SeBiaoX)
            DataBase.Tools.SetNumValue("IFM21", ban.hmkxDetail(i).SeBiaoY)
            DataBase.Tools.SetNumValue("IFM22", ban.hmkxDetail(i).bstextZ)
            DataBase.Tools.SetNumValue("IFM23", ban.hmkxDetail(i).bstextB)
            DataBase.Tools.SetNumValue("IFM24", ban.hmkxDetail(i).bstextJ)
            DataBase.Tools.SetTxtValue("IFM25", ban.hmkxDetail(i).bstextN)
            DataBase.Tools.SetTxtValue("IFM26", ban.hmkxDetail(i).bsZiTi)
            DataBase.Tools.SetTxtValue("IFM27", ban.hmkxDetail(i).bsZiHao)
            DataBase.Tools.SetTxtValue("IFM28", ban.hmkxDetail(i).bsColorCode)
            DataBase.Tools.SetNumValue("IFM29", ban.hmkxDetail(i).bsChD)

            DataBase.Tools.SetNumValue("IFM30", ban.hmkxDetail(i).SZshizi)
            DataBase.Tools.SetNumValue("IFM31", ban.hmkxDetail(i).SZwidth)
            DataBase.Tools.SetNumValue("IFM32", ban.hmkxDetail(i).SZheight)
            DataBase.Tools.SetNumValue("IFM33", ban.hmkxDetail(i).SZheng)
            DataBase.Tools.SetNumValue("IFM34", ban.hmkxDetail(i).SZzong)
            DataBase.Tools.SetTxtValue("IFM35", ban.hmkxDetail(i).SZColorCode)
            DataBase.Tools.SetNumValue("IFM36", ban.hmkxDetail(i).SZJuZhong)
            DataBase.Tools.SetNumValue("IFM37", ban.hmkxDetail(i).SZJuZuo)
            DataBase.Tools.SetNumValue("IFM38", ban.hmkxDetail(i).SZPositionY)
            stmt = DataBase.Tools.ComposetoStr("insert", "PRDIFM", "")
            listSql.Add(stmt)
        Next


        ' A single PRDIFO row per plate. IFO13, IFO14, IFO17 and IFO19 are always stored as 0, and
        ' IFO18 as 1.
        DataBase.Tools.InitcomposeStr()
        DataBase.Tools.SetTxtValue("IFO02", ban.banhao)
        DataBase.Tools.SetTxtValue("IFO03", ban.djTime)
        ' The timestamp comes from toolsfrm.GetServerTime and is formatted with the "G" pattern,
        ' so its text follows the current culture's general date and long time format.
        DataBase.Tools.SetTxtValue("IFO04", toolsfrm.GetServerTime().ToString("G"))
        DataBase.Tools.SetTxtValue("IFO08", ban.jgrqi)
        DataBase.Tools.SetTxtValue("IFO09", ban.yfrqi)
        DataBase.Tools.SetNumValue("IFO12", ban.jiaohuofscode)
        DataBase.Tools.SetNumValue("IFO13", 0)
        DataBase.Tools.SetNumValue("IFO14", 0)
        ' IFO15 receives the same jgrqi value as IFO08.
        DataBase.Tools.SetTxtValue("IFO15", ban.jgrqi)
        DataBase.Tools.SetNumValue("IFO17", 0)
        DataBase.Tools.SetNumValue("IFO18", 1)
        DataBase.Tools.SetNumValue("IFO19", 0)
        DataBase.Tools.SetTxtValue("IFO21", ban.user)
        stmt = DataBase.Tools.ComposetoStr("insert", "PRDIFO", "")
        listSql.Add(stmt)

        ' One PRDIFR row per jcxDetail entry, with IFR03 numbered from 1.
        For i = 0 To ban.jcxDetail.Length - 1
            DataBase.Tools.InitcomposeStr()
            DataBase.Tools.SetTxtValue("IFR02", ban.banhao)
            DataBase.Tools.SetNumValue("IFR03", i + 1)
            DataBase.Tools.SetTxtValue("IFR04", ban.jcxDetail(i).name)
            DataBase.Tools.SetNumValue("IFR05", ban.jcxDetail(i).width)
            DataBase.Tools.SetNumValue("IFR06", ban.jcxDetail(i).posX)
            DataBase.Tools.SetNumValue("IFR07", ban.jcxDetail(i).posY)
            DataBase.Tools.SetNumValue("IFR08", ban.jcxDetail(i).markP)
            ' Same markP rule as PRDIFM: 1 stores only IFR10, 2 stores both, and any other value
            ' stores only IFR09.
            If ban.jcxDetail(i).markP = 1 Then
                DataBase.Tools.SetNumValue("IFR10", ban.jcxDetail(i).juyou)
            ElseIf ban.jcxDetail(i).markP = 2 Then
                DataBase.Tools.SetNumValue("IFR09", ban.jcxDetail(i).juzuo)
                DataBase.Tools.SetNumValue("IFR10", ban.jcxDetail(i).juyou)
            Else
                DataBase.Tools.SetNumValue("IFR09", ban.jcxDetail(i).juzuo)
            End If
            DataBase.Tools.SetTxtValue("IFR11", ban.jcxDetail(i).color)
            DataBase.Tools.SetNumValue("IFR12", ban.jcxDetail(i).bsposX)
            DataBase.Tools.SetNumValue("IFR13", ban.jcxDetail(i).bsposY)
            DataBase.Tools.SetNumValue("IFR14", ban.jcxDetail(i).index)
            DataBase.Tools.SetNumValue("IFR15", ban.jcxDetail(i).bstextSZ)
            DataBase.Tools.SetNumValue("IFR16", ban.jcxDetail(i).bstextWidth)
            DataBase.Tools.SetNumValue("IFR17", ban.jcxDetail(i).bstextHeight)
            DataBase.Tools.SetNumValue("IFR18", ban.jcxDetail(i).bstextHeng)
            DataBase.Tools.SetNumValue("IFR19", ban.jcxDetail(i).bstextZong)
            DataBase.Tools.SetNumValue("IFR20", ban.jcxDetail(i).bstextLeft)
            DataBase.Tools.SetNumValue("IFR21", ban.jcxDetail(i).bstextTop)
            DataBase.Tools.SetNumValue("IFR22", ban.jcxDetail(i).bstextRight)
            DataBase.Tools.SetNumValue("IFR23", ban.jcxDetail(i).bstextBottom)
            DataBase.Tools.SetTxtValue("IFR26", ban.jcxDetail(i).bstextColor)
            DataBase.Tools.SetNumValue("IFR24", ban.jcxDetail(i).wangc)

            DataBase.Tools.SetNumValue("IFR25", ban.jcxDetail(i).JCXType)

            If ban.jcxDetail(i).tuobai Then
                DataBase.Tools.SetNumValue("IFR27", 1)
            Else
                DataBase.Tools.SetNumValue("IFR27", 0)
            End If


            stmt = DataBase.Tools.ComposetoStr("insert", "PRDIFR", "")
            listSql.Add(stmt)
        Next

        ' From here on, statements are written as literal SQL. Every value placed inside quotes
        ' first has its single quotes doubled.
        stmt = "update 版号表 set version = 1 where 版号 = '" & Convert.ToString(ban.banhao).Replace("'", "''") & " '"
        listSql.Add(stmt)
        ' The PRD_SheJi statements are added only for guileiCode 0 or 3 with a non-empty
        ' shejiName. In every other case nothing is added.
        If ban.guileiCode = 0 Or ban.guileiCode = 3 Then
            If ban.shejiName = "" Then

            Else
                stmt = "update PRD_SheJi set SheJi004 = '" & Convert.ToString(ban.banhao).Replace("'", "''") + "' where SheJi001 = '" & Convert.ToString(ban.shejiName).Replace("'", "''") & "'"
                listSql.Add(stmt)
                ' getdate() takes the time on the database server when the statement runs, not
                ' when the list is built.
                stmt = "insert into PRD_SheJi3 (SheJi3001,SheJi3002,SheJi3003) values ('" & Convert.ToString(ban.shejiName).Replace("'", "''") + "','" & Convert.ToString(ban.banhao).Replace("'", "''") + "',getdate())"
                listSql.Add(stmt)
            End If
        End If
        ' The tuzhi path supplies the numeric id stored in sa_BanJPG. With no path, 1 is stored
        ' instead.
        tuzhiPath = ban.tuzhi
        With ban
            If tuzhiPath <> "" Then
                ' Example: "x/y/000123.jpg" gives startInt 4 and endint 10, so the substring is
                ' "000123", and CLng turns it into "123". The path must contain a '.', because
                ' without one endint is -1 and Substring throws.
                startInt = tuzhiPath.LastIndexOf("/") + 1
                endint = tuzhiPath.LastIndexOf(".")
                realFileName = tuzhiPath.Substring(startInt, endint - startInt)
                ' The file name must be numeric, or CLng throws InvalidCastException before any
                ' connection is opened. The converted number is concatenated into the SQL
                ' unquoted.
                realFileName = CLng(realFileName).ToString()


                stmt = "select 1 from sa_BanJpg where iBanID = '" & Convert.ToString(.banhao).Replace("'", "''") & "'"
                ' This existence check runs through g_Data, outside the transaction, while the
                ' list is still being built. If it returns "1", the existing row is updated;
                ' otherwise a new row is inserted.
                If g_Data.GetOneResult(stmt) = "1" Then
                    stmt = "update sa_BanJPG set iJpgID= " & realFileName & _
                     "  where iBanID='" & Convert.ToString(.banhao).Replace("'", "''") & "'"
                Else
                    stmt = "insert into sa_BanJPG values ('" & _
                       Convert.ToString(.banhao).Replace("'", "''") & "'," & realFileName & ")"
                End If
            Else

                ' With no tuzhi path, a row with id 1 is always inserted, without checking for an
                ' existing row.
                stmt = "insert into sa_BanJPG values ('" & _
                 Convert.ToString(.banhao).Replace("'", "''") & "',1)"
            End If

            listSql.Add(stmt)




        End With

        cnn = New SqlClient.SqlConnection
        cnn.ConnectionString = g_Data.ConnectionString


        cmd = cnn.CreateCommand
        ' A Timeout of 0 leaves SqlCommand's default of 30 seconds in place.
        If g_Data.Timeout <> 0 Then cmd.CommandTimeout = g_Data.Timeout
        Try
            cnn.Open()
            ' Attaching the transaction to cmd lets SaveToOrigTable and the loop below share it.
            ' SqlCommand requires this once the connection has a pending transaction.
            cmd.Transaction = cnn.BeginTransaction()

            ' SaveToOrigTable receives the same command, so anything it executes through cmd is
            ' committed or rolled back together with listSql.
            reflag = SaveToOrigTable(ban, cmd)

            If reflag <> "1" Then
                cmd.Transaction.Rollback()
                ' Exit Try skips the statement loop and the commit, but the Finally block still
                ' closes the connection.
                Exit Try
            End If

            Dim sqlCount As Integer = listSql.Count
            ' The statements run one by one in list order. The first one that fails jumps to the
            ' Catch, which rolls back everything executed so far.
            For i = 0 To sqlCount - 1
                cmd.CommandText = listSql(i).ToString
                cmd.ExecuteNonQuery()
            Next

            cmd.Transaction.Commit()
        Catch ex As Exception
            ' If Open or BeginTransaction failed, cmd.Transaction is still Nothing, so the
            ' rollback is skipped and only the rethrow happens.
            If cmd.Transaction IsNot Nothing Then cmd.Transaction.Rollback()
            Throw ex
        Finally
            ' The connection is closed on success, on the "not 1" result and on an exception.
            If cnn.State = ConnectionState.Open Then
                cnn.Close()
            End If
        End Try
        ' reflag must be an integer string, or Integer.Parse throws FormatException after the
        ' transaction has already been committed or rolled back.
        Return Integer.Parse(reflag)
    End Function

End Class
