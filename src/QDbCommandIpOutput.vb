''' <summary>
''' Writes the debug output of the current query's info provider to a file. The command is not
''' undoable, not changing and not context dependent. It is visible only when the application data
''' enables IP output, and it is enabled unless user settings disable it.
''' </summary>
Class QDbCommandIpOutput
    Inherits QDbCommandBase

    '-------------------------------------------------------------------------------
    'Command name and selection data.
    Protected Overloads Overrides Sub Init()
        Init("IpOutput", -1, "", "IP Output")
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

        lVisible = ApplicationData.IpOutput
        ' Visibility and enabling come from different sources, so the command can be shown but
        ' disabled.
        SetVisibility(lVisible, Not QDgUserSettings.Disable, iForce)
    End Sub

    '------------------------------------------------------------------------------
    'This function contains the actual operations performed by the command.
    Protected Overloads Overrides Function ExecuteCommand() As Boolean

        ' The command reports True whatever the file write produces.
        CurrentQuery.InfoProvider.DebugOutputToFile()
        Return True

    End Function
End Class
