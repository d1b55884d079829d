''' <summary>
''' Exposes the ListView's protected CreateHandle so callers can force creation of the native window
''' handle.
''' </summary>
Class QDiListView
    Inherits System.Windows.Forms.ListView
    Public Sub ForceCreateHandle()
        MyBase.CreateHandle()
    End Sub
End Class
