Imports TELLEVAN.DataBase.Tools
Imports TELLEVAN.DataBase
Imports System.Data.SqlClient

Public Class ClsRiZhi
    Private strSql As String
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Builds an insert into 日志表 with the compose helpers and runs it on the caller's SqlCommand
    ''' when one is given, otherwise on its own; any exception is swallowed, so the caller gets no
    ''' error.
    ''' </summary>
    Public Sub AddRZ(ByVal RZ As rz, Optional ByVal cmd As SqlCommand = Nothing)
        InitcomposeStr()
        SetTxtValue("日期", RZ.rq)
        SetTxtValue("部门", RZ.bm)
        SetTxtValue("人员", RZ.ren)
        ' RZ.ren is written to both 人员 and 人员编号.
        SetTxtValue("人员编号", RZ.ren)
        SetTxtValueN("日志", RZ.g.Replace("'", "''"))
        strSql = ComposetoStr("insert", "日志表", "")
        Try
            If cmd IsNot Nothing Then
                g_Data.ExecuteNonQuery(cmd, strSql)
            Else
                g_Data.ExecuteNonQuery(strSql)
            End If
        Catch
        End Try
    End Sub
    Public Function SearchRZ(ByVal rztime As DateTime) As DataTable
        ' Covers one calendar day, from midnight of rztime up to but not including midnight of the
        ' next day.
        strSql = "SELECT 日期, 部门,(select cPerFeature2 from sb_Person where cPerFeature1=人员编号) as 人员, 日志 FROM 日志表 WHERE (日期 >= '" & rztime.Date & " ' AND 日期 < '" & rztime.Date.AddDays(1) & "')"
        SearchRZ = g_Data.GetDataTable(strSql)

    End Function
    Public Function SearchRZ(ByVal arztime As DateTime, ByVal brztime As DateTime) As DataTable
        ' The range excludes arztime and includes brztime.
        strSql = "SELECT 日期, 部门,(select cPerFeature2 from sb_Person where cPerFeature1=人员编号) as 人员, 日志 FROM 日志表 WHERE (日期 > '" & arztime & "' AND 日期 <= '" & brztime & "')"
        SearchRZ = g_Data.GetDataTable(strSql)
    End Function

    Public Function SearchRZ(ByVal bm As String) As DataTable
        ' Quotes in bm are doubled before it goes into the query.
        strSql = "SELECT 日期, 部门,(select cPerFeature2 from sb_Person where cPerFeature1=人员编号) as 人员, 日志 FROM 日志表 WHERE (部门 = '" & Replace(bm, "'", "''") & "')"
        SearchRZ = g_Data.GetDataTable(strSql)
    End Function
End Class
