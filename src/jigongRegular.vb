Imports System.Data.SqlClient

''' <summary>
''' Lazily creates one shared instance on the first getDefInstance call and returns it afterwards;
''' the public constructor still allows other instances.
''' </summary>
Public Class jigongRegular
    Private Shared DefInstance As jigongRegular
    Public Sub New()
    End Sub
    Public Shared Function getDefInstance() As jigongRegular
        If DefInstance Is Nothing Then
            DefInstance = New jigongRegular
        End If
        getDefInstance = DefInstance
    End Function
End Class
