''' <summary>
''' View command for the conditions pane. With a query present it is always visible and enabled;
''' without one, the base rule leaves it visible but disabled.
''' </summary>
Friend Class QDbCommandViewConditions
    Inherits QDbCommandViewBase

    Protected Overrides Sub Init()
        Init("ViewConditions", QDgConstants.IconId.Conditions, "008", "Conditions", QDeAreaType.Condition)
    End Sub

    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub

    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub

    Public Overrides Sub UpdateVisibleState(Optional ByVal iForce As Boolean = False)
        Dim lEnabled As Boolean = True
        If CurrentQuery Is Nothing Then
            MyBase.UpdateVisibleState(iForce)
        Else
            SetVisibility(True, lEnabled, iForce)
        End If
    End Sub

End Class
