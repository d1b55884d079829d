' Holds the application state of the query editor and runs its lifecycle: it owns the main window,
' the current query, the registered commands and a stack of command managers. Run checks the
' server component version, installs the unhandled-exception handlers and calls Init, which builds
' the main window and pushes the main command manager, and then blocks in the window's message
' loop. When the window raises AfterDisplay, LoadFromServer loads a query, an InfoProvider or a
' new empty query on a worker thread and marshals OutputInvoke back onto the UI thread to fill the
' views. Replacing or closing the query always goes through PreventDataLoss, which offers to save
' changed reusable elements and then removes the old query. Exit and Quit end the loop through
' EndApplication and set the Boolean that Run returns.
Imports System.IO

Imports Microsoft.Win32

Imports com.sap.bi.et.Communication

Imports com.sap.bi.et.common
Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.common.BExMsg
Imports com.sap.bi.et.displaydialogs
Imports com.sap.bi.et.util

Friend Class QDbApplicationData
	Implements IDisposable
    ''' <summary>
    ''' Shared command registry, so every instance adds to the same collection; each instance's
    ''' InitCommands adds its own command objects, built with that instance.
    ''' </summary>
    Private Shared msCommands As New QDcCommand("QDbApplicationData")

    Private mLoadThread As Threading.Thread
    ''' <summary>
    ''' True while SyncLoad runs; LoadFromServer and the worker method check it to decide between a
    ''' background thread with BeginInvoke and a direct call on the caller's thread. Init resets it
    ''' to False.
    ''' </summary>
    Private mSyncCall As Boolean
    ''' <summary>
    ''' mLoadInfo describes what to load and what to report on exit; QueryName and InfoProviderName
    ''' fall back to it while no real query is loaded.
    ''' </summary>
    Private mLoadInfo As QDsLoadInfo
    Private mStartedAsApplication As Boolean
    ''' <summary>
    ''' Value returned by Run, set only by Quit (always False) and Exit (True only if ending
    ''' succeeded and a query is recorded in mLoadInfo).
    ''' </summary>
    Private mQueryDesignerResult As Boolean
    ''' <summary>
    ''' Set by Exit when ending succeeded, so that a later Quit does not end the application a
    ''' second time or overwrite the result.
    ''' </summary>
    Private mExitCalled As Boolean
    Private mIpOutput As Boolean = False
    Private mCallUrlTryIeFirst As Boolean = False
    Private mCallUrlNoIeReuse As Boolean = False
    Private mCallUrlNoIeAutomation As Boolean = False

    ''' <summary>
    ''' The load request read by the worker thread; the LoadInfo setter and the SyncLoad entry
    ''' points write it.
    ''' </summary>
    Private mAsyncLoadInfo As QDsLoadInfo

    Private WithEvents mQuery As QDbQuery
    Private WithEvents mMainWindow As QDfMain
    ''' <summary>
    ''' Restarted on every Application.Idle notification and stopped again by its own Elapsed
    ''' handler, so it fires only after the UI has gone 5 seconds without another idle notification.
    ''' </summary>
    Private WithEvents mIdleTimer As New Timers.Timer()

    Private mTechnicalNamePresentation As QDeTechnicalNamePresentation

    ''' <summary>
    ''' The query asks for a redisplay, so the title is rebuilt; UpdateTitelbar itself skips the
    ''' work when the event arrives off the UI thread.
    ''' </summary>
    Private Sub mQuery_RedisplayNecessary(ByVal iSender As Object, ByVal iEventArgs As QDaChangeDetailEventArgs) Handles mQuery.RedisplayNecessary
        Me.UpdateTitelbar()
    End Sub

    ''' <summary>
    ''' Command managers in push order; the top one is the current manager. Init pushes the main
    ''' manager as the bottom entry, and CommandManagerPop never removes it.
    ''' </summary>
    Private mCommandManagerStack As New Stack
    Private mMainCommandManager As QDbCommandManager

    ''' <summary>
    ''' Runs each time the Windows Forms message loop goes idle; resetting Interval and Enabled
    ''' restarts the 5000 ms countdown. Exceptions from the timer are swallowed so they cannot
    ''' disturb the idle notification.
    ''' </summary>
    Private Sub IdleHandler(ByVal iSender As Object, ByVal iE As EventArgs)

        Try
            Me.mIdleTimer.Interval = 5000
            Me.mIdleTimer.Enabled = True
        Catch e As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Elapsed comes from a System.Timers.Timer, so this runs on a thread-pool thread. Disabling
    ''' the timer makes it a one-shot countdown until the next idle notification restarts it.
    ''' </summary>
    Private Sub IdleElapsedHandler(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles mIdleTimer.Elapsed
        Me.mIdleTimer.Enabled = False
        Me.mIdleElapsedCount += 1
    End Sub

    ''' <summary>
    ''' Registers one command object per editor action in the shared registry. Each command gets
    ''' this instance so it can reach the query, the main window and the command managers.
    ''' </summary>
    Private Sub InitCommands()
        msCommands.Add(New QDbCommandAbout(Me), False)
        msCommands.Add(New QDbCommandAddConditionLine(Me), False)
        msCommands.Add(New QDbCommandAddExceptionValue(Me), False)
        msCommands.Add(New QDbCommandAddExceptionRestriction(Me), False)
        msCommands.Add(New QDbCommandAssignCharacteristic(Me), False)
        msCommands.Add(New QDbCommandChangeEditDisplay(Me), False)
        msCommands.Add(New QDbCommandCheck(Me), False)
        msCommands.Add(New QDbCommandCollapse(Me), False)
        msCommands.Add(New QDbCommandCollapseAll(Me), False)
        msCommands.Add(New QDbCommandConstantSelection(Me), False)
        msCommands.Add(New QDbCommandCopy(Me), False)
        msCommands.Add(New QDbCommandCreateInverseFormulas(Me), False)
        msCommands.Add(New QDbCommandCut(Me), False)
        msCommands.Add(New QDbCommandDelete(Me), False)
        msCommands.Add(New QDbCommandDeleteQuery(Me), False)
        msCommands.Add(New QDbCommandDeleteToken(Me), False)
        msCommands.Add(New QDbCommandDereference(Me), False)
        msCommands.Add(New QDbCommandDocument(Me), False)
        msCommands.Add(New QDbCommandDocumentQuery(Me), False)
        msCommands.Add(New QDbCommandDrop(Me), False)
        msCommands.Add(New QDbCommandEditText(Me), False)
        msCommands.Add(New QDbCommandEditElement(Me), False)
        msCommands.Add(New QDbCommandMessageCorrect(Me), False)
        msCommands.Add(New QDbCommandMessageExplain(Me), False)
        msCommands.Add(New QDbCommandMessageHelp(Me), False)
        msCommands.Add(New QDbCommandMessageNavigate(Me), False)
        msCommands.Add(New QDbCommandExit(Me), False)
        msCommands.Add(New QDbCommandExpand(Me), False)
        msCommands.Add(New QDbCommandExpandAll(Me), False)
        msCommands.Add(New QDbCommandHelp(Me), False)
        msCommands.Add(New QDbCommandInsertToken(Me), False)
        msCommands.Add(New QDbCommandInverseFormulaDown(Me), False)
        msCommands.Add(New QDbCommandInverseFormulaUp(Me), False)
        msCommands.Add(New QDbCommandNewCalculated(Me), False)
        msCommands.Add(New QDbCommandNewCondition(Me), False)
        msCommands.Add(New QDbCommandNewConditionLine(Me), False)
        msCommands.Add(New QDbCommandNewException(Me), False)
        msCommands.Add(New QDbCommandNewExceptionValue(Me), False)
        msCommands.Add(New QDbCommandNewExceptionRestriction(Me), False)
        msCommands.Add(New QDbCommandNewFormatter(Me), False)
        msCommands.Add(New QDbCommandNewFormula(Me), False)
        msCommands.Add(New QDbCommandNewQuery(Me), False)
        msCommands.Add(New QDbCommandNewReference(Me), False)
        msCommands.Add(New QDbCommandNewRestricted(Me), False)
        msCommands.Add(New QDbCommandNewSelection(Me), False)
        msCommands.Add(New QDbCommandNewStructure(Me), False)
        msCommands.Add(New QDbCommandNewVariable(Me), False)
        msCommands.Add(New QDbCommandOpenQuery(Me), False)
        msCommands.Add(New QDbCommandOptions(Me), False)
        msCommands.Add(New QDbCommandPaste(Me), False)
        msCommands.Add(New QDbCommandPasteAsChild(Me), False)
        msCommands.Add(New QDbCommandPredefinedDefault(Me), False)
        msCommands.Add(New QDbCommandPredefinedOldQueryDesginer(Me), False)
        msCommands.Add(New QDbCommandPreview(Me), False)
        msCommands.Add(New QDbCommandPrint(Me), False)
        msCommands.Add(New QDbCommandPropertiesQuery(Me), False)
        msCommands.Add(New QDbCommandPropertyChange(Me), False)
        msCommands.Add(New QDbCommandPublish(Me), False)
        msCommands.Add(New QDbCommandPublishInBroadcaster(Me), False)
        msCommands.Add(New QDbCommandPublishInPortal(Me), False)
        msCommands.Add(New QDbCommandPublishInRole(Me), False)
        msCommands.Add(New QDbCommandQuit(Me), False)
        msCommands.Add(New QDbCommandRefresh(Me), False)
        msCommands.Add(New QDbCommandRemoveConditionLine(Me), False)
        msCommands.Add(New QDbCommandRemoveModelObject(Me), False)
        msCommands.Add(New QDbCommandRemoveExceptionValue(Me), False)
        msCommands.Add(New QDbCommandRemoveExceptionRestriction(Me), False)
        msCommands.Add(New QDbCommandRemoveVariableDefaultValues(Me), False)
        msCommands.Add(New QDbCommandSaveAll(Me), False)
        msCommands.Add(New QDbCommandSaveElement(Me), False)
        msCommands.Add(New QDbCommandSaveQuery(Me), False)
        msCommands.Add(New QDbCommandSaveAsElement(Me), False)
        msCommands.Add(New QDbCommandSaveAsQuery(Me), False)
        msCommands.Add(New QDbCommandSearch(Me), False)
        msCommands.Add(New QDbCommandSearchNext(Me), False)
        msCommands.Add(New QDbCommandSelectAll(Me), False)
        msCommands.Add(New QDbCommandSelectConditionLine(Me), False)
        msCommands.Add(New QDbCommandSelectExceptionValue(Me), False)
        msCommands.Add(New QDbCommandSelectExceptionRestriction(Me), False)
        msCommands.Add(New QDbCommandSelectHierarchy(Me), False)
        msCommands.Add(New QDbCommandSelectHierarchyForVar(Me), False)
        msCommands.Add(New QDbCommandSelectQuery(Me), False)
        msCommands.Add(New QDbCommandSelectValue(Me), False)
        msCommands.Add(New QDbCommandSelectValues(Me), False)
        msCommands.Add(New QDbCommandSelectVariable(Me), False)
        msCommands.Add(New QDbCommandTechnicalNameToggle(Me), False)
        msCommands.Add(New QDbCommandTechnicalNameKey(Me), False)
        msCommands.Add(New QDbCommandTechnicalNameKeyText(Me), False)
        msCommands.Add(New QDbCommandTechnicalNameText(Me), False)
        msCommands.Add(New QDbCommandTechnicalNameTextKey(Me), False)
        msCommands.Add(New QDbCommandTechnicalNameUID(Me), False)
        msCommands.Add(New QDbCommandWhereUsed(Me), False)
        msCommands.Add(New QDbCommandWhereUsedQuery(Me), False)
        msCommands.Add(New QDbCommandVariableOrderUp(Me), False)
        msCommands.Add(New QDbCommandVariableOrderDown(Me), False)
        msCommands.Add(New QDbCommandViewAssistant(Me), False)
        msCommands.Add(New QDbCommandViewCells(Me), False)
        msCommands.Add(New QDbCommandViewConditions(Me), False)
        msCommands.Add(New QDbCommandViewDocumentation(Me), False)
        msCommands.Add(New QDbCommandViewExceptions(Me), False)
        msCommands.Add(New QDbCommandViewFilter(Me), False)
        msCommands.Add(New QDbCommandViewFlat(Me), False)
        msCommands.Add(New QDbCommandViewInfoProvider(Me), False)
        msCommands.Add(New QDbCommandViewQueryView(Me), False)
        msCommands.Add(New QDbCommandViewProperties(Me), False)
        msCommands.Add(New QDbCommandViewSearchResults(Me), False)
        msCommands.Add(New QDbCommandViewServerMessages(Me), False)
        msCommands.Add(New QDbCommandViewTaskBar(Me), False)
        msCommands.Add(New QDbCommandViewMessages(Me), False)
        msCommands.Add(New QDbCommandViewWhereUsed(Me), False)
        msCommands.Add(New QDbCommandTable2HTML(Me), False)
        msCommands.Add(New QDbCommandIpOutput(Me), False)
        msCommands.Add(New QDbCommandTable2HTML4Element(Me), False)

        ' Must run after all commands are registered, because it links the technical-name commands
        ' already in the collection to each other.
        QDbCommandTechnicalNameToggle.InitCommandRelations(msCommands)
    End Sub

    ''' <summary>
    ''' Hooks the idle handler (Dispose unhooks it), starts from the empty query sentinel rather
    ''' than Nothing, and registers the commands. The pool fields are created by their initializers
    ''' before this body runs.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        AddHandler System.Windows.Forms.Application.Idle, AddressOf IdleHandler
        Me.mQuery = QDbQuery.Empty
        Me.InitCommands()
    End Sub

    Public ReadOnly Property MainCommandManager() As QDbCommandManager
        Get
            Return Me.mMainCommandManager
        End Get
    End Property

    ''' <summary>
    ''' Returns the top of the stack without removing it, or Nothing if Init has not pushed the main
    ''' manager yet.
    ''' </summary>
    Public Function CurrentCommandManager() As QDbCommandManager

        Dim lResult As QDbCommandManager = Nothing

        If Me.mCommandManagerStack.Count > 0 Then
            lResult = CType(Me.mCommandManagerStack.Peek(), QDbCommandManager)
        End If

        Return lResult
    End Function

    Public Sub CommandManagerPush(ByVal iCommandManager As QDbCommandManager)
        Me.mCommandManagerStack.Push(iCommandManager)
    End Sub

    ''' <summary>
    ''' With two or more entries it pops and returns the top manager. With one entry it returns that
    ''' entry without popping, so the main manager always stays at the bottom. With an empty stack
    ''' it returns Nothing.
    ''' </summary>
    Public Function CommandManagerPop() As QDbCommandManager
        Dim lResult As QDbCommandManager

        If Me.mCommandManagerStack.Count > 1 Then
            lResult = CType(mCommandManagerStack.Pop(), QDbCommandManager)
        Else
            lResult = Me.CurrentCommandManager()
        End If

        Return lResult
    End Function


    Public Shared Function Commands() As QDcCommand
        Return msCommands
    End Function

    Public ReadOnly Property StartedAsApplication() As Boolean
        Get
            Return Me.mStartedAsApplication
        End Get
    End Property

    ''' <summary>
    ''' The setter writes the same value into both the reported load info and the load request that
    ''' the worker thread reads.
    ''' </summary>
    Public Property LoadInfo() As QDsLoadInfo
        Get
            Return Me.mLoadInfo
        End Get
        Set(ByVal Value As QDsLoadInfo)
            Me.mLoadInfo = Value
            Me.mAsyncLoadInfo = Value
        End Set
    End Property

    ''' <summary>
    ''' Before a query is loaded (the Query is the Empty sentinel) the name comes from the load
    ''' request; after loading it comes from the query itself. InfoProviderName follows the same
    ''' rule.
    ''' </summary>
    Public ReadOnly Property QueryName() As String
        Get
            If Me.Query Is QDbQuery.Empty Then
                Return Me.mLoadInfo.QueryName
            Else
                Return Me.Query.Name.Value
            End If
        End Get
    End Property

    Public ReadOnly Property InfoProviderName() As String
        Get
            If Me.Query Is QDbQuery.Empty Then
                Return Me.mLoadInfo.InfoProviderName
            Else
                Return Me.InfoProvider.Name.Value
            End If
        End Get
    End Property

    Public ReadOnly Property InfoProvider() As QDbInfoProvider
        Get
            Return Me.mQuery.InfoProvider
        End Get
    End Property

    Public Property Query() As QDbQuery
        Get
            Return Me.mQuery
        End Get
        Set(ByVal Value As QDbQuery)
            Me.mQuery = Value
        End Set
    End Property

    Public ReadOnly Property IpOutput() As Boolean
        Get
            Return Me.mIpOutput
        End Get
    End Property

    Public ReadOnly Property CallUrlNoIeReuse() As Boolean
        Get
            Return Me.mCallUrlNoIeReuse
        End Get
    End Property

    Public ReadOnly Property CallUrlNoIeAutomation() As Boolean
        Get
            Return Me.mCallUrlNoIeAutomation
        End Get
    End Property

    Public ReadOnly Property CallUrlTryIeFirst() As Boolean
        Get
            Return Me.mCallUrlTryIeFirst
        End Get
    End Property

    Public ReadOnly Property MainWindow() As QDfMain
        Get
            Return Me.mMainWindow
        End Get
    End Property

    Private mCurrentlyEditedElements As New QDcElement("QDbApplicationData-CurrentlyEditedElements")
    Public ReadOnly Property CurrentlyEditedElements() As QDcElement
        Get
            Return Me.mCurrentlyEditedElements
        End Get
    End Property

    ''' <summary>
    ''' Each pool is built with a reference back to this instance. The two hierarchy-selection pools
    ''' below are separate instances of the same type, so state kept for variables does not mix with
    ''' the general selection.
    ''' </summary>
    Private mPoolEditVariable As New QDbPoolEditVariable(Me)
    Public ReadOnly Property PoolEditVariable() As QDbPoolEditVariable
        Get
            Return Me.mPoolEditVariable
        End Get
    End Property

    Private mPoolEditSelection As New QDbPoolEditSelection(Me)
    Public ReadOnly Property PoolEditSelection() As QDbPoolEditSelection
        Get
            Return Me.mPoolEditSelection
        End Get
    End Property

    Private mPoolEditFormula As New QDbPoolEditFormula(Me)
    Public ReadOnly Property PoolEditFormula() As QDbPoolEditFormula
        Get
            Return Me.mPoolEditFormula
        End Get
    End Property

    Private mPoolEditCondition As New QDbPoolEditCondition(Me)
    Public ReadOnly Property PoolEditCondition() As QDbPoolEditCondition
        Get
            Return Me.mPoolEditCondition
        End Get
    End Property

    Private mPoolEditException As New QDbPoolEditException(Me)
    Public ReadOnly Property PoolEditException() As QDbPoolEditException
        Get
            Return Me.mPoolEditException
        End Get
    End Property

    Private mPoolSelectHier As New QDbPoolSelectHier(Me)
    Public ReadOnly Property PoolSelectHier() As QDbPoolSelectHier
        Get
            Return Me.mPoolSelectHier
        End Get
    End Property

    Private mPoolSelectHierForVar As New QDbPoolSelectHier(Me)
    Public ReadOnly Property PoolSelectHierForVar() As QDbPoolSelectHier
        Get
            Return Me.mPoolSelectHierForVar
        End Get
    End Property

    ''' <summary>
    ''' Only an actual change is stored, copied into QDgGlobal and announced. The announcement also
    ''' refreshes the title bar, so setting the current value again triggers nothing.
    ''' </summary>
    Public Property TechnicalNamePresentation() As QDeTechnicalNamePresentation
        Get
            Return Me.mTechnicalNamePresentation
        End Get
        Set(ByVal iValue As QDeTechnicalNamePresentation)
            If Me.mTechnicalNamePresentation <> iValue Then
                Me.mTechnicalNamePresentation = iValue
                QDgGlobal.TechnicalNamePresentation = iValue
                Me.OnTechnicalNamePresentationChanged(iValue)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Safe to call more than once: the main window and the main command manager are created only
    ''' on the first call. On every call the global command manager and the message manager's main
    ''' window are set again.
    ''' </summary>
    Public Sub Init()
        Me.mSyncCall = False
        ' True only when no main window exists yet, which means this is the first call; the
        ' registry capability flag is read before the window is built.
        Dim isInitialized As Boolean = Me.mMainWindow Is Nothing
        If isInitialized Then
            QDgCapabilities.B4HanaPrepareModeWhitelistedToStandard = Me.ReadRegistryFlag("B4HanaPrepareModeWhitelistedToStandard")
            Me.mMainWindow = New QDfMain()
        End If
        ' The main command manager needs the main window, so it is created after it and pushed as
        ' the bottom entry of the command manager stack.
        If Me.mMainCommandManager Is Nothing Then
            Me.mMainCommandManager = New QDbCommandManager(Me, Me.mMainWindow)
            Me.CommandManagerPush(Me.mMainCommandManager)
        End If
        QDgGlobal.InitCommandManager(Me.mMainCommandManager)
        QDbMessageManager.MainWindow = Me.mMainWindow

        ' User settings and registry flags are applied only on the first call. ApplyUserSettings
        ' finds its layout commands through MainCommandManager, which exists by this point.
        If isInitialized Then
            Me.ApplyUserSettings()
            Me.mIpOutput = Debugger.IsAttached OrElse Me.ReadRegistryFlag("IpOutput")
            Me.mCallUrlNoIeReuse = Me.ReadRegistryFlag("CallUrlNoIeReuse")
            Me.mCallUrlTryIeFirst = Me.ReadRegistryFlag("CallUrlTryIeFirst")
            Me.mCallUrlNoIeAutomation = Me.ReadRegistryFlag("CallUrlNoIeAutomation")
        End If
    End Sub

    ''' <summary>
    ''' Checks, if the Registry Key for Query Designer exists, and if a certain Value is set.
    ''' </summary>
    ''' <param name="iValue">Value in the Registry Key to check.</param>
    ''' <returns>Whether the Value is set or not.</returns>
    ''' <remarks></remarks>
    Private Function ReadRegistryFlag(ByVal iValue As String) As Boolean
        ' Any non-blank string counts as set, whatever it says. For example, "0" trims to "0",
        ' which is not empty, so the result is True, while "   " trims to "" and the result is
        ' False. A missing key or value also gives False. Errors from opening the key are
        ' swallowed and also give False.
        Dim result As Boolean = False

        Dim rk As RegistryKey = Nothing
        Try
            rk = Registry.CurrentUser.OpenSubKey("Software\SAP\BEx\QueryDesigner")
        Catch ex As Exception
        End Try

        ' The key is closed on both branches where it was opened.
        If rk IsNot Nothing AndAlso rk.GetValue(iValue) IsNot Nothing Then
            Dim Entry As String = CType(rk.GetValue(iValue), String)
            rk.Close()
            If Entry.Trim() <> "" Then result = True
        ElseIf rk IsNot Nothing Then
            rk.Close()
        End If

        Return result
    End Function

    ''' <summary>
    ''' Applies the saved name presentation and then runs the layout command matching the saved
    ''' layout: 0 picks the default layout and 1 the older layout. Any other value, or a missing
    ''' command, leaves the layout as it is.
    ''' </summary>
    Public Sub ApplyUserSettings()
        Dim lCommand As QDbCommandBase = Nothing

        Me.TechnicalNamePresentation = CType(QDgUserSettings.TechnicalNamePresentation, QDeTechnicalNamePresentation)

        If Me.MainCommandManager IsNot Nothing Then
            Select Case QDgUserSettings.Layout
                Case 0
                    lCommand = Me.MainCommandManager.CommandGet("PredefinedDefault")
                Case 1
                    lCommand = Me.MainCommandManager.CommandGet("PredefinedOldQueryDesigner")
            End Select
            If lCommand IsNot Nothing Then
                lCommand.Execute()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Blocks until the UI ends. If the component version check fails, or the capability branch
    ''' shows only the message box, nothing is started, and the function returns the result field,
    ''' which still holds its previous value (False on a fresh instance).
    ''' </summary>
    Public Function Run(ByVal iAsApplication As Boolean) As Boolean
        Me.mStartedAsApplication = iAsApplication
        Me.mExitCalled = False
        If CommunicationFactory.CheckComponentVersion(com.sap.bi.et.Communication.Application.QueryDesigner, Nothing) Then
            If QDgCapabilities.IsApollo Then
                'OpenTrace and push for Version Information to Trace File
                Log.OpenTrace("QD")
                Log.Push(Log.Level.Info, "Info: Query Designer Start. Version: " & QDgGlobal.VersionMajor() & "." & QDgGlobal.VersionMinor() & "." & QDgGlobal.VersionBuild() & "." & QDgGlobal.VersionPrivate(), Nothing)
                'Initialize AssertMessagePopup for Error Logging
                com.sap.bi.et.common.BExMsg.BExAssertMessagePopup.Init("BEx Query Designer", com.sap.bi.et.common.BExTrace.GetTraceFileName, Nothing, "QD revision " & QDgGlobal.VersionPrivate)
                com.sap.bi.et.common.BExMsg.BExAssertMessagePopup.DisplayToolInfo = True

                ' The handlers are installed before the window exists so that failures during Init
                ' and the message loop are traced. EndApplication removes them again.
                AddExceptionHandler()
                Me.Init()
                ' As an application, the main window drives Application.Run, which EndApplication
                ' ends with Application.Exit. Otherwise the window runs modally, and
                ' EndApplication hides it instead.
                If iAsApplication Then
                    System.Windows.Forms.Application.Run(Me.mMainWindow)
                Else
                    Me.mMainWindow.ShowDialog()
                End If

                QDbMessageManager.CheckAbort()
            Else
                QDgGlobal.MessageBox( _
                    QDgGlobal.TextPool("ZVZ", "The server is too old, this version of Query Designer requires at least support package 5!"), _
                    QDgGlobal.TextPool("ZVY", "Version check"), _
                    MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)
            End If
        End If

        ' Only Exit or Quit change this value, so closing the window in any other way returns the
        ' value it already had.
        Return Me.mQueryDesignerResult
    End Function

    ''' <summary>
    ''' Replaces the load request with a single query name and loads it at once on the calling
    ''' thread. SyncLoadInfoProvider does the same for an InfoProvider name.
    ''' </summary>
    Friend Sub SyncLoadQuery(ByVal iQueryName As String)
        Me.mAsyncLoadInfo.Clear()
        Me.mAsyncLoadInfo.QueryName = iQueryName
        Me.SyncLoad()
    End Sub

    Friend Sub SyncLoadInfoProvider(ByVal iInfoProviderName As String)
        Me.mAsyncLoadInfo.Clear()
        Me.mAsyncLoadInfo.InfoProviderName = iInfoProviderName
        Me.SyncLoad()
    End Sub

    Private Sub ResetElementNumber()
        QDbElement.ResetElementNumber()
        QDbException.ResetElementNumber()
        QDbCondition.ResetElementNumber()
        QDbStructureMemberFormula.ResetElementNumber()
        QDbStructureMemberSelection.ResetElementNumber()
    End Sub

    ''' <summary>
    ''' Loading and display both happen on the calling thread, in order. DoEvents lets pending UI
    ''' messages run first, and the element numbering counters are reset before any elements are
    ''' loaded.
    ''' </summary>
    Private Sub SyncLoad()
        Me.mSyncCall = True
        QDgGlobal.DoEvents()
        Me.ResetElementNumber()
        Me.LoadFromServer()
        Me.OutputInvoke()
    End Sub

    ''' <summary>
    ''' Runs each time the main window raises AfterDisplay. It announces Initialized and loads the
    ''' view layout. Only when no synchronous load is running does it start the worker thread; the
    ''' parameterless overload below does the actual loading.
    ''' </summary>
    Private Sub LoadFromServer(ByVal sender As Object, ByVal e As System.EventArgs) Handles mMainWindow.AfterDisplay
        Dim lShowTechnicalName As Boolean = Not QDgCapabilities.IsApollo AndAlso Not QDgDebug.IsTestUser()
        Me.OnInitialized()
        QDbViewManager.LoadInfo(Me.MainWindow)
        If Not Me.mSyncCall Then
            Me.mLoadThread = New Threading.Thread(New Threading.ThreadStart(AddressOf Me.LoadFromServer))
            Me.mLoadThread.Name = "LoadFromServer"
            Me.mLoadThread.Start()
        End If
    End Sub

    ''' <summary>
    ''' Picks the load source in priority order: a query name wins over an InfoProvider name, and
    ''' with neither set a new query with a virtual id is created. When it runs on the worker
    ''' thread, only mQuery is changed here; all window updates are left to OutputInvoke.
    ''' </summary>
    Private Sub LoadFromServer()
        If Me.mAsyncLoadInfo.IsQuerySet() Then
            Me.LoadQuery()
        ElseIf Me.mAsyncLoadInfo.IsInfoProviderSet() Then
            Me.LoadInfoProvider()
        Else
            Me.mQuery = QDbQuery.Create(QDgGlobal.NewVirtualUid(), True)
        End If

        If Not Me.mSyncCall Then
            Dim lCall As New QDgGlobal.DelegateForMethodCall(AddressOf Me.OutputInvoke)
            ' OutputInvoke must run on the UI thread, so it is posted with BeginInvoke. If the
            ' window has no handle yet, or no longer has one, the display step is skipped.
            If Me.mMainWindow.IsHandleCreated Then
                Me.mMainWindow.BeginInvoke(lCall)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Shows a busy indicator through the window's Invoke-based method, because this can run on the
    ''' worker thread. OutputInvoke turns the indicator off later. If the current query must be
    ''' given up first and the user cancels, nothing is loaded.
    ''' </summary>
    Private Sub LoadQuery()
        Dim lQuery As QDbQuery
        Dim iResult As Boolean = True
        Me.MainWindow.InvokeDisplayBusy(True, QDgGlobal.TextPool("ZZZ", "Loading query '&1'...", Me.mAsyncLoadInfo.QueryName))
        Dim lDataLossPrevented As Boolean
        ' A real query is already open, so PreventDataLoss is asked before the server call; if the
        ' user does not cancel, it removes the current query and sets mQuery to the Empty
        ' sentinel.
        If Me.mQuery IsNot QDbQuery.Empty Then
            iResult = Me.PreventDataLoss()
            lDataLossPrevented = iResult
        End If

        If iResult Then
            QDbInfoProvider.ForceLoad = True
            lQuery = QDbQuery.Load(Me.mAsyncLoadInfo.QueryName, Me.mAsyncLoadInfo.QueryUid, Me.mAsyncLoadInfo.QueryGenUniId)
            If lQuery Is Nothing Then
                QDbMessageManager.Message(QDeAreaType.Report, QDeMessageType.[Error], 23, "R9", Me.mAsyncLoadInfo.QueryName, "A", "", "", False)
            End If
            If lQuery IsNot Nothing Then
                ' PreventDataLoss is run here only if it was not already run above, so the user is
                ' asked at most once. The loaded query replaces mQuery only if it has not been
                ' cancelled.
                If lDataLossPrevented OrElse Me.PreventDataLoss() Then
                    Me.mQuery = lQuery
                End If

            End If
        End If

    End Sub

    ''' <summary>
    ''' Starts a new query with a virtual id, attaches the named InfoProvider and generates the
    ''' query name, but only if the current query could be given up. Cancelling keeps the current
    ''' query.
    ''' </summary>
    Private Sub LoadInfoProvider()
        If Me.PreventDataLoss() Then
            Me.MainWindow.InvokeDisplayBusy(True, QDgGlobal.TextPool("ZZY", "Loading InfoProvider '&1'...", Me.mAsyncLoadInfo.InfoProviderName))
            Me.mQuery = QDbQuery.Create(QDgGlobal.NewVirtualUid(), True)
            QDbInfoProvider.ForceLoad = True
            Me.Query.InfoProvider = QDbInfoProvider.Create(Me.mAsyncLoadInfo.InfoProviderName, True)
            Me.Query.Name.Generate(Me)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds all views from the current query and InfoProvider on the UI thread. Host form
    ''' updates stay locked until the end, so the views are not repainted one by one.
    ''' </summary>
    Private Sub OutputInvoke()
        'To avoid crash on close while Query is loading
        If Me.MainWindow IsNot Nothing Then
            QDbViewManager.Clear(Me.MainWindow)
            Me.MainWindow.oDockingManager.LockHostFormUpdate()

            If Me.InfoProvider IsNot Nothing Then
                QDbViewManager.Display(Me.InfoProvider, Me.MainWindow)
            End If

            If Me.Query IsNot Nothing Then
                QDuPropPages.SuspendEnablePage()

                QDbViewManager.Display(Me.Query, Me.MainWindow)

                ' The flat view gets IsFlatMode and the sheet view gets its negation, so the two
                ' views always receive opposite open modes. The cell, condition and exception
                ' views follow whether the query has such parts.
                Me.CurrentCommandManager().DoViewCommand(QDeAreaType.Flat, QDgEnum.ToViewOpenMode(Me.Query.IsFlatMode))
                Me.CurrentCommandManager().DoViewCommand(QDeAreaType.Sheet, QDgEnum.ToViewOpenMode(Not Me.Query.IsFlatMode))
                Me.CurrentCommandManager().DoViewCommand(QDeAreaType.CellNormal, QDgEnum.ToViewOpenMode(Me.Query.HasCells))
                Me.CurrentCommandManager().DoViewCommand(QDeAreaType.Condition, QDgEnum.ToViewOpenMode(Me.Query.HasConditions))
                Me.CurrentCommandManager().DoViewCommand(QDeAreaType.Exception, QDgEnum.ToViewOpenMode(Me.Query.HasExceptions))
                Me.CurrentCommandManager().DoViewCommand(QDeAreaType.InfoProvider, QDeViewOpenMode.Open)
                Me.CurrentCommandManager().DoViewCommand(QDeAreaType.Filter, QDeViewOpenMode.Open)
                Me.CurrentCommandManager().DoViewCommand(QDeAreaType.Documents, QDeViewOpenMode.Close)
                Me.CurrentCommandManager().DoViewCommand(QDeAreaType.WhereUsedInfo, QDeViewOpenMode.Close)
                ' A focus area stored before the reload is opened once and then reset to Nil, so
                ' it is not restored again on the next reload.
                If Me.mLastFocusArea <> QDeAreaType.Nil Then
                    Me.CurrentCommandManager().DoViewCommand(Me.mLastFocusArea, QDeViewOpenMode.Open)
                    Me.mLastFocusArea = QDeAreaType.Nil
                End If

                QDuPropPages.ResumeEnablePage()
            End If

            Me.MainWindow.InvokeDisplayBusy(False)

            ' The properties command is queued rather than run at once, so it runs after the
            ' current display work finishes.
            Dim lCommand As QDbCommandBase = Me.CurrentCommandManager().CommandGet("PropertiesQuery")
            Me.CurrentCommandManager().DoExecuteCommandQueued(lCommand)
            If Me.Query IsNot Nothing Then
                QDbWhereUsedManager.Clear()
                QDbWhereUsedManager.Display(Me.MainWindow)
                QDbMessageManager.CheckQuery(Me.Query, Me.MainWindow, True, False)
                Me.CurrentCommandManager().DoViewCommand(QDeAreaType.Message, QDeViewOpenMode.Open)
                Me.UpdateTitelbar()
            End If

            Me.MainWindow.oDockingManager.UnlockHostFormUpdate()
        End If
    End Sub

    ''' <summary>
    ''' Appends to cResults, without clearing it, each element that is changed, reusable and held
    ''' with Edit or Delete access. Changed elements held with any other access level are not
    ''' offered for saving.
    ''' </summary>
    Public Sub FindChangedReusables(ByVal iSearchElements As QDcElement, ByVal cResults As QDcElement)
        Dim lElement As QDbElement
        For Each lElement In iSearchElements
            If lElement.Changed AndAlso lElement.Reusable Then
                If lElement.AccessAchieved = QDeAccess.Edit OrElse lElement.AccessAchieved = QDeAccess.Delete Then
                    cResults.Add(lElement)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns False only if the user cancels. If no query is open it returns True and does
    ''' nothing. Otherwise it offers to save changed reusable elements and then removes the current
    ''' query, so on a True result mQuery is the Empty sentinel. Choosing No drops the changes
    ''' without saving.
    ''' </summary>
    Public Function PreventDataLoss(Optional ByVal iIsQuit As Boolean = False) As Boolean
        Dim lResult As DialogResult = DialogResult.OK
        Dim lAllElements As New QDcElement(QDgGlobal.DisplayClassAndMethod() & "- all elements")
        Dim lElement As QDbElement
        Dim lQueryChanged As Boolean = False
        If Me.mQuery IsNot QDbQuery.Empty Then
            Dim lChangedReusables As New QDcElement(QDgGlobal.DisplayClassAndMethod() & "- changed reusables")
            Me.InfoProvider.GetElementsDeep(lAllElements)
            lAllElements.AddRange(Me.mQuery.UsingDeep, True)
            Me.FindChangedReusables(lAllElements, lChangedReusables)
            ' With no changed reusables, lResult stays OK and the query is removed without asking
            ' the user.
            If lChangedReusables.Count > 0 Then
                Dim lText As New StringWriter()
                lText.WriteLine(QDgGlobal.TextPool("ZVB", "Following elements were changed and not saved:"))
                For Each lElement In lChangedReusables
                    lText.WriteLine("  - {0} {1}", lElement.Description(QDeDescriptionType.ObjectName), lElement.Text.ValueResolvedPlain())
                    lQueryChanged = lQueryChanged OrElse TypeOf lElement Is QDbQuery
                Next
                lText.WriteLine()
                lText.WriteLine(QDgGlobal.TextPool("ZVA", "Save these elements first?"))
                lResult = QDgGlobal.MessageBox( _
                    lText.ToString(), _
                    QDgGlobal.TextPool("ZZQ", "Prevent data loss"), _
                    MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1, MessageBoxOptions.DefaultDesktopOnly)
                If lResult = DialogResult.Yes Then
                    Dim lSaveAllCommand As QDbCommandSaveAll = CType(Me.CurrentCommandManager().CommandGet("SaveAll"), QDbCommandSaveAll)
                    Me.CurrentCommandManager().DoExecuteCommand(lSaveAllCommand)
                    ' If the query itself was among the saved elements, its name may have changed
                    ' during saving, so the reported load info takes the current name.
                    If lQueryChanged AndAlso mLoadInfo.IsQuerySet Then
                        mLoadInfo.QueryName = Me.Query.Name.Value
                    End If
                End If
            End If
            ' Both Yes and No lead here. Marking the query changed and releasing access on it and
            ' its parts must happen before Remove.
            If lResult <> DialogResult.Cancel Then
                Dim lDeleteLog As QDcWhereUsedInfo = Nothing

                'delete current query
                mQuery.Changed = True
                mQuery.ReleaseAccessLevelDeep(QDeAccess.Nil)

                'determine delete mode for query to be deleted
                Dim lDeleteModeQuery As QDeMode = QDeMode.FlatWithRoot
                If iIsQuit AndAlso mStartedAsApplication Then
                    'deep deletion in case application is closed (only possible ba calling program)
                    lDeleteModeQuery = QDeMode.Deep
                End If

                'delete query
                Dim lResultRemove As Boolean = mQuery.Remove(New QDbDeleteInfo(lDeleteModeQuery, QDeAreaType.Report), lDeleteLog)

                'if added to the InfoProivder elemens are not genuine ones, then dispose them (genuine ones will get disposed by InfoProvider.Dispose)
                Dim removableNewElements As New Collection
                ' The candidates are collected from a snapshot array first and disposed
                ' afterwards, so Dispose never runs while the global element collection is being
                ' enumerated. The shared Empty formula sentinel is always kept.
                For Each lElement In QDgGlobal.Elements.ToArray
                    If TypeOf lElement Is IQDFormulaInverse AndAlso lElement.IsNew AndAlso lElement IsNot QDbStructureMemberFormula.Empty Then
                        removableNewElements.Add(lElement)
                    End If
                Next
                For Each element As QDbElement In removableNewElements
                    element.Dispose()
                Next

                'make sure that deletion succeeded
                Log.Debug.Assert(lResultRemove, QDgGlobal.DisplayClassAndMethod() & "- Current query could not be deleted!", "")
                ' Set even if Remove failed (the assert above only logs it), so callers always
                ' find the Empty sentinel after a non-cancelled call.
                Me.mQuery = QDbQuery.Empty
            End If
        End If

        Return lResult <> DialogResult.Cancel
    End Function

    Private mIdleElapsedCount As Integer

    ''' <summary>
    ''' Installs domain-wide and UI-thread handlers that only trace the exceptions. Errors while
    ''' subscribing are ignored.
    ''' </summary>
    Private Shared Sub AddExceptionHandler()
        Try
            AddHandler AppDomain.CurrentDomain.UnhandledException, New UnhandledExceptionEventHandler(AddressOf AppDomainUnhandledException)
            AddHandler System.Windows.Forms.Application.ThreadException, New System.Threading.ThreadExceptionEventHandler(AddressOf OnGuiUnhandledException)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Removing with new delegates works because delegates to the same shared method compare equal.
    ''' </summary>
    Private Shared Sub RemoveExceptionHandler()
        Try
            RemoveHandler AppDomain.CurrentDomain.UnhandledException, New UnhandledExceptionEventHandler(AddressOf AppDomainUnhandledException)
            RemoveHandler System.Windows.Forms.Application.ThreadException, New System.Threading.ThreadExceptionEventHandler(AddressOf OnGuiUnhandledException)
        Catch
        End Try
    End Sub

    Private Shared Sub OnGuiUnhandledException(ByVal iSender As Object, ByVal iEventArgs As System.Threading.ThreadExceptionEventArgs)
        Log.Trace.Exception(iEventArgs.Exception, Nothing)
    End Sub

    ''' <summary>
    ''' A ThreadAbortException is ignored; any other Exception is traced, and a thrown object that
    ''' is not an Exception is reported as a failure.
    ''' </summary>
    Private Shared Sub AppDomainUnhandledException(ByVal iSender As Object, ByVal iEventArgs As System.UnhandledExceptionEventArgs)
        If TypeOf (iEventArgs.ExceptionObject) Is Exception Then
            'There are exceptions which stop or crash the query designer, but are not catched by the exception handler
            'This Exceptions will be catched here 
            If TypeOf (iEventArgs.ExceptionObject) Is Threading.ThreadAbortException Then
                'Ignore ThreadAbortException (it is indirectly thrown when the querydesigner is closed)
            Else
                Log.Trace.Exception(DirectCast(iEventArgs.ExceptionObject, Exception), Nothing)
            End If
        Else
            Log.Trace.Fail("not expected exception", "")
        End If
    End Sub

    ''' <summary>
    ''' Ends the UI only if PreventDataLoss did not cancel, and returns whether it did. The quit
    ''' flag is passed on so that a quit in application mode deletes the query deeply.
    ''' </summary>
    Private Function EndApplication(ByVal iIsQuit As Boolean) As Boolean
        Dim lResult As Boolean

        If Me.PreventDataLoss(iIsQuit) Then
            RemoveExceptionHandler()
            If Me.mStartedAsApplication Then
                System.Windows.Forms.Application.Exit()
            Else
                Me.MainWindow.Hide()
            End If
            lResult = True
        Else
            lResult = False
        End If

        Return lResult
    End Function

    ''' <summary>
    ''' Ignored after a successful Exit. The result is set to False even if the user cancelled and
    ''' the application keeps running.
    ''' </summary>
    Public Sub Quit()
        If Not Me.mExitCalled Then
            Me.EndApplication(True)
            Me.mQueryDesignerResult = False
        End If
    End Sub

    ''' <summary>
    ''' Records the current query in the load info unless the info is marked deleted, then tries to
    ''' end. For example, if ending succeeds and the load info holds a query, Run returns True;
    ''' cancelling leaves mExitCalled False, so Quit can still act later.
    ''' </summary>
    Public Sub [Exit]()
        If Not Me.mLoadInfo.Deleted Then
            Me.mLoadInfo.Init(Me.Query)
        End If
        Me.mExitCalled = Me.EndApplication(False)
        Me.mQueryDesignerResult = Me.mExitCalled AndAlso Me.mLoadInfo.IsQuerySet
    End Sub

    ''' <summary>
    ''' Can be called before Init or from the loader thread. It does nothing until both the window
    ''' and the query exist, and nothing when called off the UI thread.
    ''' </summary>
    Private Sub UpdateTitelbar()
        'Have to check if MainWindow, Query is already set 
        'e.g. called by mQuery_RedisplayNecessary or UserChanges before Init() for mainwindow and default query has been called
        If Me.MainWindow IsNot Nothing AndAlso Me.Query IsNot Nothing AndAlso Not Me.MainWindow.InvokeRequired Then
            Dim lFormat As String
            Dim lQueryText As String = ""
            ' Without an InfoProvider the format has only one placeholder; String.Format ignores
            ' the two extra arguments. The result is then the caption followed by " - no Query
            ' loaded".
            If Me.Query.InfoProvider Is Nothing OrElse Me.Query.InfoProvider Is QDbInfoProvider.Empty Then
                lFormat = "{0} - " & QDgGlobal.TextPool("ZVX", "no Query loaded")
            Else
                lFormat = "{0} - {1}: {2}"
            End If
            If Me.Query.[IsNew] Then
                lQueryText = QDgGlobal.TextPool("592", "New Query")
            Else
                lQueryText = QDgGlobal.GetDisplayText(Me.Query, QDeTechnicalNamePresentation.Nil)
            End If
            ' With the default texts and an InfoProvider present, a new query gives "<caption> -
            ' Query: New Query", and a loaded query shows its display text in place of "New
            ' Query".
            Me.MainWindow.Text = String.Format(lFormat, "BEx Query Designer", QDgGlobal.TextPool("049", "Query"), lQueryText)
        End If
    End Sub

    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Only the idle handler needs removing. Application.Idle is a static event, so while
        ' subscribed it keeps this instance alive.
        If Not Me.disposedValue Then
            If disposing Then
                RemoveHandler System.Windows.Forms.Application.Idle, AddressOf IdleHandler
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Finalization is suppressed because Dispose(False) has nothing to release.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    'Events
    Public Event Initialized(ByVal iSender As Object, ByVal iE As EventArgs)
    ''' <summary>
    ''' Raised from the AfterDisplay handler before the view layout is loaded and before the query
    ''' load starts.
    ''' </summary>
    Protected Overridable Sub OnInitialized()
        RaiseEvent Initialized(Me, EventArgs.Empty)
    End Sub

    Public Event TechnicalNamePresentationChanged(ByVal iNewValue As QDeTechnicalNamePresentation)
    ''' <summary>
    ''' Subscribers are told first, then the title bar is rebuilt, because the query's display text
    ''' depends on the presentation.
    ''' </summary>
    Protected Overridable Sub OnTechnicalNamePresentationChanged(ByVal iNewValue As QDeTechnicalNamePresentation)
        RaiseEvent TechnicalNamePresentationChanged(iNewValue)
        Me.UpdateTitelbar()
    End Sub

    Public Event Table2Html4ElementClick()
    Public Overridable Sub OnTable2Html4ElementClick()
        RaiseEvent Table2Html4ElementClick()
    End Sub

    ''' <summary>
    ''' Public so other code can choose a view area to open after the next reload; OutputInvoke
    ''' opens it once and resets it to Nil.
    ''' </summary>
    Public mLastFocusArea As QDeAreaType = QDeAreaType.Nil

End Class
