''' <summary>
''' Redisplays the current query in the main window. The command is always visible and enabled, and
''' it is not undoable, not changing and not context dependent.
''' </summary>
Class QDbCommandRefresh
    Inherits QDbCommandBase

    '-------------------------------------------------------------------------------
    'Command name and selection data.
    Protected Overloads Overrides Sub Init()
        Init("Refresh", QDgConstants.IconId.Refresh, "596", "Refresh")
    End Sub

    Protected Overloads Overrides Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)

        pIsUndoable = False
        pIsChanging = False
        pIsContextDependent = False

    End Sub

    '-------------------------------------------------------------------------------
    'Constructor.
    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)

    End Sub

    '-------------------------------------------------------------------------------
    'Copy constructor.
    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)

    End Sub

    ''' <exclude/>	
    Public Overloads Overrides Sub UpdateVisibleState(Optional ByVal iForce As Boolean = False)
        SetVisibility(True, True, iForce)
    End Sub

    'Command execution function.
    Protected Overloads Overrides Function ExecuteCommand() As Boolean
        ' Both the query and the main window must exist, or nothing is drawn. The command still
        ' returns True in that case, so a refresh with no query open counts as done.
        If CurrentQuery IsNot Nothing AndAlso MainWindow IsNot Nothing Then
            QDbViewManager.Display(CurrentQuery, MainWindow)
        End If
        Return True
    End Function

End Class
