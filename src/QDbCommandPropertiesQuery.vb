''' -------------------------------------------------------------------------
''' <summary>
''' Class implements the command to open the properties  modal dialog box 
''' </summary>
''' -------------------------------------------------------------------------
Friend Class QDbCommandPropertiesQuery
    Inherits QDbCommandBase

    Protected Overrides Sub Init()
        Init("PropertiesQuery", QDgConstants.IconId.PropertiesQuery, "026", "Query Properties")
    End Sub

    Protected Overloads Overrides Sub init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
        pToolTip = QDgGlobal.TextPool("028", "Query Properties")
        pIsUndoable = False
        pIsContextDependent = False
        pIsChanging = False
    End Sub

#Region "Constructors"
    Public Sub New(ByVal iApplicationData As QDbApplicationData) 'Constructor for application-level-Command
        MyBase.New(iApplicationData)
    End Sub
    Public Sub New(ByVal iCommand As QDbCommandBase) 'Constructor for workspace-level-Command
        MyBase.New(iCommand)
    End Sub
#End Region

    ''' <summary>
    ''' Opens the ViewProperties view for the whole query. The order matters: the current view
    ''' is deselected first, then the context is recalculated to the query, then the view opens,
    ''' so the dialog shows the query and not the previous selection.
    ''' </summary>
    Protected Overrides Function ExecuteCommand() As Boolean
        'Here CurrentCommand refers to the ViewProperties command (not to PropertiesQuery)
        DeselectCurrentView()
        'Set element to be showed in properties dlg
        CurrentCommandManager.CalculateContext(CurrentQuery)
        CurrentCommandManager.DoViewCommand("ViewProperties", QDeViewOpenMode.Open)
        Return True
    End Function

    ''' ----------------------------------------------------------------------------------------------------------------                      
    ''' <summary>
    ''' Causes the menu item that represents this command to be redrawn with the appropriate status 
    ''' </summary>
    ''' ----------------------------------------------------------------------------------------------------------------
    Public Overrides Sub UpdateVisibleState(Optional ByVal iForce As Boolean = False)
        If CurrentQuery Is Nothing Then
            SetVisibility(True, False, iForce)
        Else
            ' Always visible. Enabled only when a query exists and its InfoProvider is not the
            ' Empty instance.
            SetVisibility(True, CurrentQuery.InfoProvider IsNot QDbInfoProvider.Empty, iForce)
        End If
    End Sub

End Class
