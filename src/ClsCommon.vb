Imports TELLEVAN.DataBase
Public Class ClsCommon
    ''' <summary>
    ''' Created on the first call to getDefInstance and then shared by all later callers.
    ''' </summary>
    Private Shared DefInstance As ClsCommon = Nothing
    Public Shared Function getDefInstance() As ClsCommon
        If DefInstance Is Nothing Then
            DefInstance = New ClsCommon()
        End If
        Return DefInstance
    End Function
    ''' <summary>
    ''' Reads the time from the database server through g_Data rather than the local clock, so all
    ''' clients get the same time source.
    ''' </summary>
    Public Shared Function GetServerTime() As Date
        Dim SqlStr As String

        SqlStr = "select getdate()"
        Return CDate(g_Data.GetOneResult(SqlStr))
    End Function

    Public Shared Function getHistoryDBName(ByVal BanHao As String) As String
        Dim SqlStr As String
        ' Doubling single quotes keeps BanHao inside the SQL string literal.
        SqlStr = "select dbo.HD_fn_GetDataBase('" & Replace(BanHao, "'", "''") & "')"
        Return g_Data.GetOneResult(SqlStr)
    End Function
    ''' <summary>
    ''' 返回数据库是否存在数据表
    ''' </summary>
    ''' <param name="backdatabase">数据库名称</param>
    ''' <param name="TableName">数据表名</param>
    ''' <returns>返回 引添参数数据库 或 defaultdatabase</returns>
    ''' <remarks></remarks>
    Public Shared Function HasDBTable(ByVal backdatabase As String, ByVal TableName As String) As String
        ' The default database is returned at once without any query.
        Dim defaultdatabase As String = "dbZhiBan"
        If backdatabase = defaultdatabase Then
            Return defaultdatabase
        Else
            Dim sqlstring As String
            Dim result As String
            ' Looks for a user table (xtype 'u') with this name in the other database's
            ' sysobjects, so the query returns 1 only when the table exists there.
            sqlstring = "select 1 from " & backdatabase & ".dbo.sysobjects where xtype='u' and name='" & Replace(TableName, "'", "''") & " '"
            result = g_Data.GetOneResult(sqlstring)
            ' Any result other than "1", including no row, falls back to the default database.
            If result = "1" Then
                Return backdatabase
            Else
                Return defaultdatabase
            End If
        End If
    End Function
    ''' <summary>
    ''' Rows with a null or empty ParentNodeID become root nodes, sorted by NodeID, and each root's
    ''' subtree is then built by FillChildNode. A second pass adds rows whose ParentNodeID matches
    ''' no NodeID in the table as extra roots, so they are still shown. For example, with A (no
    ''' parent), B (parent A) and C (parent X, with no X row), A gets child B and C becomes a second
    ''' root.
    ''' </summary>
    Public Sub FillTreeView(ByRef tree As System.Windows.Forms.TreeView, ByVal p_DataTable As DataTable)
        If p_DataTable Is Nothing OrElse p_DataTable.Rows.Count = 0 Then Exit Sub
        Dim rws() As DataRow = p_DataTable.Select("ParentNodeID is null or ParentNodeID=''", "NodeID")
        Dim subrws() As DataRow
        Dim i, cnt As Integer
        cnt = rws.Length
        For i = 0 To cnt - 1
            Dim n As New MyTreeNode
            n.Text = rws(i).Item("NodeText").ToString
            n.NodeID = rws(i).Item("NodeID").ToString
            n.Tag = n.NodeID
            ' A node is checked only when the tree shows check boxes, the IsSelected column exists
            ' and its value is not null and equals 1.
            If tree.CheckBoxes AndAlso p_DataTable.Columns.Contains("IsSelected") AndAlso Not IsDBNull(rws(i).Item("IsSelected")) AndAlso rws(i).Item("IsSelected") = 1 Then
                n.Checked = True
            End If
            ' The root must be in the tree before FillChildNode runs, because the child loop reads
            ' node.TreeView.CheckBoxes.
            tree.Nodes.Add(n)
            FillChildNode(n, p_DataTable)
        Next

        rws = p_DataTable.Select("ParentNodeID is not null and len(ParentNodeID)>0")
        cnt = rws.Length
        For i = 0 To cnt - 1
            Dim r As DataRow = rws(i)
            subrws = p_DataTable.Select("NodeID='" & r("ParentNodeID") & "'")
            If subrws.Length = 0 Then
                Dim n As New MyTreeNode
                n.Text = r.Item("NodeText").ToString
                n.NodeID = r.Item("NodeID").ToString
                n.Tag = n.NodeID
                If tree.CheckBoxes AndAlso p_DataTable.Columns.Contains("IsSelected") AndAlso Not IsDBNull(r.Item("IsSelected")) AndAlso r.Item("IsSelected") = 1 Then
                    n.Checked = True
                End If
                tree.Nodes.Add(n)
                FillChildNode(n, p_DataTable)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Adds all rows whose ParentNodeID equals this node's NodeID, in NodeID order, and recurses
    ''' depth-first into each one.
    ''' </summary>
    Private Sub FillChildNode(ByVal node As MyTreeNode, ByVal p_DataTable As DataTable)
        Dim rws() As DataRow
        rws = p_DataTable.Select("ParentNodeID='" & node.NodeID & "'", "NodeID")
        Dim i, cnt As Integer
        cnt = rws.Length
        Dim sub_node As MyTreeNode
        For i = 0 To cnt - 1
            sub_node = New MyTreeNode
            sub_node.Text = rws(i).Item("NodeText").ToString
            sub_node.NodeID = rws(i).Item("NodeID").ToString
            sub_node.Tag = sub_node.NodeID
            If node.TreeView.CheckBoxes AndAlso p_DataTable.Columns.Contains("IsSelected") AndAlso Not IsDBNull(rws(i).Item("IsSelected")) AndAlso rws(i).Item("IsSelected") = 1 Then
                sub_node.Checked = True
            End If
            ' The child is added before recursing so that its TreeView is set when its own
            ' children are checked.
            node.Nodes.Add(sub_node)
            FillChildNode(sub_node, p_DataTable)
        Next
    End Sub
    ''' <summary>
    ''' A TreeNode with extra string fields; FillTreeView sets only NodeID here and copies it into
    ''' Tag.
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
End Class
