' Builds one CBan2_0 plate record from a single stored-procedure call that returns many result
' tables, keyed by the plate number. Each result table is read by its fixed position and copied
' field by field onto the object. Code values are turned into display text through extra
' single-value queries: for "zh-cn" the base text column is used, and for any other culture the
' column named after the culture is used, falling back to the base text when it is null. Several
' sections depend on earlier ones: the color lists are built from table 23, the gdDetail created
' in the table 5 section is reused for tables 8, 9 and 13, and the dycxDetail array sized from
' table 7 is filled with numbers from table 12.
Imports System.Linq
Imports TELLEVAN.DataBase
Imports TELLEVAN.DataBase.Tools


Partial Public Class TBan2_0
    ''' <summary>
    ''' Returns a new CBan2_0 even when the procedure finds nothing; a result table with no rows
    ''' leaves the matching fields at their defaults, except table 7, which always sizes dycxDetail.
    ''' Every table from index 0 to 25 is read by position, so the procedure must return them in
    ''' this order. The cul value selects the translation column in every lookup below.
    ''' </summary>
    Public Shared Function GetBan(ByVal banhao As String, ByVal cul As String) As CBan2_0
        Dim oBan As New CBan2_0
        Dim sel As String
        ' Doubling "]" keeps the culture name inside the [..] brackets as one column identifier
        ' when it is spliced into the lookup queries. It does not change the "zh-cn" test, which
        ' contains no bracket.
        cul = Replace(cul, "]", "]]")
        ' Single quotes in the plate number are doubled so the value stays one string literal
        ' inside the procedure argument; for example O'K becomes 'O''K'.
        sel = "HD_sp_GetBan2_0 @p_banhao='" & Replace(banhao, "'", "''") & "'"
        ' The whole plate record comes back as one DataSet, and the rest of the method walks its
        ' tables by index.
        Dim dSet As DataSet = g_Data.GetDataSet(sel)
        Dim di As DataTable
        Dim dr As DataRow
        Dim i As Integer
        ' Table 0 holds the basic plate data, and only its first row is read.
        di = dSet.Tables(0)
        If di Is Nothing = False And di.Rows.Count <> 0 Then        '基本资料
            dr = di.Rows(0)
            ' The IFA columns map one by one onto the base fields; each code field is read before
            ' its display text is looked up from that code.
            oBan.banhao = GetTxt(dr("IFA02"))
            oBan.yuanbanhao = GetTxt(dr("IFA03"))
            oBan.gbjc = GetTxt(dr("IFA04"))
            oBan.JieYongBH = GetTxt(dr("IFA05"))
            ' guileiCode is read as a number, and its text is taken from sb_NormalType under the
            ' type zhibanModeWeb.
            oBan.guileiCode = GetNum(dr("IFA06"))
            ' The same branch recurs for every translated field: "zh-cn" reads the base text
            ' column directly, and any other culture reads [culture] with isnull falling back to
            ' that base column, so a missing translation still shows the base text.
            If cul.ToLower = "zh-cn" Then
                sel = "select cText from sb_NormalType where cType='zhibanModeWeb' and cCode=" & oBan.guileiCode
                oBan.guilei = g_Data.GetOneResult(sel)
            Else
                oBan.guilei = g_Data.GetOneResult("select isnull([" & cul & "],dbo.sb_NormalType.cText) from sb_NormalType where cType='zhibanModeWeb' and cCode='" & oBan.guileiCode & "'")
            End If

            oBan.fenleiCode = GetTxt(dr("IFA07"))
            oBan.fenlei = GetTxt(dr("IFA08"))
            oBan.banleiCode = GetTxt(dr("IFA09"))
            oBan.banlei = GetTxt(dr("IFA10"))
            oBan.pming = GetTxt(dr("IFA11"))
            oBan.seshu = GetNum(dr("IFA12"))
            oBan.qsyscode = GetTxt(dr("IFA13"))
            ' If the color lookup throws, the raw color code is kept as its display name, so qsys
            ' is never left unset by a failed query.
            Try
                If cul.ToLower = "zh-cn" Then
                    oBan.qsys = g_Data.GetOneResult("select COL04 from sb_color where COL01='" & Replace(oBan.qsyscode, "'", "''") & "'")
                Else
                    oBan.qsys = g_Data.GetOneResult("select isnull([" & cul & "],dbo.sb_color.COL04) from sb_color where COL01='" & Replace(oBan.qsyscode, "'", "''") & "'")
                End If
            Catch ex As Exception
                oBan.qsys = oBan.qsyscode
            End Try
            oBan.chengyinwubh = GetNum(dr("IFA14"))
            If cul.ToLower = "zh-cn" Then
                ' chengyinwubh is a number spliced in without quotes, so CYW01 is compared as a
                ' numeric key.
                oBan.chengyinwu = g_Data.GetOneResult("select CYW04 from dbo.sb_ChengYinWu where CYW01=" & oBan.chengyinwubh)
            Else
                oBan.chengyinwu = g_Data.GetOneResult("select isnull([" & cul & "],dbo.sb_ChengYinWu.CYW04) from dbo.sb_ChengYinWu where CYW01=" & oBan.chengyinwubh)
            End If

            oBan.chengyinwukd = GetNum(dr("IFA15"))
            oBan.chengyinwuhd = GetNum(dr("IFA16"))
            oBan.youme = GetTxt(dr("IFA17"))
            oBan.yinshualbcode = GetNum(dr("IFA18"))
            If cul.ToLower = "zh-cn" Then
                ' Printing category, series type, design type and the two $zzbProjItem types below
                ' all resolve through sb_NormalType, with cType choosing which code list the cCode
                ' belongs to.
                oBan.yinshualb = g_Data.GetOneResult("select cText from sb_NormalType where cType='YinShuaType' and cCode='" & oBan.yinshualbcode & "'")
            Else
                oBan.yinshualb = g_Data.GetOneResult("select isnull([" & cul & "],dbo.sb_NormalType.cText) from sb_NormalType where cType='YinShuaType' and cCode='" & oBan.yinshualbcode & "'")
            End If

            oBan.daixingbh = GetNum(dr("IFA19"))
            If cul.ToLower = "zh-cn" Then
                oBan.daixing = g_Data.GetOneResult("select ZDT04 from dbo.sb_ZhiDai where ZDT01=" & oBan.daixingbh)
            Else
                oBan.daixing = g_Data.GetOneResult("select isnull([" & cul & "],dbo.sb_ZhiDai.ZDT04) from dbo.sb_ZhiDai where ZDT01=" & oBan.daixingbh)
            End If

            oBan.daixingFile = GetTxt(dr("IFA20"))
            oBan.xilieLbcode = GetNum(dr("IFA21"))
            If cul.ToLower = "zh-cn" Then
                oBan.xilieLb = g_Data.GetOneResult("select cText from sb_NormalType where cType='XiLieType' and cCode='" & oBan.xilieLbcode & "'")
            Else
                oBan.xilieLb = g_Data.GetOneResult("select isnull([" & cul & "],dbo.sb_NormalType.cText) from sb_NormalType where cType='XiLieType' and cCode='" & oBan.xilieLbcode & "'")
            End If

            oBan.xllZbh = GetTxt(dr("IFA22"))
            oBan.shejilxcode = GetNum(dr("IFA23"))
            If cul.ToLower = "zh-cn" Then
                oBan.shejilx = g_Data.GetOneResult("select cText from sb_NormalType where cType='SheJiType' and cCode='" & oBan.shejilxcode & "'")
            Else
                oBan.shejilx = g_Data.GetOneResult("select isnull([" & cul & "],dbo.sb_NormalType.cText) from sb_NormalType where cType='SheJiType' and cCode='" & oBan.shejilxcode & "'")
            End If

            oBan.shejirenbh = GetTxt(dr("IFA24"))
            oBan.shejiren = GetTxt(dr("IFA25"))
            oBan.zuogaofangshicode = GetNum(dr("IFA26"))
            If cul.ToLower = "zh-cn" Then
                oBan.zuogaofangshi = g_Data.GetOneResult("select cText from sb_NormalType where cType='$zzbProjItem4^' and cCode='" & oBan.zuogaofangshicode & "'")
            Else
                oBan.zuogaofangshi = g_Data.GetOneResult("select isnull([" & cul & "],dbo.sb_NormalType.cText) from sb_NormalType where cType='$zzbProjItem4^' and cCode='" & oBan.zuogaofangshicode & "'")
            End If

            ' miaotu, chase and dianfenzhuiyang are stored as text flags; only the exact text "1"
            ' makes them True, and any other value, including empty, gives False.
            If GetTxt(dr("IFA27")) = "1" Then
                oBan.miaotu = True
            Else
                oBan.miaotu = False
            End If
            If GetTxt(dr("IFA28")) = "1" Then
                oBan.chase = True
            Else
                oBan.chase = False
            End If
            oBan.zuotufangshicode = GetNum(dr("IFA29"))
            If cul.ToLower = "zh-cn" Then
                oBan.zuotufangshi = g_Data.GetOneResult("select cText from sb_NormalType where cType='$zzbProjItem3^' and cCode='" & oBan.zuotufangshicode & "'")
            Else
                oBan.zuotufangshi = g_Data.GetOneResult("select isnull([" & cul & "],dbo.sb_NormalType.cText) from sb_NormalType where cType='$zzbProjItem3^' and cCode='" & oBan.zuotufangshicode & "'")
            End If

            If GetTxt(dr("IFA30")) = "1" Then
                oBan.dianfenzhuiyang = True
            Else
                oBan.dianfenzhuiyang = False
            End If
            oBan.kanyang = GetNum(dr("IFA31"))
            oBan.tiaomabh = GetTxt(dr("IFA32"))
            oBan.zhenghao = GetTxt(dr("IFA33"))
            oBan.fileFormat = GetTxt(dr("IFA34"))
            oBan.fileUseSoft = GetTxt(dr("IFA35"))
            oBan.yinshufs = GetTxt(dr("IFA36"))
            oBan.manbanbai = GetNum(dr("IFA37"))
            oBan.manbanbaiFile = GetTxt(dr("IFA38"))

            ' Finds the number-prefix rule for this plate's product kind and roll type, skipping
            ' hidden rules, where isnull treats a null hidden flag as not hidden.
            Dim p_sql As String = "select top 1 [首字符] from [生产_版号规则] where [产品品种]='" & Replace(oBan.fenlei, "'", "''") & "' and [版辊类别]='" & Replace(oBan.banlei, "'", "''") & "' and isnull([是否隐藏],0)=0 "
            ' A rule matches only when the plate number starts with its prefix and its length
            ' equals the rule's configured length. Ordering by prefix length descending makes the
            ' longest matching prefix win; for example, with prefixes "A" and "AB" and plate
            ' "AB123", shouzf becomes "AB".
            p_sql &= "and '" & Replace(oBan.banhao, "'", "''") & "' like ([首字符]+'%') and len('" & Replace(oBan.banhao, "'", "''") & "')=版号长度 order by len([首字符]) DESC"
            oBan.shouzf = g_Data.GetOneResult(p_sql)
        End If

        ' Table 1 is the customer block; only its first row is used.
        di = dSet.Tables(1)   '客户资料
        If di Is Nothing = False And di.Rows.Count <> 0 Then
            dr = di.Rows(0)
            oBan.KHID = GetNum(dr("IFB03"))
            oBan.khming = GetTxt(dr("IFB04"))
            oBan.lianxiren = GetTxt(dr("IFB05"))
            oBan.dianhua = GetTxt(dr("IFB06"))
            oBan.ywybh = GetTxt(dr("IFB07"))
            oBan.ywy = GetTxt(dr("IFB08"))
            oBan.hetongbh = GetTxt(dr("IFB09"))
            oBan.khBanhao = GetTxt(dr("IFB10"))
        End If

        ' Table 2 lists the plate-making materials, one ziliao entry per row, and the array is
        ' sized to match the row count exactly.
        Dim diziliao As DataTable = dSet.Tables(2)  '资料
        If diziliao Is Nothing = False And diziliao.Rows.Count <> 0 Then
            ReDim oBan.zhibanziliao(diziliao.Rows.Count - 1)
            For i = 0 To diziliao.Rows.Count - 1
                dr = diziliao.Rows(i)
                oBan.zhibanziliao(i) = New ziliao
                oBan.zhibanziliao(i).id = GetNum(dr("IFC03"))
                If cul.ToLower = "zh-cn" Then
                    ' The material name comes from sb_ZhiBan by the numeric id in IFC03 and is
                    ' looked up again rather than taken from the row.
                    oBan.zhibanziliao(i).name = g_Data.GetOneResult("select ZBI04 from sb_ZhiBan where ZBI01=" & GetNum(dr("IFC03")) & "")
                    ' unit keeps the raw unit code and its text together, separated by a comma;
                    ' for a code "2" with text "m", unit becomes "2,m".
                    oBan.zhibanziliao(i).unit = GetTxt(dr("IFC05")) & "," & g_Data.GetOneResult("SELECT cText FROM [sb_NormalType]  where cType='ZbzlUnit' and cCode='" & Replace(GetTxt(dr("IFC05")), "'", "''") & "'")
                Else
                    oBan.zhibanziliao(i).name = g_Data.GetOneResult("select isnull([" & cul & "],ZBI04) as ZBI04 from sb_ZhiBan where ZBI01=" & GetNum(dr("IFC03")) & "")
                    oBan.zhibanziliao(i).unit = GetTxt(dr("IFC05")) & "," & g_Data.GetOneResult("SELECT isnull([" & cul & "],cText) as cText FROM [sb_NormalType]  where cType='ZbzlUnit' and cCode='" & Replace(GetTxt(dr("IFC05")), "'", "''") & "'")
                End If

                oBan.zhibanziliao(i).num = GetNum(dr("IFC06"))
            Next
        End If

        ' Table 3 holds size rows and table 4 holds color-order rows; both share the color-order
        ' key IFD04, which links each size row to its color order.
        Dim dichicun As DataTable = dSet.Tables(3)   '尺寸
        Dim disexu As DataTable = dSet.Tables(4)   '色序
        Dim drs() As DataRow
        Dim ji As Integer
        Dim si As Integer
        Dim bf As Integer
        Dim sx As String
        Dim str As String
        ' The section runs whenever table 3 has rows. SeXu gets one slot per row of table 4, and
        ' chicun gets one slot per row of table 3.
        If dichicun Is Nothing = False And dichicun.Rows.Count <> 0 Then '色序
            ReDim oBan.SeXu(disexu.Rows.Count - 1)
            ReDim oBan.chicun(dichicun.Rows.Count - 1)
            ' si is a running index over chicun across all color orders, so size rows are stored
            ' flat, grouped in the order of table 4 rather than the order of table 3.
            si = 0
            bf = 0
            For i = 0 To disexu.Rows.Count - 1
                ' bf is reset for each color order because it sums only that order's IFD13 values.
                bf = 0
                sx = disexu.Rows(i)("IFD04").ToString
                ' DataTable.Select picks the size rows whose IFD04 equals this color order; quotes
                ' are doubled so the key stays one filter literal.
                drs = dichicun.Select("IFD04 = '" & Replace(sx, "'", "''") & "'")
                oBan.SeXu(i) = New SeXu
                oBan.SeXu(i).yansecode = GetTxt(disexu.Rows(i)("IFD05"))
                Try
                    If cul.ToLower = "zh-cn" Then
                        oBan.SeXu(i).yanse = g_Data.GetOneResult("select COL04 from sb_color where COL01='" & Replace(oBan.SeXu(i).yansecode, "'", "''") & "'")
                    Else
                        oBan.SeXu(i).yanse = g_Data.GetOneResult("select isnull([" & cul & "],dbo.sb_color.COL04) from sb_color where COL01='" & Replace(oBan.SeXu(i).yansecode, "'", "''") & "'")
                    End If
                Catch ex As Exception
                    ' On a failed color lookup the code stands in as the color name, the same
                    ' fallback used for qsys.
                    oBan.SeXu(i).yanse = oBan.SeXu(i).yansecode
                End Try
                ' str collects the IFD03 values of the matched size rows and becomes SeXu.xh once
                ' the loop ends.
                str = ""
                For ji = 0 To drs.Length - 1
                    oBan.chicun(si) = New chicun
                    oBan.chicun(si).llcc = GetNum(drs(ji)("IFD11"))
                    oBan.chicun(si).chcc = GetNum(drs(ji)("IFD12"))
                    oBan.chicun(si).xh = GetTxt(drs(ji)("IFD03"))
                    oBan.chicun(si).yansecode = GetTxt(drs(ji)("IFD05"))
                    Try
                        If cul.ToLower = "zh-cn" Then
                            ' Each size row gets its own color text looked up from its own IFD05
                            ' code, independently of the color-order color.
                            oBan.chicun(si).yanse = g_Data.GetOneResult("select COL04 from sb_color where COL01='" & Replace(oBan.chicun(si).yansecode, "'", "''") & "'")
                        Else
                            oBan.chicun(si).yanse = g_Data.GetOneResult("select isnull([" & cul & "],dbo.sb_color.COL04) from sb_color where COL01='" & Replace(oBan.chicun(si).yansecode, "'", "''") & "'")
                        End If
                    Catch ex As Exception
                        oBan.chicun(si).yanse = oBan.chicun(si).yansecode
                    End Try
                    ' Only the first matching size row supplies the shared fields of the color
                    ' order (sexu, dot process, print mode, gybh, gd, hxsf). If no size rows
                    ' match, these stay unset, xh stays empty and bs becomes "0".
                    If ji = 0 Then
                        oBan.SeXu(i).sexu = GetTxt(drs(ji)("IFD04"))
                        oBan.SeXu(i).ddgycode = GetNum(drs(ji)("IFD06"))
                        If cul.ToLower = "zh-cn" Then
                            oBan.SeXu(i).ddgy = g_Data.GetOneResult("select cText from sb_NormalType where cType='DDTech' and cCode='" & oBan.SeXu(i).ddgycode & "'")
                        Else
                            oBan.SeXu(i).ddgy = g_Data.GetOneResult("select isnull([" & cul & "],dbo.sb_NormalType.cText) from sb_NormalType where cType='DDTech' and cCode='" & oBan.SeXu(i).ddgycode & "'")
                        End If

                        oBan.SeXu(i).dksd = GetNum(drs(ji)("IFD07"))
                        oBan.SeXu(i).yinshuafshcode = GetNum(drs(ji)("IFD08"))
                        If cul.ToLower = "zh-cn" Then
                            oBan.SeXu(i).yinshuafsh = g_Data.GetOneResult("select cText from sb_NormalType where cType='YinShuaModeZFWeb' and cCode='" & oBan.SeXu(i).yinshuafshcode & "'")
                        Else
                            oBan.SeXu(i).yinshuafsh = g_Data.GetOneResult("select isnull([" & cul & "],dbo.sb_NormalType.cText) from sb_NormalType where cType='YinShuaModeZFWeb' and cCode='" & oBan.SeXu(i).yinshuafshcode & "'")
                        End If

                        oBan.SeXu(i).gybh = GetTxt(drs(ji)("IFD09"))
                        oBan.SeXu(i).gd = GetNum(drs(ji)("IFD10"))
                        oBan.SeXu(i).hxsf = GetNum(drs(ji)("IFD15"))
                    End If
                    ' Values are joined with ";", so the matched IFD03 values "1" and "2" give xh
                    ' "1;2".
                    If str = "" Then
                        str = GetTxt(drs(ji)("IFD03"))
                    Else
                        str = str & ";" & GetTxt(drs(ji)("IFD03"))
                    End If
                    ' bs is the sum of IFD13 over the matched rows, stored as text; for example, 3
                    ' and 4 give "7".
                    bf = bf + GetNum(drs(ji)("IFD13"))
                    si = si + 1
                Next
                oBan.SeXu(i).xh = str
                oBan.SeXu(i).bs = bf.ToString
            Next
        End If

        ' Table 5 is the tracing block, read from its first row only.
        Dim dimk As DataTable = dSet.Tables(5)   '描摹

        If dimk Is Nothing = False And dimk.Rows.Count <> 0 Then '描摹
            dr = dimk.Rows(0)
            oBan.dygg_hx = GetNum(dr("IFE03"))
            oBan.dygg_zx = GetNum(dr("IFE04"))
            oBan.bmpl_hx = GetNum(dr("IFE05"))
            oBan.bmpl_zx = GetNum(dr("IFE06"))
            oBan.pzs = GetNum(dr("IFE07"))
            oBan.dycx = GetNum(dr("IFE08"))
            oBan.pbcw = GetNum(dr("IFE09"))
            oBan.xd = GetNum(dr("IFE10"))
            ' xdDetail is created only when xd is exactly 1 and then always has two entries,
            ' filled from IFE11 and IFE12.
            If oBan.xd = 1 Then
                ReDim oBan.xdDetail(1)

                oBan.xdDetail(0) = New xdDetail
                oBan.xdDetail(1) = New xdDetail
                oBan.xdDetail(0).num = GetNum(dr("IFE11"))
                oBan.xdDetail(1).num = GetNum(dr("IFE12"))
            End If
            oBan.qmkx = GetNum(dr("IFE13"))
            ' zmkx comes from IFE38 and is read out of column order, between IFE13 and IFE15.
            oBan.zmkx = GetNum(dr("IFE38"))
            oBan.hmkx = GetNum(dr("IFE15"))
            oBan.jcx = GetNum(dr("IFE14"))

            oBan.gd = GetNum(dr("IFE16"))
            ' gdDetail is created only when gd is 1, and the later sections for tables 8, 9 and 13
            ' write into it.
            If oBan.gd = 1 Then
                oBan.gdDetail = New gdDetail
                ' The color list has one more slot than table 23 has rows: slot 0 is a fixed entry
                ' named "0", and slots 1 to n take the IFD05 names of table 23 in row order. For
                ' example, three rows in table 23 give four slots.
                ReDim oBan.gdDetail.color(dSet.Tables(23).Rows.Count)
                oBan.gdDetail.color(0) = New cxcolor
                oBan.gdDetail.color(0).name = "0"
                For i = 0 To dSet.Tables(23).Rows.Count - 1
                    oBan.gdDetail.color(i + 1) = New cxcolor
                    oBan.gdDetail.color(i + 1).name = GetTxt(dSet.Tables(23).Rows(i)("IFD05"))
                Next
                oBan.gdDetail.width = GetNum(dr("IFE17"))
                oBan.gdDetail.height = GetNum(dr("IFE18"))
                ' The status of the "0" slot comes from IFE19, while the statuses of the named
                ' colors are set later from table 9.
                If GetNum(dr("IFE19")) = 1 Then
                    oBan.gdDetail.color(0).status = True
                Else
                    oBan.gdDetail.color(0).status = False
                End If
                ' Each of these IFE columns is a numeric flag, and only the value 1 gives True.
                If GetNum(dr("IFE20")) = 1 Then
                    oBan.gdDetail.zx = True
                Else
                    oBan.gdDetail.zx = False
                End If
                If GetNum(dr("IFE21")) = 1 Then
                    oBan.gdDetail.yx = True
                Else
                    oBan.gdDetail.yx = False
                End If
                If GetNum(dr("IFE22")) = 1 Then
                    oBan.gdDetail.zs = True
                Else
                    oBan.gdDetail.zs = False
                End If
                If GetNum(dr("IFE23")) = 1 Then
                    oBan.gdDetail.ys = True
                Else
                    oBan.gdDetail.ys = False
                End If
                If GetNum(dr("IFE24")) = 1 Then
                    oBan.gdDetail.all = True
                Else
                    oBan.gdDetail.all = False
                End If
                oBan.gdDetail.posX = GetNum(dr("IFE25"))
                oBan.gdDetail.posY = GetNum(dr("IFE26"))
                If GetNum(dr("IFE27")) = 1 Then
                    oBan.gdDetail.tuobai = True
                Else
                    oBan.gdDetail.tuobai = False
                End If

                oBan.gdDetail.cx = GetNum(dr("IFE35"))
                oBan.gdDetail.py = GetNum(dr("IFE37"))
            End If

            oBan.dsNote = GetTxt(dr("IFE30"))
            oBan.zhangli = GetNum(dr("IFE31"))
            oBan.fenduan = GetNum(dr("IFE32"))
            oBan.zhangliqujian = GetTxt(dr("IFE39"))
            oBan.diaokekuandu = GetNum(dr("IFE33"))
            oBan.libian = GetNum(dr("IFE34"))
            oBan.wfjz = GetNum(dr("IFE36"))
            oBan.PaiBanTu = GetTxt(dr("IFEA0"))
        End If
        ' Table 6 marks which colors are active for the layout; its list is built the same way as
        ' gdDetail.color, with a leading "0" slot followed by the colors of table 23.
        Dim jzcolor As DataTable = dSet.Tables(6)

        If jzcolor Is Nothing = False And jzcolor.Rows.Count <> 0 Then
            ReDim oBan.pbcx_color(dSet.Tables(23).Rows.Count)
            oBan.pbcx_color(0) = New cxcolor
            oBan.pbcx_color(0).name = "0"
            For i = 0 To dSet.Tables(23).Rows.Count - 1
                oBan.pbcx_color(i + 1) = New cxcolor
                oBan.pbcx_color(i + 1).name = GetTxt(dSet.Tables(23).Rows(i)("IFD05"))
            Next
            ' Every list entry whose name equals a row's IFF05 is set to True. Entries are never
            ' reset to False here, so duplicate rows are harmless, and an IFF05 of "0" marks the
            ' leading slot.
            For i = 0 To jzcolor.Rows.Count - 1
                For ji = 0 To oBan.pbcx_color.Length - 1
                    If oBan.pbcx_color(ji).name = GetTxt(jzcolor.Rows(i)("IFF05")) Then
                        oBan.pbcx_color(ji).status = True
                    End If
                Next
            Next
        End If
        ' Table 7 is tested only for Nothing, not for rows, so dycxDetail is always resized here.
        ' ReDim with n+1 gives n+2 slots, for example indexes 0 to 4 for three rows.
        Dim meicun As DataTable = dSet.Tables(7)      '按每张
        If meicun Is Nothing = False Then
            ReDim oBan.dycxDetail(meicun.Rows.Count + 1)
            ' Rows fill slots 1 to n, shifted by one. Slots 0 and n+1 stay empty until table 12
            ' fills them.
            For i = 0 To meicun.Rows.Count - 1
                oBan.dycxDetail(i + 1) = New cxDetail
                oBan.dycxDetail(i + 1).color = GetTxt(meicun.Rows(i)("IFF05"))
                oBan.dycxDetail(i + 1).weizhi = GetTxt(meicun.Rows(i)("IFF04"))
            Next
        End If

        ' Table 8 fills gdDetail.gdcx one entry per row, so gdDetail must already exist, which
        ' happens only when gd was 1 in table 5.
        Dim giudao As DataTable = dSet.Tables(8)
        If giudao Is Nothing = False And giudao.Rows.Count <> 0 Then
            ReDim oBan.gdDetail.gdcx(giudao.Rows.Count - 1)
            For i = 0 To giudao.Rows.Count - 1
                oBan.gdDetail.gdcx(i) = New cxDetail
                oBan.gdDetail.gdcx(i).color = GetTxt(giudao.Rows(i)("IFF05"))
                oBan.gdDetail.gdcx(i).weizhi = GetTxt(giudao.Rows(i)("IFF04"))
            Next
        End If
        ' Table 9 sets the status of gdDetail.color entries by matching IFF05 to color names, the
        ' same rule used for pbcx_color.
        Dim gdcolor As DataTable = dSet.Tables(9)
        If gdcolor Is Nothing = False And gdcolor.Rows.Count <> 0 Then
            For i = 0 To gdcolor.Rows.Count - 1
                For ji = 0 To oBan.gdDetail.color.Length - 1
                    If oBan.gdDetail.color(ji).name = GetTxt(gdcolor.Rows(i)("IFF05")) Then
                        oBan.gdDetail.color(ji).status = True
                    End If
                Next
            Next
        End If

        ' Table 10 gives one pzsDetail per row with name, horizontal count, height and
        ' arrangement.
        Dim pzsDT As DataTable = dSet.Tables(10)
        If pzsDT Is Nothing = False And pzsDT.Rows.Count <> 0 Then
            ReDim oBan.pzsDetail(pzsDT.Rows.Count - 1)
            For i = 0 To pzsDT.Rows.Count - 1
                oBan.pzsDetail(i) = New pzsDetail
                oBan.pzsDetail(i).name = GetTxt(pzsDT.Rows(i)("IFG04"))
                oBan.pzsDetail(i).heng = GetNum(pzsDT.Rows(i)("IFG05"))
                oBan.pzsDetail(i).gao = GetNum(pzsDT.Rows(i)("IFG06"))
                oBan.pzsDetail(i).pailie = GetNum(pzsDT.Rows(i)("IFG07"))
            Next
        End If

        ' Table 11 supplies only the left and right layout values, both taken from its first row.
        Dim jzrow As DataTable = dSet.Tables(11)
        If jzrow Is Nothing = False And jzrow.Rows.Count <> 0 Then
            oBan.pbcx_Left = GetNum(jzrow.Rows(0)("IFH05"))
            oBan.pbcx_Right = GetNum(jzrow.Rows(0)("IFH07"))
        End If

        ' Row i of table 12 matches slot i of dycxDetail, so the table needs one row more than the
        ' slot count minus one. With three middle entries (five slots), rows 0 to 4 are read.
        Dim meicunNum As DataTable = dSet.Tables(12)
        If meicunNum Is Nothing = False And meicunNum.Rows.Count <> 0 Then
            oBan.dycxDetail(0) = New cxDetail
            oBan.dycxDetail(0).num = New cxnum
            ' The first slot holds a single value, IFH05 of row 0, in num.num.
            oBan.dycxDetail(0).num.num = GetNum(meicunNum.Rows(0)("IFH05"))

            ' The loop stops at Length - 2 so that only middle slots get the three values IFH05,
            ' IFH06 and IFH07 in num1, num2 and num3.
            For i = 1 To oBan.dycxDetail.Length - 2
                oBan.dycxDetail(i).num = New cxnum
                oBan.dycxDetail(i).num.num1 = GetNum(meicunNum.Rows(i)("IFH05"))
                oBan.dycxDetail(i).num.num2 = GetNum(meicunNum.Rows(i)("IFH06"))
                oBan.dycxDetail(i).num.num3 = GetNum(meicunNum.Rows(i)("IFH07"))
            Next
            ' The last slot is created here and holds a single value, IFH07 of the last aligned
            ' row, in num.num.
            oBan.dycxDetail(oBan.dycxDetail.Length - 1) = New cxDetail
            oBan.dycxDetail(oBan.dycxDetail.Length - 1).num = New cxnum
            oBan.dycxDetail(oBan.dycxDetail.Length - 1).num.num = GetNum(meicunNum.Rows(oBan.dycxDetail.Length - 1)("IFH07"))
        End If

        ' Table 13 numbers the gdcx entries by row index. The first entry takes IFH05, the last
        ' takes IFH07, and the middle ones take IFH05 and IFH07 as num1 and num2.
        Dim giudaoNum As DataTable = dSet.Tables(13)
        If giudaoNum Is Nothing = False And giudaoNum.Rows.Count <> 0 Then
            For i = 0 To oBan.gdDetail.gdcx.Length - 1
                oBan.gdDetail.gdcx(i).num = New cxnum
                ' With only one gdcx entry, the i = 0 branch runs first, so that entry gets IFH05
                ' and never IFH07.
                If i = 0 Then
                    oBan.gdDetail.gdcx(i).num.num = GetNum(giudaoNum.Rows(i)("IFH05"))
                ElseIf i = oBan.gdDetail.gdcx.Length - 1 Then
                    oBan.gdDetail.gdcx(i).num.num = GetNum(giudaoNum.Rows(i)("IFH07"))
                Else
                    oBan.gdDetail.gdcx(i).num.num1 = GetNum(giudaoNum.Rows(i)("IFH05"))
                    oBan.gdDetail.gdcx(i).num.num2 = GetNum(giudaoNum.Rows(i)("IFH07"))
                End If
            Next
        End If

        ' Table 14 stores axial layout positions as numbers, while table 15 below stores its
        ' horizontal positions as text.
        Dim pbcwzhouxiang As DataTable = dSet.Tables(14)
        If pbcwzhouxiang Is Nothing = False And pbcwzhouxiang.Rows.Count <> 0 Then
            ReDim oBan.pbcwzhouxiang(pbcwzhouxiang.Rows.Count - 1)
            For i = 0 To pbcwzhouxiang.Rows.Count - 1
                oBan.pbcwzhouxiang(i) = New pbcwzhouxiang
                oBan.pbcwzhouxiang(i).weizhi = GetNum(pbcwzhouxiang.Rows(i)("IFI04"))
                oBan.pbcwzhouxiang(i).num = GetNum(pbcwzhouxiang.Rows(i)("IFI05"))
            Next
        End If

        Dim pbcwhengxiang As DataTable = dSet.Tables(15)
        If pbcwhengxiang Is Nothing = False And pbcwhengxiang.Rows.Count <> 0 Then
            ReDim oBan.pbcwhengxiang(pbcwhengxiang.Rows.Count - 1)
            For i = 0 To pbcwhengxiang.Rows.Count - 1
                oBan.pbcwhengxiang(i) = New pbcwhengxiang
                oBan.pbcwhengxiang(i).weizhi = GetTxt(pbcwhengxiang.Rows(i)("IFI04"))
                oBan.pbcwhengxiang(i).num = GetNum(pbcwhengxiang.Rows(i)("IFI05"))
            Next
        End If

        ' Table 16 is the plate-change block. bmpl_zc mirrors zhchang and zhshu mirrors gunzs, so
        ' each pair carries the same value.
        Dim gaibenDT As DataTable = dSet.Tables(16)    '改本
        If gaibenDT Is Nothing = False And gaibenDT.Rows.Count <> 0 Then
            dr = gaibenDT.Rows(0)
            oBan.bchang = GetNum(dr("IFJ03"))
            oBan.zhchang = GetNum(dr("IFJ04"))
            oBan.bmpl_zc = oBan.zhchang
            oBan.zhijing = GetNum(dr("IFJ05"))
            oBan.gunzs = GetNum(dr("IFJ06"))
            oBan.zhshu = oBan.gunzs
            oBan.dizeng = GetNum(dr("IFJ07"))
            oBan.xinliao_zs = GetNum(dr("IFJ08"))
            oBan.xinliao_gbh = GetNum(dr("IFJ09"))
            If GetNum(dr("IFJ10")) = 1 Then
                oBan.xinliao_gg = True
            Else
                oBan.xinliao_gg = False
            End If
            oBan.yuangun_zs = GetNum(dr("IFJ11"))
            oBan.yuangun_xh = GetTxt(dr("IFJ12"))
            oBan.yuangun_wz = GetTxt(dr("IFJ13"))
            oBan.zidailiao_zs = GetNum(dr("IFJ14"))
            oBan.zidailiao_bs = GetTxt(dr("IFJ15"))
            oBan.zidailiao_wz = GetTxt(dr("IFJ16"))
            oBan.dutou_waijing = GetNum(dr("IFJ17"))
            oBan.dutou_neijing = GetNum(dr("IFJ18"))
            oBan.dutou_houdu = GetNum(dr("IFJ19"))
            oBan.dutou_xiedu = GetNum(dr("IFJ20"))
            oBan.jccode = GetNum(dr("IFJ21"))
            ' The jc size and flags are read only when jccode is 1; otherwise they keep their
            ' defaults.
            If oBan.jccode = 1 Then
                oBan.jcheight = GetNum(dr("IFJ22"))
                oBan.jcWidth = GetNum(dr("IFJ23"))
                ' IFJ24 sets exactly one of jcsj, jcdz or jcdy to True for the values 1, 2 or 3.
                ' Any other value sets none of them, and the other two are left unchanged rather
                ' than set to False.
                Select Case CInt(GetNum(dr("IFJ24")))
                    Case 1
                        oBan.jcsj = True
                    Case 2
                        oBan.jcdz = True
                    Case 3
                        oBan.jcdy = True
                End Select
                If GetNum(dr("IFJ25")) = 1 Then
                    oBan.jczj = True
                Else
                    oBan.jczj = False
                End If
            End If
            oBan.dongpinghengyq = GetTxt(dr("IFJ26"))
            oBan.banleibiecode = GetNum(dr("IFJ27"))
            If cul.ToLower = "zh-cn" Then
                ' The roll category text comes from sb_NormalType under BanGunType.
                oBan.banleibie = g_Data.GetOneResult("select cText from sb_NormalType where cType='BanGunType' and cCode='" & oBan.banleibiecode & "'")
            Else
                oBan.banleibie = g_Data.GetOneResult("select isnull([" & cul & "],dbo.sb_NormalType.cText) from sb_NormalType where cType='BanGunType' and cCode='" & oBan.banleibiecode & "'")
            End If

            oBan.tuzhihao = GetTxt(dr("IFJ28"))
        End If

        ' Table 17 holds the free-text requirements for each production step, read from its first
        ' row.
        Dim yaoqiuDT As DataTable = dSet.Tables(17)    '要求
        If yaoqiuDT Is Nothing = False And yaoqiuDT.Rows.Count <> 0 Then
            dr = yaoqiuDT.Rows(0)
            oBan.zuogaoyq = GetTxt(dr("IFK03"))
            oBan.diaokeyq = GetTxt(dr("IFK04"))
            oBan.dayangyq = GetTxt(dr("IFK05"))
            oBan.jijiayq = GetTxt(dr("IFK06"))
            oBan.dutongyq = GetTxt(dr("IFK07"))
            oBan.dugeyq = GetTxt(dr("IFK08"))
            oBan.fabanyq = GetTxt(dr("IFK09"))
        End If

        ' Table 18 fills qmkxDetail. Tables 24 and 20 below use the same IFM column layout for
        ' zmkxDetail and hmkxDetail, so a change to one mapping usually belongs in all three.
        Dim qmkxDT As DataTable = dSet.Tables(18)    '前眉空线
        If qmkxDT Is Nothing = False And qmkxDT.Rows.Count <> 0 Then
            ReDim oBan.qmkxDetail(qmkxDT.Rows.Count - 1)
            For i = 0 To qmkxDT.Rows.Count - 1
                oBan.qmkxDetail(i) = New mkxDetail
                oBan.qmkxDetail(i).name = GetTxt(qmkxDT.Rows(i)("IFM05"))
                oBan.qmkxDetail(i).width = GetNum(qmkxDT.Rows(i)("IFM06"))
                oBan.qmkxDetail(i).height = GetNum(qmkxDT.Rows(i)("IFM07"))
                oBan.qmkxDetail(i).posX = GetNum(qmkxDT.Rows(i)("IFM08"))
                oBan.qmkxDetail(i).posY = GetNum(qmkxDT.Rows(i)("IFM09"))
                oBan.qmkxDetail(i).markP = GetNum(qmkxDT.Rows(i)("IFM10"))
                ' markP decides which offsets are read: 1 reads only juyou (IFM12), 2 reads both
                ' juzuo (IFM11) and juyou, and any other value reads only juzuo.
                If oBan.qmkxDetail(i).markP = 1 Then
                    oBan.qmkxDetail(i).juyou = GetNum(qmkxDT.Rows(i)("IFM12"))
                ElseIf oBan.qmkxDetail(i).markP = 2 Then
                    oBan.qmkxDetail(i).juzuo = GetNum(qmkxDT.Rows(i)("IFM11"))
                    oBan.qmkxDetail(i).juyou = GetNum(qmkxDT.Rows(i)("IFM12"))
                Else
                    oBan.qmkxDetail(i).juzuo = GetNum(qmkxDT.Rows(i)("IFM11"))
                End If
                oBan.qmkxDetail(i).Type = GetTxt(qmkxDT.Rows(i)("IFM13"))
                oBan.qmkxDetail(i).bsposX = GetNum(qmkxDT.Rows(i)("IFM14"))
                oBan.qmkxDetail(i).bsposY = GetNum(qmkxDT.Rows(i)("IFM15"))
                oBan.qmkxDetail(i).bstext = GetTxt(qmkxDT.Rows(i)("IFM16"))
                oBan.qmkxDetail(i).SeBiao = GetNum(qmkxDT.Rows(i)("IFM17"))
                oBan.qmkxDetail(i).MarkType = GetNum(qmkxDT.Rows(i)("IFM18"))
                oBan.qmkxDetail(i).index = GetNum(qmkxDT.Rows(i)("IFM19"))
                oBan.qmkxDetail(i).SeBiaoX = GetNum(qmkxDT.Rows(i)("IFM20"))
                oBan.qmkxDetail(i).SeBiaoY = GetNum(qmkxDT.Rows(i)("IFM21"))
                oBan.qmkxDetail(i).bstextZ = GetNum(qmkxDT.Rows(i)("IFM22"))
                oBan.qmkxDetail(i).bstextB = GetNum(qmkxDT.Rows(i)("IFM23"))
                oBan.qmkxDetail(i).bstextJ = GetNum(qmkxDT.Rows(i)("IFM24"))
                oBan.qmkxDetail(i).bstextN = GetTxt(qmkxDT.Rows(i)("IFM25"))
                oBan.qmkxDetail(i).bsZiTi = GetTxt(qmkxDT.Rows(i)("IFM26"))
                oBan.qmkxDetail(i).bsZiHao = GetTxt(qmkxDT.Rows(i)("IFM27"))
                oBan.qmkxDetail(i).bsColorCode = GetTxt(qmkxDT.Rows(i)("IFM28"))
                oBan.qmkxDetail(i).bsChD = GetNum(qmkxDT.Rows(i)("IFM29"))
                oBan.qmkxDetail(i).SZshizi = GetNum(qmkxDT.Rows(i)("IFM30"))
                oBan.qmkxDetail(i).SZwidth = GetNum(qmkxDT.Rows(i)("IFM31"))
                oBan.qmkxDetail(i).SZheight = GetNum(qmkxDT.Rows(i)("IFM32"))
                oBan.qmkxDetail(i).SZheng = GetNum(qmkxDT.Rows(i)("IFM33"))
                oBan.qmkxDetail(i).SZzong = GetNum(qmkxDT.Rows(i)("IFM34"))
                oBan.qmkxDetail(i).SZColorCode = GetTxt(qmkxDT.Rows(i)("IFM35"))
                oBan.qmkxDetail(i).SZJuZhong = GetNum(qmkxDT.Rows(i)("IFM36"))
                oBan.qmkxDetail(i).SZJuZuo = GetNum(qmkxDT.Rows(i)("IFM37"))
                oBan.qmkxDetail(i).SZPositionY = GetNum(qmkxDT.Rows(i)("IFM38"))
            Next
        End If

        ' The left blank-line block comes from table 24, which is out of sequence with the
        ' neighbouring tables.
        Dim zmkxDT As DataTable = dSet.Tables(24)    '左眉空线
        If zmkxDT Is Nothing = False And zmkxDT.Rows.Count <> 0 Then
            ReDim oBan.zmkxDetail(zmkxDT.Rows.Count - 1)
            For i = 0 To zmkxDT.Rows.Count - 1
                oBan.zmkxDetail(i) = New mkxDetail
                oBan.zmkxDetail(i).name = GetTxt(zmkxDT.Rows(i)("IFM05"))
                oBan.zmkxDetail(i).width = GetNum(zmkxDT.Rows(i)("IFM06"))
                oBan.zmkxDetail(i).height = GetNum(zmkxDT.Rows(i)("IFM07"))
                oBan.zmkxDetail(i).posX = GetNum(zmkxDT.Rows(i)("IFM08"))
                oBan.zmkxDetail(i).posY = GetNum(zmkxDT.Rows(i)("IFM09"))
                oBan.zmkxDetail(i).markP = GetNum(zmkxDT.Rows(i)("IFM10"))
                ' The same markP rule as for qmkxDetail chooses between IFM11 and IFM12.
                If oBan.zmkxDetail(i).markP = 1 Then
                    oBan.zmkxDetail(i).juyou = GetNum(zmkxDT.Rows(i)("IFM12"))
                ElseIf oBan.zmkxDetail(i).markP = 2 Then
                    oBan.zmkxDetail(i).juzuo = GetNum(zmkxDT.Rows(i)("IFM11"))
                    oBan.zmkxDetail(i).juyou = GetNum(zmkxDT.Rows(i)("IFM12"))
                Else
                    oBan.zmkxDetail(i).juzuo = GetNum(zmkxDT.Rows(i)("IFM11"))
                End If
                oBan.zmkxDetail(i).Type = GetTxt(zmkxDT.Rows(i)("IFM13"))
                oBan.zmkxDetail(i).bsposX = GetNum(zmkxDT.Rows(i)("IFM14"))
                oBan.zmkxDetail(i).bsposY = GetNum(zmkxDT.Rows(i)("IFM15"))
                oBan.zmkxDetail(i).bstext = GetTxt(zmkxDT.Rows(i)("IFM16"))
                oBan.zmkxDetail(i).SeBiao = GetNum(zmkxDT.Rows(i)("IFM17"))
                oBan.zmkxDetail(i).MarkType = GetNum(zmkxDT.Rows(i)("IFM18"))
                oBan.zmkxDetail(i).index = GetNum(zmkxDT.Rows(i)("IFM19"))
                oBan.zmkxDetail(i).SeBiaoX = GetNum(zmkxDT.Rows(i)("IFM20"))
                oBan.zmkxDetail(i).SeBiaoY = GetNum(zmkxDT.Rows(i)("IFM21"))
                oBan.zmkxDetail(i).bstextZ = GetNum(zmkxDT.Rows(i)("IFM22"))
                oBan.zmkxDetail(i).bstextB = GetNum(zmkxDT.Rows(i)("IFM23"))
                oBan.zmkxDetail(i).bstextJ = GetNum(zmkxDT.Rows(i)("IFM24"))
                oBan.zmkxDetail(i).bstextN = GetTxt(zmkxDT.Rows(i)("IFM25"))
                oBan.zmkxDetail(i).bsZiTi = GetTxt(zmkxDT.Rows(i)("IFM26"))
                oBan.zmkxDetail(i).bsZiHao = GetTxt(zmkxDT.Rows(i)("IFM27"))
                oBan.zmkxDetail(i).bsColorCode = GetTxt(zmkxDT.Rows(i)("IFM28"))
                oBan.zmkxDetail(i).bsChD = GetNum(zmkxDT.Rows(i)("IFM29"))
                oBan.zmkxDetail(i).SZshizi = GetNum(zmkxDT.Rows(i)("IFM30"))
                oBan.zmkxDetail(i).SZwidth = GetNum(zmkxDT.Rows(i)("IFM31"))
                oBan.zmkxDetail(i).SZheight = GetNum(zmkxDT.Rows(i)("IFM32"))
                oBan.zmkxDetail(i).SZheng = GetNum(zmkxDT.Rows(i)("IFM33"))
                oBan.zmkxDetail(i).SZzong = GetNum(zmkxDT.Rows(i)("IFM34"))
                oBan.zmkxDetail(i).SZColorCode = GetTxt(zmkxDT.Rows(i)("IFM35"))
                oBan.zmkxDetail(i).SZJuZhong = GetNum(zmkxDT.Rows(i)("IFM36"))
                oBan.zmkxDetail(i).SZJuZuo = GetNum(zmkxDT.Rows(i)("IFM37"))
                oBan.zmkxDetail(i).SZPositionY = GetNum(zmkxDT.Rows(i)("IFM38"))
            Next
        End If


        ' The rear blank-line block comes from table 20, with the same column mapping as tables 18
        ' and 24.
        Dim hmkxDT As DataTable = dSet.Tables(20)    '后末空线
        If hmkxDT Is Nothing = False And hmkxDT.Rows.Count <> 0 Then
            ReDim oBan.hmkxDetail(hmkxDT.Rows.Count - 1)
            For i = 0 To hmkxDT.Rows.Count - 1
                oBan.hmkxDetail(i) = New mkxDetail
                oBan.hmkxDetail(i).name = GetTxt(hmkxDT.Rows(i)("IFM05"))
                oBan.hmkxDetail(i).width = GetNum(hmkxDT.Rows(i)("IFM06"))
                oBan.hmkxDetail(i).height = GetNum(hmkxDT.Rows(i)("IFM07"))
                oBan.hmkxDetail(i).posX = GetNum(hmkxDT.Rows(i)("IFM08"))
                oBan.hmkxDetail(i).posY = GetNum(hmkxDT.Rows(i)("IFM09"))
                oBan.hmkxDetail(i).markP = GetNum(hmkxDT.Rows(i)("IFM10"))
                ' The same markP rule applies here: 1 reads only IFM12, 2 reads both, and any
                ' other value reads only IFM11.
                If oBan.hmkxDetail(i).markP = 1 Then
                    oBan.hmkxDetail(i).juyou = GetNum(hmkxDT.Rows(i)("IFM12"))
                ElseIf oBan.hmkxDetail(i).markP = 2 Then
                    oBan.hmkxDetail(i).juzuo = GetNum(hmkxDT.Rows(i)("IFM11"))
                    oBan.hmkxDetail(i).juyou = GetNum(hmkxDT.Rows(i)("IFM12"))
                Else
                    oBan.hmkxDetail(i).juzuo = GetNum(hmkxDT.Rows(i)("IFM11"))
                End If
                oBan.hmkxDetail(i).Type = GetTxt(hmkxDT.Rows(i)("IFM13"))
                oBan.hmkxDetail(i).bsposX = GetNum(hmkxDT.Rows(i)("IFM14"))
                oBan.hmkxDetail(i).bsposY = GetNum(hmkxDT.Rows(i)("IFM15"))
                oBan.hmkxDetail(i).bstext = GetTxt(hmkxDT.Rows(i)("IFM16"))
                oBan.hmkxDetail(i).SeBiao = GetNum(hmkxDT.Rows(i)("IFM17"))
                oBan.hmkxDetail(i).MarkType = GetNum(hmkxDT.Rows(i)("IFM18"))
                oBan.hmkxDetail(i).index = GetNum(hmkxDT.Rows(i)("IFM19"))
                oBan.hmkxDetail(i).SeBiaoX = GetNum(hmkxDT.Rows(i)("IFM20"))
                oBan.hmkxDetail(i).SeBiaoY = GetNum(hmkxDT.Rows(i)("IFM21"))
                oBan.hmkxDetail(i).bstextZ = GetNum(hmkxDT.Rows(i)("IFM22"))
                oBan.hmkxDetail(i).bstextB = GetNum(hmkxDT.Rows(i)("IFM23"))
                oBan.hmkxDetail(i).bstextJ = GetNum(hmkxDT.Rows(i)("IFM24"))
                oBan.hmkxDetail(i).bstextN = GetTxt(hmkxDT.Rows(i)("IFM25"))
                oBan.hmkxDetail(i).bsZiTi = GetTxt(hmkxDT.Rows(i)("IFM26"))
                oBan.hmkxDetail(i).bsZiHao = GetTxt(hmkxDT.Rows(i)("IFM27"))
                oBan.hmkxDetail(i).bsColorCode = GetTxt(hmkxDT.Rows(i)("IFM28"))
                oBan.hmkxDetail(i).bsChD = GetNum(hmkxDT.Rows(i)("IFM29"))
                oBan.hmkxDetail(i).SZshizi = GetNum(hmkxDT.Rows(i)("IFM30"))
                oBan.hmkxDetail(i).SZwidth = GetNum(hmkxDT.Rows(i)("IFM31"))
                oBan.hmkxDetail(i).SZheight = GetNum(hmkxDT.Rows(i)("IFM32"))
                oBan.hmkxDetail(i).SZheng = GetNum(hmkxDT.Rows(i)("IFM33"))
                oBan.hmkxDetail(i).SZzong = GetNum(hmkxDT.Rows(i)("IFM34"))
                oBan.hmkxDetail(i).SZColorCode = GetTxt(hmkxDT.Rows(i)("IFM35"))
                oBan.hmkxDetail(i).SZJuZhong = GetNum(hmkxDT.Rows(i)("IFM36"))
                oBan.hmkxDetail(i).SZJuZuo = GetNum(hmkxDT.Rows(i)("IFM37"))
                oBan.hmkxDetail(i).SZPositionY = GetNum(hmkxDT.Rows(i)("IFM38"))
            Next
        End If

        ' Table 19 fills jcxDetail using its own IFR layout rather than the IFM layout.
        Dim jcxDT As DataTable = dSet.Tables(19)     '中间空线
        If jcxDT Is Nothing = False And jcxDT.Rows.Count <> 0 Then
            ReDim oBan.jcxDetail(jcxDT.Rows.Count - 1)
            For i = 0 To jcxDT.Rows.Count - 1
                oBan.jcxDetail(i) = New jcxDetail
                oBan.jcxDetail(i).name = GetTxt(jcxDT.Rows(i)("IFR04"))
                oBan.jcxDetail(i).width = GetNum(jcxDT.Rows(i)("IFR05"))
                oBan.jcxDetail(i).posX = GetNum(jcxDT.Rows(i)("IFR06"))
                oBan.jcxDetail(i).posY = GetNum(jcxDT.Rows(i)("IFR07"))
                oBan.jcxDetail(i).markP = GetNum(jcxDT.Rows(i)("IFR08"))
                ' markP follows the same three-way rule, using IFR10 for juyou and IFR09 for
                ' juzuo.
                If oBan.jcxDetail(i).markP = 1 Then
                    oBan.jcxDetail(i).juyou = GetNum(jcxDT.Rows(i)("IFR10"))
                ElseIf oBan.jcxDetail(i).markP = 2 Then
                    oBan.jcxDetail(i).juzuo = GetNum(jcxDT.Rows(i)("IFR09"))
                    oBan.jcxDetail(i).juyou = GetNum(jcxDT.Rows(i)("IFR10"))
                Else
                    oBan.jcxDetail(i).juzuo = GetNum(jcxDT.Rows(i)("IFR09"))
                End If
                oBan.jcxDetail(i).color = GetTxt(jcxDT.Rows(i)("IFR11"))
                oBan.jcxDetail(i).bsposX = GetNum(jcxDT.Rows(i)("IFR12"))
                oBan.jcxDetail(i).bsposY = GetNum(jcxDT.Rows(i)("IFR13"))
                oBan.jcxDetail(i).index = GetNum(jcxDT.Rows(i)("IFR14"))
                oBan.jcxDetail(i).bstextSZ = GetNum(jcxDT.Rows(i)("IFR15"))
                oBan.jcxDetail(i).bstextWidth = GetNum(jcxDT.Rows(i)("IFR16"))
                oBan.jcxDetail(i).bstextHeight = GetNum(jcxDT.Rows(i)("IFR17"))
                oBan.jcxDetail(i).bstextHeng = GetNum(jcxDT.Rows(i)("IFR18"))
                oBan.jcxDetail(i).bstextZong = GetNum(jcxDT.Rows(i)("IFR19"))
                oBan.jcxDetail(i).bstextLeft = GetNum(jcxDT.Rows(i)("IFR20"))
                oBan.jcxDetail(i).bstextTop = GetNum(jcxDT.Rows(i)("IFR21"))
                oBan.jcxDetail(i).bstextRight = GetNum(jcxDT.Rows(i)("IFR22"))
                oBan.jcxDetail(i).bstextBottom = GetNum(jcxDT.Rows(i)("IFR23"))
                oBan.jcxDetail(i).wangc = GetNum(jcxDT.Rows(i)("IFR24"))
                oBan.jcxDetail(i).JCXType = GetNum(jcxDT.Rows(i)("IFR25"))
                oBan.jcxDetail(i).bstextColor = GetTxt(jcxDT.Rows(i)("IFR26"))
                ' tuobai is True only when IFR27 is the number 1.
                If GetNum(jcxDT.Rows(i)("IFR27")) = 1 Then
                    oBan.jcxDetail(i).tuobai = True
                Else
                    oBan.jcxDetail(i).tuobai = False
                End If
            Next
        End If
        ' Table 21 holds delivery data. The dates are kept as text, and the delivery method text
        ' comes from JiaoHuoType.
        Dim jiaohuoDT As DataTable = dSet.Tables(21)     '交货
        If jiaohuoDT Is Nothing = False And jiaohuoDT.Rows.Count <> 0 Then
            dr = jiaohuoDT.Rows(0)
            oBan.djTime = GetTxt(dr("IFO03"))
            oBan.jgrqi = GetTxt(dr("IFO08"))
            oBan.yfrqi = GetTxt(dr("IFO09"))
            oBan.jiaohuofscode = GetNum(dr("IFO12"))
            If cul.ToLower = "zh-cn" Then
                oBan.jiaohuofs = g_Data.GetOneResult("select cText from sb_NormalType where cType='JiaoHuoType' and cCode='" & oBan.jiaohuofscode & "'")
            Else
                oBan.jiaohuofs = g_Data.GetOneResult("select isnull([" & cul & "],dbo.sb_NormalType.cText) from sb_NormalType where cType='JiaoHuoType' and cCode='" & oBan.jiaohuofscode & "'")
            End If

        End If

        ' Table 22 gives one dy entry per row with unit counts, position, size and breed fields.
        Dim dyDT As DataTable = dSet.Tables(22)    '定勇
        If dyDT Is Nothing = False And dyDT.Rows.Count <> 0 Then
            ReDim oBan.dy(dyDT.Rows.Count - 1)
            For i = 0 To dyDT.Rows.Count - 1
                oBan.dy(i) = New dy
                oBan.dy(i).unitX = GetNum(dyDT.Rows(i)("IFL04"))
                oBan.dy(i).unitY = GetNum(dyDT.Rows(i)("IFL05"))
                oBan.dy(i).arrow = GetNum(dyDT.Rows(i)("IFL06"))
                oBan.dy(i).zb = GetNum(dyDT.Rows(i)("IFL07"))
                oBan.dy(i).breedId = GetNum(dyDT.Rows(i)("IFL08"))
                oBan.dy(i).breedName = GetTxt(dyDT.Rows(i)("IFL09"))
                oBan.dy(i).breedFold = GetNum(dyDT.Rows(i)("IFL10"))
                oBan.dy(i).left = GetNum(dyDT.Rows(i)("IFL11"))
                oBan.dy(i).top = GetNum(dyDT.Rows(i)("IFL12"))
                oBan.dy(i).width = GetNum(dyDT.Rows(i)("IFL13"))
                oBan.dy(i).height = GetNum(dyDT.Rows(i)("IFL14"))
                oBan.dy(i).id = GetTxt(dyDT.Rows(i)("IFL15"))
                oBan.dy(i).Mirror = GetNum(dyDT.Rows(i)("IFL16"))
                oBan.dy(i).standard = GetNum(dyDT.Rows(i)("IFL17"))
            Next
        End If

        ' Table 25 switches on tsdy: when it has any rows, tsdy becomes 1 and the position and
        ' size come from its first row. Otherwise tsdy keeps its default.
        Dim tsdy As DataTable = dSet.Tables(25)
        If tsdy Is Nothing = False And tsdy.Rows.Count <> 0 Then
            oBan.tsdy = 1
            oBan.tsdy_x = GetNum(tsdy.Rows(0)("IFL04"))
            oBan.tsdy_y = GetNum(tsdy.Rows(0)("IFL05"))
            oBan.tsdy_w = GetNum(tsdy.Rows(0)("IFL13"))
            oBan.tsdy_h = GetNum(tsdy.Rows(0)("IFL14"))
        End If
        ' This query runs whether or not table 0 had rows. It uses oBan.banhao as read from table
        ' 0, not the banhao parameter.
        oBan.shejiName = g_Data.GetOneResult("select SheJi001 from PRD_SheJi where SheJi004='" & Replace(oBan.banhao, "'", "''") & "'")

        ' The object is returned without further checks; callers see defaults for every section
        ' whose table had no rows.
        Return oBan
    End Function
End Class
