Imports System.Windows.Forms

''' <summary>
''' A TreeNode subclass that carries extra string fields alongside the displayed Text. Nothing in
''' this class fills them, so callers must set each one themselves.
''' </summary>
Public Class MyTreeNode
    Inherits TreeNode
    Public NodeID As String
    Public NodeType As String
    Public NodeMemo As String
    Public ParentNodeID As String
    Public NodeIndex As String
    Public NodeSerial As String
    Public NavigateUrl As String
    Public ImageUrl As String
    Public NodeData As String
    Public Target As String
End Class
