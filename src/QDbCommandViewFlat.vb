''' <summary>
''' View command for the tabular mode view. Its visibility override always hides and disables it,
''' whatever the query state.
''' </summary>
Friend Class QDbCommandViewFlat
    Inherits QDbCommandViewBase

    Protected Overrides Sub Init()
        Init("ViewFlat", QDgConstants.IconId.FlatMode, "018", "Tabular mode", QDeAreaType.Flat)
    End Sub

    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub

    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub

    Public Overrides Sub UpdateVisibleState(Optional ByVal iForce As Boolean = False)
        SetVisibility(False, False, iForce)
    End Sub

End Class
