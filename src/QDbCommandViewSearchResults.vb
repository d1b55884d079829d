''' <summary>
''' View command for the search results pane. Only debug users see it or can use it, the same rule
''' as the search commands.
''' </summary>
Friend Class QDbCommandViewSearchResults
    Inherits QDbCommandViewBase

    Protected Overrides Sub Init()
        Init("ViewSearchResults", QDgConstants.IconId.Search, "035", "Search results")
    End Sub

    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub

    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub

    Public Overrides Sub UpdateVisibleState(Optional ByVal iForce As Boolean = False)
        Dim lVal As Boolean = QDgDebug.IsDebugUser
        SetVisibility(lVal, lVal, iForce)
    End Sub

End Class
