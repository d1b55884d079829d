''' <summary>
''' A modal dialog for editing four hierarchy settings. The caller sets the public fields, and
''' ShowDialog copies them into the text boxes. When a characteristic is given, ShowDialog also
''' enables each box from that characteristic's hierarchy flags. OK writes the box texts back into
''' the fields, while Cancel closes the form and leaves the fields unchanged.
''' </summary>
Friend Class QDfHierarchySelect

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Public Characteristic As QDbCharacteristic = Nothing
    Public HierarchyName As String = Nothing
    Public HierarchyVersion As String = Nothing
    Public HierarchyDateTo As String = Nothing
    Public HierarchyTHJT As String = Nothing

    Public Overloads Function ShowDialog() As DialogResult
        Me.oName.Text = Me.HierarchyName
        Me.oVersion.Text = Me.HierarchyVersion
        Me.oDateTo.Text = Me.HierarchyDateTo
        Me.oTHJT.Text = Me.HierarchyTHJT
        ' Without a characteristic, the boxes keep their designer enabled state. For example, if
        ' hierarchies exist and are structure time dependent but not joinable, the name and date
        ' boxes are enabled and the last box stays disabled.
        If Not Me.Characteristic Is Nothing Then
            Dim xExist As Boolean = Me.Characteristic.HierarchiesExist
            Me.oName.Enabled = xExist
            Me.oVersion.Enabled = xExist AndAlso Me.Characteristic.HierarchiesVersionDependent
            Me.oDateTo.Enabled = xExist AndAlso (Me.Characteristic.HierarchiesTimeDependent OrElse Me.Characteristic.HierarchiesStructureTimeDependent)
            Me.oTHJT.Enabled = xExist AndAlso Me.Characteristic.HierarchiesStructureTimeDependent AndAlso Me.Characteristic.HierarchiesJoinable
        End If
        Return MyBase.ShowDialog()

    End Function

    Private Sub oOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles oOk.Click
        Me.HierarchyName = Me.oName.Text
        Me.HierarchyVersion = Me.oVersion.Text
        Me.HierarchyDateTo = Me.oDateTo.Text
        Me.HierarchyTHJT = Me.oTHJT.Text

        Me.Close()

    End Sub

    Private Sub oCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles oCancel.Click
        Me.Close()

    End Sub

End Class
