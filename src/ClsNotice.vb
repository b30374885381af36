''' <summary>
''' Keeps one notice text per workshop name in 车间通知 and one per plate number in 车间版号通知, all through
''' g_Data. The Add methods look the key up first, then compose an update when a row exists or an
''' insert otherwise, so repeated calls replace the text. The Show methods return the text through a
''' ByRef argument. ListBhNoticeByCj selects plate notices for plates whose progress rows sit at a
''' given position.
''' </summary>
Public Class ClsNotice
    ''' <summary>
    ''' strSql and dt are scratch fields shared by every method, each of which overwrites them
    ''' before use.
    ''' </summary>
    Dim strSql As String
    Dim dt As DataTable
    Public Sub AddNotice(ByVal Cj As String, ByVal NoticeContent As String)
        strSql = "select * from 车间通知 where 车间名称='" & Replace(Cj, "'", "''") & "'"
        dt = g_Data.GetDataTable(strSql)
        Call TELLEVAN.DataBase.Tools.InitcomposeStr()
        Call TELLEVAN.DataBase.Tools.SetTxtValue("车间名称", Cj)
        Call TELLEVAN.DataBase.Tools.SetTxtValue("通知内容", NoticeContent)
        ' An existing name updates every row with that name, and a new one is inserted; both
        ' columns were already set above.
        If dt.Rows.Count > 0 Then
            strSql = TELLEVAN.DataBase.Tools.ComposetoStr("update", "车间通知", "车间名称='" & Replace(Cj, "'", "''") & "'")
        Else
            strSql = TELLEVAN.DataBase.Tools.ComposetoStr("insert", "车间通知", "")
        End If
        g_Data.ExecuteNonQuery(strSql)
    End Sub
    Public Sub ShowNotice(ByVal Cj As String, ByRef NoticeContent As String)
        strSql = "select * from 车间通知 where 车间名称='" & Replace(Cj, "'", "''") & "'"
        dt = g_Data.GetDataTable(strSql)
        If dt.Rows.Count > 0 Then
            NoticeContent = dt.Rows(0)("通知内容")
        Else
            ' No stored notice yields an empty string rather than leaving the caller's value in
            ' place.
            NoticeContent = ""
        End If
    End Sub
    Public Function ListNotice() As DataTable
        strSql = "select * from 车间通知 "
        Return g_Data.GetDataTable(strSql)
    End Function

    Public Sub AddBhNotice(ByVal Bh As String, ByVal NoticeContent As String)
        strSql = "select * from 车间版号通知 where 版号='" & Replace(Bh, "'", "''") & "'"
        dt = g_Data.GetDataTable(strSql)
        Call TELLEVAN.DataBase.Tools.InitcomposeStr()
        Call TELLEVAN.DataBase.Tools.SetTxtValue("版号", Bh)
        Call TELLEVAN.DataBase.Tools.SetTxtValue("通知内容", NoticeContent)
        If dt.Rows.Count > 0 Then
            strSql = TELLEVAN.DataBase.Tools.ComposetoStr("update", "车间版号通知", "版号='" & Replace(Bh, "'", "''") & "'")
        Else
            strSql = TELLEVAN.DataBase.Tools.ComposetoStr("insert", "车间版号通知", "")
        End If
        g_Data.ExecuteNonQuery(strSql)
    End Sub
    Public Sub ShowBhNotice(ByVal Bh As String, ByRef NoticeContent As String)
        strSql = "select * from 车间版号通知 where 版号='" & Replace(Bh, "'", "''") & "'"
        dt = g_Data.GetDataTable(strSql)
        If dt.Rows.Count > 0 Then
            NoticeContent = dt.Rows(0)("通知内容")
        Else
            NoticeContent = ""
        End If
    End Sub
    Public Function ListBhNotice() As DataTable
        ' Puts a constant 0 column, named by a single space, ahead of all the table's columns.
        strSql = "select 0 as [ ],* from 车间版号通知 "
        Return g_Data.GetDataTable(strSql)
    End Function

    Public Function ListBhNoticeByCj(ByVal cj As String) As DataTable
        ' AND binds tighter than OR. The State filter (0 or null) applies to every position match,
        ' whether the plate is matched through 片位置, 辊位置 or 辊位置2.
        strSql = "select * from 车间版号通知 where 版号 in (select 版号 from 生产_生产进度表 where (dbo.[生产_生产进度表].[State] =0 or dbo.[生产_生产进度表].[State] is null) and  (片位置='" & Replace(cj, "'", "''") & "' or 辊位置='" & Replace(cj, "'", "''") & "' or 辊位置2='" & Replace(cj, "'", "''") & "'))"
        Return g_Data.GetDataTable(strSql)
    End Function

End Class
