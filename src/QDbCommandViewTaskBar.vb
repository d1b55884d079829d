''' <summary>
''' View command for the tasks pane, bound to no area type and always visible and enabled.
''' </summary>
Friend Class QDbCommandViewTaskBar
    Inherits QDbCommandViewBase


    Protected Overrides Sub Init()
        Init("ViewTaskBar", QDgConstants.IconId.TaskBar, "037", "Tasks")
    End Sub

    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub

    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub

    Public Overrides Sub UpdateVisibleState(Optional ByVal iForce As Boolean = False)
        SetVisibility(True, True, iForce)
    End Sub

End Class
