''' <summary>
''' Class that holds all information about the requested delete action.
''' </summary>
''' <remarks></remarks>
Friend Class QDbDeleteInfo
    Implements ICloneable


    Public DeleteType As QDeMode
    Public AreaType As QDeAreaType
    Public IsDelete As Boolean


    Public Sub New(ByVal iDeleteType As QDeMode, ByVal iAreaType As QDeAreaType)
        DeleteType = iDeleteType
        AreaType = iAreaType
        ' A new request starts with IsDelete False.
        IsDelete = False
    End Sub

    Public Function Clone() As Object Implements System.ICloneable.Clone
        ' All three fields are enums or Booleans, so the shallow copy is fully independent of the
        ' original.
        Clone = Me.MemberwiseClone()
    End Function

End Class
