''' <summary>
''' A dialog that shows whatever control it is given. The HostedControl setter swaps that control
''' into the form's Controls and docks it to fill, and ShowDialog brings it to the front before
''' showing the form modally. Both buttons only close the form.
''' </summary>
Friend Class QDfHostControl

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Private mHostedControl As System.Windows.Forms.Control = Nothing

    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
        Public Property HostedControl() As System.Windows.Forms.Control
        Get
            ' If the control was removed from Controls elsewhere, the stale reference is dropped
            ' so the getter returns Nothing.
            If Me.Controls.Contains(Me.mHostedControl) = False Then
                Me.mHostedControl = Nothing
            End If
            Return Me.mHostedControl
        End Get
        Set(ByVal Value As System.Windows.Forms.Control)
            If Not Me.mHostedControl Is Nothing Then
                Me.Controls.Remove(Me.mHostedControl)
            End If
            Me.mHostedControl = Value
            If Not Me.mHostedControl Is Nothing Then
                Me.Controls.Add(Me.mHostedControl)
                Me.mHostedControl.Dock = System.Windows.Forms.DockStyle.Fill
            End If
        End Set
    End Property

    Public Overloads Function ShowDialog() As DialogResult
        ' HostedControl must be set first, or this line throws. Fronting the filled control makes
        ' it dock last, so it takes only the space left by other docked children.
        Me.mHostedControl.BringToFront()
        Return MyBase.ShowDialog()
    End Function

    Private Sub oButtonOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles oButtonOK.Click
        Me.Close()
    End Sub

    Private Sub oButtonCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles oButtonCancel.Click
        Me.Close()
    End Sub

End Class
