''' <summary>
''' Class that cannot be instantiated, holding a constant folder path and a changeable shared
''' default.
''' </summary>
Friend Class QDgTableServices


    Private Sub New()
        'nothing
    End Sub

    Public Const FilePath As String = "P:\dev\com.sap.bi.et.QueryDesigner\_Test"
    Public Shared DefaultPath As String = FilePath

End Class
