''' <summary>
''' Adds nothing to the Windows Forms Panel it inherits and behaves exactly like it.
''' </summary>
Friend Class QDiPanel
    Inherits Panel
End Class
