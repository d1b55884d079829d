''' <summary>
''' Holds three commands tied to QDgDebug. One turns the current query, or a held element, into
''' HTML; one does the same for the element last clicked; and one switches technical names to UID
''' display. The two HTML commands are visible only when the Table2HTML capability allows it, are
''' enabled unless user settings disable them, and are not undoable, changing or context dependent.
''' The UID toggle is visible and enabled only for debug users.
''' </summary>
Class QDbCommandTable2HTML
    Inherits QDbCommandBase
    ''' <summary>
    ''' This is the element to export. Both constructors set it to Nothing, and while it is Nothing,
    ''' ExecuteCommand exports the current query instead.
    ''' </summary>
    Private mElement As QDbElement

    '-------------------------------------------------------------------------------
    'Command name and selection data.
    Protected Overloads Overrides Sub Init()
        Init("Table2HTML", -1, "", "Table2HTML")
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
        mElement = Nothing
    End Sub

    '-------------------------------------------------------------------------------
    'Copy constructor.
    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
        mElement = Nothing
    End Sub

    '-------------------------------------------------------------------------------
    ''' <exclude/>	
    Public Overloads Overrides Sub UpdateVisibleState(Optional ByVal iForce As Boolean = False)
        Dim lVisible As Boolean

        lVisible = QDgCapabilities.IsTable2HtmlAllowed
        SetVisibility(lVisible, Not QDgUserSettings.Disable, iForce)
    End Sub

    '------------------------------------------------------------------------------
    'This function contains the actual operations performed by the command.
    Protected Overloads Overrides Function ExecuteCommand() As Boolean
        ' With no held element, the whole current query is exported; otherwise the held element
        ' prepares its own table.
        If mElement Is Nothing Then
            QDgDebug.Table2HTML4CurrentQuery()
        Else
            mElement.Table2HtmlPrepare()
        End If
        Return True

    End Function
End Class
'-------------------------------------------------------------------------------
Class QDbCommandTable2HTML4Element
    Inherits QDbCommandBase

    '-------------------------------------------------------------------------------
    'Command name and selection data.
    Protected Overloads Overrides Sub Init()
        Init("Table2HTML4Element", -1, "", "to html")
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

    '-------------------------------------------------------------------------------
    ''' <exclude/>	
    Public Overloads Overrides Sub UpdateVisibleState(Optional ByVal iForce As Boolean = False)
        Dim lVisible As Boolean

        lVisible = QDgCapabilities.IsTable2HtmlAllowed
        SetVisibility(lVisible, Not QDgUserSettings.Disable, iForce)
    End Sub

    '------------------------------------------------------------------------------
    'This function contains the actual operations performed by the command.
    Protected Overloads Overrides Function ExecuteCommand() As Boolean
        ' Nothing happens when no element has been clicked. The function has no Return, so it
        ' yields False, the Boolean default, in every case.
        If QDgDebug.LastClickedElement IsNot Nothing Then
            QDgDebug.LastClickedElement.Table2HtmlPrepare()
        End If
    End Function
End Class
'-------------------------------------------------------------------------------
Class QDbCommandTechnicalNameUID
    Inherits QDbCommandTechnicalNameToggle

    '-------------------------------------------------------------------------------
    'Command name and selection data.
    Protected Overloads Overrides Sub Init()
        ' This calls the base four-argument Init directly, so the toggle base class does the
        ' initialisation with this command's name and text.
        MyBase.Init("TechnicalNameUID", -1, "439", "UID")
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

    '-------------------------------------------------------------------------------
    'This function contains the actual operations performed by the command.
    Protected Overloads Overrides Function ExecuteCommand() As Boolean
        ' The presentation is set before ChangeCheckState so the check state reflects UID. The
        ' function has no Return and yields False.
        ApplicationData.TechnicalNamePresentation = QDeTechnicalNamePresentation.UID
        ChangeCheckState()
    End Function

    ''' <exclude/>	
    Public Overloads Overrides Sub UpdateVisibleState(Optional ByVal iForce As Boolean = False)
        SetVisibility(QDgDebug.IsDebugUser, QDgDebug.IsDebugUser, iForce)
        ' A forced update also re-syncs the check mark, so it matches the current presentation
        ' even when that presentation was set elsewhere.
        If iForce Then ChangeCheckState()
    End Sub
End Class
