''' <summary>
''' Keeps the buttons it creates in order and shows them in the given parent control, laid out in
''' rows of singleNum columns with 35-pixel spacing. addItem adds a button to both the list and the
''' parent's Controls and places it by the new count. removeItem takes the last button off both, so
''' the list and the parent stay in step.
''' </summary>
Public Class ClsButtonArray
    Inherits CollectionBase

    Private parentControl As Windows.Forms.Control
    Private singleNum As Integer
    Public Sub New(ByVal pControl As Windows.Forms.Control, ByVal i As Integer)
        parentControl = pControl
        singleNum = i
    End Sub

    Default Public ReadOnly Property Item(ByVal index As Integer) As System.Windows.Forms.Button
        Get
            Return DirectCast(List(index), System.Windows.Forms.Button)
        End Get
    End Property

    Public Function addItem(ByVal theName As String, Optional ByVal theWidth As Single = 30, Optional ByVal theHeight As Single = 30) As System.Windows.Forms.Button
        '向数组加入一个button 
        Dim button As System.Windows.Forms.Button = New Windows.Forms.Button
        List.Add(button)
        parentControl.Controls.Add(button)
        button.Tag = Me.Count
        ' Placement uses the 1-based count: with singleNum 4, the 6th button gets Top
        ' (Ceiling(6/4)-1)*35 = 35 and Left (6 Mod 4 - 1)*35 = 35; singleNum must be above zero.
        button.Top = (Math.Ceiling(Me.Count / singleNum) - 1) * 35
        ' A count that ends a row (Mod gives 0, as for the 4th of 4) goes in the last column.
        If (Me.Count Mod singleNum) = 0 Then
            button.Left = (singleNum - 1) * 35
        Else
            button.Left = ((Me.Count Mod singleNum) - 1) * 35
        End If
        button.Width = theWidth
        button.Height = theHeight
        button.Text = theName
        Return button
    End Function

    Public Function removeItem() As System.Windows.Forms.Button
        '从数组中删除一个button 
        If Me.Count > 0 Then
            parentControl.Controls.Remove(Me.Item(Me.Count - 1))
            List.RemoveAt(Me.Count - 1)
            If Me.Count > 0 Then
                Return Me.Item(Me.Count - 1)
            End If
            Return Nothing
        Else
            Return Nothing
        End If
    End Function
End Class
