''' <summary>
''' Search-next command that differs from the search command only in name, icon and text, and
''' inherits its debug-user-only visibility.
''' </summary>
Friend Class QDbCommandSearchNext
    Inherits QDbCommandSearch

    Protected Overrides Sub Init()
        Init("SearchNext", QDgConstants.IconId.SearchNext, "034", "Search next")
    End Sub

    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub

    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub
End Class
