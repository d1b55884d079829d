''' <summary>
''' Debug window: shows the protocol tree of an object (IQDDebugSupport.DebugTreeNode) under a
''' root node, as a dialog titled with the object's short debug text.
''' </summary>
Friend Class QDfDebugWindow
    Inherits System.Windows.Forms.Form

    Private WithEvents oTree As New Syncfusion.Windows.Forms.Tools.TreeViewAdv

    Public Sub New()
        MyBase.New()
        oTree.Dock = DockStyle.Fill
        Controls.Add(oTree)
        Size = New Size(600, 500)
        StartPosition = FormStartPosition.CenterParent
    End Sub

    Public Overloads Function ShowDialog(ByVal iInstance As IQDDebugSupport, ByVal iRoot As QDbProtocolNode) As DialogResult
        Text = iInstance._Debug
        oTree.Nodes.Add(iRoot)
        oTree.ExpandAll()
        Return ShowDialog()
    End Function

End Class
