Option Explicit On
Imports Microsoft.VisualBasic

Imports TELLEVAN.DataBase
Public Class ClsGuestBook
    ''' <summary>
    ''' One row of the 权限_业务员留言表 table; id is used as the oid key when updating.
    ''' </summary>
    Structure StructGuestBook
        Dim id As Integer
        Dim username As String
        Dim usernumber As String
        Dim conent As String
        Dim writetime As String
        Dim hf As String
        Dim hfr As String
        Dim hftime As String
    End Structure
    Private sqlString As String
    Public guestType As New StructGuestBook
    ''' <summary>
    ''' Inserts a new row from username, usernumber, conent and writetime; Tools is reset, filled
    ''' and composed in this order, and InsertUser uses the same sequence.
    ''' </summary>
    Public Function AppendUser(ByVal Type As StructGuestBook) As Boolean
        AppendUser = False
        Tools.InitcomposeStr()
        Tools.SetTxtValue("username", Type.username)
        Tools.SetTxtValue("usernumber", Type.usernumber)
        Tools.SetTxtValue("conent", Type.conent)
        Tools.SetTxtValue("writetime", Type.writetime)
        sqlString = Tools.ComposetoStr("insert", "权限_业务员留言表", "")
        AppendUser = g_Data.ExecuteNonQuery(sqlString)
    End Function
    ''' <summary>
    ''' Updates only the hf, hfr and hftime columns of the row whose oid equals Type.id.
    ''' </summary>
    Public Function InsertUser(ByVal Type As StructGuestBook) As Boolean
        InsertUser = False
        Tools.InitcomposeStr()
        Tools.SetTxtValue("hf", Type.hf)
        Tools.SetTxtValue("hfr", Type.hfr)
        Tools.SetTxtValue("hftime", Type.hftime)
        sqlString = Tools.ComposetoStr("update", "权限_业务员留言表", "oid ='" & Type.id & "'")
        InsertUser = g_Data.ExecuteNonQuery(sqlString)
    End Function
    ''' <summary>
    ''' An empty tj filters by usernumber alone; otherwise tj is appended unchanged inside
    ''' parentheses as an extra AND condition.
    ''' </summary>
    Public Function selectList(ByVal usernumber As String, ByVal tj As String) As DataTable
        If tj = "" Then
            sqlString = "select * from 权限_业务员留言表 where usernumber ='" & Replace(usernumber, "'", "''") & "'"
        Else
            sqlString = "select * from 权限_业务员留言表 where usernumber ='" & Replace(usernumber, "'", "''") & "' and (" & tj & ")"
        End If

        Return g_Data.GetDataTable(sqlString)
    End Function
    Public Function selectList(ByVal sqlstr As String) As DataTable
        Return g_Data.GetDataTable(sqlstr)
    End Function
    ''' <summary>
    ''' Counts rows whose hf is null by loading them all and taking the row count.
    ''' </summary>
    Public Function sumhf() As Integer
        sqlString = "select * from 权限_业务员留言表 where hf is null"
        sumhf = g_Data.GetDataTable(sqlString).Rows.Count()
    End Function
    ''' <summary>
    ''' Deletes the row with the given oid, doubling quotes to keep it inside the literal.
    ''' </summary>
    Public Function DeleteFlow(ByVal oid As String) As Boolean
        sqlString = "delete from 权限_业务员留言表 where oid='" & Replace(oid, "'", "''") & "'"
        DeleteFlow = g_Data.ExecuteNonQuery(sqlString)
    End Function
End Class
