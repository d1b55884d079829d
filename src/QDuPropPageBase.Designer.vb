Partial Class QDuPropPageBase

	' Required by the Control Designer
	Private Sub InitializeComponent()
		Me.SuspendLayout()
		'
		' QDuPropPageBase
		' 
		Me.Name = "QDuPropPageBase"
		Me.ResumeLayout(False)
	End Sub 'InitializeComponent

End Class 'QDuPropPageBase
