''' <summary>
''' Docked pane of the main window that holds the property selector and the property pages.
''' </summary>
Friend Class QDuHostControl
    Inherits System.Windows.Forms.UserControl
End Class
