Partial Friend Class QDuPropItemBase
    Inherits System.Windows.Forms.Panel

    Protected WithEvents oLabel As QDiLabel

    Protected WithEvents oDefault As QDuPropItemDefault
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If Disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)

    End Sub

    'NOTE: The following procedure is required by the Windows Form Designer
    '
    <DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.oLabel = New QDiLabel
        Me.oDefault = New QDuPropItemDefault
        Me.oLayoutVertical = New QDdLayoutProperty(Me.components)
        Me.pToolTip = New Windows.Forms.ToolTip(Me.components)
        CType(Me.oDefault, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(oLayoutVertical, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'oLabel
        '
        Me.oLabel.AutoHeight = True
        Me.oLabel.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.oLabel.Location = New System.Drawing.Point(2, 0)
        Me.oLabel.Name = "oLabel"
        Me.oLabel.Size = New System.Drawing.Size(260, 15)
        Me.oLabel.TabIndex = 3
        Me.oLabel.Text = "Label"
        '
        'oDefault
        '
        Me.oDefault.AutoHeight = True
        Me.oDefault.AutoWidth = True
        Me.oDefault.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.oDefault.Location = New System.Drawing.Point(2, 15)
        Me.oDefault.Name = "oDefault"
        Me.oDefault.Size = New System.Drawing.Size(23, 317)
        Me.oDefault.TabIndex = 2
        Me.oDefault.Text = "Use precalculated setting"
        '
        'oLayoutVertical
        '
        Me.oLayoutVertical.ItemSpace = 0
        Me.oLayoutVertical.LayoutContainer = Me
        Me.oLayoutVertical.LayoutDirection = QDeLayoutDirection.Vertical
        '
        'QDuPropItemBase
        '
        Me.BackColor = System.Drawing.Color.PaleGoldenrod
        Me.Controls.Add(Me.oLabel)
        Me.Controls.Add(Me.oDefault)
        Me.Padding = New System.Windows.Forms.Padding(1, 0, 1, 0)
        Me.Size = New System.Drawing.Size(264, 32)
        CType(Me.oDefault, System.ComponentModel.ISupportInitialize).EndInit()
        CType(oLayoutVertical, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    ''' <exclude/>
    Friend WithEvents oLayoutVertical As QDdLayoutProperty

    Protected WithEvents pToolTip As System.Windows.Forms.ToolTip

End Class
