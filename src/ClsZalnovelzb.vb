''' <summary>
''' Reads category lists (版辊类别) and product varieties (产品品种) through g_Data and flattens each result
''' into a String array. getBanlei3 returns "name,code" entries, either top-level categories or
''' those tied to one variety, with names localized by g_CurrentCultureName. getPinZhong returns the
''' distinct visible varieties, which fit getBanlei3's argument.
''' </summary>
Public Class ClsZalnovelzb
    Public Function getBanlei3(ByVal fl As String) As String()
        Dim sqlString As String
        Dim strCultureName As String = g_CurrentCultureName
        If fl = "" Then
            sqlString = "select distinct 类别编号 as 版辊编号,类别名称 as 版辊类别  from 生产_品种版类 where 上级类别编号 = ''"
        Else
            ' Joins the rule table to the category table, appends "_" and 首字符 to the name, leaves
            ' out rows with 是否隐藏=1, and doubles quotes in fl so it stays one literal.
            sqlString = "select  [类别编号] as 版辊编号,B.[类别名称] + '_'+ A.[首字符] as [版辊类别] from [生产_版号规则] A LEFT JOIN [生产_品种版类] B ON A.[版辊类别]=B.[类别编号] where A.[产品品种]='" & Replace(fl, "'", "''") & "' and (A.[是否隐藏] is null or A.[是否隐藏]<>1)"


            If Not (strCultureName = "zh-CN" Or strCultureName = "zh-cn") Then
                ' For other cultures the name comes from a column named after the culture, e.g.
                ' [en-US], with "]" doubled; isnull falls back to 类别名称 when that column is null.
                sqlString = "select [类别编号] as 版辊编号,isnull(B.[" & Replace(strCultureName, "]", "]]") & "],B.[类别名称]) + '_'+ A.[首字符] as [版辊类别] from [生产_版号规则] A LEFT JOIN [生产_品种版类] B ON A.[版辊类别]=B.[类别编号] where A.[产品品种]='" & Replace(fl, "'", "''") & "' and (A.[是否隐藏] is null or A.[是否隐藏]<>1)"
            End If
        End If


        Dim dt As Data.DataTable = g_Data.GetDataTable(sqlString)
        Dim i As Integer
        Dim list As New ArrayList
        Dim list2 As New ArrayList
        Dim arr As String()
        For i = 0 To dt.Rows.Count - 1
            list.Add(TELLEVAN.DataBase.Tools.GetTxt(dt.Rows(i)("版辊类别")))
            list2.Add(TELLEVAN.DataBase.Tools.GetTxt(dt.Rows(i)("版辊编号")))
        Next
        ' An empty result gives ReDim arr(-1), a zero-length array, so callers get an empty array
        ' rather than Nothing.
        ReDim arr(list.Count - 1)
        For i = 0 To list.Count - 1
            ' Each entry is name then code, e.g. "A_X" and "01" become "A_X,01".
            arr(i) = list(i) & "," & list2(i)
        Next
        getBanlei3 = arr
    End Function

    Public Function getPinZhong() As String()
        Dim sqlString As String
        ' A variety counts as visible when 是否隐藏 is null or 0.
        sqlString = "select distinct [产品品种] from 生产_版号规则 where 是否隐藏 is null or 是否隐藏=0"
        Dim dt As Data.DataTable = g_Data.GetDataTable(sqlString)
        Dim i As Integer
        Dim list As New ArrayList
        Dim arr As String()
        For i = 0 To dt.Rows.Count - 1
            list.Add(TELLEVAN.DataBase.Tools.GetTxt(dt.Rows(i)("产品品种")))
        Next
        ReDim arr(list.Count - 1)
        For i = 0 To list.Count - 1
            arr(i) = list(i)
        Next
        Return arr
    End Function
End Class
