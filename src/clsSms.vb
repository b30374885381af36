''' <summary>
''' Builds SQL text for a workshop SMS feature and runs it through g_Data. The lookups narrow step
''' by step, from function fields to the names under a field to one person's mobile number. The save
''' methods queue a message row with send flag 0. User values are embedded after their single quotes
''' are doubled, so they stay inside their string literals. sqlString is a scratch field that each
''' method overwrites before running its query.
''' </summary>
Public Class ClsSms
    Dim sqlString As String
    Public Function dxlistzw(ByVal lb As String) As DataSet
        ' With Option Strict Off, lb is converted to a number here. "1" returns every distinct
        ' non-null 功能字段, and other numeric text also drops rows matching '经理'. Non-numeric text
        ' throws an InvalidCastException.
        If lb = 1 Then
            sqlString = "SELECT 功能字段 FROM 车间短信_权限表 WHERE(Not (功能字段 Is NULL)) GROUP BY 功能字段"
        Else
            sqlString = "SELECT 功能字段 FROM 车间短信_权限表 WHERE(Not (功能字段 Is NULL)) and (Not (功能字段 like '经理'))GROUP BY 功能字段"
        End If
        Return g_Data.GetDataSet(sqlString)
    End Function
    Public Function dxlistallinfo() As DataSet
        ' Returns only employees whose 在职状态 is '在职'.
        sqlString = "SELECT * FROM [员工基本信息表] where [人事管理].[dbo].[员工基本信息表].[在职状态]='在职'"
        Return g_Data.GetDataSet(sqlString)
    End Function
    Public Function dxlistzwr(ByVal zw As String) As DataSet
        sqlString = "select 姓名 from 车间短信_权限表 where 功能字段='" & Replace(zw, "'", "''") & "'"
        Return g_Data.GetDataSet(sqlString)
    End Function
    Public Function dxlistnum(ByVal zw As String, ByVal name As String) As DataSet
        ' Both the field and the name must match, so one person listed under two fields needs both
        ' values to find the right number.
        sqlString = "select 手机号 from 车间短信_权限表 where 功能字段='" & Replace(zw, "'", "''") & "' and 姓名='" & Replace(name, "'", "''") & "'"
        Return g_Data.GetDataSet(sqlString)
    End Function
    Public Function saveData(ByVal mobile As String, ByVal content As String, ByVal timeStr As String) As Boolean
        ' The content uses an N'' literal so non-ASCII text keeps its Unicode characters, while
        ' timeStr is sent as text for the server to convert. The result is whatever
        ' g_Data.ExecuteNonQuery reports.
        sqlString = "insert into 短信_待发表 (手机号,短信内容,创建时间,发送标志) values('" & Replace(mobile, "'", "''") & "',N'" & Replace(content, "'", "''") & "','" & Replace(timeStr, "'", "''") & "',0) "
        Return g_Data.ExecuteNonQuery(sqlString)
    End Function
    Public Function saveData1(ByVal mobile As String, ByVal content As String, ByVal timeStr As String) As Boolean
        ' Runs exactly the same INSERT as saveData.
        sqlString = "insert into 短信_待发表 (手机号,短信内容,创建时间,发送标志) values('" & Replace(mobile, "'", "''") & "',N'" & Replace(content, "'", "''") & "','" & Replace(timeStr, "'", "''") & "',0) "
        Return g_Data.ExecuteNonQuery(sqlString)
    End Function
End Class
