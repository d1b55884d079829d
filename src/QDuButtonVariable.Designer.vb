Partial Class QDuButtonVariable
    Inherits Syncfusion.Windows.Forms.ButtonAdv

    Friend WithEvents oToolTip As ToolTip
    Private components As System.ComponentModel.IContainer

    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.oToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.SuspendLayout()
        '
        'QDuButtonVariable
        '
        Me.ResumeLayout(False)

    End Sub

End Class
