Partial Class QDiEditControl
    Inherits Syncfusion.Windows.Forms.Edit.EditControl

    Private Sub InitializeComponent()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'QDiEditControl
        '
        Me.Name = "QDiEditControl"
        Me.StatusBarSettings.StatusPanel.MinWidth = 70
        Me.StatusBarSettings.TextPanel.AutoSize = True
        Me.StatusBarSettings.Visible = True
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
End Class
