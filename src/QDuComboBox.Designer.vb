Partial Friend Class QDuComboBox

    #Region "Implementation"

    #Region "Component Designer generated code"

    ''' <summary>
    ''' Initializes the component.
    ''' </summary>
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        Me.ResumeLayout(False)

    End Sub

    #End Region

    #End Region
End Class
