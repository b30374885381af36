''' <summary>
''' Declares two value-type records holding only public String and Date fields, with no behaviour of
''' their own.
''' </summary>
Public Structure struArchives
    Dim bh As String
    Dim zhshu As String
    Dim pming As String
    Dim khmc As String
    Dim sshu As String
    Dim wjgs As String
    ''' <summary>
    ''' Unassigned Date fields hold Date.MinValue, while unassigned String fields hold Nothing.
    ''' </summary>
    Dim rksj As Date
    Dim hgren As String
    Dim ypbh As String
    Dim rdzl As String
    Dim rdsj As Date
    Dim rdren As String
    Dim bz As String
    Dim cfwz As String

End Structure

Public Structure rz
    Dim rq As Date
    Dim bm As String
    Dim ren As String
    Dim g As String
End Structure
