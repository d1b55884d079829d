''' <summary>
''' Applies the text typed into the first view of the command context to the QDbElement behind that
''' view, and keeps the old and new text so the change can be undone and redone. ExecuteCommand
''' closes the view's edit and compares the view text with the stored text. Only on a real
''' difference does it fill pUndoBuffer with the resolved old text and pRedoBuffer with the new
''' text, then apply the new text through Redo. Undo and Redo each write one buffer into
''' pElement.Text.Value and then ask the command manager to update the current context, so both rely
''' on ExecuteCommand having set pElement first.
''' </summary>
Friend Class QDbCommandEditText
    Inherits QDbCommandBase

    Protected pUndoBuffer As String
    Protected pRedoBuffer As String
    Protected pElement As QDbElement

    '***************************************************************************
    'Description: Init
    '***************************************************************************
    Protected Overrides Sub Init()
        Init("EditText", -1, "096", "Edit text")
    End Sub

    Protected Overrides Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
        ' pIsChanging starts False and is set True only after ExecuteCommand has applied a change.
        pIsChanging = False
        pIsContextDependent = True
        MyBase.UpdateVisibleState(False)
    End Sub

    '***************************************************************************
    'Description: Initializes the object
    '***************************************************************************
    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub

    '***************************************************************************
    'Description: Initializes the object by copying another one
    '***************************************************************************
    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub

    '***************************************************************************
    'Description: ExecuteCommand
    '***************************************************************************
    Protected Overrides Function ExecuteCommand() As Boolean
        Dim lView As IQDView
        Dim lIsChanged As Boolean
        lView = CurrentCommandContext.FirstView
        ' The edit is closed before lView.Text is read, so the comparison below uses the text as
        ' it stands when editing ends.
        lView.TextEditEnd()
        If TypeOf lView.ModelObject Is QDbElement Then
            pElement = CType(lView.ModelObject, QDbElement)
            lIsChanged = (pElement.Text.Value <> lView.Text)
            ' When the element's text is flagged as default, a mismatch with Value is checked
            ' again against ValueDefault, so typing exactly the default text records nothing and
            ' the function returns False.
            If lIsChanged AndAlso CType(pElement.Text, QDpString).IsDefault Then lIsChanged = (pElement.Text.ValueDefault <> lView.Text)
            If lIsChanged Then
                ' The undo buffer takes the resolved text, which Undo later writes back as a plain
                ' Value.
                pUndoBuffer = String.Copy(pElement.Text.ValueResolved)
                pRedoBuffer = String.Copy(lView.Text)
                ' Redo always returns True, so the function returns True only when a change was
                ' applied; with no change or a non-element model object it keeps the default
                ' False.
                ExecuteCommand = Redo()
                pIsChanging = True
            End If
        End If

    End Function

    '***************************************************************************
    'Description: If command can be undone -> yes
    '***************************************************************************
    Public Overrides Function Undo() As Boolean
        pElement.Text.Value = String.Copy(pUndoBuffer)
        CurrentCommandManager.InvokeUpdateContext(CurrentCommandContext)
        Return True
    End Function

    '***************************************************************************
    'Description: If command can be redone -> yes
    '***************************************************************************
    Public Overrides Function Redo() As Boolean
        pElement.Text.Value = String.Copy(pRedoBuffer)
        CurrentCommandManager.InvokeUpdateContext(CurrentCommandContext)
        Return True
    End Function

End Class
