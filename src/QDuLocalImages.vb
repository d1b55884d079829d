''' <summary>
''' The designer's own small images, in the order of QDgConstants.LocalIconIndex. The images are
''' not among the program's files: blank placeholders stand in their places.
''' </summary>
Friend Class QDuLocalImages
    Inherits System.ComponentModel.Component

    Private mLocalImageList As New ImageList

    Public Sub New()
        MyBase.New()
        Dim lCount As Integer = [Enum].GetValues(GetType(QDgConstants).GetNestedType("LocalIconIndex", Reflection.BindingFlags.NonPublic)).Length
        mLocalImageList.ColorDepth = ColorDepth.Depth32Bit
        mLocalImageList.ImageSize = New Size(16, 16)
        For lIndex As Integer = 1 To lCount
            mLocalImageList.Images.Add(New Bitmap(16, 16))
        Next
    End Sub

    Public ReadOnly Property LocalImageList() As ImageList
        Get
            Return mLocalImageList
        End Get
    End Property

End Class
