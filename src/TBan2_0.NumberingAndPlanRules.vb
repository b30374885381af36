' Implements numbering and scheduling rules for TBan2_0: a formula-driven coefficient, plate
' number (版号) generation, input checks, a delivery date and department plan times. Every rule and
' count is read from database tables through g_Data, and literal values are passed through SqlText
' before they go into SQL text. BuildBanHao is the numbering entry point. Categories 0 and 3 go to
' BuildBH, which reads 生产_版号规则; the other categories go to getOtherbanhao, and when no rule is set
' up there, to getBbh for a numbered suffix. GetYFRQ reads the same 生产_版号规则 rows, keyed by the
' "type_prefix" form of banlei, to get cycle hours. No fields hold state between calls.
Imports System.Data.SqlClient
Imports TELLEVAN.DataBase.Tools
Imports C1.Win.C1FlexGrid
Imports C1.Win.C1FlexGrid.Design
Imports System.Drawing.Design

Partial Public Class TBan2_0


#Region "制作部工艺规则"


    ''' <summary>
    ''' Loads a formula text from 参数表 and picks it by ptype: H, P and D each select a different
    ''' 参数名称. The formula's placeholder words are replaced by the arguments and by the customer's
    ''' CIN20 value, and the result is evaluated by ExpressionParser.CalculateExpressByIIF. Any
    ''' non-numeric outcome gives 0.
    ''' </summary>
    Private Function getZhiZuoBuXS(ByVal pzbfs As String, ByVal psjfs As String, ByVal pztfs As String, ByVal pzgfs As String, ByVal pyslb As String, ByVal pxlh As String, ByVal pdpz As String, ByVal pzs As String, ByVal pkhmc As String, ByVal ptype As String) As Double
        Dim zpstr As String = ""

        If ptype = "H" Then
            zpstr = "制作部画稿公式"
        End If

        If ptype = "P" Then
            zpstr = "制作部图像公式"
        End If

        If ptype = "D" Then
            zpstr = "制作部电分公式"
        End If

        Dim kh As String

        Dim gs As String = ""
        Try
            Dim exval As String = "select 参数 from 参数表 where 参数名称='" & zpstr & "'"
            gs = g_Data.GetOneResult(exval)
        Catch
        End Try

        ' An unknown ptype leaves zpstr empty, and a failed lookup leaves gs empty. Both cases end
        ' here with 0.
        If gs = "" Then
            Return 0
        End If

        ' If the customer has no CIN20 value, or the query fails, 客户类别 is replaced by an empty
        ' string.
        kh = ""
        Try
            Dim sql As String = "SELECT sb_CompInfo.CIN20 FROM sb_Company INNER JOIN sb_CompInfo ON sb_Company.sysCompID = sb_CompInfo.CIN02 WHERE sb_Company.cCompName = N'" & SqlText(pkhmc) & "'"
            kh = g_Data.GetOneResult(sql)
        Catch
        End Try

        ' Whitespace is stripped before substitution, so spaces inside the substituted argument
        ' values stay in the expression.
        gs = gs.Replace(vbTab, "").Replace(vbCrLf, "").Replace(" ", "").Trim()

        gs = gs.Replace("制版方式", pzbfs)
        gs = gs.Replace("设计方式", psjfs)
        gs = gs.Replace("做图方式", pztfs)
        gs = gs.Replace("做稿方式", pzgfs)
        gs = gs.Replace("印刷类别", pyslb)
        gs = gs.Replace("系列活", pxlh)
        gs = gs.Replace("多品种", pdpz)
        gs = gs.Replace("支数", pzs)
        gs = gs.Replace("客户名称", pkhmc)
        gs = gs.Replace("客户类别", kh)

        ' If the evaluation result is not numeric, the caller gets 0 rather than an error.
        gs = ExpressionParser.CalculateExpressByIIF(gs)
        If IsNumeric(gs) Then
            Return Double.Parse(gs)
        Else
            Return 0
        End If
    End Function

#End Region

#Region "版号生成规则"

    ''' <summary>
    ''' 版号生成规则
    ''' </summary>
    ''' <param name="banlei"></param>
    ''' <param name="guilei"></param>
    ''' <param name="yuanbanhao"></param>
    ''' <param name="pinzhong"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function BuildBanHao(ByVal banlei As String, ByVal guilei As String, ByVal yuanbanhao As String, ByVal pinzhong As String) As String
        '归类：0.新制，1，改制，2，改版，3，未开发，4， 外返版，5，退镀


        If guilei = "0" OrElse guilei = "3" Then
            ' Categories 0 and 3 get a brand-new number from the rule table. The original number
            ' is ignored.
            Return BuildBH(banlei, pinzhong)
        Else
            Try
                If guilei = "1" OrElse guilei = "2" Then
                    '改制 或者改版
                    Dim banh As String = getOtherbanhao("改版", yuanbanhao)
                    ' An empty result means 参数表 has no rule for this category. The fallback adds a
                    ' lowercase letter and the highest existing suffix plus one; for example,
                    ' existing AB100G1 and AB100G3 give AB100g4.
                    If banh = "" Then
                        banh = yuanbanhao & "g" & (getBbh(guilei, yuanbanhao) + 1).ToString
                    End If
                    Return banh
                ElseIf guilei = "5" Then
                    '退镀
                    Dim banh As String = getOtherbanhao("退镀", yuanbanhao)
                    ' Same fallback as above, with t. getBbh matches the uppercase T because it
                    ' uppercases the stored numbers.
                    If banh = "" Then
                        banh = yuanbanhao & "t" & (getBbh(guilei, yuanbanhao) + 1).ToString
                    End If
                    Return banh
                ElseIf guilei = "4" Then
                    '外返版
                    Dim banh As String = getOtherbanhao("外返版", yuanbanhao)
                    ' Same fallback as above, with f.
                    If banh = "" Then
                        banh = yuanbanhao & "f" & (getBbh(guilei, yuanbanhao) + 1).ToString
                    End If

                    Return banh
                End If
            Catch ex As Exception
                ' Any exception in the branches above lands here, including a malformed rule in
                ' getOtherbanhao. This path uses the g suffix for every category.
                Return yuanbanhao & "g" & (getBbh(guilei, yuanbanhao) + 1).ToString
            End Try
        End If

        ' Reached only for category codes outside 0 to 5.
        Return ""
    End Function


    Public Shared Function BuildBH(ByVal banlei As String, ByVal pinzhong As String) As String
        Dim othersql As String
        '另一张 版号规则表
        Dim sql As String
        Dim t_newBan As String
        Dim maxNum As String
        Dim otherMax As String
        Dim dt1 As DataTable
        Dim hn1 As String
        Dim hn2 As String
        Dim banhn As String
        Dim bhChangDu As Integer
        Dim banhiaozu As String
        Dim banleilx As String
        Dim liushui As String
        Dim banleilxStr() As String

        '版号类别 要存在 于2张 版号规则表中
        banleilxStr = banlei.Split("_")
        ' banlei has the form "type_prefix". The first part must match 版辊类别, and the part after
        ' the underscore is the leading text (首字符) of the new number.
        banleilx = banleilxStr(0)
        liushui = ""
        If banleilxStr.Length > 1 Then
            liushui = banleilxStr(1)
        End If

        ' Only rules whose 是否隐藏 is 0 or null count as available here.
        sql = "select [版辊类别] from [生产_版号规则] where isnull([是否隐藏],0)=0"
        If pinzhong <> "" Then
            sql = sql & " and [产品品种]='" & SqlText(pinzhong) & "'"
        End If
        dt1 = Nothing
        Try
            dt1 = g_Data.GetDataTable(sql)
        Catch ex As Exception
            Return ""
        End Try


        '如果没有版号规则 则不能生产版号
        If dt1 Is Nothing OrElse dt1.Rows.Count = 0 Then
            Return ""
        End If

        ' The type must appear among the visible rules. Otherwise no number is produced, and the
        ' caller sees an empty string.
        If dt1.Select("版辊类别='" & banleilx & "'").Length = 0 Then
            Return ""
        End If

        sql = "select [首字符],[生成方式],[版号长度] from 生产_版号规则 where 版辊类别='" & SqlText(banleilx) & "'"
        If banleilxStr.Length > 1 Then
            sql = sql & " and [首字符]='" & SqlText(liushui) & "'"
        End If

        '添加一个 产品品种字段
        If pinzhong <> "" Then
            sql = sql & " and [产品品种]='" & SqlText(pinzhong) & "'"
        End If
        dt1 = g_Data.GetDataTable(sql)

        '如果没有版号规则 则不能生产版号
        If dt1 Is Nothing OrElse dt1.Rows.Count = 0 Then
            Return ""
        End If

        ' 版号长度 is the full length of the number, prefix included.
        bhChangDu = CInt(GetNum(dt1.Rows(0)("版号长度")))

        '判断是否自动生成
        If dt1.Rows(0)("生成方式").ToString.ToLower <> "true" Then
            Do While (True)
                Dim ran As New Random()

                Dim nextran As Integer = ran.Next(0, 999999999)

                '这种模式下不存在 次数

                t_newBan = liushui & nextran
                ' The prefix plus the random digits are cut to the configured total length.
                t_newBan = t_newBan.Substring(0, bhChangDu)
                t_newBan = t_newBan.PadLeft(bhChangDu - t_newBan.Length, "0")

                sql = "select 1 from [生产_产品资料主表] where [版号]='" & SqlText(t_newBan) & "'"
                othersql = "select 1 from [版号表] where [版号]='" & SqlText(t_newBan) & "'"

                '如果 不在 临时表中同事也不在 主表中则生成
                hn1 = g_Data.GetOneResult(sql)
                hn2 = g_Data.GetOneResult(othersql)

                If hn1 = "1" Or hn2 = "1" Then
                    Continue Do
                End If

                Exit Do
            Loop

            Return t_newBan
        End If

        '此时为全自动生成

        Dim BHLen As Integer
        ' Only the part after the prefix is numbered. Its width is the total length minus the
        ' prefix length.
        BHLen = liushui.Length
        banhiaozu = ""
        ' Each underscore is a single-character wildcard in LIKE. The pattern therefore matches
        ' numbers with the same prefix and exactly that many following characters.
        For index As Integer = 1 To (bhChangDu - BHLen)
            banhiaozu = banhiaozu & "_"
        Next

        '获取 主表中的版号以及存在 临时表 中的版号
        sql = "select max(T.[版号]) as [版号] "
        ' Takes the numeric tail after the prefix from each matching number and keeps the largest.
        ' Rows whose tail is not numeric are skipped by the isnumeric filter.
        sql = sql & "from (select cast(substring([版号]," & BHLen + 1 & ",len([版号])-" & BHLen & ") as decimal(18,0)) as [版号] from [生产_产品资料主表] where [版号] like '" & SqlText(liushui) & banhiaozu & "' and 1=isnumeric(substring([版号]," & BHLen + 1 & ",len([版号])-" & BHLen & "))) T"
        othersql = "select max(T.[版号]) as [版号] "
        othersql = othersql & "from (select cast(substring([版号]," & BHLen + 1 & ",len([版号])-" & BHLen & ") as decimal(18,0)) as [版号] from [版号表] where [版号] like '" & SqlText(liushui) & banhiaozu & "' and 1=isnumeric(substring([版号]," & BHLen + 1 & ",len([版号])-" & BHLen & "))) T"


        maxNum = g_Data.GetOneResult(sql)
        otherMax = g_Data.GetOneResult(othersql)


        If maxNum = "" Then
            maxNum = "0"
        End If

        If otherMax = "" Then
            otherMax = "0"
        End If

        ' The larger maximum of the two tables wins, compared as numbers rather than text.
        If Double.Parse(maxNum) < Double.Parse(otherMax) Then
            maxNum = otherMax
        End If

        '到版号临时表中 找一圈
        banhiaozu = ""
        For index As Integer = 1 To (bhChangDu - BHLen)
            banhiaozu = banhiaozu & "_"
        Next

        sql = "select max(T.[版号]) as [版号] "
        sql = sql & "from (select cast(substring([版号]," & BHLen + 1 & ",len([版号])-" & BHLen & ") as decimal(18,0)) as [版号] from [版号临时表] where [版号] like '" & SqlText(liushui) & banhiaozu & "' and 1=isnumeric(substring([版号]," & BHLen + 1 & ",len([版号])-" & BHLen & "))) T"
        hn1 = g_Data.GetOneResult(sql)

        If hn1 = "" Then
            hn1 = "0"
        End If

        ' Numbers held in 版号临时表 also count. The result is one past the highest tail found across
        ' all three tables.
        If Double.Parse(maxNum) < Double.Parse(hn1) Then
            maxNum = hn1
        End If


        '都假定存在 然后加载 中找出最大的 版号
        banhn = maxNum
        ' Worked example: banlei "X_AB" with length 6 gives the pattern AB____. Maxima of 41, 39
        ' and none give 42, which is padded to 0042, giving AB0042. With no matches at all, the
        ' result is AB0001.
        If banhn = "0" OrElse banhn = "" Then
            '从1开始
            banhn = "1"

        Else
            banhn = "" & (Integer.Parse(banhn) + 1).ToString()
        End If

        banhn = banhn.PadLeft(bhChangDu - BHLen, "0")

        t_newBan = liushui & banhn
        Return t_newBan
    End Function

    ''' <summary>
    ''' 获取版号序号
    ''' </summary>
    ''' <param name="guilei"></param>
    ''' <param name="yuanbanhao"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function getBbh(ByVal guilei As String, ByVal yuanbanhao As String) As Integer
        Dim banhao As String = ""
        Dim sql As String
        Dim dt As DataTable
        Dim bbh, rowIndex, bhlastnum As Integer
        bbh = 0
        Dim nums As String = Nothing
        Dim G_index As Integer = 0
        Dim banI As Integer = 0
        Dim lk As Integer = 0

        ' Matches every stored number that starts with the original number, case-insensitively via
        ' ToUpper on both sides.
        sql = "select [版号] from [生产_产品资料主表] where [版号] like '" & SqlText(yuanbanhao.Trim().ToUpper()) & "%'"


        dt = g_Data.GetDataTable(sql)
        Dim dr As DataRow
        For rowIndex = 0 To dt.Rows.Count - 1
            dr = dt.Rows(rowIndex)
            banhao = dr("版号").ToString().ToUpper()

            '思路 截取 版号 没有 G的 版号 就是第一版 不用 拼接 G1
            If guilei = "1" OrElse guilei = "2" Then
                ' The suffix letter depends on the category: G for 1 and 2, T for 5, F for 4. For
                ' any other category G_index stays 0, so the result is 0.
                G_index = banhao.LastIndexOf("G")
            End If

            If guilei = "5" Then
                G_index = banhao.LastIndexOf("T")
            End If

            If guilei = "4" Then
                G_index = banhao.LastIndexOf("F")
            End If

            ' A letter at position 0, or a missing letter (-1), is not taken as a suffix marker.
            If G_index > 0 Then
                banI = banhao.Length
                lk = banI - G_index - 1
                ' The text after the last marker letter becomes the candidate number. For AB100G3
                ' it is "3", and the largest candidate across all rows is returned.
                nums = banhao.Substring(G_index + 1, lk)

                bhlastnum = 0
                If IsNumber(nums) Then
                    bhlastnum = Integer.Parse(nums)
                End If

                If bhlastnum > bbh Then
                    bbh = bhlastnum
                End If
            End If

        Next
        ' Returns 0 when no row has a numeric suffix. Callers add 1, so the first rework becomes
        ' suffix 1.
        Return bbh

    End Function

    ''' <summary>
    ''' 获取 改版/新制/外返/退镀 的版号
    ''' </summary>
    ''' <param name="lb"></param>
    ''' <param name="yuanbanhao"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function getOtherbanhao(ByVal lb As String, ByVal yuanbanhao As String) As String
        Dim sql As String
        Dim dt As DataTable
        sql = "select * from 参数表 where 参数名称='" & SqlText(lb) & "'"
        dt = g_Data.GetDataTable(sql)
        Dim rule() As String
        Dim banhao As String = Nothing
        Dim qianzhui As String = Nothing
        Dim newhz As String = Nothing
        Dim hz As String = Nothing
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            '没有设置 规则 就返回""
            Return ""
        End If

        ' The rule's second column is split on "|". Part 0 is the marker text, part 1 = "1" puts
        ' the marker before the original, and part 2 = "1" selects numeric stacking instead of
        ' letters. Fewer than three parts throws, and BuildBanHao catches the exception.
        rule = GetTxt(dt.Rows(0).Item(1)).Split("|")
        yuanbanhao = yuanbanhao.Trim().ToLower()

        ' Finds the original number itself, plus any number that contains the marker directly
        ' before or after it.
        sql = "select [版号] from [生产_产品资料主表] where [版号]='" & SqlText(yuanbanhao) & "' or [版号] like '%" & SqlText(rule(0)) & SqlText(yuanbanhao) & "%' or 版号 like '%" & SqlText(yuanbanhao) & SqlText(rule(0)) & "%'"
        dt = g_Data.GetDataTable(sql)
        ' With no matches the starting suffix is 1 or A. The original number and marker then stay
        ' in the case they arrived in, lowercase for the original.
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then
            '0 表示 不叠加 1表示叠加方式
            If rule(2) = "1" Then
                hz = "1"
            Else
                hz = "A"
            End If
        End If

        For I As Integer = 0 To dt.Rows.Count - 1
            Dim dr As DataRow = dt.Rows(I)
            banhao = dr("版号").ToString()
            banhao = banhao.ToUpper()
            yuanbanhao = yuanbanhao.ToUpper()
            rule(0) = rule(0).ToUpper

            ' Removing the original and the marker leaves the current suffix. The original row
            ' itself leaves an empty suffix.
            qianzhui = banhao.Replace(yuanbanhao, "").Replace(rule(0), "")


            '版号 前家字母
            If rule(2) = "1" Then
                newhz = "" & GetNum(CObj(qianzhui)) + 1
                If GetNum(CObj(newhz)) > GetNum(CObj(hz)) Then
                    hz = newhz
                End If
            Else
                ' Letter mode: an empty or numeric suffix starts at A, a trailing Z gets an extra
                ' A, and any other last letter is bumped to the next character. For example,
                ' AB100GB gives C.
                If qianzhui = "" Then
                    newhz = "A"
                ElseIf IsNumber(qianzhui) Then
                    newhz = "A"
                Else
                    Dim zm As String = "" & qianzhui.Substring(qianzhui.Length - 1)
                    If zm = ("Z") Then
                        newhz = qianzhui & "A"
                    Else
                        Dim ak As Integer = Asc(zm)
                        newhz = qianzhui.Substring(0, qianzhui.Length - 1) & Chr(ak + 1).ToString
                    End If

                End If
            End If
            ' Letter candidates are compared as strings, and the largest wins. hz starts as
            ' Nothing here, which compares as an empty string, so the first candidate is taken.
            If rule(2) <> "1" AndAlso newhz > hz Then
                hz = newhz
            End If
        Next

        ' Example with marker G, marker after the original, and letter mode: rows AB100, AB100GA
        ' and AB100GB give AB100GC.
        If rule(1) = "1" Then
            Return rule(0) & yuanbanhao & hz
        Else
            Return yuanbanhao & rule(0) & hz
        End If

    End Function

    ''' <summary>
    ''' 检测版号是否重复
    ''' </summary>
    ''' <param name="banhao"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function BanhaoExists(ByVal banhao As String) As Boolean
        Dim cishu As String
        Dim sql As String
        ' Checks only 生产_产品资料主表, not 版号表 or 版号临时表.
        sql = "select 1 from [生产_产品资料主表] where [版号]='" & SqlText(banhao) & "'"
        cishu = g_Data.GetOneResult(sql)
        Return cishu = "1"
    End Function

    Public Shared Function ValidXhColor(ByVal xh As String, ByVal yanse As String, ByVal zs As Integer) As Boolean
        ' Full-width commas and semicolons are turned into ASCII ones so that both kinds of input
        ' split the same way.
        xh = xh.Replace("，", ",")
        xh = xh.Replace("；", ";")
        yanse = yanse.Replace("，", ",")
        yanse = yanse.Replace("；", ";")
        ' Commas separate rows and semicolons separate items within a row. Only non-blank items
        ' count toward zs.
        Dim xhs() As String = xh.Split(",")
        Dim XhNum As Integer = 0
        Dim rowcount As Integer = xhs.Length
        For XhR As Integer = 0 To xhs.Length - 1
            Dim xh_i As String() = xhs(XhR).Split(";")
            For XhC As Integer = 0 To xh_i.Length - 1
                If xh_i(XhC).Trim() <> "" Then
                    XhNum += 1
                End If
            Next
        Next

        If XhNum <> zs Then
            Return False
        End If

        ' One color group is required per comma-separated row. For example, xh "1;2,3" with zs 3
        ' and yanse "a,b" passes, while yanse "a" fails.
        Dim yanses() As String = yanse.Split(",")
        If yanses.Length <> rowcount Then
            Return False
        End If


        Return True
    End Function

#End Region
    ''' <summary>
    ''' 通过保存历史周期 出勤时间 料金时间得到 印版交货日期
    ''' </summary>
    ''' <param name="zbfsh"></param>
    ''' <param name="pinzhong"></param>
    ''' <param name="banlei"></param>
    ''' <param name="lb"></param>
    ''' <param name="jgrqi"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetYFRQ(ByVal zbfsh As String, ByVal pinzhong As String, ByVal banlei As String, ByVal lb As String, ByVal jgrqi As String, ByVal ttime() As String) As Date
        Dim fdate As Date
        Dim Gdate As Date
        Dim srrq As String
        Dim sql As String
        Dim dt As DataTable
        Dim xzHours, gbHours As Integer
        Dim i As Integer
        Dim yysj, ttt As String


        ' jgrqi must parse as a date. srrq keeps only its date part, so the chosen time of day can
        ' be attached to it.
        fdate = Date.Parse(jgrqi)

        srrq = fdate.ToString("yyyy-M-d")

        ' Any lb other than "0" skips the calculation and returns the received time plus three
        ' days.
        If lb <> "0" Then
            Return fdate.AddDays(3)
        End If

        Dim hoursChazhi As Integer = 0
        yysj = ""
        Dim tempday As String
        Dim ta As Integer
        ' Chooses the preferred time whose hour is closest to the received hour, ignoring minutes.
        ' Ties keep the earlier entry. For example, 14:30 against 9:00, 13:00 and 17:00 picks
        ' 13:00.
        If Not ttime(0) Is Nothing And Not ttime(0) = "" Then
            hoursChazhi = System.Math.Abs(fdate.Hour - (DateTime.Parse(ttime(0))).Hour)
            yysj = ttime(0)
            For i = 1 To ttime.Length - 1
                tempday = srrq & " " & ttime(i)
                ' The doubled-space replacements collapse extra spaces between the date and a time
                ' that already carries leading spaces.
                tempday = tempday.Replace("  ", " ").Replace("  ", " ")
                ta = System.Math.Abs(fdate.Hour - (DateTime.Parse(tempday)).Hour)
                If hoursChazhi > ta Then
                    hoursChazhi = ta
                    yysj = ttime(i)
                End If
            Next
        End If

        Try
            ' With no chosen time, this parses to midnight of the received date. Only an
            ' unparseable time falls into the Catch.
            ttt = srrq & " " & yysj
            ttt = ttt.Replace("  ", " ").Replace("  ", " ")
            Gdate = DateTime.Parse(ttt)
        Catch
            Gdate = fdate.AddDays(3)
        End Try

        xzHours = 72
        gbHours = 72
        ' Cycle hours default to 72. They come from the rule row whose 版辊类别 + "_" + 首字符 equals
        ' banlei, in the same form BuildBH splits.
        sql = "select [新制周期],[改版周期] from [生产_版号规则] where [产品品种]='" & SqlText(pinzhong) & "' and [版辊类别]+'_'+[首字符]='" & SqlText(banlei) & "'"
        dt = g_Data.GetDataTable(sql)
        If dt IsNot Nothing And dt.Rows.Count > 0 Then
            If dt.Rows(0)("新制周期") IsNot Nothing And Not dt.Rows(0)("新制周期") Is DBNull.Value Then
                xzHours = Convert.ToInt32(dt.Rows(0)("新制周期"))
            End If

            If dt.Rows(0)("改版周期") IsNot Nothing And Not dt.Rows(0)("改版周期") Is DBNull.Value Then
                gbHours = Convert.ToInt32(dt.Rows(0)("改版周期"))
            End If
        End If
        '新0:制 1:改版
        If zbfsh = "1" Then
            Gdate = Gdate.AddHours(gbHours)
        Else
            Gdate = Gdate.AddHours(xzHours)
        End If

        ' The result is moved back two hours, unless that would cross before 02:00 of its day. In
        ' that case it moves forward 22 hours instead. For example, 13:00 becomes 11:00 and 01:00
        ' becomes 23:00 of the same day.
        yysj = Gdate.ToString("yyyy-M-d") & " 2:00:00"

        If (Gdate < Date.Parse(yysj)) Then
            Gdate = Gdate.AddHours(22)
        Else
            Gdate = Gdate.AddHours(-2)
        End If

        Return Gdate
    End Function


    '制作部自动生成 根据 预计间隔时间 确定各部门计划时间
#Region "制作部计划生成"
    ''' <summary>
    ''' Holds planned times as text, one field per department or step. saveZzbPlatePlan fills only
    ''' zzbjh, hgjh, txjh and dfjh.
    ''' </summary>
    Public Structure struBanJh
        Public jbjh As String
        Public chchjh As String
        Public mchjh As String
        Public lkjh As String
        Public jjjh As String
        Public dtjh As String
        Public dtgxjh As String
        Public ymjh As String
        Public cmjh As String
        Public tpjh As String
        Public ddjh As String
        Public gdjh As String
        Public guajjh As String
        Public gkjh As String
        Public fsjh As String
        Public dljh As String
        Public dlgxjh As String
        Public lpjh As String
        Public wyjh As String
        Public zjjh As String
        Public gjjh As String


        Public zzbjh As String
        Public hgjh As String
        Public txjh As String

        Public dfjh As String

        Public pjjh As String
        Public pbjh As String

        Public bzfbjh As String
        Public bzjh As String

        Public fbjh As String


        Public JjxlJh As String
        Public JjjbJh As String
        Public JjpdJh As String

        Public JjjcJh As String

        Public JjmcJh As String

        Public JjgjJh As String

        Public JjxgJh As String

        Public JjgdJh As String

        Public JjywJh As String

        Public JjcjJh As String

        Public JjmhhJh As String

        Public JjnwjmJh As String

        Public JjjyJh As String

        Public JjjjJh As String

        Public JjpjlJh As String

        Public JjcdkJh As String

        Public JjcdyJh As String

        Public JjhdJh As String

        Public JjyikJh As String

        Public JjbjJh As String

        Public JjdphJh As String
    End Structure

    ''' <summary>
    ''' Plan times are the database server's current time plus each department's iZhQA hours, taken
    ''' from sb_Department by department code. They are written to the 生产_生产进度表 row for the given
    ''' plate number.
    ''' </summary>
    Public Shared Sub saveZzbPlatePlan(ByVal bh As String)
        '预计间隔时间
        Dim jfsj As DateTime = Convert.ToDateTime(g_Data.GetOneResult("select convert(varchar(20),getdate(),20)"))
        '制作部间隔时间 
        Dim zzbjgsj, hgjgsj, txjgsj, dfjgsj As String
        Dim jhTime As struBanJh

        zzbjgsj = g_Data.GetOneResult("select [iZhQA] from [sb_Department] where [cDeptCode]='010'")
        hgjgsj = g_Data.GetOneResult("select [iZhQA] from [sb_Department] where [cDeptCode]='01011'")
        txjgsj = g_Data.GetOneResult("select [iZhQA] from [sb_Department] where [cDeptCode]='01012'")
        dfjgsj = g_Data.GetOneResult("select [iZhQA] from [sb_Department] where [cDeptCode]='01013'")

        ' A department without an iZhQA value gets 0 hours, so its plan time equals the current
        ' server time.
        If zzbjgsj = "" Then
            zzbjgsj = "0"
        End If

        If hgjgsj = "" Then
            hgjgsj = "0"
        End If

        If txjgsj = "" Then
            txjgsj = "0"
        End If

        If dfjgsj = "" Then
            dfjgsj = "0"
        End If

        ' For example, iZhQA 24 gives a plan one day after the server time. Convert.ToString
        ' formats the time with the current culture before it is stored as text.
        jhTime.zzbjh = Convert.ToString(jfsj.AddHours(Convert.ToDouble(zzbjgsj)))
        jhTime.hgjh = Convert.ToString(jfsj.AddHours(Convert.ToDouble(hgjgsj)))
        jhTime.txjh = Convert.ToString(jfsj.AddHours(Convert.ToDouble(txjgsj)))
        jhTime.dfjh = Convert.ToString(jfsj.AddHours(Convert.ToDouble(dfjgsj)))

        g_Data.ExecuteNonQuery("update [生产_生产进度表] set 制作部计划='" & jhTime.zzbjh & "',画稿计划='" & jhTime.hgjh & "',图像计划='" & jhTime.txjh & "',电分计划='" & jhTime.dfjh & "' where 版号='" & SqlText(bh) & "'")
    End Sub
#End Region

    ''' <summary>
    ''' 读取 基础表格
    ''' </summary>
    ''' <param name="type"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetNormalType(ByVal type As String, ByVal cul As String) As DataTable
        Dim sql As String = ""
        ' For zh-cn the base cText is returned. Any other culture name is used as a column name,
        ' with "]" doubled so the name stays inside the brackets, and cText fills in where that
        ' column is null.
        If cul.ToLower = "zh-cn" Then
            '默认编码顺 序
            sql = "SELECT cCode,cText FROM dbo.[sb_NormalType]  WHERE cType = '" & SqlText(type) & "' order by cCode"
        Else
            sql = "SELECT cCode,isnull([" & cul.Replace("]", "]]") & "],dbo.sb_NormalType.cText) as cText FROM dbo.[sb_NormalType]  WHERE cType = '" & SqlText(type) & "' order by cCode"
        End If
        Return g_Data.GetDataTable(sql)
    End Function

    ''' <summary>
    ''' Doubles single quotes so a value can sit inside a quoted SQL literal. Nothing becomes an
    ''' empty string.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        If value Is Nothing Then
            Return ""
        End If
        Return value.Replace("'", "''")
    End Function

End Class
