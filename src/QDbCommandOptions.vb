' Shows the options dialog and makes its outcome undoable. A single shared QDfOptions form is
' reused and reinitialized on each execution. A reference to the current user settings is kept
' before the dialog appears: OK saves, and any other result rolls back through Undo. Undo and Redo
' each store the current settings for the opposite direction, restore the other snapshot, save,
' and reapply the settings to the application.
Imports com.sap.bi.et.BExSharedImageList

''' ---------------------------------------------------------------------------------------------------
''' <summary>
''' Class implements interaction with the options dialog and saving of options, if needed
''' </summary>
''' ---------------------------------------------------------------------------------------------------
Friend Class QDbCommandOptions
    Inherits QDbCommandBase

#Region "Class Variables"

    ''' <summary>
    ''' Shared by all instances. It is created on the first execution and reinitialized with the
    ''' application data each time.
    ''' </summary>
    Private Shared mOptions As QDfOptions

    ''' <summary>
    ''' Snapshots exchanged by Undo and Redo. Each one stores the current settings in the other
    ''' field before restoring.
    ''' </summary>
    Private mUndoSettings As QDgUserSettings.QDsUserSettings
    Private mRedoSettings As QDgUserSettings.QDsUserSettings

#End Region

#Region "Constructors/Destructors"
    Protected Overrides Sub Init()
        Init("Options", QDgConstants.IconId.Nil, "023", "Options...")
    End Sub

    Protected Overloads Overrides Sub init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
        ' Undoable, but not counted as changing the query. It runs unthreaded and does not depend
        ' on the selection.
        pIsUndoable = True
        pIsChanging = False
        pIsThreaded = False
        pIsContextDependent = False
    End Sub

#Region "Constructors"

    Public Sub New(ByVal iApplicationData As QDbApplicationData) 'Constructor for application-level-Command
        MyBase.New(iApplicationData)
    End Sub
    Public Sub New(ByVal iCommand As QDbCommandBase) 'Constructor for workspace-level-Command
        MyBase.New(iCommand)
    End Sub
#End Region 'Constructors - region


#End Region

#Region "Properties"
#End Region 'Properties - region

#Region "Methods"
    ''' ------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Execute options-command
    ''' </summary>
    ''' ------------------------------------------------------------------------------------------------------
    Protected Overrides Function ExecuteCommand() As Boolean

        'For the options dialog use a static instance for speed and event handling reasons
        If mOptions Is Nothing Then
            mOptions = New QDfOptions()
        End If
        mOptions.Initialize(ApplicationData)
        ' Taken before the dialog opens, so Undo has the settings from before any edit.
        mUndoSettings = QDgUserSettings.Settings

        Dim lDS As DialogResult = mOptions.ShowDialog()
        If lDS = DialogResult.OK Then
            QDgUserSettings.Save()
        Else
            ' Cancel and every other non-OK result run the full Undo, which also fills
            ' mRedoSettings, saves, and reapplies the settings.
            Undo()
        End If

        ' The command always reports success, whatever the dialog result.
        Return True

    End Function

    ''' <summary>
    ''' Restores the snapshot from before the dialog and keeps the current settings for Redo.
    ''' </summary>
    Public Overrides Function Undo() As Boolean
        mRedoSettings = QDgUserSettings.Settings
        QDgUserSettings.FromUndo(mUndoSettings)
        QDgUserSettings.Save()
        ApplicationData.ApplyUserSettings()
        Return True
    End Function

    ''' <summary>
    ''' Mirror of Undo: it restores the redo snapshot and keeps the current settings as the new undo
    ''' snapshot.
    ''' </summary>
    Public Overrides Function Redo() As Boolean
        mUndoSettings = QDgUserSettings.Settings
        QDgUserSettings.FromUndo(mRedoSettings)
        QDgUserSettings.Save()
        ApplicationData.ApplyUserSettings()
        Return True
    End Function

    ''' ------------------------------------------------------------------------------------------------------
    ''' <summary>
    ''' Overriden from baseclass. The command is hidden; it is disabled if QDgUserSettings.Disable is set.
    ''' </summary>
    ''' ------------------------------------------------------------------------------------------------------
    Public Overrides Sub UpdateVisibleState(Optional ByVal iForce As Boolean = False)
        Dim lVisible As Boolean = False

        ' Always hidden. It is enabled unless QDgUserSettings.Disable is set.
        SetVisibility(lVisible, Not (QDgUserSettings.Disable), iForce)
    End Sub

#End Region 'Methods - region

End Class
