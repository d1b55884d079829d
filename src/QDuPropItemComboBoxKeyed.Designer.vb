Partial Friend Class QDuPropItemComboBoxKeyed
	Inherits QDuPropItemComboBoxVariable

#Region " Windows Form Designer generated code "

	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.  
	'Do not modify it using the code editor.
       Private Sub InitializeComponent()
           CType(Me.oDefault, System.ComponentModel.ISupportInitialize).BeginInit()
           CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
           Me.SuspendLayout()
           '
           'QDuPropItemComboBoxKeyed
           '
           Me.Controls.SetChildIndex(Me.oDefault, 0)
           Me.Controls.SetChildIndex(Me.oLabel, 0)
           CType(Me.oDefault, System.ComponentModel.ISupportInitialize).EndInit()
           CType(Me, System.ComponentModel.ISupportInitialize).EndInit()
           Me.ResumeLayout(False)

       End Sub

#End Region

   End Class
