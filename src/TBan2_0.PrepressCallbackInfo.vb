Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports Invoice.DB
Imports System.Data
Imports TELLEVAN.DataBase

Partial Public Class TBan2_0
#Region "点击印前回传，获得实体信息"
    ''' <summary>
    ''' Gathers every option list that the prepress callback form needs for one plate number and
    ''' packs each list into a string field of a new BanBase. Most lists are serialized as items
    ''' joined by "|", with the fields inside an item joined by ",". A query that returns no rows
    ''' leaves its field unassigned. Lookups of the plate's own attributes come first, because the
    ''' later queries filter on those values.
    ''' </summary>
    Public Shared Function GetBanBase(ByVal banhao As String, cul As String, wu As String) As BanBase
        Dim ban As New BanBase
        ' banhao is stored on the entity before it is escaped, so the returned object keeps the
        ' number exactly as passed in.
        ban.banhao = banhao
        ' Doubling single quotes lets banhao sit inside the SQL string literals below.
        banhao = Replace(banhao, "'", "''")
        ' cul is used as a bracketed column name, not as a literal, so only "]" is doubled here.
        ' The non-zh-cn queries read the column named by cul and fall back to the base text column
        ' when it is null. The column must exist in every table that is queried that way.
        cul = Replace(cul, "]", "]]")
        ' wu becomes the text of the empty "none" entry in the mark-line and drawing lists, so it
        ' is escaped as a literal.
        wu = Replace(wu, "'", "''")
        Dim proNo As String
        Dim banleiCode As String
        Dim sql As String = ""
        Dim dt As New DataTable

        ' Each attribute is read by its own query against PRDIFA keyed on the plate number. A
        ' number with no row gives an empty string, and the later filters then match only rows
        ' whose column equals ''. Every result is escaped again because it is concatenated into
        ' later SQL.
        proNo = ModCommonVariable.g_Data.GetOneResult("select IFA07 from PRDIFA where IFA02='" & banhao & "'") '产品编码
        proNo = Replace(proNo, "'", "''")
        ' banleiCode is the plate category. It narrows the color, backing and bag lists to their
        ' most specific tier.
        banleiCode = ModCommonVariable.g_Data.GetOneResult("select IFA09 from PRDIFA where IFA02='" & banhao & "'") '版辊类别
        banleiCode = Replace(banleiCode, "'", "''")
        Dim yblx As String '印版类型
        ' yblx is the plate type. It filters the backing-material list together with the fixed
        ' value '2'.
        yblx = ModCommonVariable.g_Data.GetOneResult("select IFA36 from PRDIFA where IFA02='" & banhao & "'")
        yblx = Replace(yblx, "'", "''")
        Dim zdlx As String
        Dim customerId As String
        Dim kf As String
        Dim proType As String '产品类型
        ' zdlx is the plate's current bag type. It is used only to look up its ZDT05 value near
        ' the end.
        zdlx = ModCommonVariable.g_Data.GetOneResult("select IFA19 from PRDIFA where IFA02='" & banhao & "'")
        zdlx = Replace(zdlx, "'", "''")
        ' The customer comes from PRDIFB rather than PRDIFA. Its id filters the customer-specific
        ' mark lines and drawings.
        customerId = ModCommonVariable.g_Data.GetOneResult("select IFB03 from PRDIFB where IFB02='" & banhao & "'")
        customerId = Replace(customerId, "'", "''")
        ' kf is the customer's company name, not its id. The design-process filter further down
        ' compares SheJi007 against this name.
        kf = ModCommonVariable.g_Data.GetOneResult("select cCompName from sb_Company where sysCompID='" & customerId & "'")
        kf = Replace(kf, "'", "''")
        ' proType limits the design-process list, unless it is empty or "0".
        proType = ModCommonVariable.g_Data.GetOneResult("select IFA24 from PRDIFA where IFA02='" & banhao & "'")
        proType = Replace(proType, "'", "''")

        '帮助信息
        If cul.ToLower() = "zh-cn" Then
            sql = "select HEL02,HEL03,HEL04 from sb_Help"
        Else
            ' Help text falls back to HEL03 when the culture column is null, so untranslated
            ' entries still show text.
            sql = "select HEL02,isnull([" & cul & "],HEL03) as HEL03,HEL04 from sb_Help"
        End If

        dt = g_Data.GetDataTable(sql)
        ' Help entries are joined with "~~~~~" instead of "|", because "|" already separates the
        ' three fields of each entry. For example, rows (a,b,c) and (d,e,f) give
        ' "a|b|c~~~~~d|e|f".
        If dt IsNot Nothing And dt.Rows.Count > 0 Then
            Dim help As String = ""

            For i As Integer = 0 To dt.Rows.Count - 1
                If help = "" Then
                    help = dt.Rows(i)("HEL02").ToString() & "|" & dt.Rows(i)("HEL03").ToString() & "|" & dt.Rows(i)("HEL04").ToString()
                Else

                    help = help & "~~~~~" & dt.Rows(i)("HEL02").ToString() & "|" & dt.Rows(i)("HEL03").ToString() & "|" & dt.Rows(i)("HEL04").ToString()
                End If
            Next
            ban.help = help
        End If

        '版辊类别
        If cul.ToLower() = "zh-cn" Then
            ' Only rules for the plate's product kind that are not hidden are listed (是否隐藏 null or
            ' not 1). Each label is the category name plus "_" plus the first character, and each
            ' item becomes "code,name_prefix".
            sql = "select [类别编号] as 版辊编号,B.[类别名称] + '_'+ A.[首字符] as [版辊类别] from [生产_版号规则] A LEFT JOIN [生产_品种版类] B ON A.[版辊类别]=B.[类别编号] where A.[产品品种]='" & proNo & "' and (A.[是否隐藏] is null or A.[是否隐藏]<>1)"
        Else
            sql = "select [类别编号] as 版辊编号,isnull(B.[" & cul & "],B.[类别名称]) + '_'+ A.[首字符] as [版辊类别] from [生产_版号规则] A LEFT JOIN [生产_品种版类] B ON A.[版辊类别]=B.[类别编号] where A.[产品品种]='" & proNo & "' and (A.[是否隐藏] is null or A.[是否隐藏]<>1)"
        End If

        dt = g_Data.GetDataTable(sql)

        If dt IsNot Nothing And dt.Rows.Count > 0 Then
            Dim bglb As String = ""

            For i As Integer = 0 To dt.Rows.Count - 1
                If bglb = "" Then
                    bglb = dt.Rows(i)("版辊编号").ToString() & "," & dt.Rows(i)("版辊类别").ToString()
                Else
                    bglb = bglb & "|" & dt.Rows(i)("版辊编号").ToString() & "," & dt.Rows(i)("版辊类别").ToString()
                End If
            Next
            ban.bglb = bglb
        End If


        '印数颜色
        If cul.ToLower() = "zh-cn" Then
            ' The three UNION ALL parts take colors set for this product and category, then colors
            ' for the product with no category, then colors with neither. The final ORDER BY COL05
            ' sorts the combined set, so the tiers are interleaved by COL05 rather than kept in
            ' tier order. The same color can appear more than once.
            sql = "select COL01,COL04,COL05 from sb_Color where COL02='" & proNo & "' and COL03='" & banleiCode & "' union all " & _
               "select COL01,COL04,COL05 from sb_Color where COL02='" & proNo & "' and  isnull(COL03,'')='' union all " & _
                "select COL01,COL04,COL05 from sb_Color where isnull(COL02,'')='' and isnull(COL03,'')='' order by COL05"
        Else
            sql = "select COL01,isnull([" & cul & "],COL04) as COL04,COL05 from sb_Color where COL02='" & proNo & "' and COL03='" & banleiCode & "' union all " & _
                "select COL01,isnull([" & cul & "],COL04) as COL04,COL05 from sb_Color where COL02='" & proNo & "' and  isnull(COL03,'')='' union all " & _
                "select COL01,isnull([" & cul & "],COL04) as COL04,COL05 from sb_Color where isnull(COL02,'')='' and isnull(COL03,'')='' order by COL05"
        End If

        dt = g_Data.GetDataTable(sql)

        ' Each print color becomes "COL01,COL04". COL04 holds the localized name in the non-zh-cn
        ' branch.
        If dt IsNot Nothing And dt.Rows.Count > 0 Then
            Dim yssl As String = ""

            For i As Integer = 0 To dt.Rows.Count - 1
                If yssl = "" Then
                    yssl = dt.Rows(i)("COL01").ToString() & "," & dt.Rows(i)("COL04").ToString()
                Else
                    yssl = yssl & "|" & dt.Rows(i)("COL01").ToString() & "," & dt.Rows(i)("COL04").ToString()
                End If
            Next
            ban.ysys = yssl
        End If

        '美术印数颜色
        sql = "SELECT COL01,COL05 FROM [sb_Color] where COL06=1 and isnull(COL02,'')='' and isnull(COL03,'')=''" & _
            " union all " & _
              "select COL01,COL05 FROM [sb_Color] where COL06=1 and COL02='" & proNo & "' and isnull(COL03,'')=''" & _
              " union all " & _
              "select COL01,COL05 FROM [sb_Color] where COL06=1 and COL02='" & proNo & "' and COL03='" & banleiCode & "'" & _
              " order by COL05"

        ' The art color list keeps only rows flagged COL06=1, with the same three tiers. It stores
        ' bare codes joined by "," with no names.
        dt = g_Data.GetDataTable(sql)

        If dt IsNot Nothing And dt.Rows.Count > 0 Then
            Dim yssl As String = ""

            For i As Integer = 0 To dt.Rows.Count - 1
                If yssl = "" Then
                    yssl = dt.Rows(i)("COL01").ToString()
                Else
                    yssl = yssl & "," & dt.Rows(i)("COL01").ToString()
                End If
            Next
            ban.MRysys = yssl
        End If

        '打孔规源
        dt = GetNormalType("DDTech", cul)

        If dt IsNot Nothing And dt.Rows.Count > 0 Then
            Dim dkgy As String = ""

            For i As Integer = 0 To dt.Rows.Count - 1
                If dkgy = "" Then
                    dkgy = dt.Rows(i)("cCode").ToString() & "," & dt.Rows(i)("cText").ToString()
                Else
                    dkgy = dkgy & "|" & dt.Rows(i)("cCode").ToString() & "," & dt.Rows(i)("cText").ToString()
                End If
            Next
            ban.dkgy = dkgy
        End If

        '印刷方式
        dt = GetNormalType("YinShuaModeZFWeb", cul)

        If dt IsNot Nothing And dt.Rows.Count > 0 Then
            Dim ysfs As String = ""

            For i As Integer = 0 To dt.Rows.Count - 1
                If ysfs = "" Then
                    ysfs = dt.Rows(i)("cCode").ToString() & "," & dt.Rows(i)("cText").ToString()
                Else
                    ysfs = ysfs & "|" & dt.Rows(i)("cCode").ToString() & "," & dt.Rows(i)("cText").ToString()
                End If
            Next
            ban.ysfs = ysfs
        End If

        '衬印物
        If cul.ToLower() = "zh-cn" Then

            ' Backing materials use the same three tiers, but each tier also requires CYW05 to
            ' equal the plate type or '2'. CYW80 is turned into '' when null, so each item always
            ' has four fields: code,name,CYW05,CYW80.
            sql = "select CYW01,CYW04,CYW05,isnull(CYW80,'') as CYW80,CYW06  from sb_ChengYinWu where CYW02='" & proNo & "' and CYW03='" & banleiCode & "' and (CYW05='" & yblx & "' or CYW05='2')" & _
                  " union all " & _
                  "select CYW01,CYW04,CYW05,isnull(CYW80,'') as CYW80,CYW06  from sb_ChengYinWu where CYW02='" & proNo & "' and isnull(CYW03,'')='' and (CYW05='" & yblx & "' or CYW05='2') " & _
                  " union all " & _
                  "select  CYW01,CYW04,CYW05,isnull(CYW80,'')  as CYW80,CYW06 from sb_ChengYinWu where isnull(CYW02,'')='' and isnull(CYW03,'')='' and (CYW05='" & yblx & "' or CYW05='2') " & _
                  " order by CYW06"

        Else
            sql = "select CYW01,isnull([" & cul & "],CYW04) as CYW04,CYW05,isnull(CYW80,'') as CYW80,CYW06  from sb_ChengYinWu where CYW02='" & proNo & "' and CYW03='" & banleiCode & "' and (CYW05='" & yblx & "' or CYW05='2')" & _
                  " union all " & _
                  "select CYW01,isnull([" & cul & "],CYW04) as CYW04,CYW05,isnull(CYW80,'') as CYW80,CYW06  from sb_ChengYinWu where CYW02='" & proNo & "' and isnull(CYW03,'')='' and (CYW05='" & yblx & "' or CYW05='2') " & _
                  " union all " & _
                  "select  CYW01,isnull([" & cul & "],CYW04) as CYW04,CYW05,isnull(CYW80,'')  as CYW80,CYW06 from sb_ChengYinWu where isnull(CYW02,'')='' and isnull(CYW03,'')='' and (CYW05='" & yblx & "' or CYW05='2') " & _
                  " order by CYW06"

        End If

        dt = g_Data.GetDataTable(sql)
        If dt IsNot Nothing And dt.Rows.Count > 0 Then
            Dim cyw As String = ""

            For i As Integer = 0 To dt.Rows.Count - 1
                If cyw = "" Then
                    cyw = dt.Rows(i)("CYW01").ToString() & "," & dt.Rows(i)("CYW04").ToString() & "," & dt.Rows(i)("CYW05").ToString() & "," & dt.Rows(i)("CYW80").ToString()
                Else
                    cyw = cyw & "|" & dt.Rows(i)("CYW01").ToString() & "," & dt.Rows(i)("CYW04").ToString() & "," & dt.Rows(i)("CYW05").ToString() & "," & dt.Rows(i)("CYW80").ToString()
                End If
            Next
            ban.cyw = cyw
        End If

        '制袋种类
        If cul.ToLower() = "zh-cn" Then
            ' Bag types follow the same three-tier pattern, ordered by ZDT06, and are stored as
            ' "ZDT01,ZDT04".
            sql = "select ZDT01,ZDT04,ZDT06 from sb_ZhiDai where ZDT02='" & proNo & "' and ZDT03='" & banleiCode & "' union all " & _
                  "select ZDT01,ZDT04,ZDT06 from sb_ZhiDai where ZDT02='" & proNo & "' and isnull(ZDT03,'')=''  union all " & _
                  "select ZDT01,ZDT04,ZDT06 from sb_ZhiDai where isnull(ZDT02,'')='' and isnull(ZDT03,'')='' order by ZDT06"
        Else
            sql = "select ZDT01,isnull([" & cul & "],ZDT04) as ZDT04,ZDT06 from sb_ZhiDai where ZDT02='" & proNo & "' and ZDT03='" & banleiCode & "' union all " & _
               "select ZDT01,isnull([" & cul & "],ZDT04) as ZDT04,ZDT06 from sb_ZhiDai where ZDT02='" & proNo & "' and isnull(ZDT03,'')=''  union all " & _
               "select ZDT01,isnull([" & cul & "],ZDT04) as ZDT04,ZDT06 from sb_ZhiDai where isnull(ZDT02,'')='' and isnull(ZDT03,'')='' order by ZDT06"
        End If
        dt = g_Data.GetDataTable(sql)
        If dt IsNot Nothing And dt.Rows.Count > 0 Then
            Dim zdlx1 As String = ""

            For i As Integer = 0 To dt.Rows.Count - 1
                If zdlx1 = "" Then
                    zdlx1 = dt.Rows(i)("ZDT01").ToString() & "," & dt.Rows(i)("ZDT04").ToString()
                Else
                    zdlx1 = zdlx1 & "|" & dt.Rows(i)("ZDT01").ToString() & "," & dt.Rows(i)("ZDT04").ToString()
                End If
            Next
            ban.zdlx = zdlx1
        End If

        ' This reads the ZDT05 value of the plate's current bag type only. It is kept apart from
        ' the full bag list.
        sql = "select ZDT05 from sb_ZhiDai where ZDT01='" & zdlx & "'"
        ban.zdlxFile = ModCommonVariable.g_Data.GetOneResult(sql)

        '制袋上机员
        sql = "select '' as [员工编号],'' as [员工姓名] union all select [sysPerID] as [员工编号],[cFeature3] as [员工姓名] from [sb_Person2_0] where [cFeature28] in ('0','1') and [cFeature30] in (select 工序编号 from FunDo_fn_GetChildDeps_ByNum('008',1))"
        dt = g_Data.GetDataTable(sql)

        If dt IsNot Nothing And dt.Rows.Count > 0 Then
            Dim sjr As String = ""

            For i As Integer = 0 To dt.Rows.Count - 1
                If sjr = "" Then
                    sjr = dt.Rows(i)("员工编号").ToString() & "," & dt.Rows(i)("员工姓名").ToString()
                Else
                    sjr = sjr & "|" & dt.Rows(i)("员工编号").ToString() & "," & dt.Rows(i)("员工姓名").ToString()
                End If

            Next
            ban.sjr = sjr
        End If

        '文件格式
        dt = GetNormalType("FileFormat", cul)

        If dt IsNot Nothing And dt.Rows.Count > 0 Then
            Dim wjgs As String = ""

            For i As Integer = 0 To dt.Rows.Count - 1
                If wjgs = "" Then
                    wjgs = dt.Rows(i)("cCode").ToString() & "," & dt.Rows(i)("cText").ToString()
                Else
                    wjgs = wjgs & "|" & dt.Rows(i)("cCode").ToString() & "," & dt.Rows(i)("cText").ToString()
                End If
            Next
            ban.wjgs = wjgs
        End If

        '前面密控线
        If cul.ToLower() = "zh-cn" Then
            ' Front mark lines are the rows with MKX04=0. The union starts with a placeholder row
            ' (id 0, "无"), then shared lines (MKX08=1) whose code is MKX03, then this customer's
            ' own lines (MKX08=0) whose code is '0'. 长度 is the byte length of the MKX07 image.
            sql = "select 0 as id,'0' as 编号,'无' as 名称,null as 图片,0 as 长度 union all select MKX01 as id,MKX03 as 编号,ISNULL([MKX03],'') as 名称,MKX07 as 图片,datalength(MKX07) as 长度 from sb_CustomerMKX where MKX04=0 and MKX08=1 union all select MKX01 as id,'0' as 编号,MKX03 as 名称,MKX07 as 图片,datalength(MKX07) as 长度 from sb_CustomerMKX where MKX02='" & customerId & "' and MKX04 = 0 and MKX08 = 0"

        Else
            ' This branch differs only in the placeholder text, which is wu, and in the localized
            ' name of the customer lines. The shared lines keep MKX03 as their name.
            sql = "select 0 as id,'0' as 编号,'" & wu & "' as 名称,null as 图片,0 as 长度 union all select MKX01 as id,MKX03 as 编号,ISNULL([MKX03],'') as 名称,MKX07 as 图片,datalength(MKX07) as 长度 from sb_CustomerMKX where MKX04=0 and MKX08=1 union all select MKX01 as id,'0' as 编号,isnull([" & cul & "],MKX03) as 名称,MKX07 as 图片,datalength(MKX07) as 长度 from sb_CustomerMKX where MKX02='" & customerId & "' and MKX04 = 0 and MKX08 = 0"

        End If

        dt = g_Data.GetDataTable(sql)
        If dt IsNot Nothing And dt.Rows.Count > 0 Then
            Dim qMKX As String = ""

            For i As Integer = 0 To dt.Rows.Count - 1
                ' The third field is "1" when the image length is neither null, "0" nor "2", and
                ' "0" otherwise. Each item is "id,name,flag,code". The placeholder row has length
                ' 0, so in zh-cn it gives "0,无,0,0".
                If dt.Rows(i)("长度") IsNot DBNull.Value And dt.Rows(i)("长度").ToString() <> "0" And dt.Rows(i)("长度").ToString() <> "2" Then
                    If qMKX = "" Then
                        qMKX = dt.Rows(i)("id").ToString() & "," & dt.Rows(i)("名称").ToString() & ",1," & dt.Rows(i)("编号").ToString()
                    Else
                        qMKX = qMKX & "|" & dt.Rows(i)("id").ToString() & "," & dt.Rows(i)("名称").ToString() & ",1," & dt.Rows(i)("编号").ToString()
                    End If
                Else
                    If qMKX = "" Then
                        qMKX = dt.Rows(i)("id").ToString() & "," & dt.Rows(i)("名称").ToString() & ",0," & dt.Rows(i)("编号").ToString()
                    Else
                        qMKX = qMKX & "|" & dt.Rows(i)("id").ToString() & "," & dt.Rows(i)("名称").ToString() & ",0," & dt.Rows(i)("编号").ToString()
                    End If
                End If

            Next
            ban.qmkx = qMKX
        End If

        '左密控线
        If cul.ToLower() = "zh-cn" Then
            ' Left mark lines repeat the front pattern with MKX04=2.
            sql = "select 0 as id,'0' as 编号,'无' as 名称,null as 图片,0 as 长度 union all select MKX01 as id,MKX03 as 编号,ISNULL([MKX03],'') as 名称,MKX07 as 图片,datalength(MKX07) as 长度 from sb_CustomerMKX where MKX04=2 and MKX08=1 union all select MKX01 as id,'0' as 编号,MKX03 as 名称,MKX07 as 图片,datalength(MKX07) as 长度 from sb_CustomerMKX where MKX02='" & customerId & "' and MKX04 = 2 and MKX08 = 0"

        Else
            sql = "select 0 as id,'0' as 编号,'" & wu & "' as 名称,null as 图片,0 as 长度 union all select MKX01 as id,MKX03 as 编号,ISNULL([MKX03],'') as 名称,MKX07 as 图片,datalength(MKX07) as 长度 from sb_CustomerMKX where MKX04=2 and MKX08=1 union all select MKX01 as id,'0' as 编号,isnull([" & cul & "],MKX03) as 名称,MKX07 as 图片,datalength(MKX07) as 长度 from sb_CustomerMKX where MKX02='" & customerId & "' and MKX04 = 2 and MKX08 = 0"

        End If

        dt = g_Data.GetDataTable(sql)
        If dt IsNot Nothing And dt.Rows.Count > 0 Then
            Dim zMKX As String = ""

            For i As Integer = 0 To dt.Rows.Count - 1
                If dt.Rows(i)("长度") IsNot DBNull.Value And dt.Rows(i)("长度").ToString() <> "0" And dt.Rows(i)("长度").ToString() <> "2" Then
                    If zMKX = "" Then
                        zMKX = dt.Rows(i)("id").ToString() & "," & dt.Rows(i)("名称").ToString() & ",1," & dt.Rows(i)("编号").ToString()
                    Else
                        zMKX = zMKX & "|" & dt.Rows(i)("id").ToString() & "," & dt.Rows(i)("名称").ToString() & ",1," & dt.Rows(i)("编号").ToString()
                    End If
                Else
                    If zMKX = "" Then
                        zMKX = dt.Rows(i)("id").ToString() & "," & dt.Rows(i)("名称").ToString() & ",0," & dt.Rows(i)("编号").ToString()
                    Else
                        zMKX = zMKX & "|" & dt.Rows(i)("id").ToString() & "," & dt.Rows(i)("名称").ToString() & ",0," & dt.Rows(i)("编号").ToString()
                    End If
                End If

            Next
            ban.zmkx = zMKX
        End If

        '后密控线
        If cul.ToLower() = "zh-cn" Then
            ' Rear mark lines repeat the front pattern with MKX04=1.
            sql = "select 0 as id,'0' as 编号,'无' as 名称,null as 图片,0 as 长度 union all select MKX01 as id,MKX03  as 编号,ISNULL([MKX03],'') as 名称,MKX07 as 图片,datalength(MKX07) as 长度 from sb_CustomerMKX where MKX04=1 and MKX08=1 union all select MKX01 as id,'0' as 编号,MKX03 as 名称,MKX07 as 图片,datalength(MKX07) as 长度 from sb_CustomerMKX where MKX02='" & customerId & "' and MKX04 = 1 and MKX08 = 0"

        Else
            sql = "select 0 as id,'0' as 编号,'" & wu & "' as 名称,null as 图片,0 as 长度 union all select MKX01 as id,MKX03  as 编号,ISNULL([MKX03],'') as 名称,MKX07 as 图片,datalength(MKX07) as 长度 from sb_CustomerMKX where MKX04=1 and MKX08=1 union all select MKX01 as id,'0' as 编号,isnull([" & cul & "],MKX03) as 名称,MKX07 as 图片,datalength(MKX07) as 长度 from sb_CustomerMKX where MKX02='" & customerId & "' and MKX04 = 1 and MKX08 = 0"

        End If

        dt = g_Data.GetDataTable(sql)
        If dt IsNot Nothing And dt.Rows.Count > 0 Then
            Dim hmkx As String = ""

            For i As Integer = 0 To dt.Rows.Count - 1
                If dt.Rows(i)("长度") IsNot DBNull.Value And dt.Rows(i)("长度").ToString() <> "0" And dt.Rows(i)("长度").ToString() <> "2" Then
                    If hmkx = "" Then
                        hmkx = dt.Rows(i)("id").ToString() & "," & dt.Rows(i)("名称").ToString() & ",1," & dt.Rows(i)("编号").ToString()
                    Else
                        hmkx = hmkx & "|" & dt.Rows(i)("id").ToString() & "," & dt.Rows(i)("名称").ToString() & ",1," & dt.Rows(i)("编号").ToString()
                    End If
                Else
                    If hmkx = "" Then
                        hmkx = dt.Rows(i)("id").ToString() & "," & dt.Rows(i)("名称").ToString() & ",0," & dt.Rows(i)("编号").ToString()
                    Else
                        hmkx = hmkx & "|" & dt.Rows(i)("id").ToString() & "," & dt.Rows(i)("名称").ToString() & ",0," & dt.Rows(i)("编号").ToString()
                    End If
                End If
            Next
            ban.hmkx = hmkx
        End If

        '图纸
        sql = "select '' as [ID],'" & wu & "' as [图纸名称] union select [ID],[cJpgName] as [图纸名称] from [sa_CustomJpg] where [iCustID]='" & customerId & "'"
        dt = g_Data.GetDataTable(sql)

        If dt IsNot Nothing And dt.Rows.Count > 0 Then
            Dim tz As String = ""

            For i As Integer = 0 To dt.Rows.Count - 1
                If tz = "" Then
                    ' Tools.GetTxt converts each cell, including the empty ID of the placeholder
                    ' row.
                    tz = Tools.GetTxt(dt.Rows(i)("ID")) & "," & Tools.GetTxt(dt.Rows(i)("图纸名称"))
                Else
                    tz = tz & "|" & Tools.GetTxt(dt.Rows(i)("ID")) & "," & Tools.GetTxt(dt.Rows(i)("图纸名称"))
                End If
            Next
            ban.tz = tz
        End If
        '印艮
        ban.yijian = ModCommonVariable.g_Data.GetOneResult("select IFO20 from PRDIFO where IFO02 = '" & banhao & "'")

        '可使用（所有）艮工艺
        sql = "select '' as 编号,'' as 名称 union all select [SheJi001] as 编号,[SheJi002] as 名称 from PRD_SheJi"
        sql = sql & " where (isnull(SheJi004,'') = '' or  SheJi004='" & banhao & "')"
        sql = sql & " and SheJi014 = 2 "
        ' The customer filter is added only when a company name was found. Without one, processes
        ' of every customer remain.
        If kf <> "" Then
            sql = sql & " and SheJi007 = '" & kf & "'"
        End If
        If proType <> "" And proType <> "0" Then
            sql = sql & " and SheJi011 = '" & proType & "'"
        End If
        dt = g_Data.GetDataTable(sql)

        If dt IsNot Nothing And dt.Rows.Count > 0 Then
            Dim sjName As String = ""

            For i As Integer = 0 To dt.Rows.Count - 1
                If sjName = "" Then
                    sjName = dt.Rows(i)("编号").ToString() & "," & dt.Rows(i)("名称").ToString()
                Else
                    sjName = sjName & "|" & dt.Rows(i)("编号").ToString() & "," & dt.Rows(i)("名称").ToString()
                End If
            Next
            ban.sjName = sjName
        End If


        ' Fields whose queries returned no rows were never assigned and keep their initial values.
        Return ban
    End Function
#End Region
End Class
