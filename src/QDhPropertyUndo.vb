''' <summary>
''' Snapshot of one property's name, value and default flag, which QDpPropertyBase.ToUndo fills and
''' FromUndo reapplies.
''' </summary>
Friend Class QDhPropertyUndo
    Public Name As String
    Public Value As Object
    Public IsDefault As Boolean

    Public Sub New()

    End Sub
    Public Sub New(ByVal iName As String, ByVal iValue As Object, ByVal iIsDefault As Boolean)
        Name = iName
        Value = iValue
        IsDefault = iIsDefault
    End Sub

End Class
