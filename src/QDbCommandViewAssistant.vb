''' <summary>
''' View command for the assistant pane. Only debug users see it, but it is always enabled, and it
''' passes no area type to Init.
''' </summary>
Friend Class QDbCommandViewAssistant
    Inherits QDbCommandViewBase


    Protected Overrides Sub Init()
        Init("ViewAssistant", QDgConstants.IconId.Assistant, "001", "Assistant")
    End Sub

    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub

    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub

    Public Overrides Sub UpdateVisibleState(Optional ByVal iForce As Boolean = False)
        Dim lVal As Boolean = QDgDebug.IsDebugUser
        SetVisibility(lVal, True, iForce)
    End Sub

End Class
