Partial Class QDiGroupBox
    Inherits QDiPanel

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private WithEvents oLayout As QDdLayoutBase

    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        oLayout = New QDdLayoutBase(components)
        CType(oLayout, System.ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        '
        'oLayout
        '
        CType(oLayout, System.ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
    End Sub

End Class
