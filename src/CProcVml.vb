''' <summary>
''' Splits markup text into pieces and joins pieces back; getDefInstance creates one shared instance
''' on first call. splitVmlObj adds CR LF after every "&gt;" and splits on CR, so each later piece
''' starts with LF. Joining them with composeVml gives the text with a line feed after each "&gt;"
''' and its carriage returns removed.
''' </summary>
Public Class CProcVml
    Public Sub New()
        MyBase.New()
    End Sub
    Private Shared DefInstance As CProcVml
    Public Shared Function getDefInstance() As CProcVml
        If DefInstance Is Nothing Then
            DefInstance = New CProcVml()
        End If
        getDefInstance = DefInstance
    End Function
    Public Function splitVmlObj(ByVal vml As String) As String()
        Dim vmlbuf() As String
        vml = vml.Replace(">", ">" & Chr(13) & Chr(10))
        vmlbuf = vml.Split(Chr(13))
        splitVmlObj = vmlbuf
    End Function

    Public Function composeVml(ByRef x() As String) As String
        Dim s As String = ""
        Dim i As Long = 0
        For i = 0 To x.Length - 1
            s = s & x(i)
        Next
        composeVml = s
    End Function

End Class
