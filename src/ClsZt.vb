''' <summary>
''' Sets status flags on 生产_生产进度表 rows matched by 版号, each method building one UPDATE and running it
''' on the SqlCommand the caller passes, so the caller owns the connection and any transaction.
''' Quotes in text arguments are doubled. True writes -1 and False 0, except changeQualityBF, which
''' writes 1 or 0. changeJJprint executes on the command itself; the others pass it to
''' g_Data.ExecuteNonQuery.
''' </summary>
Public Class ClsZt

    Private strSql As String


    '取消机加打印标识
    Public Sub changeJJprint(ByVal banhao As String, ByVal bzhi As Boolean, ByVal cmd As SqlClient.SqlCommand)
        Dim flagValue As Integer = 0
        If bzhi = True Then
            flagValue = -1
        Else
            flagValue = 0
        End If
        ' Every row with this 版号 is updated; an unknown 版号 updates nothing and raises no error.
        strSql = "update 生产_生产进度表 set 机加是否打印=" & flagValue & " where 版号='" & Replace(banhao, "'", "''") & "' "
        cmd.CommandText = strSql
        cmd.ExecuteNonQuery()
    End Sub

    '状态修改
    Public Sub changeQualityBF(ByVal cmd As SqlClient.SqlCommand, ByVal banhao As String, ByVal bzhi As Boolean)
        If bzhi = True Then
            Dim flagValue As Integer = 1
            strSql = "update 生产_生产进度表 set 车间报返=" & flagValue & " where 版号='" & Replace(banhao, "'", "''") & "' "
        Else
            Dim flagValue As Integer = 0

            ' Clearing the flag also counts one more rework: null or 0 becomes 1, otherwise it
            ' adds 1, e.g. 2 becomes 3.
            strSql = "update 生产_生产进度表 set 车间报返=" & flagValue & ",返工次数=(CASE isnull(返工次数, 0) WHEN 0 THEN 1 ELSE 返工次数 + 1 END) where 版号='" & Replace(banhao, "'", "''") & "' "
        End If
        g_Data.ExecuteNonQuery(cmd, strSql)
    End Sub

    Public Sub changeAllowFaban(ByVal cmd As SqlClient.SqlCommand, ByVal banhao As String, ByVal bzhi As Boolean)
        Dim flagValue As Integer = 0
        If bzhi = True Then
            flagValue = -1
        Else
            flagValue = 0
        End If
        strSql = "update 生产_生产进度表 set 允许发版=" & flagValue & " where 版号='" & Replace(banhao, "'", "''") & "' "
        g_Data.ExecuteNonQuery(cmd, strSql)
    End Sub

    '重打样标志
    Public Sub changeDy(ByVal cmd As SqlClient.SqlCommand, ByVal banhao As String, ByVal bzhi As Boolean, ByVal reson As String)
        Dim flagValue As Integer = 0
        If bzhi = True Then
            flagValue = -1
        Else
            flagValue = 0
        End If
        ' Flag and reason are overwritten together, also when clearing; the reason goes in as an
        ' N'' Unicode literal.
        strSql = "update 生产_生产进度表 set 重打样标志=" & flagValue & ",重打样原因=N'" & Replace(reson, "'", "''") & "' where 版号='" & Replace(banhao, "'", "''") & "' "
        g_Data.ExecuteNonQuery(cmd, strSql)
    End Sub
End Class
