' Opens a modal editor for the element shown in the current view and writes the outcome back to
' the model. ExecuteCommand first claims Display access on the element, subscribes to its Reloaded
' event and dispatches on the element's type to one of five Edit functions. Each Edit function
' takes a dialog from a pool, pushes the dialog's command manager and captures an undo snapshot
' before showing the dialog. On Cancel it calls Undo, and on every path it pops the manager and
' returns the dialog to its pool. The result then decides whether the element is flagged changed
' and has its values updated.
Imports Syncfusion.Windows.Forms.Tools
Imports com.sap.bi.et.common
Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.common.detom
Imports com.sap.bi.et.common.dufeye

Friend Class QDbCommandEditElement
    Inherits QDbCommandEdit

    'undo redo
    Private mUndoBuffer As QDbUndoRedoBuffer
    Private mRedoBuffer As QDbUndoRedoBuffer
    ''' <summary>
    ''' Uid of the element this command last opened. Redo acts only when it still matches the root
    ''' element of the undo buffer.
    ''' </summary>
    Private mElementUid As String

    ''' <summary>
    ''' When set by a caller, NewCommandContext returns this context instead of building one, so the
    ''' command can be run against a context chosen outside it.
    ''' </summary>
    Public ProvideCommandContext As QDbCommandContext

    ''' <summary>
    ''' True after ExecuteCommand found nothing to refresh: the user cancelled, access was refused,
    ''' or the element type has no editor here.
    ''' </summary>
    Private mCanceled As Boolean

    Private mElementReloaded As Boolean

    Protected Overrides Sub Init()
        ' The text key and default text match the Text case of Description, which gives the same
        ' label when not in display mode.
        Init("EditElement", QDgConstants.IconId.Edit, "095", "Edit...")
    End Sub
    Protected Overrides Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
        pIsThreaded = False
        ' The command depends on the selected view, so a context change must always refresh its
        ' state.
        pContextChangedForce = True
        pIsContextDependent = True
        pIsQueryDisplayModeEnabled = True
    End Sub

    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
        mElementReloaded = False
    End Sub

    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
        mElementReloaded = False
    End Sub

    Public Overrides ReadOnly Property NewCommandContext() As QDbCommandContext
        Get
            If ProvideCommandContext Is Nothing Then
                Return MyBase.NewCommandContext
            Else
                Return ProvideCommandContext
            End If
        End Get
    End Property

    Public ReadOnly Property Canceled() As Boolean
        Get
            Canceled = mCanceled
        End Get
    End Property
    Protected Overrides Function ExecuteCommand() As Boolean
        Dim lSelectedView As IQDView
        Dim lRefreshModel As Boolean = False
        Dim lRefresh As Boolean = False

        ' The command acts only on the element of the current context's view. It asserts one is
        ' present, and with no view it returns False without touching mCanceled.
        lSelectedView = CurrentCommandContext.View
        Log.Debug.Assert(lSelectedView IsNot Nothing, QDgGlobal.DisplayClassAndMethod() + "- Viewer missing", "")
        If lSelectedView IsNot Nothing Then
            ' Object-specific processing
            If TypeOf lSelectedView.ModelObject Is QDbElement Then
                Dim lObj As QDbElement

                lObj = CType(lSelectedView.ModelObject, QDbElement)

                ' set the access flag to 'DISPLAY' so that simultaneous EDIT commands are avoided.
                If lObj.RequestAccessLevel(QDeAccess.Display) Then
                    mElementUid = lObj.Uid
                    mElementReloaded = False
                    ' Handle the reload event
                    AddHandler lObj.Reloaded, AddressOf ElementReloadedHandler

                    ' Only the first matching Case runs. Conditions and exceptions report through
                    ' lRefresh, which is turned into a changed flag below, while the other editors
                    ' set lRefreshModel directly.
                    Select Case True
                        Case TypeOf lObj Is QDbVariable
                            lRefreshModel = EditVariable(lSelectedView)

                        Case TypeOf lObj Is QDbCondition
                            lRefresh = EditCondition(lSelectedView)

                        Case TypeOf lObj Is QDbException
                            lRefresh = EditException(lSelectedView)

                        Case TypeOf lObj Is QDbSelection
                            lRefreshModel = EditSelection(lSelectedView)

                        Case TypeOf lObj Is QDbFormula
                            lRefreshModel = EditFormula(lSelectedView)
                    End Select
                    ' Handle the reload event
                    RemoveHandler lObj.Reloaded, AddressOf ElementReloadedHandler
                End If
                ' Example: a condition confirmed with OK gives lRefresh True, so the element is
                ' marked changed and lRefreshModel becomes True. That leads to SwitchValueUpdate
                ' and a True return.
                If lRefresh Then
                    ' All editing modes except simple editing of condition
                    lObj.Changed(False) = True
                    lRefreshModel = True
                End If
                ' Focus goes back to the area type of the view the command was started from,
                ' except for cell elements.
                If Not TypeOf lObj Is IQDCell Then
                    lObj.FocusOnNextRefresh = lSelectedView.DisplayContext.AreaType
                End If
                If lRefreshModel Then
                    lObj.SwitchValueUpdate()
                End If
                ' End of special processing
                mCanceled = Not lRefreshModel
            Else
                Log.Debug.Fail(QDgGlobal.DisplayClassAndMethod() + "- ModelObject is not typeof QDbElement", "")
                Return False
            End If
        End If
        Return lRefreshModel
    End Function

    Public Overrides Function Undo() As Boolean
        ' Restores only when the snapshot's root element holds Update access or higher. Otherwise
        ' nothing is assigned and the function returns False, the Boolean default.
        If mUndoBuffer.RootElement.AccessAchieved >= QDeAccess.Update Then
            Undo = mUndoBuffer.RootElement.Undo(mUndoBuffer, mRedoBuffer)
        End If
    End Function

    Public Overrides Function Redo() As Boolean
        ' Redo works only when the undo buffer still belongs to the element this command opened.
        ' For any other element the function falls through and returns False.
        If mElementUid = mUndoBuffer.RootElement.Uid Then
            Return mRedoBuffer.RootElement.Redo(mRedoBuffer)
        End If
    End Function

    ''' <summary>
    ''' Runs while a dialog is open and the edited element is reloaded. It drops the old snapshot
    ''' and takes a new one from the reloaded element, so a later Cancel restores the reloaded state
    ''' rather than the state before the reload.
    ''' </summary>
    Protected Overridable Sub ElementReloadedHandler(ByVal iSender As QDbElement, ByVal iEventArgs As QDaEventArgs)
        mUndoBuffer = Nothing
        iSender.ToUndo(mUndoBuffer, Nothing)
        mElementReloaded = True
    End Sub

    ' Displays and enables editing of a variable
    ' @return true if variable was changed
    Private Function EditVariable(ByVal iSelectedView As IQDView) As Boolean
        Dim lDlg As QDfEditVariable
        Dim lVariable As QDbElement
        Dim lCommand1 As QDbCommandChangeEditDisplay = Nothing
        Dim lCommand2 As QDbCommandSaveElement = Nothing
        ' The dialog is borrowed from a pool and must be added back at the end of this function on
        ' every path.
        lDlg = ApplicationData.PoolEditVariable.Get
        lVariable = CType(iSelectedView.ModelObject, QDbElement)
        ' The shared ChangeEditDisplay and SaveElement commands are bound to this edit's context
        ' while the dialog is open, and they are unbound again after it closes.
        lCommand1 = CType(QDbApplicationData.Commands.Item("ChangeEditDisplay"), QDbCommandChangeEditDisplay)
        lCommand1.SetCommandContext(CurrentCommandContext)
        If CurrentCommandContext IsNot Nothing Then
            lCommand1.UpdateVisibleState(CurrentCommandContext)
        End If
        lCommand2 = CType(QDbApplicationData.Commands.Item("SaveElement"), QDbCommandSaveElement)
        lCommand2.SetCommandContext(CurrentCommandContext)
        If CurrentCommandContext IsNot Nothing Then
            lCommand2.UpdateVisibleState(CurrentCommandContext)
        End If
        lDlg.CommandContext = CurrentCommandContext
        ' The title shows whether the user may change the element or only view it, depending on
        ' whether Update access was granted.
        If lVariable.AccessAchieved >= QDeAccess.Update Then
            lDlg.Text = lVariable.Description(QDeDescriptionType.EditorTitle)
        Else
            lDlg.Text = lVariable.Description(QDeDescriptionType.EditorDisplayTitle)
        End If
        ' The dialog's command manager is pushed here and popped after the dialog closes, so
        ' commands issued inside the dialog go to that manager.
        ApplicationData.CommandManagerPush(lDlg.CommandManager)
        lVariable.ToUndo(mUndoBuffer, Nothing)

        Dim lProviderDisplayContext As QDbDisplayContext = New QDbDisplayContext(QDeAreaType.SelectionInfoProviderKeyfigure)
        lProviderDisplayContext.ViewKeyExtension = lDlg.CommandManager.Instance.ToString
        ' The variable is registered as currently edited while its dialog is open and removed
        ' afterwards. The display context copies the whole list so it can skip those elements.
        ApplicationData.CurrentlyEditedElements.Add(lVariable, False)
        lProviderDisplayContext.SkipElementAddRange(ApplicationData.CurrentlyEditedElements, False)
        lProviderDisplayContext.ViewKeyExtension = ApplicationData.CurrentlyEditedElements.Count.ToString()

        ' OK keeps the edits made in the dialog. Any other result restores the snapshot taken
        ' before the dialog through Undo.
        If lDlg.ShowDialog(MyBase.MainWindow) = DialogResult.OK Then
            EditVariable = True
        Else
            Me.Undo()
            EditVariable = False
        End If
        lDlg.CommandContext = Nothing
        lCommand1.SetCommandContext(Nothing)
        lCommand2.SetCommandContext(Nothing)
        ApplicationData.CurrentlyEditedElements.Remove(lVariable)
        ApplicationData.CommandManagerPop()
        ApplicationData.PoolEditVariable.Add(lDlg)
    End Function

    ' Displays and enables editing of selection
    ' @return true if selected or one of its children has been changed
    Private Function EditSelection(ByVal iSelectedView As IQDView) As Boolean
        Dim lDlg As QDfEditElement
        Dim lDt As QDuDoubleTree
        Dim lSelection As QDbElement
        Dim lProviderRoot As QDbViewNode
        Dim lDetailRoot As QDbViewNode
        Dim lProviderDisplayContext As QDbDisplayContext

        ' Builds a two-pane editor: the InfoProvider tree on the left is the source, and the
        ' selection's own detail tree on the right is the target.
        lDlg = ApplicationData.PoolEditSelection.Get
        lDt = lDlg.DetailEditor
        lSelection = CType(iSelectedView.ModelObject, QDbElement)
        lDlg.CommandContext = CurrentCommandContext
        If lSelection.AccessAchieved >= QDeAccess.Update Then
            lDlg.Text = lSelection.Description(QDeDescriptionType.EditorTitle)
        Else
            lDlg.Text = lSelection.Description(QDeDescriptionType.EditorDisplayTitle)
        End If
        ApplicationData.CommandManagerPush(lDlg.CommandManager)
        lSelection.ToUndo(mUndoBuffer, Nothing)

        lProviderDisplayContext = New QDbDisplayContext(QDeAreaType.SelectionInfoProviderKeyfigure)
        lProviderDisplayContext.ViewKeyExtension = lDlg.CommandManager.Instance.ToString

        ApplicationData.CurrentlyEditedElements.Add(lSelection, False)
        lProviderDisplayContext.SkipElementAddRange(ApplicationData.CurrentlyEditedElements, False)
        ' This replaces the value set from the command manager instance two lines above. The key
        ' extension ends up as the number of edited elements after the add, for example "1" when
        ' only this selection is open.
        lProviderDisplayContext.ViewKeyExtension = ApplicationData.CurrentlyEditedElements.Count.ToString()

        Dim lStructureMember = TryCast(lSelection, IQDStructureMember)
        ' For structure members, the key-figure variant of the area type is swapped for the plain
        ' InfoProvider area in two cases. One is a filter that is a key figure. The other is a
        ' sheet that is a key figure while neither the member nor its parent structure is one.
        If lStructureMember IsNot Nothing Then
            If CurrentQuery.Filter.IsKeyfigure Then
                lProviderDisplayContext.AreaType = QDeAreaType.SelectionInfoProvider
            ElseIf (Not lStructureMember.IsKeyfigure AndAlso Not lStructureMember.ParentStructure.IsKeyfigure AndAlso CurrentQuery.Sheet.IsKeyfigure) Then
                lProviderDisplayContext.AreaType = QDeAreaType.SelectionInfoProvider
            End If
        End If

        'build InfoProvider for listing in control
        lProviderRoot = CType(CurrentQuery.InfoProvider.ToDisplayViewGet(lProviderDisplayContext, ""), QDbViewNode)

        ' Cleared and filled again so that a view node reused from an earlier opening does not
        ' keep stale children.
        lProviderRoot.Nodes.Clear()
        CurrentQuery.InfoProvider.ToDisplay(lProviderRoot, lProviderDisplayContext)
        lDt.LeftTree.Clear()
        lDt.LeftTree.Root = lProviderRoot
        lDt.LeftTree.SelectedNode = lDt.LeftTree.Root

        ' A fresh context with the detail area type is used for the right tree, with the
        ' instance-based key extension.
        lProviderDisplayContext = New QDbDisplayContext(QDeAreaType.SelectionDetail)
        lProviderDisplayContext.ViewKeyExtension = lDlg.CommandManager.Instance.ToString()

        lDetailRoot = CType(iSelectedView.ModelObject.ToDisplayViewGet(lProviderDisplayContext, ""), QDbViewNode)
        iSelectedView.ModelObject.ToDisplay(lDetailRoot, lProviderDisplayContext)
        lDetailRoot.Text = QDgGlobal.TextPool("220", "Selection details")
        lDt.RightTree.Clear()
        lDt.RightTree.Root = lDetailRoot
        lDetailRoot.Expanded = True
        ' Both the view node and the model's expansion flag for this area are set, so the details
        ' open expanded.
        lDetailRoot.ModelObject.Expanded(lProviderDisplayContext.AreaType) = True

        If lDlg.ShowDialog(MainWindow) = DialogResult.OK Then
            EditSelection = True
            ' After OK only the text is redisplayed. The parent structure is redisplayed too when
            ' its text is still the default.
            lSelection.OnRedisplayNecessary(QDaChangeDetailEventArgs.TextOnly)
            If TypeOf lSelection Is QDbStructureMemberSelection Then
                Dim lStructure As QDbStructure = CType(lSelection, QDbStructureMemberSelection).ParentStructure()
                'based on special construction of change value clause 
                If Not lStructure Is Nothing AndAlso lStructure.Text.IsDefault Then
                    CType(lSelection, QDbStructureMemberSelection).ParentStructure().OnRedisplayNecessary(QDaChangeDetailEventArgs.TextOnly)
                End If
            End If

        Else
            Me.Undo()
            EditSelection = False
            ' After Cancel and Undo, the parent structure of a structure member is redisplayed
            ' with text and usage, since the restored member may have changed both.
            If TypeOf lSelection Is IQDStructureMember Then
                Dim lParentStructure As QDbStructure
                lParentStructure = CType(lSelection, IQDStructureMember).ParentStructure
                If Not lParentStructure Is Nothing Then
                    lParentStructure.OnRedisplayNecessary(QDaChangeDetailEventArgs.TextAndUsing)
                End If
            End If
        End If
        lDlg.CommandContext = Nothing
        ' The view trees built for this dialog are disposed here. The dialog itself goes back to
        ' the pool.
        lProviderRoot.DisposeWithChildren()
        lDetailRoot.DisposeWithChildren()
        ApplicationData.CurrentlyEditedElements.Remove(lSelection)
        ApplicationData.CommandManagerPop()
        ApplicationData.PoolEditSelection.Add(lDlg)
    End Function

    ' Displays and enables editing of condition
    ' @return true if condition or one of its children has been changed
    Private Function EditCondition(ByVal iSelectedView As IQDView) As Boolean
        Dim lChanged As Boolean = False
        Dim lDlg As QDfEditCondition
        Dim lDt As QDuCondition
        Dim lCondition As QDbCondition

        lDlg = ApplicationData.PoolEditCondition.Get
        lDt = lDlg.DetailEditor
        lCondition = CType(iSelectedView.ModelObject, QDbCondition)

        lDlg.CommandContext = CurrentCommandContext

        If lCondition.AccessAchieved >= QDeAccess.Update Then
            lDlg.Text = lCondition.Description(QDeDescriptionType.EditorTitle)
        Else
            lDlg.Text = lCondition.Description(QDeDescriptionType.EditorDisplayTitle)
        End If
        ApplicationData.CommandManagerPush(lDlg.CommandManager)
        lCondition.ToUndo(mUndoBuffer, Nothing)

        ' has to be initialized for editing
        lCondition.EditedConditionLines.AddRange(lCondition.ConditionLines, False)

        lCondition.EditedCharacteristics.Clear()
        lCondition.EditedCharacteristics.AddRange(lCondition.Characteristics, False)

        ' The editor needs the sheet's first and second structure as well as the condition.
        lDt.Init(lCondition, ApplicationData.Query.Sheet.FirstStructure, ApplicationData.Query.Sheet.SecondStructure)

        ' On OK the edited lines replace the real ones and the working list is emptied. The
        ' characteristics are kept as they are after the dialog.
        If lDlg.ShowDialog(MainWindow) = DialogResult.OK Then
            lChanged = True
            lCondition.ConditionLines.Clear()
            lCondition.ConditionLines.AddRange(lCondition.EditedConditionLines, False)
            lCondition.EditedConditionLines.Clear()
        Else
            lChanged = False
            ' On Cancel the working lines are dropped and Characteristics is reset from the copy
            ' taken before the dialog. Undo then restores the snapshot.
            lCondition.EditedConditionLines.Clear()
            lCondition.Characteristics.Clear()
            lCondition.Characteristics.AddRange(lCondition.EditedCharacteristics, False)

            Me.Undo()
        End If
        lDlg.CommandContext = Nothing
        lDt.Clear()
        ApplicationData.CommandManagerPop()
        ApplicationData.PoolEditCondition.Add(lDlg)
        Return lChanged
    End Function

    ' Displays and enables editing of exception
    ' @return true if exception or one of its children has been changed
    Private Function EditException(ByVal iSelectedView As IQDView) As Boolean
        Dim lChanged As Boolean = False
        Dim lDlg As QDfEditException
        Dim lDtV As QDuExceptionValue
        Dim lDtC As QDuExceptionCellRestriction
        Dim lException As QDbException
        lDlg = ApplicationData.PoolEditException.Get
        lDtV = lDlg.DetailEditor
        lDtC = lDlg.DetailEditor2
        lException = CType(iSelectedView.ModelObject, QDbException)
        lDlg.CommandContext = CurrentCommandContext

        If lException.AccessAchieved >= QDeAccess.Update Then
            lDlg.Text = lException.Description(QDeDescriptionType.EditorTitle)
        Else
            lDlg.Text = lException.Description(QDeDescriptionType.EditorDisplayTitle)
        End If
        ApplicationData.CommandManagerPush(lDlg.CommandManager)
        lException.ToUndo(mUndoBuffer, Nothing)

        ' Two working lists, one per detail editor, are filled from the exception's real values
        ' and cell restrictions. Both editors are given the same exception.
        lException.EditedExceptionValues.AddRange(lException.ExceptionValues, False)
        lException.EditedExceptionCellRestrictions.AddRange(lException.ExceptionCellRestrictions, False)

        lDtV.Exception = lException
        lDtC.Exception = lException
        ' On OK both real lists are replaced from their working lists, which are then emptied. On
        ' Cancel the working lists are dropped and Undo restores the snapshot.
        If lDlg.ShowDialog(MainWindow) = DialogResult.OK Then
            lChanged = True
            lException.ExceptionValues.Clear()
            lException.ExceptionValues.AddRange(lException.EditedExceptionValues, False)
            lException.EditedExceptionValues.Clear()
            lException.ExceptionCellRestrictions.Clear()
            lException.ExceptionCellRestrictions.AddRange(lException.EditedExceptionCellRestrictions, False)
            lException.EditedExceptionCellRestrictions.Clear()
        Else
            lChanged = False
            lException.EditedExceptionValues.Clear()
            lException.EditedExceptionCellRestrictions.Clear()
            Me.Undo()
        End If
        lDlg.CommandContext = Nothing
        lDtV.Clear()
        lDtC.Clear()
        ApplicationData.CommandManagerPop()
        ApplicationData.PoolEditException.Add(lDlg)
        Return lChanged
    End Function

    ' Displays and enables editing of formula
    ' @return true if selected or one of its children has been changed
    Private Function EditFormula(ByVal iSelectedView As IQDView) As Boolean
        Dim lChanged As Boolean = False
        Dim lDlg As QDfEditElement
        Dim lDt As QDuFormula
        Dim lSelfElement As QDbElement
        Dim lFormula As QDbFormula = Nothing
        Dim lCellSwitchComment As New QDcFormulaToken(QDgGlobal.DisplayClassAndMethod)

        Dim lOperands As QDbViewNode = Nothing
        Dim lOperators As QDbViewNode
        Dim lVariables As QDbViewNode   ' one node with one child or nothing
        Dim lView As QDbViewNode
        Dim lDisplayContext As QDbDisplayContext
        Dim lCellStructure As QDbStructure = Nothing

        lDlg = ApplicationData.PoolEditFormula.Get
        lDt = lDlg.DetailEditor
        lSelfElement = CType(iSelectedView.ModelObject, QDbElement)
        lDlg.CommandContext = CurrentCommandContext

        If lSelfElement.AccessAchieved >= QDeAccess.Update Then
            lDlg.Text = lSelfElement.Description(QDeDescriptionType.EditorTitle)
        Else
            lDlg.Text = lSelfElement.Description(QDeDescriptionType.EditorDisplayTitle)
        End If
        ApplicationData.CommandManagerPush(lDlg.CommandManager)

        lSelfElement.ToUndo(mUndoBuffer, Nothing)

        lDisplayContext = New QDbDisplayContext(QDeAreaType.FormulaOperands)
        lDisplayContext.ViewKeyExtension = lDlg.CommandManager.Instance.ToString
        ApplicationData.CurrentlyEditedElements.Add(lSelfElement, True)
        ' The formula is registered with True, unlike the False used for variables and selections,
        ' and the operand context is told to skip every currently edited element.
        lDisplayContext.SkipElementAddRange(ApplicationData.CurrentlyEditedElements, True)

        ' Operands depend on the element kind. Structure members and cells get a virtual folder.
        ' Value types use the InfoProvider tree directly.
        If TypeOf lSelfElement Is IQDStructureMember OrElse TypeOf lSelfElement Is IQDCell Then

            lOperands = QDbViewNode.Create(lDisplayContext, QDgGlobal.NewVirtualKey)
            lOperands.IconId = QDgConstants.IconId.OpenFolder
            lOperands.Nodes.Clear()

            If TypeOf lSelfElement Is IQDStructureMember Then
                lCellStructure = CType(lSelfElement, IQDStructureMember).ParentStructure()
                lView = CType(CType(lCellStructure, IQDDisplayable).ToDisplayViewGet(lDisplayContext, ""), QDbViewNode)
                CType(lCellStructure, IQDDisplayable).ToDisplay(lView, lDisplayContext)
                lOperands.Add(lView, -1)
            End If
            ' Cell references are offered only on sheets with exactly two structures, and not when
            ' the member's parent structure is reusable. Normal cells come first when present,
            ' followed by external cells.
            If ApplicationData.Query.Sheet.StructureCount = 2 Then
                Dim lDefinable As Boolean = True
                If lCellStructure IsNot Nothing AndAlso lCellStructure.Reusable() Then
                    lDefinable = False
                End If
                If lDefinable Then
                    ' append the cell references in the correct order (normal, internal, external) depending on the sheet
                    If ApplicationData.Query.Sheet.HasCellsNormal() Then
                        lView = CType(CType(ApplicationData.Query.Sheet.Cells, IQDDisplayable).ToDisplayViewGet(lDisplayContext, ""), QDbViewNode)
                        CType(ApplicationData.Query.Sheet.Cells, IQDDisplayable).ToDisplay(lView, lDisplayContext)
                        lOperands.Add(lView, -1)
                    End If
                    lView = CType(CType(ApplicationData.Query.Sheet.CellsExternal, IQDDisplayable).ToDisplayViewGet(lDisplayContext, ""), QDbViewNode)
                    CType(ApplicationData.Query.Sheet.CellsExternal, IQDDisplayable).ToDisplay(lView, lDisplayContext)
                    lOperands.Add(lView, -1)
                End If
            End If
        ElseIf TypeOf lSelfElement Is IQDValueType Then
            lOperands = CType(ApplicationData.InfoProvider.ToDisplayViewGet(lDisplayContext, ""), QDbViewNode)
            ApplicationData.InfoProvider.ToDisplay(lOperands, lDisplayContext)
        End If

        lOperands.Text = QDgGlobal.TextPool("221", "Available operands")

        lOperands.DisplayContext = lDisplayContext

        ' The formula variables are taken from the first child of the meta formula's view and
        ' renamed to that view's text. When the view has no child, the view itself is labelled
        ' "Formula variables" and used.
        lView = CType(QDmMetaBase.MetaFormula.ToDisplayViewGet(lDisplayContext, ""), QDbViewNode)
        QDmMetaBase.MetaFormula.ToDisplay(lView, lDisplayContext)
        If lView.FirstNode IsNot Nothing Then
            lVariables = CType(lView.FirstNode, QDbViewNode)
            lVariables.Text = lView.Text
        Else
            lView.Text = QDgGlobal.TextPool("223", "Formula variables")
            lView.IconId = QDgConstants.IconId.Variables
            lVariables = lView
        End If
        lOperands.Add(lVariables, -1)

        lDt.LeftTree.Clear()
        lDt.LeftTree.Root = lOperands
        lDt.LeftTree.SelectedNode = lDt.LeftTree.Root

        ' The right tree lists the operators for the formula, drawn under a virtual root that
        ' carries the formula's icon.
        lDisplayContext = New QDbDisplayContext(QDeAreaType.FormulaOperators)
        lDisplayContext.ViewKeyExtension = lDlg.CommandManager.Instance.ToString

        lOperators = QDbViewNode.Create(lDisplayContext, QDgGlobal.NewVirtualKey)
        lOperators.IconId = CType(iSelectedView.ModelObject, QDbFormula).IconId
        lOperators.Text = QDgGlobal.TextPool("225", "Operators")
        lOperators.DisplayContext = lDisplayContext
        lOperators.Nodes.Clear()
        CType(iSelectedView.ModelObject, IQDDisplayable).ToDisplay(lOperators, lDisplayContext)

        lDt.RightTree.Clear()
        lDt.RightTree.Root = lOperators
        lDt.RightTree.SelectedNode = lDt.RightTree.Root

        lFormula = CType(iSelectedView.ModelObject, QDbFormula)
        lDt.Formula = lFormula

        ' Redraw of the edit control and changing of visibility are switched on only while the
        ' dialog is shown, and both are switched off after it closes.
        lDt.EditControl.IsRedrawAllowed = True

        lDlg.IsVisibleChangeable = True
        If lDlg.ShowDialog(MyBase.MainWindow) = DialogResult.OK Then
            ' tokens write back
            ' rebuild formulaline
            lFormula.FormulaLines.Clear()
            lChanged = lFormula.TokensToFormulaLines()
            If lChanged Then
                lFormula.Changed(False) = True
            End If
            ' An input mode of "U" removes an empty inverse formula and creates one for the area
            ' type of the originating view.
            If lFormula.InputMode.Value = "U" Then
                lFormula.RemoveEmptyInverseFormula(True)
                lFormula.CreateInverseFormula(iSelectedView.DisplayContext.AreaType)
            End If
            ' Usage is cleared and rebuilt, since edited operands may reference different
            ' elements.
            lFormula.UsingClear()
            lFormula.UsingRefresh()
        Else
            Me.Undo()
            lChanged = False
        End If
        lDt.EditControl.IsRedrawAllowed = False
        lDlg.IsVisibleChangeable = False

        ' Tokens are discarded only when the formula is correct, so an incorrect formula keeps its
        ' tokens.
        If lFormula.IsCorrect Then lFormula.ClearTokens()
        lDt.Clear()
        lOperands.DisposeWithChildren()
        lOperators.DisposeWithChildren()
        lDlg.CommandContext = Nothing
        ApplicationData.CurrentlyEditedElements.Remove(lSelfElement)
        ApplicationData.CommandManagerPop()
        ApplicationData.PoolEditFormula.Add(lDlg)

        EditFormula = lChanged
    End Function

    ''' <summary>
    ''' Picks labels by the requested kind. Text switches between the display and edit wording.
    ''' MenuBar gives variable-specific wording only for exactly one variable view. StatusBar fills
    ''' the placeholders &amp;1 and &amp;2 with the element's type name and text. Everything else
    ''' goes to the base class.
    ''' </summary>
    Default Public Overrides ReadOnly Property Description(ByVal iDescriptionType As QDeDescriptionType) As String
        Get
            Dim lDescription As String = ""
            Select Case iDescriptionType
                Case QDeDescriptionType.Text
                    If DisplayMode Then
                        lDescription = QDgGlobal.TextPool("589", "Display...")
                    Else
                        lDescription = QDgGlobal.TextPool("095", "Edit...")
                    End If
                Case QDeDescriptionType.MenuBar
                    If (ViewsCount = 1) AndAlso (TypeOf View.ModelObject Is QDbVariable) Then
                        If DisplayMode Then
                            lDescription = QDgGlobal.TextPool("587", "Display Variable...")
                        Else
                            lDescription = QDgGlobal.TextPool("ZXX", "Edit Variable...")
                        End If
                    Else
                        lDescription = MyBase.Description(iDescriptionType)
                    End If
                Case QDeDescriptionType.StatusBar
                    If (ViewsCount = 1) AndAlso (TypeOf View.ModelObject Is QDbElement) Then
                        Dim lElement = CType(View.ModelObject, QDbElement)
                        Dim lElementTypeName As String = lElement.Description(QDeDescriptionType.ObjectName)
                        If DisplayMode Then
                            lDescription = QDgGlobal.TextPool("588", "Display &1 &2", lElementTypeName, lElement.Description(QDeDescriptionType.Text))
                        Else
                            lDescription = QDgGlobal.TextPool("ZZB", "Edit &1 &2", lElementTypeName, lElement.Description(QDeDescriptionType.Text))
                        End If
                    End If
                    ' With more than one view, or a model object that is not an element, no status
                    ' text was built, so the base class text is used.
                    If lDescription = "" Then
                        lDescription = MyBase.Description(iDescriptionType)
                    End If
                Case Else
                    lDescription = MyBase.Description(iDescriptionType)
            End Select
            Return lDescription
        End Get
    End Property

End Class
