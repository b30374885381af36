Imports TELLEVAN.DataBase.Tools
Imports TELLEVAN.DataBase
Imports System.Data.SqlClient

''' <summary>
''' Holds a name, a number and a Double coefficient as plain properties; setters store values as
''' given, and the empty constructor leaves the strings Nothing and jgxs at 0.
''' </summary>
Public Class ClsRenYuan
    Dim strSql As String
    Private pname As String
    Private pbianhao As String
    '系数
    Private pjgxs As Double
    Public Sub New()
    End Sub
    '姓名
    Public Property name() As String
        Get
            name = pname
        End Get
        Set(ByVal Value As String)
            pname = Value
        End Set
    End Property
    Public Property bianhao() As String
        Get
            bianhao = pbianhao
        End Get
        Set(ByVal Value As String)
            pbianhao = Value
        End Set
    End Property
    ''' <summary>
    ''' Reads and writes pjgxs directly with no range check.
    ''' </summary>
    Public Property jgxs() As Double
        Get
            jgxs = pjgxs
        End Get
        Set(ByVal Value As Double)
            pjgxs = Value
        End Set
    End Property

End Class
