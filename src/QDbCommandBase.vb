' Provides the shared base for application commands: display state (name, texts, icon, visible,
' enabled, checked), a command context of views, change events and a fixed execution pipeline.
' Execute runs BeforeCommandExecute, then ExecuteCommand and AfterCommandExecute, and keeps the
' outcome in pExecutionResult. Shared commands are built from application data with their own
' empty context and may not be executed or have their views changed. Working copies come from the
' copy constructor or from Clone and are marked non-shared. Each constructor calls the abstract
' Init last, and a subclass's Init must call the four-argument Init so the instance subscribes to
' the shared DisableAll event.
Option Strict On
Option Explicit On 

Imports com.qdesigner.bex.qdesigner
Imports com.sap.bi.et.common.appl

''' <summary>
''' Exposes Name as its collection key and produces detached working copies through Clone.
''' </summary>
Friend MustInherit Class QDbCommandBase : Implements IQDDisposable, IQDCollectionEntry, ICloneable

    ' ----- Private stuff

#Region " Constructors and Initialization "

    ' Protected methods

#Region " Initialization "

    ' Private methods

    ' Protected methods
    Protected MustOverride Sub Init()

#End Region

#End Region

#Region " Events and Event Handlers "

    ' Public events
    Public Delegate Sub CommandChangedEventHandler(ByVal iSender As QDbCommandBase, ByVal iE As QDaEventArgs)
    Public Delegate Sub CheckChangedEventHandler(ByVal iSender As QDbCommandBase, ByVal iE As Boolean)
    Public Delegate Sub AddBarEventHandler(ByVal iSender As QDbCommandBase, ByVal ie As QDaEventArgs)

    ''' <summary>
    ''' Takes no arguments because the broadcast carries no data; each handler reads the shared flag
    ''' itself.
    ''' </summary>
    Public Delegate Sub DisableAllEventHandler()

    ' Public methods

#Region " Shared Events "

    ''' <summary>
    ''' Raised only by the DisableAllCommands setter, and only when the flag really changes; every
    ''' instance whose four-argument Init ran is subscribed.
    ''' </summary>
    Public Shared Event DisableAll As DisableAllEventHandler

#End Region

#Region " Normal Events "

    ''' <summary>
    ''' Raised with empty arguments by the Text, Visible and Enabled setters and by SetVisibility,
    ''' so listeners re-read the state they need.
    ''' </summary>
    Public Event CommandChanged As CommandChangedEventHandler

    ''' <summary>
    ''' Raised on every Checked assignment, even when the value is unchanged.
    ''' </summary>
    Public Event CheckChanged As CheckChangedEventHandler

    ''' <summary>
    ''' Raised only through OnAddBar, which derived commands call.
    ''' </summary>
    Public Event AddBar As AddBarEventHandler

#End Region

#Region " Shared Methods "

    ' Public methods

#Region " Event Handlers "

    ' Protected methods
    Protected Sub RemoveEventHandlers()
        ' Setting the hidden backing fields to Nothing drops every subscriber at once. Clone needs
        ' this so a memberwise copy does not notify the original's listeners, and Dispose uses it
        ' for non-shared commands.
        CommandChangedEvent = Nothing
        CheckChangedEvent = Nothing
        AddBarEvent = Nothing
    End Sub

#End Region

#End Region

#Region " Methods "

    ' Protected methods

#Region " Command Events "

    Protected Overridable Sub OnCommandChanged(ByVal iE As QDaEventArgs)
        RaiseEvent CommandChanged(Me, iE)
    End Sub

    Protected Overridable Sub OnCheckChanged(ByVal iE As Boolean)
        RaiseEvent CheckChanged(Me, iE)
    End Sub

    Protected Sub OnAddBar(ByVal iE As QDaEventArgs)
        RaiseEvent AddBar(Me, iE)
    End Sub

#End Region

#End Region

#End Region

#Region " Data Members (Methods) "

    ' Private methods

#Region " Private Variables "

    ''' <summary>
    ''' Shared by all instances; the Enabled setter and SetVisibility AND it into the stored enabled
    ''' state, so no command can become enabled while it is True.
    ''' </summary>
    Private Shared msDisableAllCommands As Boolean
    Protected Shared psVariableEditor As QDbSelectorVariableEditor
    Private mApplicationData As QDbApplicationData

    ''' <summary>
    ''' Reset to False at the start of each Execute, so a run skipped by BeforeCommandExecute
    ''' reports False instead of a stale result.
    ''' </summary>
    Protected pExecutionResult As Boolean

    ''' <summary>
    ''' True only for commands built from application data; copies and clones set it to False.
    ''' </summary>
    Protected pIsSharedCommand As Boolean

#End Region

    ' Protected methods

#Region " Protected Variables "

    Protected pName As String
    Protected pText As String
    Protected pMenuText As String
    Protected pToolTip As String
    Protected pIconId As Integer

    ''' <summary>
    ''' The base context may be the same object as the source command's context when built by the
    ''' copy constructor, whereas the custom context is only consulted through
    ''' CurrentCommandContext.
    ''' </summary>
    Protected pCommandContext As QDbCommandContext
    Protected pCustomCommandContext As QDbCommandContext
    Protected pIsUndoable As Boolean
    Protected pIsUndo As Boolean
    Protected pIsAsync As Boolean
    Protected pIsThreaded As Boolean
    Protected pIsChanging As Boolean
    Protected pContextChangedForce As Boolean
    Protected pIsCustomCommandContext As Boolean
    ''' <summary>
    ''' When set, NewCommandContext derives a fresh context from this model's views.
    ''' </summary>
    Protected pNewContextModel As IQDDisplayable
    Protected pIsContextDependent As Boolean
    ''' <summary>
    ''' A forcing command is exempt from the DisableAll handler and keeps its enabled state.
    ''' </summary>
    Protected pIsForcingExecution As Boolean
    Protected pMultiselectType As QDeMultiselect
    Protected pVisible, pEnabled, pIsQueryDisplayModeEnabled As Boolean
    Protected pChecked As Boolean 'state variable to render the command's check state
    Protected pForceOldCommandContext As Boolean

#End Region

#Region " Shared Methods "

    ' Public methods

#Region " Shared Command Events "

    ''' <summary>
    ''' Only ever disables. When the flag returns to False the event fires again, but this handler
    ''' does nothing, so commands are re-enabled only by later Enabled or SetVisibility calls.
    ''' </summary>
    Private Sub DisableAllHandler()
        If msDisableAllCommands = True AndAlso IsForcingExecution = False Then
            Enabled = False
        End If
    End Sub

#End Region

#End Region

#Region " Methods "

    ' Protected methods

#Region " Initialization "

    ''' <summary>
    ''' A subclass's Init() must call this so the command joins the DisableAll broadcast. Texts come
    ''' from the text pool with a default; the tooltip starts equal to the text, and subclasses
    ''' override any of these after calling this. Commands start invisible and disabled until
    ''' SetVisibility or UpdateVisibleState runs.
    ''' </summary>
    Protected Overridable Sub Init(ByVal iName As String, _
                                   ByVal iIconId As Integer, _
                                   ByVal iTextKey As String, _
                                   ByVal iDefaultText As String)
        ' The shared event holds a delegate to this instance until Dispose removes it.
        AddHandler DisableAll, AddressOf DisableAllHandler

        pName = iName

        pText = QDgGlobal.TextPool(iTextKey, iDefaultText)
        pMenuText = QDgGlobal.TextPool(iTextKey, True, iDefaultText)
        pToolTip = pText

        pIconId = iIconId

        pIsUndoable = True
        pIsUndo = False
        pIsAsync = False
        pIsThreaded = True
        pIsChanging = True
        pContextChangedForce = False
        pIsCustomCommandContext = False
        pIsContextDependent = False
        pMultiselectType = QDeMultiselect.NoSelectNeeded
        pIsForcingExecution = False
        pVisible = False
        pEnabled = False
        pIsQueryDisplayModeEnabled = False
    End Sub

    ''' <summary>
    ''' Init runs inside this base constructor, so the application data and context are already set
    ''' for it. The derived class's own field initializers and constructor body run only afterwards.
    ''' </summary>
    Protected Sub New(ByVal iApplicationData As QDbApplicationData)
        mApplicationData = iApplicationData
        pCommandContext = New QDbCommandContext
        pIsSharedCommand = True

        Init()
    End Sub

    ''' <summary>
    ''' The new command takes the source's context by reference, not a copy, so setting Views or
    ''' View on it also changes what the source sees.
    ''' </summary>
    Protected Sub New(ByVal iCommand As QDbCommandBase)
        mApplicationData = iCommand.ApplicationData
        pCommandContext = iCommand.pCommandContext
        pIsSharedCommand = False

        Init()
    End Sub

    ''' <summary>
    ''' Runs the pipeline and returns its result. For example, if BeforeCommandExecute returns
    ''' False, neither ExecuteCommand nor AfterCommandExecute runs and the result is False.
    ''' </summary>
    Public Function Execute() As Boolean
        ' Shared commands act as templates; only non-shared copies are meant to run.
        com.sap.bi.et.common.appl.Log.Trace.Assert(IsSharedCommand = False, QDgGlobal.DisplayClassAndMethod() & " - Shared command cannot be executed")
        ' In debug builds, checks that the caller is the command manager, the application data or
        ' a command class.
        com.sap.bi.et.common.appl.Log.Debug.Assert(QDgGlobal.CheckCaller(GetType(QDbCommandManager), False, "") _
            OrElse QDgGlobal.CheckCaller(GetType(QDbApplicationData), False, "") _
            OrElse QDgGlobal.CheckCaller(GetType(QDbCommandBase), True, ""), _
            QDgGlobal.DisplayClassAndMethod() & "- Method not called from CommandManager", "")

        System.Diagnostics.Trace.WriteLine(QDgGlobal.DisplayClassAndMethod() & " - " & Text)

        pExecutionResult = False

        If BeforeCommandExecute() = True Then
            pExecutionResult = ExecuteCommand()
            AfterCommandExecute()
        End If

        Return pExecutionResult
    End Function

    ''' <summary>
    ''' Hook that can veto execution; the default allows it.
    ''' </summary>
    Protected Overridable Function BeforeCommandExecute() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Hook that runs only when BeforeCommandExecute allowed execution; it runs whatever
    ''' ExecuteCommand returned.
    ''' </summary>
    Protected Overridable Sub AfterCommandExecute()
    End Sub

    ''' <summary>
    ''' Subclasses override this with the actual work; the default reports the command as not
    ''' implemented.
    ''' </summary>
    Protected Overridable Function ExecuteCommand() As Boolean
        Return CommandNotImplemented()
    End Function

    Protected Function CommandNotImplemented() As Boolean
        QDgGlobal.MessageBox("This command is not implemented yet!", "Message", MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)

        ' For an asynchronous command, this performs the post-processing itself, which also clears
        ' the busy display.
        If IsAsync Then
            CommandPostprocessing()
        End If

        Return False
    End Function

#End Region

#Region " Command Execution "

    ''' <summary>
    ''' The default result False means the command cannot be undone; undoable commands override
    ''' this.
    ''' </summary>
    Public Overridable Function Undo() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Redo simply runs the command again with its current context.
    ''' </summary>
    Public Overridable Function Redo() As Boolean
        Return Execute()
    End Function

    ''' <summary>
    ''' Notifies the current command manager that the command finished; asynchronous commands also
    ''' switch off the busy display.
    ''' </summary>
    Protected Sub CommandPostprocessing()
        CurrentCommandManager.CommandPostprocessing(Me)
        If IsAsync Then
            CurrentCommandManager.DisplayBusy(False, Me)
        End If
    End Sub

#End Region

#Region " Command Properties "

#Region " Language "

#End Region

#Region " General "

#End Region

#Region " State "

#Region " Other "

#End Region

#End Region

#Region " Position "

#End Region

#Region " Lists "

#End Region

#End Region

#End Region

#End Region

#Region " Behaviour "

#Region " Public methods "

#Region "Command Execution"

#End Region

#Region " Checked Properties "

    Public Property Checked() As Boolean
        ' GetCheck
        Get
            Return pChecked
        End Get

        ' SetCheck
        Set(ByVal Value As Boolean)
            pChecked = Value
            OnCheckChanged(pChecked)
        End Set
    End Property

#End Region

#End Region

#Region " Protected methods "

#Region " Language "

#End Region

#Region " State "

#Region " Other "

    ''' <summary>
    ''' The DisableAll event fires only on a real change; for example, setting True twice raises it
    ''' once.
    ''' </summary>
    Public Shared Property DisableAllCommands() As Boolean
        Get
            Return msDisableAllCommands
        End Get

        Set(ByVal Value As Boolean)
            If msDisableAllCommands <> Value Then
                msDisableAllCommands = Value
                RaiseEvent DisableAll()
            End If
        End Set
    End Property

#End Region

#End Region

#End Region

#End Region

#Region " Data Members (Properties) "

#Region " Index (Properties) "

    ' Public methods

#Region " Command Context "

    Protected ReadOnly Property NewContextModel() As IQDDisplayable
        Get
            Return pNewContextModel
        End Get
    End Property

    ''' <summary>
    ''' Starts from CurrentCommandContext. When a new context model is set, it takes the model's
    ''' first view whose display area matches the current area type and builds a fresh context
    ''' holding that view. If no view matches, the current context is returned unchanged.
    ''' </summary>
    Public Overridable ReadOnly Property NewCommandContext() As QDbCommandContext
        Get
            Dim lCommandContext As QDbCommandContext = CurrentCommandContext

            If NewContextModel Is Nothing = False Then
                Dim lView As IQDView
                Dim lNewContextModelView As QDcView = Nothing

                NewContextModel.OnViewsGet(lNewContextModelView)

                For Each lView In lNewContextModelView
                    If lView.DisplayContext.AreaType = CurrentCommandContext.AreaType Then
                        lCommandContext = New QDbCommandContext
                        lCommandContext.AreaType = CurrentCommandContext.AreaType
                        lCommandContext.View = lView

                        Exit For
                    End If
                Next
            End If

            Return lCommandContext
        End Get
    End Property

#End Region

#Region " Basic Properties "

    ' This property indicates if the command's execute method can perform an UnDo if the flag ForceOldCommandContext is set to TRUE
    ' It is normal NOT to undo, because if all elements are selected when calling a command, the UnDo should  not be perform
    Public Overridable ReadOnly Property ForceOldCommandContext() As Boolean
        Get
            Return pForceOldCommandContext
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return pName
        End Get
    End Property

    Public Overridable ReadOnly Property IconId() As Integer
        Get
            Return pIconId
        End Get
    End Property

#End Region

#End Region

#Region " Protected methods "

#Region " Private Variables "

#End Region

#Region " Index (Properties) "

#Region " Bases "

    Public ReadOnly Property ApplicationData() As QDbApplicationData
        Get
            Return mApplicationData
        End Get
    End Property

#End Region

#Region " Clipboard "

    ''' <summary>
    ''' Reads and writes the main command manager's clipboard, whereas CurrentClipboard goes to the
    ''' current manager.
    ''' </summary>
    Public Property MainClipboard() As QDbCommandContext
        Get
            Return MainCommandManager.Clipboard
        End Get

        Set(ByVal Value As QDbCommandContext)
            MainCommandManager.Clipboard = Value
        End Set
    End Property

    Public Property CurrentClipboard() As QDbCommandContext
        Get
            Return CurrentCommandManager.Clipboard
        End Get

        Set(ByVal Value As QDbCommandContext)
            CurrentCommandManager.Clipboard = Value
        End Set
    End Property

#End Region

#Region " Current Objects "

    ''' <summary>
    ''' These accessors delegate to ApplicationData, so they reflect whatever the application data
    ''' currently holds.
    ''' </summary>
    Public ReadOnly Property CurrentQuery() As QDbQuery
        Get
            Return ApplicationData.Query
        End Get
    End Property

    Public ReadOnly Property MainWindow() As QDfMain
        Get
            Return ApplicationData.MainWindow
        End Get
    End Property

    Public ReadOnly Property MainCommandManager() As QDbCommandManager
        Get
            Return ApplicationData.MainCommandManager
        End Get
    End Property

    Public ReadOnly Property CurrentCommandManager() As QDbCommandManager
        Get
            Return ApplicationData.CurrentCommandManager()
        End Get
    End Property

#End Region

#Region " Other "

    Public Overridable ReadOnly Property IsAsync() As Boolean
        Get
            Return pIsAsync
        End Get
    End Property

    ''' <summary>
    ''' An asynchronous command never reports as threaded. With the defaults (pIsThreaded True,
    ''' pIsAsync False) this returns True.
    ''' </summary>
    Public Overridable ReadOnly Property IsThreaded() As Boolean
        Get
            Return pIsThreaded AndAlso Not IsAsync
        End Get
    End Property

    Public Overridable ReadOnly Property IsUndoable() As Boolean
        Get
            Return pIsUndoable
        End Get
    End Property


    Public Overridable ReadOnly Property IsChanging() As Boolean
        Get
            Return pIsChanging
        End Get
    End Property


    Public Overridable Property ContextChangedForce() As Boolean
        Get
            Return pContextChangedForce
        End Get

        Set(ByVal Value As Boolean)
            pContextChangedForce = Value
        End Set
    End Property

    Public Overridable ReadOnly Property MultiselectType() As QDeMultiselect
        Get
            Return pMultiselectType
        End Get
    End Property

    Public Overridable Property IsUndo() As Boolean
        Get
            Return pIsUndo
        End Get

        Set(ByVal Value As Boolean)
            pIsUndo = Value
        End Set
    End Property

#End Region

#End Region

#Region " Public methods "

#Region " Command Context "

    ''' <summary>
    ''' Reads and writes the base context directly, not CurrentCommandContext, so a custom context
    ''' does not affect these values.
    ''' </summary>
    Public Property Views() As QDcView
        Get
            Return pCommandContext.Views
        End Get

        Set(ByVal Value As QDcView)
            com.sap.bi.et.common.appl.Log.Trace.Assert(IsSharedCommand = False, QDgGlobal.DisplayClassAndMethod() & " - Shared command cannot be changed")

            pCommandContext.Views = Value
        End Set
    End Property

    ''' <summary>
    ''' Same rules as Views: it goes to the base context, and the setter asserts the command is not
    ''' shared.
    ''' </summary>
    Public Property View() As IQDView
        Get
            Return pCommandContext.View
        End Get

        Set(ByVal Value As IQDView)
            com.sap.bi.et.common.appl.Log.Trace.Assert(IsSharedCommand = False, QDgGlobal.DisplayClassAndMethod() & " - Shared command cannot be changed")

            pCommandContext.View = Value
        End Set
    End Property

    Public ReadOnly Property ViewsCount() As Integer
        Get
            Return pCommandContext.ViewsCount
        End Get
    End Property

    Public ReadOnly Property HasViews() As Boolean
        Get
            Return pCommandContext.HasViews
        End Get
    End Property

#End Region

#Region " Command Properties "

#Region " Language "

#End Region

#Region " General "

#End Region

#Region " State "

#Region " Other "

    ''' <summary>
    ''' Raises CommandChanged only when the value actually changes.
    ''' </summary>
    Public Property Visible() As Boolean
        Get
            Return pVisible
        End Get

        Set(ByVal Value As Boolean)
            If Value <> pVisible Then
                pVisible = Value
                OnCommandChanged(QDaEventArgs.Empty)
            End If
        End Set
    End Property

    ''' <summary>
    ''' The change test compares the requested value, but the stored value is ANDed with
    ''' DisableAllCommands. For example, with the flag set and pEnabled False, setting True raises
    ''' CommandChanged while pEnabled stays False.
    ''' </summary>
    Public Property Enabled() As Boolean
        Get
            Return pEnabled
        End Get

        Set(ByVal Value As Boolean)
            If Value <> pEnabled Then
                Dim lEnabled As Boolean = Value AndAlso DisableAllCommands = False
                pEnabled = lEnabled
                OnCommandChanged(QDaEventArgs.Empty)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sets both flags together and notifies once. If iForce is True, listeners are notified even
    ''' when nothing changed.
    ''' </summary>
    Public Sub SetVisibility(ByVal iVisible As Boolean, _
                             ByVal iEnabled As Boolean, _
                             Optional ByVal iForce As Boolean = False)
        Dim lEnabled As Boolean = iEnabled AndAlso DisableAllCommands = False

        If iVisible <> pVisible OrElse lEnabled <> pEnabled OrElse iForce Then
            pVisible = iVisible
            ' The save-as-query command stays disabled while the loaded query version exceeds the
            ' maximum version, for example VersionLoaded 5 against VersionMax 4. This rule runs
            ' after the change test, so an event can fire even though the stored state ends up the
            ' same.
            If TypeOf Me Is QDbCommandSaveAsQuery AndAlso lEnabled AndAlso CurrentQuery IsNot Nothing AndAlso CurrentQuery.VersionLoaded > CurrentQuery.VersionMax Then
                lEnabled = False
            End If
            pEnabled = lEnabled
            OnCommandChanged(QDaEventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Selects which path UpdateVisibleState takes when given a context.
    ''' </summary>
    Public Overridable Property IsContextDependent() As Boolean
        Get
            Return pIsContextDependent
        End Get

        Set(ByVal Value As Boolean)
            pIsContextDependent = Value
        End Set
    End Property

#End Region

#End Region

#Region " Position "

#End Region

#Region " Lists "

#End Region

#Region " Other (public)"

    ''' <summary>
    ''' Raises CommandChanged on change. The tooltip is not updated along with the text.
    ''' </summary>
    Public Property Text() As String
        Get
            Return pText
        End Get

        Set(ByVal Value As String)
            If Value <> pText Then
                pText = Value
                OnCommandChanged(QDaEventArgs.Empty)
            End If
        End Set
    End Property

    Public ReadOnly Property ToolTip() As String
        Get
            Return pToolTip
        End Get
    End Property

    Public ReadOnly Property IsSharedCommand() As Boolean
        Get
            Return pIsSharedCommand
        End Get
    End Property

    Public ReadOnly Property IsForcingExecution() As Boolean
        Get
            Return pIsForcingExecution
        End Get
    End Property

    Public ReadOnly Property IsQueryDisplayModeEnabled() As Boolean
        Get
            Return pIsQueryDisplayModeEnabled
        End Get
    End Property

    Public Property ExecutionResult() As Boolean
        Get
            Return pExecutionResult
        End Get

        Set(ByVal Value As Boolean)
            pExecutionResult = Value
        End Set
    End Property

    Public Overridable ReadOnly Property MenuText() As String
        Get
            Return pMenuText
        End Get
    End Property

#End Region

#End Region

#Region " Protected methods "

#Region " Command Context "

    ''' <summary>
    ''' The stored context is used only once IsCustomCommandContext is True.
    ''' </summary>
    Public Sub SetCommandContext(ByVal iCommandContext As QDbCommandContext)
        pCustomCommandContext = iCommandContext
    End Sub

    ''' <summary>
    ''' True when the flag is set or the custom context holds at least one view. For example, a
    ''' custom context with zero views and the flag off falls back to the base context.
    ''' </summary>
    Public Overridable ReadOnly Property IsCustomCommandContext() As Boolean
        Get
            Return pIsCustomCommandContext OrElse (pCustomCommandContext IsNot Nothing AndAlso pCustomCommandContext.ViewsCount > 0)
        End Get
    End Property

    Public Overridable ReadOnly Property CurrentCommandContext() As QDbCommandContext
        Get
            Dim lCommandContext As QDbCommandContext

            If IsCustomCommandContext Then
                lCommandContext = pCustomCommandContext
            Else
                lCommandContext = pCommandContext
            End If

            Return lCommandContext
        End Get
    End Property

#End Region

#Region " Other "

    ''' <summary>
    ''' Because this is the default property, Me(type) calls it, and it dispatches to any override,
    ''' so nested Text and ViewText lookups use the subclass's version. ViewText gives "(undefined)"
    ''' with no view, the view's own text for exactly one, and a pooled text otherwise. StatusBar
    ''' and UndoRedoList fill the two placeholders of their pooled texts with the command text and
    ''' the view text.
    ''' </summary>
    Default Public Overridable ReadOnly Property Description(ByVal iDescriptionType As QDeDescriptionType) As String
        Get
            Select Case iDescriptionType
                Case QDeDescriptionType.ObjectName
                    Return QDgDebug.DebugClassName(Me.GetType())
                Case QDeDescriptionType.ViewText
                    If ViewsCount = 0 OrElse View Is Nothing Then
                        Return "(undefined)"
                    ElseIf Views.Count = 1 Then
                        Return View.Text
                    Else
                        Return QDgGlobal.TextPool("127", "Multiple objects")
                    End If
                Case QDeDescriptionType.StatusBar
                    Return QDgGlobal.TextPool("ZZD", "Executing command '&1' for '&2'", Me(QDeDescriptionType.Text), Me(QDeDescriptionType.ViewText))
                Case QDeDescriptionType.UndoRedoList
                    Return QDgGlobal.TextPool("ZZC", "'&1' of '&2'", Me(QDeDescriptionType.Text), Me(QDeDescriptionType.ViewText))
                Case QDeDescriptionType.MenuBar
                    Return MenuText
                Case QDeDescriptionType.Assistant
                    Return Me(QDeDescriptionType.Text)
                Case QDeDescriptionType.ButtonText
                    Return Me(QDeDescriptionType.Text)
                Case QDeDescriptionType.Tooltip
                    Return ToolTip
                Case Else
                    Return Text
            End Select
        End Get
    End Property

#End Region

#Region " Command State "

    ''' <summary>
    ''' The default state is visible but disabled; subclasses override this to compute enabled.
    ''' </summary>
    Public Overridable Sub UpdateVisibleState(Optional ByVal iForce As Boolean = False)
        SetVisibility(True, False, iForce)
    End Sub

    ''' <summary>
    ''' Context-dependent commands ask the context's first view through CommandAllowed; others fall
    ''' back to the default state.
    ''' </summary>
    Public Overridable Sub UpdateVisibleState(ByVal iCommandContext As QDbCommandContext)
        If IsContextDependent Then
            CommandAllowed(iCommandContext)
        Else
            UpdateVisibleState(False)
        End If
    End Sub

#End Region

#End Region

#End Region

#End Region

#End Region

#Region " IQDCollectionEntry "

    ''' <summary>
    ''' The key always equals Name; assignments are ignored.
    ''' </summary>
    Private Property _Key() As String Implements IQDCollectionEntry.Key
        Get
            Return Name
        End Get
        Set(ByVal Value As String)

        End Set
    End Property

    Public Event KeyChanged(ByVal obj As IQDCollectionEntry, ByVal iEventArgs As QDaKeyChangedEventArgs) Implements IQDCollectionEntry.KeyChanged

#End Region

#Region " IQDDisposable "

    Public Event IsDisposing(ByVal obj As IQDCollectionEntry, ByVal iEventArgs As QDaDisposeEventArgs) Implements IQDDisposable.IsDisposing


    ''' <summary>
    ''' Always leaves the DisableAll broadcast. Instance event subscribers are cleared only for
    ''' non-shared commands.
    ''' </summary>
    Public Sub Dispose() Implements IQDDisposable.Dispose
        RemoveHandler DisableAll, AddressOf DisableAllHandler

        If IsSharedCommand = False Then
            RemoveEventHandlers()
        End If
    End Sub

#End Region

#Region " ICloneable "

    ''' <summary>
    ''' Uses the custom context when it is active, otherwise the base context.
    ''' </summary>
    Public Overridable Function Clone() As Object Implements ICloneable.Clone
        Return Clone(CurrentCommandContext)
    End Function

    ''' <summary>
    ''' Makes a shallow copy, clears the copied event subscribers, and gives the copy its own clone
    ''' of the passed context. Other reference fields, such as the custom context, stay shared with
    ''' the original. The copy is not subscribed to DisableAll, since that subscription belongs to
    ''' the original instance.
    ''' </summary>
    Public Overridable Function Clone(ByVal iCommandContext As QDbCommandContext) As QDbCommandBase
        Dim lCommandBase As QDbCommandBase

        lCommandBase = DirectCast(MemberwiseClone(), QDbCommandBase)
        lCommandBase.RemoveEventHandlers()
        lCommandBase.pCommandContext = DirectCast(iCommandContext.Clone(), QDbCommandContext)
        lCommandBase.pIsSharedCommand = False

        Return lCommandBase
    End Function

#End Region

#Region " Utility "

    ''' <summary>
    ''' Wraps the element's display view in a new one-view context for the report area.
    ''' </summary>
    Protected Function CalculateContext(ByVal iElement As QDbElement) As QDbCommandContext
        Dim lCommandContext As QDbCommandContext
        Dim lView As IQDView
        Dim lViews As QDcView

        lViews = New QDcView(QDgGlobal.DisplayClassAndMethod() & "- Views collection")

        lView = iElement.ToDisplay(QDeAreaType.Nil)
        lViews.Add(lView, False)

        lCommandContext = New QDbCommandContext(QDeAreaType.Report, lViews)

        Return lCommandContext
    End Function

    ''' <summary>
    ''' Invisible commands are left untouched. An empty context falls back to the default state;
    ''' otherwise the context's first view decides whether the command is enabled.
    ''' </summary>
    Protected Sub CommandAllowed(ByVal iCommandContext As QDbCommandContext)
        Dim lView As IQDView

        If Visible Then
            If iCommandContext.ViewsCount = 0 Then
                UpdateVisibleState(False)
            Else
                lView = iCommandContext.FirstView
                Enabled = lView.CommandAllowed(Me, iCommandContext)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Works on the command manager's current context, not this command's. It clears the selection
    ''' of the first view's redisplay control when one exists.
    ''' </summary>
    Protected Sub DeselectCurrentView()
        Dim lCurrentCommandContext As QDbCommandContext

        lCurrentCommandContext = CurrentCommandManager.CurrentCommandContext

        If lCurrentCommandContext.ViewsCount > 0 Then
            Dim lViewControl As IQDViewControl

            lViewControl = lCurrentCommandContext.FirstView.RedisplayControl

            If lViewControl IsNot Nothing AndAlso lViewControl.SelectedViews IsNot Nothing Then
                lViewControl.SelectedViews.Clear()
            End If
        End If
    End Sub

#End Region

End Class
