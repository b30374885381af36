' Queries active departments (buse=1) from sb_department, returning code, name, zzbtype and code
' length as a DataTable from g_Data. zzbGxList maps a category label to a zzbtype condition and
' runs the same SELECT as zzbList with that condition.
Imports TELLEVAN.DataBase
Public Class ClsZzb
    Private sqlString As String

    Public Function zzbList(ByVal tj As String) As Data.DataTable

        If tj = "" Then
            ' With no condition, returns four-character departments of zzbtype 7, 4 or 9.
            sqlString = "SELECT sb_Department.cDeptCode AS cDeptCode,sb_Department.cDeptName AS cDeptName,zzbtype, len(cdeptcode) FROM sb_department where (zzbtype=7 or zzbtype=4 or zzbtype=9) and buse=1 and  len(cdeptcode)=4 "
        Else
            ' tj is appended as raw SQL after "buse=1 and", so it must be a complete condition
            ' such as "zzbtype=2".
            sqlString = "SELECT sb_Department.cDeptCode AS cDeptCode,sb_Department.cDeptName AS cDeptName,zzbtype, len(cdeptcode) FROM sb_department where buse=1 and " & tj

        End If

        Return g_Data.GetDataTable(sqlString)
    End Function

    Public Function zzbGxList(ByVal lb As String, ByVal jb As Integer) As Data.DataTable
        Dim tj As String = ""
        Select Case lb
            Case "制作部"
                tj = "zzbtype =7"
            Case "画稿"
                tj = "zzbtype =1"
            Case "图像"

                tj = "zzbtype =2"
            Case "电分"
                tj = "zzbtype =3"
            Case "外移站"
                tj = "zzbtype =4"
            Case "片检"
                tj = "zzbtype =5"
            Case "拼版"
                tj = "zzbtype =8"
            Case "接收站"
                tj = "zzbtype =6"
        End Select
        ' jb adds 2 to the required code length, e.g. jb=2 keeps only codes of length 4; 0 or less
        ' keeps every length.
        If jb > 0 Then
            tj = tj & " and len(cdeptcode)=" & jb + 2 & " "
        End If

        sqlString = "SELECT sb_Department.cDeptCode AS cDeptCode,sb_Department.cDeptName AS cDeptName,zzbtype, len(cdeptcode) FROM sb_department where buse=1 and " & tj

        Return g_Data.GetDataTable(sqlString)
    End Function

End Class
