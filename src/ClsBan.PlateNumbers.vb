' Computes planned dates for plate rollers and generates new plate numbers by reading the rule,
' parameter and plate tables through g_Data. GetYFRQ picks a start time, adds a production cycle
' from 生产_版号规则 (72 hours when no row is found), and can shift the clock back two hours. getbanhao
' routes on guilei: "0" goes through bhaorand, which reads the rule row and picks either rndbhao
' or creatNewNum_2; "1", "2" and "3" go through getOtherbanhao and, when that returns "", fall
' back to a letter plus getBbh's maximum plus one. Every value placed inside a quoted SQL literal
' first passes through QuoteSqlValue.
Imports System.Data.SqlClient
Partial Public Class ClsBan

    ''' <summary>
    ''' 获取一辊计划开始日期的方法
    ''' </summary>
    ''' <param name="zbfsh">制版辅助，1为涂布版，也就是金工部分计划的涂布部</param>
    ''' <param name="banlei">版辊类别，首先要通过版辊类别得到不同类别的版辊周期</param>
    ''' <param name="lb">版辊类别，用于跳转分类</param>
    ''' <param name="jgrqi">抛车日期</param>
    ''' <param name="ttime">涂布时间</param>
    Public Function GetYFRQ(ByVal zbfsh As String, ByVal pinzhong As String, ByVal banlei As String, ByVal lb As String, ByVal jgrqi As String, ByVal ttime As String()) As Date
        Dim h_dt As DataTable
        Dim yfDate As Date
        Dim xzhouqi, gbzhouqi As Decimal
        Dim sql As String, i As Integer
        Dim lastTime As Date
        Dim hour_start As Integer
        Dim start_time As String
        Dim timelist As String()
        ' With no ttime, or an empty first entry, the start time is the time of day already in
        ' jgrqi.
        If ttime Is Nothing Then
            timelist = {Hour(jgrqi), ":", Minute(jgrqi), ":", Second(jgrqi)}
            start_time = String.Concat(timelist)
        ElseIf ttime(0) = "" Then
            timelist = {Hour(jgrqi), ":", Minute(jgrqi), ":", Second(jgrqi)}
            start_time = String.Concat(timelist)
        Else
            ' Picks the ttime entry whose hour is nearest jgrqi's hour by absolute difference, and
            ' the strict comparison keeps the earlier entry on a tie; e.g. hour 14 with
            ' {"8:00","13:00","20:00"} gives differences 6, 1 and 6, so "13:00" wins.
            hour_start = getPlusNumber(Hour(jgrqi) - Hour(ttime(0)))
            start_time = ttime(0)
            For i = 1 To ttime.Length - 1
                If hour_start > getPlusNumber(Hour(jgrqi) - Hour(ttime(i))) Then
                    hour_start = getPlusNumber(Hour(jgrqi) - Hour(ttime(i)))
                    start_time = ttime(i)
                End If
            Next
        End If
        Try
            ' Puts the chosen time on jgrqi's calendar date; if that text fails to parse, jgrqi is
            ' used unchanged.
            yfDate = CDate(Year(jgrqi) & "-" & Month(jgrqi) & "-" & DateAndTime.Day(jgrqi) & " " & start_time)
        Catch ex As Exception
            yfDate = CDate(jgrqi)
        End Try
        ' Defaults are kept whenever the rule row or its cells are not read.
        xzhouqi = 72
        gbzhouqi = 72
        ' The rule is matched on category, "_" and first character joined together, so banlei must
        ' arrive in "category_firstchar" form to find a row.
        sql = "select [新制周期],[改版周期] from dbo.[生产_版号规则] where [产品品种]='" & QuoteSqlValue(pinzhong) & "' and [版辊类别]+'_'+[首字符]='" & QuoteSqlValue(banlei) & "'"
        h_dt = g_Data.GetDataTable(sql)
        If h_dt IsNot Nothing And h_dt.Rows.Count > 0 Then
            If h_dt.Rows(0)(0) IsNot Nothing Then xzhouqi = CDec(h_dt.Rows(0)(0))
            If h_dt.Rows(0)(1) IsNot Nothing Then gbzhouqi = CDec(h_dt.Rows(0)(1))
        End If
        ' zbfsh "1" uses the revision cycle and any other value uses the new-make cycle.
        If zbfsh = "1" Then
            yfDate = yfDate.AddHours(gbzhouqi)
        Else
            yfDate = yfDate.AddHours(xzhouqi)
        End If
        start_time = String.Concat({yfDate.Hour, ":", yfDate.Minute, ":", yfDate.Second})
        ' Because only the hour, minute and second of lastTime are used below, adding 22 hours and
        ' subtracting 2 hours give the same clock time: two hours earlier, wrapping past midnight
        ' (10:30 becomes 8:30, 1:15 becomes 23:15).
        If lb = "0" Then
            If start_time <> "" Then
                lastTime = TimeValue(start_time)
                If String.Compare(CStr(lastTime), "2:00:00") < 0 Then
                    lastTime = lastTime.AddHours(22)
                Else
                    lastTime = lastTime.AddHours(-2)
                End If
            Else
                lastTime = TimeValue("6:00:00")
            End If
            ' Replaces only the time of day and keeps the date, so a wrap past midnight stays on
            ' the same calendar day; 1:15 on day D becomes 23:15 on day D.
            yfDate = yfDate.AddHours(-yfDate.Hour + lastTime.Hour)
            yfDate = yfDate.AddMinutes(-yfDate.Minute + lastTime.Minute)
            yfDate = yfDate.AddSeconds(-yfDate.Second + lastTime.Second)
        End If
        Return yfDate
    End Function
    ''' <summary>
    ''' 保证传递过来的参数一定要大于0，因为如果小于0，那么get出来的时间就相当于要经过的时间
    ''' </summary>
    Function getPlusNumber(ByVal num As Integer) As Integer
        ' Returns the absolute value, so GetYFRQ compares hour distances regardless of sign.
        If num <= -1 Then num = num * -1
        Return num
    End Function
    ''' <summary>
    ''' 根据版辊类别与旧版号获取新版号
    ''' </summary>
    Public Function getbanhao(ByVal banlei As String, ByVal guilei As String, ByVal yuanbanhao As String, Optional ByVal pinzhong As String = "") As String
        Dim newBanhao As String
        newBanhao = ""
        ' guilei "0" is a new plate and gets a fresh number from the rule table; any guilei other
        ' than "0" to "3" returns "".
        If guilei = "0" Then
            newBanhao = bhaorand(banlei, pinzhong)
        End If
        Try
            If guilei = "1" Then
                newBanhao = getOtherbanhao(guilei, yuanbanhao)
                ' Since + binds tighter than &, getBbh's string is added to 1 before joining; if
                ' the highest existing suffix is 3, original "A12" becomes "A12g4".
                If newBanhao = "" Then newBanhao = yuanbanhao & "g" & getBbh(guilei, yuanbanhao) + 1
            End If
            If guilei = "3" Then
                newBanhao = getOtherbanhao(guilei, yuanbanhao)
                If newBanhao = "" Then newBanhao = yuanbanhao & "t" & getBbh(guilei, yuanbanhao) + 1
            End If
            If guilei = "2" Then
                newBanhao = getOtherbanhao(guilei, yuanbanhao)
                If newBanhao = "" Then newBanhao = yuanbanhao & "f" & getBbh(guilei, yuanbanhao) + 1
            End If
        Catch ex As Exception
            ' On any exception the fallback always uses the letter "g", whatever guilei was.
            newBanhao = yuanbanhao & "g" & getBbh(guilei, yuanbanhao) + 1
        End Try
        Return newBanhao
    End Function
    ''' <summary>
    ''' 获取2,3,4类的版号
    ''' </summary>
    ''' <param name="lb">
    ''' 1:改版
    ''' 2:外返版
    ''' 3:退镀
    ''' </param>
    Function getOtherbanhao(ByVal lb As String, ByVal yuanbanhao As String) As String
        ' Maps the kind code to a parameter name in 参数表; the literal "改版重制" is also accepted
        ' as-is, and any other value leaves the name empty.
        Dim name As String = ""
        If lb = "1" Then
            name = "改版"
        ElseIf lb = "2" Then
            name = "外返版"
        ElseIf lb = "3" Then
            name = "退镀"
        ElseIf lb = "改版重制" Then
            name = "改版重制"
        End If
        Dim sql As String = "select * from 参数表 where 参数名称='" & name & "'"
        Dim dt As DataTable = g_Data.GetDataTable(sql)
        If dt.Rows.Count > 0 Then
            Dim value As String
            Dim suffix As String
            Dim newSuffix As String = ""
            Dim maxNum As String = ""
            ' The parameter's second column is read as "marker|position|mode": part(0) is the
            ' inserted marker, part(1) = "1" puts the marker before the original number, and
            ' part(2) = 1 makes suffixes numeric instead of letters.
            value = DataBase.Tools.GetTxt(dt.Rows(0)(1))
            Dim part As String()
            part = value.Split("|")
            ' Finds the original plate itself and any plate containing the marker next to it on
            ' either side.
            sql = "select 版号 from 版号表 where 版号='" & QuoteSqlValue(Trim(yuanbanhao.ToLower)) & "' or 版号 like '%" & QuoteSqlValue(part(0)) & QuoteSqlValue(Trim(yuanbanhao.ToLower)) & "%' or 版号 like '%" & QuoteSqlValue(Trim(yuanbanhao.ToLower)) & QuoteSqlValue(part(0)) & "%'"
            ' Results land in the instance fields dt, drow and banhao, so calling this overwrites
            ' whatever other members of the class last left there.
            Me.dt = g_Data.GetDataTable(sql)
            '判断如果没有了，后缀的话就赋值
            If Me.dt.Rows.Count = 0 Then
                ' When nothing matches, the first suffix is "1" in numeric mode or "A" in letter
                ' mode.
                If part(2) = 1 Then
                    maxNum = "1"
                Else
                    maxNum = "A"
                End If
            End If
            For i As Integer = 0 To Me.dt.Rows.Count - 1
                Me.drow = Me.dt.Rows(i)
                Me.banhao = drow("版号")
                Me.banhao = Me.banhao.ToUpper
                If part(0) = "" Then
                    ' The suffix is whatever is left once the original number and the marker are
                    ' removed; the original plate itself leaves an empty suffix.
                    suffix = Me.banhao.Replace(yuanbanhao.ToUpper, "")
                Else
                    suffix = Me.banhao.Replace(yuanbanhao.ToUpper, "").Replace(part(0).ToUpper, "")
                End If

                '判断如果part(2)==1则按照数字来变动
                If part(2) = 1 Then
                    ' Numeric mode keeps the largest existing suffix plus one.
                    newSuffix = CStr(DataBase.Tools.GetNum(suffix) + 1)
                    If DataBase.Tools.GetNum(newSuffix) > DataBase.Tools.GetNum(maxNum) Then
                        maxNum = newSuffix
                    End If
                Else
                    ' Letter mode: an empty suffix or one ending in a digit gives "A", a trailing
                    ' "Z" appends "A" ("Z" becomes "ZA"), and otherwise the last letter steps
                    ' forward ("AC" becomes "AD").
                    If suffix = "" Then
                        newSuffix = "A"
                    Else
                        Dim lastChar As String = suffix.Substring(suffix.Length - 1)
                        If IsNumeric(lastChar) Then
                            newSuffix = "A"
                        Else
                            If lastChar = "Z" Then
                                newSuffix = suffix & "A"
                            Else
                                newSuffix = suffix.Substring(0, suffix.Length - 1) & Chr(Asc(lastChar) + 1).ToString
                            End If
                        End If
                    End If
                    ' Letter suffixes are compared as strings, so the maximum is the text-order
                    ' maximum.
                    If newSuffix > maxNum Then
                        maxNum = newSuffix
                    End If
                End If
            Next
            ' Example: parameter "R|1|1", original "X100" and existing "RX1002" leave suffix "2",
            ' giving "RX1003".
            If part(1) = "1" Then
                Return part(0) & yuanbanhao & maxNum
            Else
                Return yuanbanhao & part(0) & maxNum
            End If

        End If
        Return ""
    End Function

    Public Overridable Function bhaorand(ByVal banlei As String, Optional ByVal pinzhong As String = "") As String
        Dim str As String = ""
        '根据基本信息-版辊类别-首字符管理中的首字符对类别判定
        ' banlei is read as "category_firstchar"; the part after "_" is optional.
        Dim b_s() As String = banlei.Split("_")
        Dim b_leibie As String = b_s(0)
        Dim b_shouzifu As String = ""
        If b_s.Length > 1 Then b_shouzifu = b_s(1)

        ' A category absent from getBanlei's list for this product gives an empty result.
        Dim banleiArray() As String = Me.getBanlei(pinzhong)
        If Array.IndexOf(banleiArray, b_leibie) > -1 Then '版辊类别存在的情况下
            Dim sql As String = "select * from 生产_版号规则 where 版辊类别='" & QuoteSqlValue(b_leibie) & "'"
            If b_s.Length > 1 Then sql += " and [首字符]='" & QuoteSqlValue(b_shouzifu) & "'"
            If pinzhong <> "" Then sql += " and [产品品种]='" & QuoteSqlValue(pinzhong) & "'"


            ' Only the first matching rule row is used: 生成方式 0 selects random numbering and
            ' anything else selects sequential numbering of length 版号长度.
            Dim reader As SqlDataReader = g_Data.GetDataReader(sql)
            If reader.Read = True Then
                If reader.Item("生成方式") = 0 Then
                    str = rndbhao(DataBase.Tools.GetTxt(reader.Item("首字符")))
                Else
                    str = creatNewNum_2(DataBase.Tools.GetTxt(reader.Item("首字符")), DataBase.Tools.GetNum(reader.Item("版号长度")))
                End If
                reader.Close()
            End If
        End If

        Return str
    End Function

    ''' <summary>
    ''' 生成随机版号(需指定生成版号前几位字符,将随机生成指定长度以下的数字作为版号后缀)
    ''' </summary>
    ''' <param name="bhao">指定版号的前几位字符</param>
    Public Function rndbhao(ByVal bhao As String) As String
        Dim ret As String = ""
        Dim bhLength As Integer '指定随机生成版号的长度
        ' Length is looked up by first character alone, using the first row found; no row gives
        ' "".
        Dim sql As String = "select * from 生产_版号规则 where 首字符='" & QuoteSqlValue(bhao) & "'"
        Dim reader As SqlDataReader = g_Data.GetDataReader(sql)
        If reader.Read = True Then
            bhLength = DataBase.Tools.GetNum(reader.Item("版号长度"))
            reader.Close()
        Else
            reader.Close()
            Return ret
        End If

        Dim stra As String
        Do
            Randomize()
            ' Rnd lies in [0,1), so Int yields 1 to 10^n−2 for n digits after the prefix; prefix
            ' "AB" with length 8 gives n = 6 and a value from 1 to 999998, padded to six digits.
            stra = Int((10 ^ (bhLength - bhao.Length) - 2) * Rnd() + 1) '产生随机数
            stra = stra.PadLeft(bhLength - bhao.Length, "0")
            stra = bhao & stra '生成一个随机版号
            ' Redraws until the candidate is absent from 版号表.
            sql = "select 版号 from 版号表 where 版号='" & QuoteSqlValue(Trim(stra)) & "'"
            reader = g_Data.GetDataReader(sql)
            If reader.HasRows = False Then '如果没有相同的版号
                ret = stra '返回产生的随机版号
                reader.Close()
                Exit Do
            End If
            reader.Close()
        Loop
        Return ret
    End Function

    ''' <summary>
    ''' 生成新的版号方法，此方法基于实时从数据库版号表中获取最大版号。
    ''' 优点：不存储已关闭的丢弃版号
    ''' 缺点：并发环境下会出现串版现象
    ''' </summary>
    ''' <param name="firstChar">版辊类别+首字符</param>
    ''' <param name="intLength">版号长度</param>
    ''' <returns>新的版号</returns>
    Public Shared Function creatNewNum_2(ByVal firstChar As String, ByVal intLength As Integer) As String
        Dim maxNum As String, maxNum_2 As String = ""
        Dim leng As Integer = firstChar.Length
        ' Both maxima cover only the digits after the prefix, intLength minus the prefix length.
        maxNum = getMaxBan(firstChar, intLength - leng)      '获取最大版号,
        If maxNum = "" Then maxNum = "0"

        maxNum_2 = getMaxBan_2(firstChar, intLength - leng) '获取临时表最大版号和版号表最大版号比较，取两者最大值
        If maxNum_2 = "" Then maxNum_2 = "0"
        ' Numeric comparison keeps the larger of the two maxima.
        If CDbl(maxNum) < CDbl(maxNum_2) Then maxNum = maxNum_2

        ' Example: prefix "AB", length 6 and a maximum of 12 give 13, padded to "0013", returning
        ' "AB0013"; a number wider than the field is not cut by PadLeft.
        If maxNum = "0" Or maxNum = "" Then
            maxNum = "1"
        Else
            maxNum = CStr(DataBase.Tools.GetNum(maxNum) + 1)
        End If
        '防止从12跳到110
        maxNum = maxNum.PadLeft(intLength - leng, "0")
        Return firstChar & maxNum
    End Function

    ''' <summary>
    ''' 获取传入的首字符后面的组合最大值，兼顾非数字的情况，数字长度不定
    ''' </summary>
    ''' <param name="firstChar">首字符</param>
    ''' <param name="intlength">版号长度</param>
    Shared Function getMaxBan(ByVal firstChar As String, ByVal intlength As Integer) As String
        Dim str As String = ""
        Dim reader As SqlClient.SqlDataReader
        Dim toollike As String = ""
        ' One "_" per digit makes LIKE match only the prefix followed by exactly that many
        ' characters.
        For i As Integer = 1 To intlength
            toollike &= ("_")
        Next
        Dim sql As String '这里用union两个表进行排序的原因是，版号表中录入的版号还没有指定结论生产，且还没有录入缺陷等操作，所以暂时不写入状态表，但有可能会当时露出。而生产中的版号有防止串版的逻辑存在，所以今天生产的版号必会比计划表中的版号大。
        ' Casts the part after the prefix to a decimal and takes the maximum over both tables,
        ' counting production rows only when State is 0 or null and the remainder is numeric.
        sql = "select max(cast(substring([版号]," & Len(firstChar) + 1 & ",len([版号])-" & Len(firstChar) & ") as decimal(18,0))) as [版号] "
        sql &= "from (select [版号] from [版号表] where [版号] like '" & QuoteSqlValue(firstChar) & toollike & "' and 1=isnumeric(substring([版号]," & Len(firstChar) + 1 & ",len([版号])-" & Len(firstChar) & "))"
        '获取生产表中的最大值
        sql &= " union select [版号] from [生产_产品资料主表] where [版号] like '" & QuoteSqlValue(firstChar) & toollike & "' And (dbo.[生产_产品资料主表].[State] =0 or dbo.[生产_产品资料主表].[State] is null) and 1=isnumeric(substring([版号]," & Len(firstChar) + 1 & ",len([版号])-" & Len(firstChar) & ")))" & " T"
        reader = g_Data.GetDataReader(sql)
        ' An aggregate always returns one row, so the maximum is NULL rather than missing when
        ' nothing matches; creatNewNum_2 treats an empty string as zero.
        If reader.Read = True Then
            str = DataBase.Tools.GetTxt(reader.Item("版号"))
            reader.Close()
        Else
            reader.Close()
            Return "0"
        End If
        Return str
    End Function

    ''' <summary>
    ''' Same maximum as getMaxBan, taken only from 版号临时表.
    ''' </summary>
    Shared Function getMaxBan_2(ByVal firstChar As String, ByVal intlength As Integer) As String
        Dim str As String = ""

        Dim reader As SqlClient.SqlDataReader
        Dim toollike As String = ""
        For i As Integer = 1 To intlength
            toollike &= ("_")
        Next

        Dim sql As String
        sql = "select max(cast(substring([版号]," & Len(firstChar) + 1 & ",len([版号])-" & Len(firstChar) & ") as decimal(18,0))) as [版号] "
        sql &= "from [版号临时表] where [版号] like '" & QuoteSqlValue(firstChar) & toollike & "' and 1=isnumeric(substring([版号]," & Len(firstChar) + 1 & ",len([版号])-" & Len(firstChar) & "))"

        reader = g_Data.GetDataReader(sql)
        If reader.Read = True Then
            str = DataBase.Tools.GetTxt(reader.Item("版号"))
            reader.Close()
        Else
            reader.Close()
            Return "0"
        End If
        Return str
    End Function

    ''' <summary>
    ''' 获取计划表中的版号的最大号
    ''' </summary>
    Public Function getBbh(ByVal guilei As String, ByVal yuanbanhao As String) As String
        Dim sql As String
        Dim banhaorow As DataRow
        Dim dt As DataTable
        Dim i, maxnum As Integer
        ' Reads every plate whose number starts with the original number.
        sql = "select 版号 from 版号表 where 版号 like '" & QuoteSqlValue(Trim(yuanbanhao.ToLower)) & "%'"
        dt = g_Data.GetDataTable(sql)
        For i = 0 To dt.Rows.Count - 1
            Dim banhao As String
            Dim newnum As Integer = 0
            banhaorow = dt.Rows(i)
            banhao = banhaorow("版号")
            ' Folds G, T and F to lowercase, then finds the first occurrence of the letter for
            ' this guilei; an index of 0 or less, or a guilei outside 1 to 3, counts nothing, and
            ' text after the letter that is not numeric is ignored.
            banhao = banhao.Replace("G", "g")
            banhao = banhao.Replace("T", "t")
            banhao = banhao.Replace("F", "f")
            Dim index As Integer
            If guilei = "1" Then
                index = banhao.IndexOf("g")
            End If
            If guilei = "3" Then
                index = banhao.IndexOf("t")
            End If
            If guilei = "2" Then
                index = banhao.IndexOf("f")
            End If
            If index > 0 Then
                Dim leng As Integer = banhao.Length
                leng = leng - index - 1
                Dim temp As String = banhao.Substring(index + 1, leng)
                newnum = 0
                If IsNumeric(temp) Then
                    newnum = CInt(temp)
                End If
                ' Example: original "A12" with "A12g1" and "A12G3" present gives 3; no match gives
                ' "0".
                If newnum > maxnum Then
                    maxnum = newnum
                End If
            End If
        Next
        Return CStr(maxnum)
    End Function
    Public Function GetZhouqu(ByVal fl As String, ByVal banlei As String, ByVal guilei As String) As Decimal
        '根据基本信息-版辊类别-首字符管理中的首字符对类别判定，总体基本信息版辊类别对应生产管理每日计划中得库房类别。同时也与打印校验管理中的类别相对应。
        Dim b_s() As String = banlei.Split("_")
        Dim b_leibie As String = b_s(0)
        Dim b_shouzifu As String = ""
        If b_s.Length > 1 Then b_shouzifu = b_s(1)

        Dim sql As String = "select * from 生产_版号规则"
        If guilei = "0" Then '新制
            ' guilei "0" reads the new-make cycle and "1" reads the revision cycle, both aliased
            ' to 生产周期.
            sql = "select 新制周期 as 生产周期 from 生产_版号规则 where 产品品种='" & QuoteSqlValue(fl) & "' and 版辊类别='" & QuoteSqlValue(b_leibie) & "'"
            If b_s.Length > 1 Then sql += " and [首字符]='" & QuoteSqlValue(b_shouzifu) & "'"
        ElseIf guilei = "1" Then '改版
            sql = "select 改版周期 as 生产周期 from 生产_版号规则 where 产品品种='" & QuoteSqlValue(fl) & "' and 版辊类别='" & QuoteSqlValue(b_leibie) & "'"
            If b_s.Length > 1 Then sql += " and [首字符]='" & QuoteSqlValue(b_shouzifu) & "'"
        End If
        Dim reader As SqlDataReader = g_Data.GetDataReader(sql)
        Dim zhouqi As Decimal
        ' The last row read wins, and with no rows the result is 0.
        While reader.Read
            zhouqi = DataBase.Tools.GetTxt(reader.Item("生产周期"))
        End While
        reader.Close()
        GetZhouqu = zhouqi
    End Function

    ''' <summary>
    ''' 将文本中的单引号转义后用于SQL语句
    ''' </summary>
    Private Shared Function QuoteSqlValue(ByVal value As String) As String
        ' Doubles each single quote so the value can sit inside a '...' SQL literal.
        Return Replace(value, "'", "''")
    End Function
End Class
