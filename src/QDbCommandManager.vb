' Routes every user command of one main window through a single queue and executes it, then keeps
' undo and redo history, busy cursors, the clipboard and drag-and-drop state, and the current
' selection context. UI events arrive through the window's event dispatcher and undo/redo viewer
' and become commands. Those commands flow through DoExecuteCommandInternal into
' InitialCommandExecute, CommandExecute and CommandPostprocessing. The mExecutingCommand flag
' serialises synchronous commands. The busy counters must see one DisplayBusy(True) for each
' DisplayBusy(False). Selection changes rebuild the command context, which then drives every
' command's visible state and the merged context menu.
Option Strict On

Imports System
Imports System.Threading
Imports Syncfusion.Windows.Forms.Tools
Imports Syncfusion.Windows.Forms.Tools.XPMenus
Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.common.util
Imports com.sap.bi.et.QueryDesignerFormulaParser

''' <see cref="QDbCommandViewBase.CommandExecute()" />
Friend Class QDbCommandManager
  Implements IQDDebugSupport

#Region "Type, Event, Delegate and Const Declarations"

  Private Delegate Sub CommandExecuteDelegate(ByVal iCommand As QDbCommandBase)
  ''' <summary>
  ''' Signature of CalculateContext(QDcView, QDeAreaType), so InvokeUpdateContext can post that call
  ''' to the window's thread with BeginInvoke.
  ''' </summary>
  Private Delegate Sub UpdateContextDelegate(ByVal iViews As QDcView, ByVal iAreaType As QDeAreaType)

  ''' <summary>
  ''' Shared by all instances and reinitialised on every drag-over event, so it only holds the paste
  ''' evaluation for the most recent hover.
  ''' </summary>
  Public Shared msPasteInfo As New QDbPasteInfo
  ''' <summary>
  ''' Filled from the shared command registry by the first instance constructed and reused by later
  ''' instances, for drag-over checks only.
  ''' </summary>
  Private Shared msPasteCommand As QDbCommandPaste
  Private Shared msRemoveCommand As QDbCommandRemoveModelObject

  Public Event ContextChanged(ByVal iSender As Object, ByVal iCommandContext As QDbCommandContext)

#End Region ' Type, Event, Delegate and Const Declarations

#Region "Member Declarations"

  Private mApplicationData As QDbApplicationData
  Private mWindow As QDfForm

  Private WithEvents mEventDispatcher As QDdEventDispatcher
  Private WithEvents mUndoRedoViewer As QDbUndoRedoViewer

  ''' <summary>
  ''' Newest entry at index 0; UndoAdd keeps at most 20 entries and disposes the ones it drops.
  ''' </summary>
  Private mUndoStack As New ArrayList
  ''' <summary>
  ''' Filled by successful undos and emptied whenever a new undoable command is executed.
  ''' </summary>
  Private mRedoStack As New Stack

  ''' <summary>
  ''' Set through the Clipboard property, which also updates the IsInClipboard flag on the affected
  ''' views.
  ''' </summary>
  Private mClipboard As QDbCommandContext
  ''' <summary>
  ''' Filled at drag start with the dragged views and their area; IsCut records whether the drop
  ''' should move or copy.
  ''' </summary>
  Private mDragboard As New QDbCommandContext

  ''' <summary>
  ''' True while a synchronous command or an undo/redo run is executing; it makes further
  ''' synchronous commands return without running.
  ''' </summary>
  Private mExecutingCommand As Boolean
  Private mCommandQueue As New QDcCommand("QDbCommandManager - Command queue")
  ''' <summary>
  ''' Counters of commands currently shown as busy; DisplayBusy picks the cursor from them, and a
  ''' synchronous count above zero wins over an asynchronous one.
  ''' </summary>
  Private mAsyncCounter As Integer
  Private mSyncCounter As Integer
  Private mAllowedDragDropEffects As DragDropEffects

  Private mDropTarget As New QDbCommandContext
  ''' <summary>
  ''' Alternate target that the paste evaluation reports during drag-over; the drop uses it instead
  ''' of the hovered node when it is set.
  ''' </summary>
  Private mAlternateDropTarget As QDbViewNode
  Private mCommandContext As New QDbCommandContext

  Private mExecuteCommandThread As Thread

#End Region ' Member Declarations

  ''' <summary>Constructor</summary>
  ''' <param name="iApplicationData">Application data.</param>
  ''' <param name="iWindow">Main window.</param>
  Public Sub New(ByVal iApplicationData As QDbApplicationData, ByVal iWindow As QDfForm)
    ' The shared counter gives each manager a distinct, increasing Instance number, starting at 1.
    msInstanceCounter = msInstanceCounter + 1
    mInstance = msInstanceCounter
    mApplicationData = iApplicationData
    mWindow = iWindow
    ' The window is initialised with this manager before its dispatcher and undo/redo viewer are
    ' read below.
    iWindow.InitFromCommandManager(Me)

    ' Assigning WithEvents fields connects every Handles clause of this class to these objects, so
    ' UI events start arriving from here on.
    mEventDispatcher = mWindow.EventDispatcher

    mUndoRedoViewer = mWindow.UndoRedoViewer

    If msPasteCommand Is Nothing Then
      msPasteCommand = CType(QDbApplicationData.Commands()("Paste"), QDbCommandPaste)
    End If
    If msRemoveCommand Is Nothing Then
      msRemoveCommand = CType(QDbApplicationData.Commands()("RemoveModelObject"), QDbCommandRemoveModelObject)
    End If

    Me.Init()
  End Sub

  ''' <summary>
  ''' Empties the view collection of the current context, if it has one, so no commands act on a
  ''' stale selection.
  ''' </summary>
  Public Sub Init()
    If Me.CurrentCommandContext.Views IsNot Nothing Then
      Me.CurrentCommandContext.Views.Clear()
    End If
  End Sub

  ''' <summary>
  ''' Subscribers of ContextChanged run while the busy cursor is shown and the window layout is
  ''' suspended, so their UI updates are applied in one pass afterwards.
  ''' </summary>
  Public Sub OnContextChanged(ByVal iCommandContext As QDbCommandContext)
    Me.DisplayBusy(True)

    Me.Window.SuspendLayout()
    RaiseEvent ContextChanged(Me, iCommandContext)
    Me.Window.ResumeLayout()

    Me.DisplayBusy(False)
  End Sub

  ''' <summary>
  ''' Get clone of command.
  ''' </summary>
  ''' <param name="iCommandName">Command name</param>
  ''' <returns>Clone</returns>
  Public Function CommandGet(ByVal iCommandName As String) As QDbCommandBase
    ' Commands are kept once in the shared registry; callers get a clone, so they never change the
    ' registered instance.
    Return CType(QDbApplicationData.Commands()(iCommandName).Clone, QDbCommandBase)
  End Function

  ''' <summary>
  ''' Get clone of command and set command context.
  ''' </summary>
  ''' <param name="iCommandName">Command name</param>
  ''' <param name="iCommandContext">Command context</param>
  ''' <returns>Clone</returns>
  Public Function CommandGet(ByVal iCommandName As String, ByVal iCommandContext As QDbCommandContext) As QDbCommandBase
    Return CType(QDbApplicationData.Commands()(iCommandName).Clone(iCommandContext), QDbCommandBase)
  End Function

  ''' <summary>
  ''' Copies the command to the queue.
  ''' </summary>
  ''' <param name="iCommand">Command to execute.</param>
  ''' <remarks>
  ''' Command is not owned by command queue
  ''' It is cloned before it is queued.
  ''' </remarks>
  Public Sub DoExecuteCommandQueued(ByVal iCommand As QDbCommandBase)
    ' The command is appended to the end of the queue. If a command is already running, the outer
    ' draining loop picks it up once the current command returns.
    If iCommand IsNot Nothing Then
      mCommandQueue.Add(iCommand, False) ' don't own

      If Not mExecutingCommand Then
        DoExecuteCommandInternal()
      End If
    End If
  End Sub

  ''' <summary>
  ''' The passed command is inserted into the comand queue at position 0 and
  ''' the commands in queue are executed.
  ''' </summary>
  ''' <param name="iCommand">Command to execute.</param>
  Public Sub DoExecuteCommand(ByVal iCommand As QDbCommandBase)
    If iCommand IsNot Nothing Then
      mCommandQueue.Insert(0, iCommand)
      DoExecuteCommandInternal()
    End If
  End Sub

  ''' <summary>
  ''' Executes all commands in commands queue.
  ''' </summary>
  Private Sub DoExecuteCommandInternal()
    ' Each pass removes the head of the queue before running it, so commands queued during
    ' execution are processed in order within the same loop.
    While mCommandQueue.Count > 0
      Dim lCommand As QDbCommandBase = mCommandQueue.Item(0)
      mCommandQueue.RemoveAt(0)

      ' These two names are skipped because undo and redo are driven through the undo/redo viewer
      ' events, not through the queue.
      If lCommand.Name = "UndoList" OrElse lCommand.Name = "RedoList" Then
        Continue While
      End If

      ' Non-shared commands, and shared ones that carry a custom context, replace the manager's
      ' context with their own. The previous context is kept so postprocessing can return to it.
      If Not lCommand.IsSharedCommand OrElse lCommand.IsCustomCommandContext Then
        mOldCommandContext = mCommandContext
        mCommandContext = lCommand.CurrentCommandContext
      End If

      ' When the context points at a message, it is redirected to the view the message refers to
      ' in this window, so the command acts on that view and its area.
      If mCommandContext.AreaType = QDeAreaType.Message AndAlso mCommandContext.ViewsCount > 0 _
        AndAlso TypeOf mCommandContext.View.ModelObject Is QDbMessage Then
        Dim lView As IQDView = CType(mCommandContext.View.ModelObject, QDbMessage).View(Me.Window)
        If lView IsNot Nothing Then
          mCommandContext.AreaType = lView.DisplayContext.AreaType
          mCommandContext.View = lView
        End If
      End If

      If lCommand.IsContextDependent AndAlso mCommandContext.Views Is Nothing Then
        ' Don't execute as last selection was on a message
        Continue While
      End If

      ' Shared commands are cloned with the manager's current context so the registered instance
      ' keeps its own context. Non-shared commands run as they are.
      Dim lCommandClone As QDbCommandBase
      If lCommand.IsSharedCommand Then
        ' If the command is a shared child command the CurrentCommandContext will be 
        ' overridden if it get cloned. 
        lCommandClone = lCommand.Clone(mCommandContext)
      Else
        lCommandClone = lCommand
      End If
      InitialCommandExecute(lCommandClone)
    End While
  End Sub

  Private Sub InitialCommandExecute(ByVal iCommand As QDbCommandBase)

    ' Commands that force execution bypass the busy gate and leave mExecutingCommand untouched, so
    ' they can run while another command executes.
    Dim lSync As Boolean = Not iCommand.IsForcingExecution
    If mExecutingCommand AndAlso lSync Then
      Exit Sub
    End If

    If lSync Then mExecutingCommand = True
    ' Increments the busy counter for this command; for async commands the matching decrement is
    ' not done here.
    DisplayBusy(True, iCommand)
    CommandExecute(iCommand)
    If lSync Then mExecutingCommand = False

    ' Postprocessing runs whether or not execution succeeded, but not once the command (Quit) has
    ' closed the window. Only successful, undoable commands reach the undo history.
    If Not mWindow.IsDisposed Then CommandPostprocessing(iCommand)

    ' Adding a new command clears the redo history, because UndoAdd is called with iWithRedo
    ' False.
    If iCommand.ExecutionResult AndAlso iCommand.IsUndoable Then
      UndoAdd(iCommand, False)
    End If

    If Not iCommand.IsAsync Then
      DisplayBusy(False, iCommand)
    End If
  End Sub

  Private Sub CommandExecute(ByVal iCommand As QDbCommandBase)
    ' Simulated multiselect runs one clone per selected view and stops at the first failure.
    ' Example: with three views where the second fails, the third is never run and the result is
    ' False. With no views, the result stays False.
    If iCommand.MultiselectType = QDeMultiselect.Simulate Then
      Dim lResult As Boolean
      For Each lView As QDbViewNode In iCommand.Views
        Dim lCommand As QDbCommandBase = CType(iCommand.Clone, QDbCommandBase)
        lCommand.View = lView
        lResult = lCommand.Execute()
        If Not lResult Then Exit For
      Next
      iCommand.ExecutionResult = lResult
    Else
      iCommand.Execute()
    End If
  End Sub

  ''' <summary>
  ''' The static flag makes nested calls do nothing, so a redisplay or query check that leads back
  ''' here is not processed twice.
  ''' </summary>
  Friend Sub CommandPostprocessing(Optional ByVal iCommand As QDbCommandBase = Nothing)
    Static lInProcess As Boolean

    Dim lQueryChecked As Boolean = False

    If Not lInProcess Then
      lInProcess = True

      QDbViewManager.Redisplay(False)

      If iCommand IsNot Nothing Then
        If iCommand.ContextChangedForce Then
          ' A command can ask to return to the context that was active before it replaced it.
          ' Otherwise the context is rebuilt from the command's new context.
          If iCommand.IsCustomCommandContext AndAlso iCommand.ForceOldCommandContext Then
            CalculateContext(Me.OldCommandContext.Views, Me.OldCommandContext.AreaType)
          Else
            CalculateContext(iCommand.NewCommandContext.Views, iCommand.NewCommandContext.AreaType)
          End If
        End If

        ' Only changing commands refresh the variable order and recheck the query. An open-query
        ' command passes True for the checked flag to CheckQuery.
        If iCommand.IsChanging Then
          iCommand.CurrentQuery.VariableOrder.UsingRefresh()

          If TypeOf iCommand Is QDbCommandOpenQuery Then
            lQueryChecked = True
          End If

          QDbMessageManager.CheckQuery(Me.ApplicationData.Query, Me.ApplicationData.MainWindow, lQueryChecked, False)
        End If
      End If

      lInProcess = False
    End If
  End Sub

  Friend Sub UpdateAllCommandStates(ByVal iCommandContext As QDbCommandContext)
    ' The command registry is shared by all managers, so only the current manager may update the
    ' visible states and the context menu.
    If Me.ApplicationData.CurrentCommandManager Is Me Then
      For Each lCommand As QDbCommandBase In QDbApplicationData.Commands
        lCommand.UpdateVisibleState(iCommandContext)
      Next
      Me.CalculateContextMenu(iCommandContext)
    End If
  End Sub

  ''' <summary>
  ''' Executes a view command (or toggles the visible state).
  ''' </summary>
  ''' <param name="iAreaType">One of the view areas</param>
  Public Sub DoViewCommand(ByVal iAreaType As QDeAreaType, Optional ByVal iOpenMode As QDeViewOpenMode = QDeViewOpenMode.Toggle)

    ' The context has no selection (Nil area, empty view collection), so the view command does not
    ' depend on what is selected. Only the first command matching the area is executed.
    Dim lCommandContext As New QDbCommandContext(QDeAreaType.Nil, New QDcView(""))
    For Each lCommand As QDbCommandBase In QDbApplicationData.Commands
      If TypeOf lCommand Is QDbCommandViewBase Then
        Dim lViewCommand As QDbCommandViewBase = CType(Me.CommandGet(lCommand.Name, lCommandContext), QDbCommandViewBase)
        If lViewCommand.IsAreaType(iAreaType) Then
          lViewCommand.OpenMode = iOpenMode
          lViewCommand.Execute()
          Exit For
        End If
      End If
    Next
  End Sub

  ''' <summary>
  ''' Executes a view command (or toggles the visible state).
  ''' </summary>
  ''' <param name="iCommandName">One of the view commands</param>
  Public Sub DoViewCommand(ByVal iCommandName As String, Optional ByVal iOpenMode As QDeViewOpenMode = QDeViewOpenMode.Toggle)

    ' Same as the area-based overload, but the view command is matched by name.
    Dim lCommandContext As New QDbCommandContext(QDeAreaType.Nil, New QDcView(""))
    For Each lCommand As QDbCommandBase In QDbApplicationData.Commands
      If TypeOf lCommand Is QDbCommandViewBase Then
        Dim lViewCommand As QDbCommandViewBase = CType(Me.CommandGet(lCommand.Name, lCommandContext), QDbCommandViewBase)
        If lViewCommand.Name = iCommandName Then
          lViewCommand.OpenMode = iOpenMode
          lViewCommand.Execute()
          Exit For
        End If
      End If
    Next
  End Sub

  Friend Sub DisplayBusy(ByVal iOn As Boolean)
    mWindow.InvokeDisplayBusy(iOn)
  End Sub

  ''' <summary>
  ''' Example: a sync command starts (sync=1, wait cursor), an async one starts (async=1), and the
  ''' sync one ends (sync=0). The app-starting cursor now shows, and the busy display clears only
  ''' when the async one ends.
  ''' </summary>
  Friend Sub DisplayBusy(ByVal iOn As Boolean, ByVal iCommand As QDbCommandBase)
    If iOn Then
      If iCommand.IsAsync Then
        mWindow.InvokeDisplayBusy(Cursors.AppStarting, iCommand.Description(QDeDescriptionType.StatusBar))
        mAsyncCounter += 1
      Else
        mWindow.InvokeDisplayBusy(Cursors.WaitCursor, iCommand.Description(QDeDescriptionType.StatusBar))
        mSyncCounter += 1
      End If
    Else
      If iCommand.IsAsync Then
        mAsyncCounter -= 1
        ' An unmatched decrement is clamped to zero; in offline mode it also stops in the
        ' debugger.
        If mAsyncCounter < 0 Then
          If QDgGlobal.IsOfflineMode Then
            Diagnostics.Debugger.Break()
          End If
          mAsyncCounter = 0
        End If
      Else
        mSyncCounter -= 1
        If mSyncCounter < 0 Then
          If QDgGlobal.IsOfflineMode Then
            Diagnostics.Debugger.Break()
          End If
          mSyncCounter = 0
        End If
      End If

      If mSyncCounter > 0 Then
        mWindow.InvokeDisplayBusy(Cursors.WaitCursor, iCommand.Description(QDeDescriptionType.StatusBar))
      ElseIf mAsyncCounter > 0 Then
        mWindow.InvokeDisplayBusy(Cursors.AppStarting, iCommand.Description(QDeDescriptionType.StatusBar))
      Else
        mWindow.InvokeDisplayBusy(False)
      End If
    End If
  End Sub

  ''' <summary>
  ''' iUndoSteps is a zero-based list index, so the loop runs iUndoSteps+1 times. Example: clicking
  ''' the third entry (index 2) undoes three commands, newest first.
  ''' </summary>
  Private Sub DoUndoCommand(ByVal iUndoSteps As Integer)

    Dim lCommand As QDbCommandBase = Nothing

    If Not (mExecutingCommand OrElse mUndoStack.Count = 0) Then
      mExecutingCommand = True
      For i As Integer = 0 To iUndoSteps
        lCommand = CType(mUndoStack.Item(0), QDbCommandBase)
        mUndoStack.RemoveAt(0)
        DisplayBusy(True, lCommand)
        ' A successful undo moves the command to the redo stack and removes it from the viewer's
        ' undo list. A failed one is reported and only removed from the viewer's list.
        If lCommand.Undo Then
          RedoAdd(lCommand, True)
        Else
          QDgGlobal.MessageBox(QDgGlobal.TextPool("062", "Undo was not possible!", New String() {}), "", _
            MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)
          mUndoRedoViewer.UndoRemove()
        End If
        If Not lCommand.IsAsync Then
          DisplayBusy(False, lCommand)
        End If
      Next
      mExecutingCommand = False
      ' Postprocessing runs once after all steps, with the last command handled.
      CommandPostprocessing(lCommand)
    End If
  End Sub

  ''' <summary>
  ''' Mirror of DoUndoCommand: pops iUndoSteps+1 commands from the redo stack and moves each
  ''' successful one back onto the undo list.
  ''' </summary>
  Private Sub DoRedoCommand(ByVal iUndoSteps As Integer)

    Dim lCommand As QDbCommandBase = Nothing

    If Not mExecutingCommand Then
      mExecutingCommand = True
      For i As Integer = 0 To iUndoSteps
        lCommand = CType(mRedoStack.Pop, QDbCommandBase)
        DisplayBusy(True, lCommand)
        If lCommand.Redo Then
          ' Passing True keeps the remaining redo history and only drops the redone entry from the
          ' viewer.
          UndoAdd(lCommand, True)
        Else
          QDgGlobal.MessageBox(QDgGlobal.TextPool("063", "Redo was not possible!", New String() {}), "", _
            MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)
          mUndoRedoViewer.RedoRemove()
        End If
        If Not lCommand.IsAsync Then
          DisplayBusy(False, lCommand)
        End If
      Next
      mExecutingCommand = False
      Me.CommandPostprocessing(lCommand)
    End If
  End Sub

  ''' <summary>
  ''' The viewer list and mUndoStack are updated together so the clicked index in the viewer matches
  ''' the stack position.
  ''' </summary>
  Private Sub UndoAdd(ByVal iCommand As QDbCommandBase, ByVal iWithRedo As Boolean)
    mUndoRedoViewer.UndoAdd(iCommand.Description(QDeDescriptionType.UndoRedoList))
    mUndoStack.Insert(0, iCommand)
    ' Keeps at most 20 undo entries. Example: inserting the 21st removes and disposes the oldest
    ' entry at the end of the list.
    If mUndoStack.Count > 20 Then
      Dim lCommand As QDbCommandBase = CType(mUndoStack.Item(mUndoStack.Count - 1), QDbCommandBase)
      mUndoStack.RemoveAt(mUndoStack.Count - 1)
      If lCommand IsNot Nothing Then
        lCommand.Dispose()
      End If
    End If

    If iWithRedo Then
      mUndoRedoViewer.RedoRemove()
    Else
      mUndoRedoViewer.RedoClear()
      mRedoStack.Clear()
    End If
  End Sub

  ''' <summary>
  ''' Pushes to the redo stack and, when called from undo, also removes the undone entry from the
  ''' viewer's undo list.
  ''' </summary>
  Private Sub RedoAdd(ByVal iCommand As QDbCommandBase, ByVal iWithUndo As Boolean)
    mUndoRedoViewer.RedoAdd(iCommand.Description(QDeDescriptionType.UndoRedoList))
    mRedoStack.Push(iCommand)
    If iWithUndo Then
      mUndoRedoViewer.UndoRemove()
    End If
  End Sub

  ''' <summary>
  ''' The clicked list index becomes the step count for DoUndoCommand.
  ''' </summary>
  Private Sub UndoHandler(ByVal sender As Object, ByVal e As XPMenus.ListBarItemClickedEventArgs) Handles mUndoRedoViewer.UndoClicked
    DoUndoCommand(e.IndexClicked)
  End Sub

  Private Sub RedoHandler(ByVal sender As Object, ByVal e As XPMenus.ListBarItemClickedEventArgs) Handles mUndoRedoViewer.RedoClicked
    DoRedoCommand(e.IndexClicked)
  End Sub

  Public ReadOnly Property ApplicationData() As QDbApplicationData
    Get
      Return mApplicationData
    End Get
  End Property

  Public ReadOnly Property Window() As QDfForm
    Get
      Return mWindow
    End Get
  End Property

  Public ReadOnly Property CurrentCommandContext() As QDbCommandContext
    Get
      Return mCommandContext
    End Get
  End Property

  ''' <summary>
  ''' Replacing the clipboard clears the IsInClipboard marker on the old views. Only a cut marks the
  ''' new views, so copied views are not flagged.
  ''' </summary>
  Public Property Clipboard() As QDbCommandContext
    Get
      Return mClipboard
    End Get
    Set(ByVal Value As QDbCommandContext)
      If mClipboard IsNot Nothing Then
        For Each lView As IQDView In mClipboard.Views
          lView.IsInClipboard = False
        Next
      End If
      mClipboard = Value
      If mClipboard IsNot Nothing AndAlso mClipboard.IsCut Then
        For Each lView As IQDView In mClipboard.Views
          lView.IsInClipboard = True
        Next
      End If
    End Set
  End Property

  Public Property Dragboard() As QDbCommandContext
    Get
      Return mDragboard
    End Get
    Set(ByVal Value As QDbCommandContext)
      mDragboard = Value
    End Set
  End Property

  ''' <summary>
  ''' Set once in the constructor from msInstanceCounter.
  ''' </summary>
  Private mInstance As Integer
  Private Shared msInstanceCounter As Integer
  Public ReadOnly Property Instance() As Integer
    Get
      Return mInstance
    End Get
  End Property

  ''' <summary>
  ''' Context that was active before the last command replaced it in DoExecuteCommandInternal.
  ''' </summary>
  Private mOldCommandContext As QDbCommandContext
  Public ReadOnly Property OldCommandContext() As QDbCommandContext
    Get
      Return mOldCommandContext
    End Get
  End Property

  ''' <summary>
  ''' At drag start, Copy is allowed if the Copy command is allowed on the first dragged view, and
  ''' Move is added if Cut is allowed. When both are allowed, IsCut ends up True until drag-over
  ''' chooses from the key state.
  ''' </summary>
  Private Sub ItemDragHandler(ByVal iSender As Object, ByVal iE As QDaDragDropEventArgs) Handles mEventDispatcher.ItemDrag
    Dim lHeaderTree As QDuHeaderTree = CType(iSender, QDuHeaderTree)

    mDragboard.Views = iE.Sources
    mDragboard.AreaType = lHeaderTree.DisplayContext.AreaType

    mAllowedDragDropEffects = DragDropEffects.None

    Dim lView As IQDView = mDragboard.FirstView
    Dim lCommand As QDbCommandBase = QDbApplicationData.Commands()("Copy")
    If lView.CommandAllowed(lCommand, mDragboard) Then
      mDragboard.IsCut = False
      mAllowedDragDropEffects = DragDropEffects.Copy
    End If

    lCommand = QDbApplicationData.Commands()("Cut")
    If lView.CommandAllowed(lCommand, mDragboard) Then
      mDragboard.IsCut = True
      mAllowedDragDropEffects = DragDropEffects.Move Or mAllowedDragDropEffects
    End If

    iE.AllowedDragDropEffects = mAllowedDragDropEffects
    ' Cleared so a target from an earlier drag cannot be used by this one.
    mAlternateDropTarget = Nothing
  End Sub

  Private Sub ItemDragOverHandler(ByVal iSender As Object, ByVal iE As QDaDragDropEventArgs) Handles mEventDispatcher.ItemDragOver
    Dim lViewControl As IQDViewControl = CType(iSender, IQDViewControl)

    mDropTarget.View = iE.Target
    mDropTarget.AreaType = lViewControl.DisplayContext.AreaType

    ' The shared paste info is re-evaluated on every hover with the dragboard as source and the
    ' hovered node as target.
    QDbCommandManager.msPasteInfo.Init(Me.ApplicationData, msPasteCommand, Me.Dragboard, mDropTarget)

    ' Dragging from an area that is not an info provider into one that is offers only the Delete
    ' position, as long as removing the source is allowed.
    If QDbCommandManager.msPasteInfo.SourceAvailable AndAlso QDbCommandManager.msPasteInfo.TargetAreaIsInfoProvider AndAlso Not QDbCommandManager.msPasteInfo.SourceAreaIsInfoProvider Then
      If QDbCommandManager.msPasteInfo.SourceView.CommandAllowed(QDbCommandManager.msRemoveCommand, Me.Dragboard) Then
        iE.AllowedDropPositions = QDeRelativePositions.Delete
        Exit Sub
      End If
    ElseIf iE.Target.CommandAllowed(msPasteCommand, mDropTarget) Then
      If TypeOf iE.Target.ModelObject Is IQDChangeable Then
        Dim lChangeable As IQDChangeable = CType(iE.Target.ModelObject, IQDChangeable)
        ' Allowed drop positions come from the target's model object, when it implements
        ' IQDChangeable.
        iE.AllowedDropPositions = lChangeable.PasteAllowed(QDbCommandManager.msPasteInfo)
      End If

      mAlternateDropTarget = CType(QDbCommandManager.msPasteInfo.NewTargetView, QDbViewNode)
      ' AlternateDropTarget is needed for drag over
      If CInt(iE.AllowedDropPositions) <> 0 Then
        iE.AlternateTarget = mAlternateDropTarget
        ' When both effects are allowed, the key state decides: bit 8 set means copy, otherwise
        ' move. IsCut is updated to match, so the drop uses the effect shown during the hover.
        If mAllowedDragDropEffects = (DragDropEffects.Copy Or DragDropEffects.Move) Then
          If (iE.KeyState And 8) = 8 Then
            iE.DragDropEffect = DragDropEffects.Copy
            mDragboard.IsCut = False
          Else
            iE.DragDropEffect = DragDropEffects.Move
            mDragboard.IsCut = True
          End If
        Else
          iE.DragDropEffect = mAllowedDragDropEffects
        End If
      End If
    End If
  End Sub

  ''' <summary>
  ''' Drops run through InitialCommandExecute directly, not through the queue. A Delete drop removes
  ''' the dragged objects, and any other position runs a Drop command at the chosen target and
  ''' position.
  ''' </summary>
  Private Sub ItemDragDropHandler(ByVal iSender As Object, ByVal iE As QDaDragDropEventArgs) Handles mEventDispatcher.ItemDragDrop
    Dim lViewControl As IQDViewControl = CType(iSender, IQDViewControl)

    If mAlternateDropTarget Is Nothing Then
      mDropTarget.View = iE.Target
    Else
      mDropTarget.View = mAlternateDropTarget
    End If
    mDropTarget.AreaType = lViewControl.DisplayContext.AreaType

    If iE.DropPosition = QDeRelativePositions.Delete Then
      Dim lRemoveCommand As QDbCommandRemoveModelObject = CType(QDbApplicationData.Commands()("RemoveModelObject"), QDbCommandRemoveModelObject)
      lRemoveCommand = CType(lRemoveCommand.Clone(mDragboard), QDbCommandRemoveModelObject)
      InitialCommandExecute(lRemoveCommand)
    Else
      Dim lDropCommand As QDbCommandDrop = CType(QDbApplicationData.Commands()("Drop"), QDbCommandDrop)
      lDropCommand = CType(lDropCommand.Clone(mDropTarget), QDbCommandDrop)
      lDropCommand.RelativePosition = iE.DropPosition
      InitialCommandExecute(lDropCommand)
    End If
  End Sub

  ''' <summary>
  ''' Handles editing of nodes.
  ''' </summary>
  ''' <param name="iSender">Tree with edited node</param>
  ''' <param name="iE">Edit data</param>
  Private Sub NodeBeforeEditHandler(ByVal iSender As Object, ByVal iE As QDaItemEditEventArgs) Handles mEventDispatcher.ItemBeforeEdit
    Dim lViewControl As IQDViewControl = CType(iSender, IQDViewControl)
    Dim lCommand As QDbCommandBase = QDbApplicationData.Commands()("EditText")

    iE.Cancel = Not lCommand.Enabled OrElse Not lCommand.Visible OrElse lViewControl.DisplayContext.AreaType = QDeAreaType.Message
    If Not iE.Cancel Then
      QDbCommandBase.DisableAllCommands = True
      iE.View.TextEditStart()
    End If
  End Sub

  ''' <summary>
  ''' Re-enables commands first, then runs EditText on the edited view, with a context built from
  ''' that view and its area.
  ''' </summary>
  Private Sub NodeAfterEditHandler(ByVal iSender As Object, ByVal iE As QDaItemEditEventArgs) Handles mEventDispatcher.ItemAfterEdit
    Dim lCommand As QDbCommandEditText = CType(QDbApplicationData.Commands()("EditText"), QDbCommandEditText)
    Dim lCommandContext As New QDbCommandContext

    QDbCommandBase.DisableAllCommands = False
    lCommandContext.AreaType = iE.View.DisplayContext.AreaType
    lCommandContext.View = iE.View
    lCommand = CType(lCommand.Clone(lCommandContext), QDbCommandEditText)
    Me.InitialCommandExecute(lCommand)
  End Sub

  ''' <summary>
  ''' The registered Expand command is passed as it is; if it is shared, the queue loop clones it
  ''' with the current context.
  ''' </summary>
  Private Sub AfterExpandHandler(ByVal sender As Object, ByVal e As Syncfusion.Windows.Forms.Tools.TreeViewAdvNodeEventArgs) Handles mEventDispatcher.AfterExpand
    Me.DoExecuteCommand(QDbApplicationData.Commands()("Expand"))
  End Sub

  Private Sub AfterCollapseHandler(ByVal sender As Object, ByVal e As Syncfusion.Windows.Forms.Tools.TreeViewAdvNodeEventArgs) Handles mEventDispatcher.AfterCollapse
    Me.DoExecuteCommand(QDbApplicationData.Commands()("Collapse"))
  End Sub

  ''' <summary>
  ''' Undo and Redo items are ignored here because the undo/redo viewer's own events handle them.
  ''' </summary>
  Private Sub ItemClickedHandler(ByVal sender As Object, ByVal args As BarItemClickedEventArgs) Handles mEventDispatcher.MenuItemClicked
    Dim lButton As BarItem = args.ClickedBarItem
    Dim lControl As Control = CType(lButton.Tag, Control)
    Trace.WriteLine(QDgGlobal.DisplayClassAndMethod() & String.Format("- Bar clicked: {0}", lButton.ID))

    If Not lButton.ID.StartsWith("Undo") AndAlso Not lButton.ID.StartsWith("Redo") Then
      ' Plain bar items on the Exit, Standard and View bars are not commands, so the click is
      ' dropped.
      If Not TypeOf lButton Is QDiBarItem AndAlso TypeOf lControl Is CommandBarExt Then
        If CType(lControl, CommandBarExt).Bar.BarName = "Exit" _
          OrElse CType(lControl, CommandBarExt).Bar.BarName = "Standard" _
          OrElse CType(lControl, CommandBarExt).Bar.BarName = "View" Then
          Log.Trace.Assert(True, QDgGlobal.DisplayClassAndMethod() & "- Unknown UI control clicked")
          Exit Sub
        End If
      End If

      Log.Trace.Assert(TypeOf lButton Is IQDBarItem, QDgGlobal.DisplayClassAndMethod() & "- Unknown UI control clicked")
      ' Routed to the application's current command manager, which may be a different instance
      ' from this one.
      Me.ApplicationData.CurrentCommandManager.DoExecuteCommand(CType(lButton, IQDBarItem).Command)
    End If
  End Sub

  Private Sub ExecuteCommandHandler(ByVal iSender As Object, ByVal iCommand As QDbCommandBase) Handles mEventDispatcher.ExecuteCommand
    If iCommand IsNot Nothing Then
      Me.DoExecuteCommand(iCommand)
    End If
  End Sub

  ''' <summary>
  ''' Views and area are read now; BeginInvoke posts CalculateContext to the window's thread and
  ''' returns without waiting.
  ''' </summary>
  Public Sub InvokeUpdateContext(ByVal iCommandContext As QDbCommandContext)
    Me.InvokeUpdateContext(iCommandContext.Views, iCommandContext.AreaType)
  End Sub

  Public Sub InvokeUpdateContext(ByVal iViews As QDcView, ByVal iAreaType As QDeAreaType)
    Dim lDelegate As New UpdateContextDelegate(AddressOf Me.CalculateContext)
    mWindow.BeginInvoke(lDelegate, iViews, iAreaType)
  End Sub

  ''' <summary>
  ''' The context is rebuilt only when the selection differs from it. That means there is no context
  ''' yet, the grid's root alone is selected, the area changed, the count changed, or a selected
  ''' view is not in the current context.
  ''' </summary>
  Private Sub SelectionChangedHandler(ByVal sender As Object, ByVal e As System.EventArgs) Handles mEventDispatcher.ItemSelectionChanged
    Dim lViewControl As IQDViewControl = Nothing
    Dim lViews As QDcView
    Dim lView As IQDView = Nothing
    Dim lDifferent As Boolean

    lViewControl = CType(sender, IQDViewControl)
    If lViewControl IsNot Nothing Then
      lViews = lViewControl.SelectedViewNodes(False)
      lDifferent = mCommandContext Is Nothing
      If Not lDifferent Then lDifferent = TypeOf lViewControl Is QDiGrid AndAlso lViews.Count = 1 AndAlso lViews.Item(0) Is lViewControl.Root
      If Not lDifferent Then lDifferent = Not mCommandContext.AreaType = lViewControl.DisplayContext.AreaType
      ' views in collection changed ?
      If Not lDifferent Then lDifferent = Not lViews.Count = mCommandContext.ViewsCount
      ' new view selected ?
      If Not lDifferent Then
        For Each lView In lViews
          If Not mCommandContext.Views.Contains(lView) Then
            lDifferent = True
            Exit For
          End If
        Next
      End If
      If lDifferent Then
        CalculateContext(CType(lViews.Clone, QDcView), lViewControl.DisplayContext.AreaType)
      End If
    End If
  End Sub

  ''' <summary>
  ''' A double-click runs the first enabled, visible double-click item of the popup menu, which
  ''' CalculateContextMenu built for the current context. The property selector area is excluded.
  ''' </summary>
  Private Sub NodeDoubleClickHandler(ByVal sender As Object, ByVal e As System.EventArgs) Handles mEventDispatcher.ItemDoubleClick
    Dim lViewControl As IQDViewControl = Nothing
    If TypeOf sender Is IQDViewControl Then
      lViewControl = CType(sender, IQDViewControl)
    End If

    If lViewControl IsNot Nothing AndAlso Me.Window.PopupMenu IsNot Nothing _
      AndAlso Not lViewControl.DisplayContext.AreaType = QDeAreaType.PropertySelector Then
      ExecuteDoubleclickCommand(Me.Window.PopupMenu.ParentBarItem)
    End If
  End Sub

  Private Sub ExecuteDoubleclickCommand(ByVal iContextMenu As ParentBarItem)
    Dim lBarItem As BarItem
    Dim lDoubleClickItem As QDiBarItem
    For Each lBarItem In CType(iContextMenu.Items, ArrayList)
      If TypeOf lBarItem Is QDiBarItem Then
        lDoubleClickItem = CType(lBarItem, QDiBarItem)
        If lDoubleClickItem.IsDoubleclick AndAlso lDoubleClickItem.Enabled AndAlso lDoubleClickItem.Visible Then
          lDoubleClickItem.PerformClick()
          Exit Sub
        End If
      End If
    Next
  End Sub

  ''' <summary>
  ''' Creates a new command context.
  ''' </summary>
  ''' <param name="iViews">A collection of views for a command context.</param>
  ''' <param name="iAreaType">An area where the old collection of views is valid.</param>
  ''' <remarks>The current selection of views is copied from grid/tree view.</remarks>
  Public Sub CalculateContext(ByVal iViews As QDcView, ByVal iAreaType As QDeAreaType)
    ' Order matters: the new context is stored first, any open popup is hidden because its items
    ' belong to the old context, and then command states, the menu and the ContextChanged
    ' subscribers are updated from it.
    Me.mCommandContext = New QDbCommandContext(iAreaType, iViews)

    If Me.Window.PopupMenu.IsShowing Then
      Me.Window.PopupMenu.Hide()
    End If

    Me.UpdateAllCommandStates(Me.mCommandContext)
    Me.OnContextChanged(Me.mCommandContext)
  End Sub

  ''' <summary>
  ''' Creates a new command context.
  ''' </summary>
  ''' <param name="iElement">An element for which the views are fetched.</param>
  ''' <remarks>The current selection of views is copied from grid/tree view.</remarks>
  Public Sub CalculateContext(ByVal iElement As QDbElement)
    ' Builds a one-view context from the element's display view, in whatever area that view
    ' reports.
    Dim lViews As New QDcView(QDgGlobal.DisplayClassAndMethod & "- Views collection")
    Dim lView As IQDView = iElement.ToDisplay(QDeAreaType.Nil)
    lViews.Add(lView, False)
    CalculateContext(lViews, lView.DisplayContext.AreaType)
  End Sub

  ''' <summary>
  ''' Rebuilds the shared popup menu from scratch. It merges every container menu whose ID bits are
  ''' all present in the first view's menu type, highlights at most one item, and shows the menu
  ''' only if some merged command is visible.
  ''' </summary>
  Private Sub CalculateContextMenu(ByVal iCommandContext As QDbCommandContext)
    Dim lSourceContextMenuType As QDePopupMenu
    Dim lContextMenuType As QDePopupMenu
    Dim lTargetContextMenu As ParentBarItem
    Dim lSourceContextMenu As ParentBarItem
    Dim lBarItem As BarItem
    Dim lHighlighted As IQDBarItem
    Dim lSomethingVisible As Boolean

    lTargetContextMenu = mWindow.PopupMenu.ParentBarItem
    lSomethingVisible = False
    lTargetContextMenu.Items.Clear()

    ' With no views the menu type keeps its default of zero, so nothing is merged and the menu
    ' ends up hidden.
    If iCommandContext.ViewsCount > 0 Then
      lSourceContextMenuType = iCommandContext.FirstView.PopupMenu(iCommandContext)
    End If

    If CInt(lSourceContextMenuType) > 0 Then
      For Each lSourceContextMenu In CType(mWindow.PopupMenusContainer.Items, ArrayList)
        lContextMenuType = CType(CInt(lSourceContextMenu.ID), QDePopupMenu)
        ' Example: with a source type of 6, a menu with ID 2 is merged (6 And 2 = 2), but a menu
        ' with ID 1 is skipped (6 And 1 = 0).
        If CInt(lContextMenuType) > 0 AndAlso (lSourceContextMenuType And lContextMenuType) = lContextMenuType Then
          lTargetContextMenu.MergeItems(lSourceContextMenu)
          lSomethingVisible = True
        End If
      Next
    End If

    Dim lHighlightedItemSet As Boolean = False
    If lSomethingVisible Then
      lSomethingVisible = False
      For Each lBarItem In CType(lTargetContextMenu.Items, ArrayList)
        If TypeOf lBarItem Is IQDBarItem Then
          lHighlighted = CType(lBarItem, IQDBarItem)
          ' Only the first item that asks for highlighting gets it; later ones are reset so a
          ' single default item stands out.
          If lHighlighted.ShouldBeHighlighted AndAlso Not lHighlightedItemSet Then
            lHighlighted.IsHighlighted = True
            lHighlightedItemSet = True
          Else
            lHighlighted.IsHighlighted = False
          End If
          lSomethingVisible = lSomethingVisible OrElse lHighlighted.Command.Visible
        End If
      Next
    End If

    lTargetContextMenu.Visible = lSomethingVisible
  End Sub

#Region "Debug"

  ''' <summary>
  ''' One-line state summary: window type, executing flag and both busy counters.
  ''' </summary>
  Public ReadOnly Property _Debug() As String Implements IQDDebugSupport._Debug
    Get
      Return String.Format("CM: {0}, Executing: {1}, Sync: {2}, Async: {3}", Me.Window.GetType.Name, mExecutingCommand, mSyncCounter, mAsyncCounter)
    End Get
  End Property

  Public Sub DebugOutput() Implements IQDDebugSupport.DebugOutput
    QDgDebug.DebugOutput(Me)
  End Sub
  Public Sub DebugOutputToFile() Implements IQDDebugSupport.DebugOutputToFile
    QDgDebug.DebugOutput(Me, "")
  End Sub
  ''' <summary>
  ''' Writes the same summary as _Debug to the given protocol output.
  ''' </summary>
  Public Sub DebugProtocol(ByVal cProtocol As IQDProtocolOutput) Implements IQDDebugSupport.DebugProtocol
    cProtocol.WriteLine(Me._Debug)
  End Sub
  Public Sub DebugTree() Implements IQDDebugSupport.DebugTree
    Log.Trace.Fail(QDgGlobal.DisplayClassAndMethod & "- not implemented yet", "")
  End Sub
  Public Sub DebugTreeNode(ByVal iParent As QDbProtocolNode) Implements IQDDebugSupport.DebugTreeNode
    Log.Trace.Fail(QDgGlobal.DisplayClassAndMethod & "- not implemented yet", "")
  End Sub

#End Region

End Class
