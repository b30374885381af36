Option Explicit On
Imports Microsoft.VisualBasic

Imports TELLEVAN.DataBase

Public Class ClsFormat

#Region "单例定义"
    Private Shared DefInstance As ClsFormat
    ''' <summary>
    ''' Creates the shared instance on the first call only, and later calls return that same object.
    ''' </summary>
    Public Shared Function getDefInstance() As ClsFormat
        If (DefInstance Is Nothing) Then
            DefInstance = New ClsFormat
        End If
        Return DefInstance
    End Function
    ''' <summary>
    ''' The constructor is public, so New ClsFormat still yields instances apart from the shared
    ''' one.
    ''' </summary>
    Public Sub New()

    End Sub
#End Region

End Class
