''' <summary>
''' Builds the class's components through InitializeComponent whenever an instance is created.
''' </summary>
Friend Class QDfTest2

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
