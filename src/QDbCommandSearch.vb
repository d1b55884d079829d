''' <summary>
''' Search command that neither changes nor undoes anything. Only debug users see it or can use it,
''' and SearchNext reuses its setup and its visibility rule.
''' </summary>
Friend Class QDbCommandSearch
    Inherits QDbCommandBase

    Protected Overrides Sub Init()
        Init("Search", QDgConstants.IconId.Search, "033", "Search")
    End Sub

    Protected Overrides Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
        pIsUndoable = False
        pIsChanging = False
        pIsContextDependent = False
    End Sub
    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub

    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub
    Public Overrides Sub UpdateVisibleState(Optional ByVal iForce As Boolean = False)
        ' Visibility and enabled state come from the same flag, so other users never see the
        ' command.
        Dim lVal As Boolean = QDgDebug.IsDebugUser
        SetVisibility(lVal, lVal, iForce)
    End Sub

End Class
