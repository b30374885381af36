Imports System.Windows.Forms

'专门为成本录入写的节点类
Public Class Tool_Cost_Node
    Inherits TreeNode
    Public NodeID As String = ""
    Public ParentNodeID As String = ""
    Public NodeText As String = ""
    Public typeCode As String = ""
    Public typeText As String = ""
    ''' <summary>
    ''' level has no initializer, so it starts at zero, while the string fields start empty.
    ''' </summary>
    Public level As Integer

End Class
