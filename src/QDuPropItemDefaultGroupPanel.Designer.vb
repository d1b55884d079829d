Partial Friend Class QDuPropItemDefaultGroupPanel
    Inherits QDiPanel

    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'QDuPropItemDefaultGroupPanel
        '
        Me.ResumeLayout(False)

    End Sub

End Class
