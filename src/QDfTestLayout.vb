''' <summary>
''' Handles its own Load event with an empty handler, so loading adds nothing.
''' </summary>
Public Class QDfTestLayout

    Private Sub QDfTestLayout_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub
End Class
