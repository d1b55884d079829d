''' <summary>
''' Defines editor commands that each pass a fixed name, icon, text key and default text from the
''' parameterless Init to the four-argument Init, set their flags there, act in ExecuteCommand and
''' set enablement through SetVisibility in UpdateVisibleState. The selector commands work in two
''' directions: SetValues fills the selector's value list from the model before the dialog, and
''' GetValues writes the returned values back into a selection line or a property. The save commands
''' gather elements, ask for a name, run a server check, copy or rename, save, and then recompute
''' the command context or undo the renaming. The publish commands share one Publish routine and
''' differ only in the Target they pass and in their visibility rules.
''' </summary>
Friend Class QDbCommandSelectHierarchyForVar
    Inherits QDbCommandSelectHierarchy

#Region " class methods "
    ''' <summary>
    ''' Passes this command's fixed name, icon, text key and default text to the overridden
    ''' four-argument Init, so the flag setup below always runs as well.
    ''' </summary>
    Protected Overrides Sub Init()
        Init("SelectHierarchyForVar", QDgConstants.IconId.ValueHelp, "421", "F4")
    End Sub

    Protected Overrides Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
        ' Set after the base Init so this value wins over anything the base assigns to the same
        ' flag.
        pContextChangedForce = True
    End Sub

    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub

    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub

    Protected Overrides Function GetHierarchySelector() As com.sap.bi.et.selector.BExSelectorDialog.SelUIHierarchySelector
        Dim HierarchySelector As com.sap.bi.et.selector.BExSelectorDialog.SelUIHierarchySelector = Nothing
        ' The hierarchy selector comes from the pool kept for variable hierarchies, and the Add
        ' right after Get registers it with the same pool that issued it, so the two calls must
        ' stay together.
        HierarchySelector = ApplicationData.PoolSelectHierForVar.Get                'get next free selector from pool
        ApplicationData.PoolSelectHierForVar.Add(HierarchySelector)                 'add BSP to List of bsps in use
        Return HierarchySelector
    End Function

    Protected Overrides Sub SetContext(ByVal iContext As com.sap.bi.et.selector.api.ISelContext)
        ' Unlike QDbCommandSelectValue.SetContext, this does not call the base version; it only
        ' switches both variable options off on the selection object.
        iContext.SelectionObject.AllowVariables = False
        'Hierarchy context Varaibles not allowed for fomulae.
        iContext.SelectionObject.AllowHierarchyVariables = False
    End Sub

    Protected Overrides Sub SetValues(ByVal iValues As com.sap.bi.et.selector.api.ISelFullSelectedValues)
        ' Gives the dialog one selected value for each range of the drilldown's selection line
        ' that carries a hierarchy; ranges without a hierarchy are skipped, and nothing is added
        ' when pDrilldown is Nothing.
        Dim Range As QDbRange
        Dim Val As com.sap.bi.et.selector.api.ISelFullSelectedValue
        Dim SelectionLine As QDbSelectionLine = Nothing

        If Not pDrilldown Is Nothing Then
            ' The selection line is built for the current area type and the characteristic held in
            ' pCharacteristic, which is the same pair GetValues uses when it writes the result
            ' back.
            SelectionLine = pDrilldown.CreateSelectionLine(CurrentCommandContext.AreaType, pCharacteristic)
            For Each Range In SelectionLine.Ranges
                Val = iValues.CreateSelectedValue
                ' Only hierarchy ranges produce entries, so a line with three ranges of which one
                ' has a hierarchy gives the dialog a single value.
                If Range.Hierarchy.IsHierarchy Then
                    ' The value and its flag are read through the QDgGlobal helpers, so a name
                    ' that is a variable keeps its variable flag next to its value.
                    Val.HierName = QDgGlobal.GetValue(Range.Hierarchy.Name)
                    Val.HierNameFlag = QDgGlobal.GetValueFlag(Range.Hierarchy.Name)
                    Val.HierText = Range.Hierarchy.Name.Text.Value
                    '-------end Hierarchy ------
                    Val.HierVersion = QDgGlobal.GetValue(Range.Hierarchy.Version)
                    Val.HierVersionFlag = QDgGlobal.GetValueFlag(Range.Hierarchy.Version)
                    ' The version's extended and text fields are filled only when a version object
                    ' exists, and both of them get the version's Name.
                    If Not Range.Hierarchy.Version Is Nothing Then
                        Val.HierVersionExt = Range.Hierarchy.Version.Name
                        Val.HierVersionText = Range.Hierarchy.Version.Name
                    End If

                    '------hierarchy Date To-------
                    Val.HierDateToFlag = QDgGlobal.GetValueFlag(Range.Hierarchy.DateTo)
                    ' For a variable date the value goes to HierDateTo and the variable's Name to
                    ' HierDateToExt; otherwise the value itself goes to HierDateToExt. GetValues
                    ' reads the same field for each case, so the two methods must change together.
                    If Val.HierDateToFlag = com.sap.bi.et.selector.api.SELTLowHighFlag.SELT_VARIABLE Then
                        Val.HierDateTo = QDgGlobal.GetValue(Range.Hierarchy.DateTo)
                        Val.HierDateToExt = Range.Hierarchy.DateTo.Name
                        Val.HierDateToText = QDgGlobal.GetText(Range.Hierarchy.DateTo)
                    Else
                        Val.HierDateToExt = QDgGlobal.GetValue(Range.Hierarchy.DateTo)
                        Val.HierDateToText = QDgGlobal.GetText(Range.Hierarchy.DateTo)
                    End If
                    Val.TempHierValue = Range.Hierarchy.TempHierJoinType
                    ' The flag records whether a join type is present: an empty string gives 0,
                    ' and any other text, such as a single character, gives 1.
                    If Val.TempHierValue = "" Then
                        Val.TempHierFlag = 0
                    Else
                        Val.TempHierFlag = 1
                    End If
                    ' Added only inside the hierarchy branch, which is what keeps ranges without a
                    ' hierarchy out of the dialog.
                    iValues.Add(Val)
                End If
            Next
        End If
    End Sub

    Protected Overrides Sub GetValues(ByVal iValues As com.sap.bi.et.selector.api.ISelFullSelectedValues)
        ' Replaces the ranges of the drilldown's selection line with one include/equal range per
        ' returned value whose name is not a variable; entries with a variable name flag are
        ' dropped.
        Dim Range As QDbRange
        Dim Val As com.sap.bi.et.selector.api.ISelFullSelectedValue
        Dim NewHier As New QDsHierarchy()
        Dim SelectionLine As QDbSelectionLine

        If Not pDrilldown Is Nothing Then
            SelectionLine = pDrilldown.CreateSelectionLine(CurrentCommandContext.AreaType, pCharacteristic)
            ' The ranges are cleared before the loop, so the dialog result replaces the earlier
            ' selection instead of being merged into it, and an empty result leaves the line
            ' without ranges.
            SelectionLine.Ranges.Clear()
            If Not iValues Is Nothing Then
                For Each Val In iValues
                    If Val.HierNameFlag <> com.sap.bi.et.selector.api.SELTLowHighFlag.SELT_VARIABLE Then
                        Range = New QDbRange
                        Range.Sign = QDeSign.Include
                        Range.Operator = QDeOpt.Equal
                        ' The flag is forced to single value before it is used to build Range.Low
                        ' and the hierarchy name, so every non-variable flag the dialog returns is
                        ' stored as a single value.
                        Val.HierNameFlag = com.sap.bi.et.selector.api.SELTLowHighFlag.SELT_SINGLE_VALUE
                        Range.Low = QDgGlobal.CreateValue(Val.HierNameFlag, Val.HierName, Val.HierText, Nothing)

                        'Name and version information is saved in range.low as an object of type QDsHierarchy.
                        '(e.ValueLow Range)
                        NewHier.Name = QDgGlobal.CreateValue(Val.HierNameFlag, Val.HierName, Val.HierText, Nothing)
                        ' The version and the date are built with their own meta objects,
                        ' MetaHierarchyVersion and MetaDate, while the name is built with Nothing
                        ' in that position.
                        NewHier.Version = QDgGlobal.CreateValue(Val.HierVersionFlag, Val.HierVersion, QDmMetaBase.MetaHierarchyVersion)
                        '------Hierarchy Date To-------
                        If Val.HierDateToFlag = com.sap.bi.et.selector.api.SELTLowHighFlag.SELT_VARIABLE Then
                            ' Mirrors SetValues: a variable date is read from HierDateTo, and a
                            ' fixed date from HierDateToExt, where SetValues placed it.
                            NewHier.DateTo = QDgGlobal.CreateValue(Val.HierDateToFlag, Val.HierDateTo, QDmMetaBase.MetaDate)
                        Else
                            NewHier.DateTo = QDgGlobal.CreateValue(Val.HierDateToFlag, Val.HierDateToExt, QDmMetaBase.MetaDate)
                        End If
                        NewHier.TempHierJoinType = Val.TempHierValue
                        Range.Hierarchy = NewHier


                        SelectionLine.Ranges.Add(Range, True)
                    End If
                Next
            End If

            'mark the whole selection line to redisplay (to set all "Hier" values with "Not-Available")
            If iValues Is Nothing OrElse iValues.Count = 0 Then
                ' Runs only when the dialog returned Nothing or no entries; after a non-empty
                ' result no redisplay request is made here.
                SelectionLine.Ranges.Selection.OnRedisplayNecessary(QDaChangeDetailEventArgs.UsingOnly)
            End If
            ' Writing the dialog result back must not leave the selection marked as changed, so
            ' the flag is reset after all ranges are added.
            SelectionLine.Selection.Changed = False
        End If
    End Sub

    ''' <summary>
    ''' The body is empty, so the function returns False, the default for a Boolean.
    ''' </summary>
    Protected Overrides Function AfterSelection() As Boolean
        'no drilldown after selection
    End Function

#End Region  'class methods

End Class

''' <summary>
''' Shows the where-used information of the current query and opens the view that displays it.
''' </summary>
Friend Class QDbCommandWhereUsedQuery
    Inherits QDbCommandBase

#Region " class methods "
    Protected Overrides Sub Init()
        Init("WhereUsedQuery", QDgConstants.IconId.WhereUsed, "043", "Where used list")
    End Sub

    Protected Overrides Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)

        ' Not undoable and not tied to a command context, so it runs without a selection in the
        ' editor.
        pIsUndoable = False
        pIsContextDependent = False
    End Sub

    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub

    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub
#End Region  'class methods

#Region " overwritten methods "
    Protected Overrides Function ExecuteCommand() As Boolean
        Dim ReturnValue As Boolean
        Dim dbQuery As QDbQuery = Nothing

        dbQuery = CurrentQuery
        ' Only a reusable query that is not new is looked up; for any other query nothing is
        ' displayed and no view is opened.
        If dbQuery.Reusable AndAlso Not dbQuery.IsNew Then
            ' The manager is initialised first and then filled with internal and external
            ' references of the same query, before Display and the view command show the result;
            ' the lists are filled only after the initialisation has run.
            QDbWhereUsedManager.InitWhereUsed(True)
            QDbWhereUsedManager.InternalReferences.AddElementInfo(dbQuery, False)
            QDbWhereUsedManager.ExternalReferences.AddElementInfo(dbQuery, True)
            QDbWhereUsedManager.Display(MainWindow)
            CurrentCommandManager.DoViewCommand(QDeAreaType.WhereUsedInfo, QDeViewOpenMode.Open)
        End If
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Always visible; enabled only when a query exists that is neither empty nor new, so a freshly
    ''' created query shows the entry greyed out.
    ''' </summary>
    Public Overrides Sub UpdateVisibleState(Optional ByVal iForce As Boolean = False)
        Dim ReturnValue As Boolean = False

        If CurrentQuery Is Nothing Then
            SetVisibility(True, False, iForce)
        Else
            ReturnValue = Not CurrentQuery.IsEmptyQuery AndAlso Not CurrentQuery.IsNew
            SetVisibility(True, ReturnValue, iForce)
        End If
    End Sub
#End Region  'overwritten methods

End Class

''' <summary>
''' Empties the first selection line of each variable selected in the command context, recording its
''' ranges in the undo buffer before they are deleted.
''' </summary>
Friend Class QDbCommandRemoveVariableDefaultValues
    Inherits QDbCommandBase

    ''' <summary>
    ''' pUndoBuffer receives the state taken by ToUndo before the ranges are cleared; Undo replays
    ''' it into pRedoBuffer, which Redo then uses.
    ''' </summary>
    Protected pUndoBuffer As QDbUndoRedoBuffer
    Protected pRedoBuffer As QDbUndoRedoBuffer
    ''' <summary>
    ''' Holds the last variable handled by ExecuteCommand; it is reassigned for every variable view
    ''' in the loop.
    ''' </summary>
    Private mVariable As QDbVariable

#Region " class methods "
    Protected Overrides Sub Init()
        Init("RemoveVariableDefaultValues", QDgConstants.IconId.Delete, "011", "Delete")
    End Sub

    Protected Overrides Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
        pContextChangedForce = True
    End Sub

    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub

    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub

#End Region  'class methods

#Region " overwritten methods "
    Protected Overrides Function ExecuteCommand() As Boolean
        Dim ReturnValue As Boolean
        Dim bResult As Boolean = True                               'result of command execution
        Dim DisplayElement As QDbViewNode

        ' Without views the failure is logged and the function ends with its default result of
        ' False.
        If CurrentCommandContext.Views Is Nothing Then
            com.sap.bi.et.common.appl.Log.Debug.Fail(QDgGlobal.DisplayClassAndMethod & " no views in commandcontext")
            Exit Function
        End If
        For Each DisplayElement In CurrentCommandContext.Views
            ' View nodes whose model object is not a variable are only logged; the loop goes on
            ' with the next view.
            If TypeOf DisplayElement.ModelObject Is QDbVariable Then
                mVariable = DisplayElement.ModelObject
                ' AndAlso stops the check when there is no selection line, so index 0 is never
                ' read on an empty collection; variables without ranges are left untouched and
                ' record no undo entry.
                If mVariable.SelectionLinesSpace.Count > 0 AndAlso _
                    mVariable.SelectionLinesSpace(0).Ranges.Count > 0 Then
                    ' ToUndo must come before Clear; in the reverse order the undo buffer would
                    ' capture an empty range list.
                    mVariable.ToUndo(pUndoBuffer, Nothing)
                    mVariable.SelectionLinesSpace(0).Ranges.Clear()
                    mVariable.Changed = False
                    ' The redisplay request goes to the selection that owns the cleared ranges, so
                    ' views showing the default values refresh.
                    mVariable.SelectionLinesSpace(0).Ranges.Selection.OnRedisplayNecessary(QDaChangeDetailEventArgs.UsingOnly)
                End If
            Else
                com.sap.bi.et.common.appl.Log.Debug.Fail(QDgGlobal.DisplayClassAndMethod & " typeof ModelObject is notQDbVariable")

            End If
        Next

        'return copy result
        ReturnValue = bResult
        ' bResult is never set to False in this method, so the command reports True whenever the
        ' context has views.
        Return ReturnValue

    End Function

    Public Overrides Function Undo() As Boolean
        'always synchronous up to now
        Dim ReturnValue As Boolean = pUndoBuffer.RootElement.Undo(pUndoBuffer, pRedoBuffer)
        ' CommandPostprocessing runs here only for asynchronous execution.
        If IsAsync Then
            CommandPostprocessing()
        End If
        Return ReturnValue
    End Function

    Public Overrides Function Redo() As Boolean
        'always synchronous up to now
        Dim ReturnValue As Boolean = pRedoBuffer.RootElement.Redo(pRedoBuffer)
        If IsAsync Then
            CommandPostprocessing()
        End If
        Return ReturnValue
    End Function


    Public Overrides Sub UpdateVisibleState(Optional ByVal iForce As Boolean = False)
        ' Always visible and enabled, whatever the context.
        SetVisibility(True, True, iForce)
    End Sub

#End Region ' overwritten methods

End Class

''' <summary>
''' Runs a single-value selector for one characteristic and carries the chosen value in and out
''' through SelectedValue.
''' </summary>
Friend Class QDbCommandSelectValue
    Inherits QDbCommandSelectorBase

#Region " class members "

    ''' <summary>
    ''' Nothing means no value is chosen; SetValues then adds no preselection, and GetValues leaves
    ''' it Nothing when the dialog returns no single value.
    ''' </summary>
    Private mSelectedValue As QDbValue

#End Region  'class members

#Region " class methods "

    Protected Overrides Sub Init()
        Init("SelectValue", QDgConstants.IconId.ValueHelp, "ZUP", "Select value...")
    End Sub

    Protected Overrides Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
        ' Picking a value changes no model data here, so the command is not undoable.
        pIsUndoable = False
    End Sub

    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub

    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub

#End Region  'class methods

#Region " properties "

    ''' <summary>
    ''' Read by SetValues to preselect the value in the dialog and overwritten by GetValues with the
    ''' dialog result.
    ''' </summary>
    Public Property SelectedValue() As QDbValue
        Get
            Return mSelectedValue
        End Get

        Set(ByVal Value As QDbValue)
            mSelectedValue = Value
        End Set
    End Property

#End Region  'properties

#Region " overwritten methods "

    Protected Overrides Function ExecuteCommand() As Boolean
        Return MyBase.ExecuteCommand()
    End Function

    Protected Overrides Sub SetContext(ByVal iContext As com.sap.bi.et.selector.api.ISelContext)
        ' The two flags are set before the base call, and the selector type and hierarchy
        ' multiplicity after it, so the latter win over the defaults the base applies.
        WithValues = True
        WithVariables = False
        MyBase.SetContext(iContext)  'first default settings
        iContext.SelectorType = com.sap.bi.et.selector.api.SELTSelectorType.SINGLE_SELECT
        iContext.SelectionObject.HierMultiplicity = com.sap.bi.et.selector.api.SELTMultiplicity.MULTIPLICITY_EXCLUSIVE
    End Sub

    Protected Overrides Sub SetValues(ByVal iValues As com.sap.bi.et.selector.api.ISelFullSelectedValues)
        ' The base entries come first; the current SelectedValue is then added as one more
        ' include/equal single value for the characteristic.
        MyBase.SetValues(iValues)
        If Not SelectedValue Is Nothing Then
            Dim Val As com.sap.bi.et.selector.api.ISelFullSelectedValue
            Val = iValues.CreateSelectedValue
            Val.InfoObjectName = pCharacteristic.Name.Value
            ' Sign and operator are converted with QDgEnum.ToAbap, the same conversion the other
            ' selector values receive.
            Val.ValueSign = QDgEnum.ToAbap(QDeSign.Include)
            Val.ValueOperator = QDgEnum.ToAbap(QDeOpt.Equal)
            Val.ValueLowExt = SelectedValue.Name
            ' ValueLowExtNC mirrors ValueLowExt because GetValues reads ValueLowExtNC, so the
            ' preselected value comes back unchanged when the user keeps it.
            Val.ValueLowExtNC = Val.ValueLowExt
            Val.ValueLowText = SelectedValue.Text.Value
            Val.LowFlag = com.sap.bi.et.selector.api.SELTLowHighFlag.SELT_SINGLE_VALUE
            iValues.Add(Val)
        End If
    End Sub

    Protected Overrides Sub GetValues(ByVal iValues As com.sap.bi.et.selector.api.ISelFullSelectedValues)
        ' After the base handling, SelectedValue is reset and then set from each single-value
        ' entry, so the last one wins: for single values A, B and C it ends as C. Entries with
        ' other flags are ignored.
        MyBase.GetValues(iValues)
        SelectedValue = Nothing
        If Not iValues Is Nothing Then
            Dim Val As com.sap.bi.et.selector.api.ISelFullSelectedValue
            For Each Val In iValues
                If Val.LowFlag = com.sap.bi.et.selector.api.SELTLowHighFlag.SELT_SINGLE_VALUE Then
                    SelectedValue = QDgGlobal.CreateValue(Val.LowFlag, Val.ValueLowExtNC, Val.ValueLowText, pCharacteristic)
                End If
            Next
        End If
    End Sub
#End Region  'overwritten methods

#Region " methods "

    Public Overrides Sub UpdateVisibleState(Optional ByVal iForce As Boolean = False)
        ' Always visible and enabled.
        SetVisibility(True, True, iForce)
    End Sub

    Public Overrides Sub UpdateVisibleState(ByVal iCommandContext As QDbCommandContext)
        ' The context is ignored; this overload delegates to the non-forcing variant.
        Me.UpdateVisibleState(False)
    End Sub

#End Region  'methods

End Class 'QDbCommandSelectValue

''' <summary>
''' Opens a dialog to pick a query and keeps the chosen name in QueryName.
''' </summary>
Friend Class QDbCommandSelectQuery
    Inherits QDbCommandOpen

#Region " class members "

    ''' <summary>
    ''' Both the name shown in the dialog at start and the name picked; it keeps its old value when
    ''' the dialog does not succeed.
    ''' </summary>
    Private mQueryName As String

#End Region  'class members

#Region " class methods "

    Protected Overrides Sub Init()
        ' Only the parameterless Init is overridden here, so the four-argument Init and its flags
        ' come from QDbCommandOpen.
        Init("SelectQuery", QDgConstants.IconId.ValueHelp, "ZUS", "Select query...")
    End Sub

    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub

    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub

#End Region  'class methods

#Region " overwritten methods "

    Protected Overrides Function ExecuteCommand() As Boolean
        Dim ReturnValue As Boolean
        ' The dialog starts from the stored name, and Name is copied back to mQueryName only when
        ' OpenDialog returns True, so a cancelled dialog keeps the previous query name.
        Dim Name As String = mQueryName
        ' The title uses the same text key and default as the command text in Init, with an empty
        ' prompt.
        Dim Title As String = QDgGlobal.TextPool("ZUS", "Select query...")
        Dim Prompt As String = ""

        ReturnValue = OpenDialog(Title, Prompt, Name, com.sap.bi.et.common.BExObjects.BExObjectType.RELERUNDocument)
        If ReturnValue Then
            mQueryName = Name
        End If
        Return ReturnValue
    End Function

    Public Property QueryName() As String
        Get
            Return mQueryName
        End Get
        Set(ByVal Value As String)
            mQueryName = Value
        End Set
    End Property

    ''' <summary>
    ''' The status bar shows the same pooled text as the command title; every other description type
    ''' comes from the base class.
    ''' </summary>
    Default Public Overloads Overrides ReadOnly Property Description(ByVal iDescriptionType As QDeDescriptionType) As String
        Get
            Select Case iDescriptionType
                Case QDeDescriptionType.StatusBar
                    Return QDgGlobal.TextPool("ZUS", "Select query...")
                Case Else
                    Return MyBase.Description(iDescriptionType)
            End Select
        End Get
    End Property  'Description

#End Region  'overwritten methods

#Region " methods "

    Public Overrides Sub UpdateVisibleState(Optional ByVal iForce As Boolean = False)
        ' Always visible and enabled, whatever the context.
        SetVisibility(True, True, iForce)
    End Sub

#End Region  'methods

End Class 'QDbCommandSelectQuery

''' <summary>
''' Saves every changed reusable element of the infoprovider and the current query in one step by
''' building a command context of them and running the base save on it.
''' </summary>
Friend Class QDbCommandSaveAll
    Inherits QDbCommandSaveElement

#Region " class methods "

    Protected Overrides Sub Init()
        Init("SaveAll", QDgConstants.IconId.SaveAll, "ZUZ", "Save all")
    End Sub

    Protected Overrides Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
        ' Not context dependent, because the elements to save are collected in ExecuteCommand
        ' instead of taken from the user's selection.
        pContextChangedForce = False
        pIsContextDependent = False
    End Sub

    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub

    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub
#End Region  'class methods

#Region " overwriten methods "
    Protected Overrides Function ExecuteCommand() As Boolean
        ' Returns False without saving when there is no query, when it is the Empty query, or when
        ' no changed reusable element is found.
        Dim ReturnValue As Boolean
        Dim AllElements As New QDcElement(QDgGlobal.DisplayClassAndMethod & "- all elements")
        Dim AllChangedReusableElements As New QDcElement(QDgGlobal.DisplayClassAndMethod & "- changed reusables")
        Dim DisplayElement As IQDView
        Dim dcView As QDcView
        Dim CommandContext As QDbCommandContext
        If CurrentQuery Is Nothing OrElse CurrentQuery Is QDbQuery.Empty Then
            'go off
        Else
            'Find all elements to save in context of allelements
            ApplicationData.InfoProvider.GetElementsDeep(AllElements)
            ' The query's deep usings are added to the infoprovider elements, so elements of both
            ' sources are considered.
            AllElements.AddRange(CurrentQuery.UsingDeep, True)
            'Filter all changed reusable elements in this list
            Me.FindChangedReusables(AllElements, AllChangedReusableElements)
            If AllChangedReusableElements.Count > 0 Then
                ' Each element is turned into its display node with ToDisplay, because the command
                ' context is built from a view, not from model elements.
                dcView = New QDcView(QDgGlobal.DisplayClassAndMethod)
                For Each iElement As QDbElement In AllChangedReusableElements
                    DisplayElement = iElement.ToDisplay
                    dcView.Add(DisplayElement)
                Next
                'Next step context executes these command in CalculateContext
                CommandContext = New QDbCommandContext(QDeAreaType.Nil, dcView)
                ' The constructed context, with area type Nil, must be set before the base
                ' ExecuteCommand, so the base save works on these elements rather than on the
                ' user's selection.
                SetCommandContext(CommandContext)  'calculate new context
                ReturnValue = MyBase.ExecuteCommand()  'save element
            End If
        End If

        Return ReturnValue
    End Function

    Public Overrides Sub UpdateVisibleState(Optional ByVal iForce As Boolean = False)
        ' Visible always; enabled only when a query exists and the B4HanaMode capability is set.
        If CurrentQuery Is Nothing Then
            SetVisibility(True, False, iForce)
        Else
            Dim bEnabled As Boolean = QDgCapabilities.B4HanaMode
            SetVisibility(True, bEnabled, iForce)
        End If
    End Sub


    Public Overrides Sub UpdateVisibleState(ByVal iCommandContext As QDbCommandContext)
        ' The context is ignored; this overload delegates to the non-forcing variant.
        Me.UpdateVisibleState(False)
    End Sub
#End Region  'overwriten methods

End Class 'QDbCommandSaveAll

''' <summary>
''' Saves each selected element under a new technical name and text, copying reusable elements and
''' filters and moving their dependencies, and undoing the renaming when the save fails.
''' </summary>
Friend Class QDbCommandSaveAsElement
    Inherits QDbCommandSaveElement

#Region " class methods "
    Protected Overrides Sub Init()
        Init("SaveAsElement", QDgConstants.IconId.SaveAs, "032", "Save as...")
    End Sub


    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
        ' Only this constructor sets the two context flags; the constructor that takes another
        ' command leaves them as the base sets them.
        pContextChangedForce = True
        ' Afterwards the context is the saved copy, or after a refused save the element itself.
        pForceOldCommandContext = False
    End Sub

    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub
#End Region  'class methods


#Region " overwritten methods "
    Protected Overrides Function ExecuteCommand() As Boolean
        ' The result is the AND of each element's outcome: one refused or failed element makes the
        ' whole command return False, while the loop goes on with the others.
        Dim ReturnValue As Boolean = True
        Dim SaveAsElement As QDbElement
        Dim SaveElement As QDbElement
        Dim TechnicalName As String
        Dim Text As String
        Dim DialogOK As Boolean
        Dim DirectorErrText As Integer           ' director error during call
        Dim DirectorException As Communication.BExRfcException ' the actually exception

        Dim lpCopyInfo As QDbCopyInfo
        Dim lpCopyInfoOut As QDbCopyInfo
        Dim ActualName As String
        Dim ActualText As String
        Dim ElementIndex As Integer

        For ElementIndex = 0 To FindSaveElements(CurrentCommandContext).ToArray.Length - 1 'look how many elements are to save
            SaveElement = FindSaveElements(CurrentCommandContext).ToArray(ElementIndex)    'set the element to save
            '---get current technical name
            DialogOK = False
            ' The proposed name falls back in order: the element's Name, then for a structure its
            ' MapName, then a generated name; a structure with an empty Name and MapName "X"
            ' proposes "X".
            TechnicalName = SaveElement.Name.Value
            If TechnicalName = "" Then
                If TypeOf SaveElement Is QDbStructure Then
                    TechnicalName = SaveElement.MapName.Value
                End If
                If TechnicalName = "" Then  'in case a character with calculation did not get a technical name display calculation name
                    TechnicalName = QDpName.TechnicalNameGenerate(ApplicationData.InfoProvider, SaveElement)
                End If
            End If

            ' The resolved text is proposed in the dialog; the dialog may change both Text and
            ' TechnicalName.
            Text = SaveElement.Text.ValueResolved

            '---start save dialog---
            DialogOK = SaveDialog(SaveElement.Description(QDeDescriptionType.SaveAsCommandText), Text, TechnicalName, SaveElement.ElementSubType, True)


            If DialogOK Then
                If TechnicalName.Length > 0 Then
                    ' Reset per element so an error from an earlier element does not affect this
                    ' one.
                    DirectorErrText = 0
                    DirectorException = Nothing
                    Try
                        'do a director call to check only the right to replace
                        Communication.CommunicationFactory.RZX0.rszxComponentAuthtyCheck(ApplicationData.InfoProvider.Name.Value, _
                                TechnicalName, "", "", _
                                QDgEnum.ToAbap(SaveElement.ElementType), "01", _
                                DirectorErrText)

                    Catch exception As Communication.BExRfcException
                        'some error cases come back with an exception / in this case no special return is given.
                        'Please note we need the typecast here, I don't know why VB.net does need this.
                        ' -> else with a standard dictionary disply a message I received from DB04 runtime error:
                        'TSV_TNEW_BUFFER_OVERFLOW
                        DirectorException = CType(exception, Communication.BExRfcException)
                        ' The exception path is marked with 20000 in DirectorErrText; the check at
                        ' the end of the loop reads this value to stop handling further elements.
                        DirectorErrText = 20000
                    End Try

                    'were there any errors
                    If QDbMessageManager.GetServerError(DirectorErrText, DirectorException) Then
                        ' Structures get a fresh copy info with CopyWithCells off; for every other
                        ' type it is Nothing, which later skips the dependency exchange and its
                        ' reversal.
                        If TypeOf SaveElement Is QDbStructure Then
                            lpCopyInfo = New QDbCopyInfo(New Hashtable)
                            lpCopyInfo.CopyWithCells = False
                        Else
                            lpCopyInfo = Nothing
                        End If
                        'get technical name
                        If SaveElement.Reusable AndAlso Not SaveElement.IsNew Then
                            ' A reusable, already saved element is copied, and the copy requests
                            ' delete access so the new element can be replaced; a non-reusable
                            ' element is renamed in place in the Else branch.
                            SaveAsElement = SaveElement.Copy(QDeMode.FlatWithRoot, lpCopyInfo)
                            If Not SaveAsElement Is Nothing Then
                                'change copied element to deleted if the original element was reusable
                                SaveAsElement.RequestAccessLevel(QDeAccess.Delete)
                            End If

                        ElseIf TypeOf SaveElement Is QDbFilter Then
                            'copy the content of the filter & drop lpcopy_info
                            SaveAsElement = SaveElement.Copy(QDeMode.FlatWithRoot, Nothing)
                            If Not SaveAsElement Is Nothing Then
                                For Each SaveAsFilterElement As QDbElement In SaveAsElement.UsingDeep
                                    ' Every element the filter copy uses has its Switch cleared,
                                    ' and no copy info is kept for filters.
                                    SaveAsFilterElement.Switch.Value = ""
                                Next SaveAsFilterElement
                                'change copied element to deleted if the original element was reusable
                                SaveAsElement.RequestAccessLevel(QDeAccess.Delete)
                            End If

                        Else

                            'for non-reusable element set Save-element equal to original Element
                            'the new technical name will be applied afterwards
                            SaveAsElement = SaveElement

                        End If

                        ' A failed copy counts as a refused dialog, so nothing is saved for this
                        ' element.
                        If SaveAsElement Is Nothing Then
                            DialogOK = False
                        Else
                        SaveAsElement.InfoProvider = ApplicationData.InfoProvider

                        ' Name and text are kept so they can be restored if the save below fails.
                        ActualName = SaveAsElement.Name.Value
                        ActualText = SaveAsElement.Text.Value
                        SaveAsElement.Name.Value = TechnicalName
                        ' The message attached to the old name is cleared along with the rename.
                        SaveAsElement.Name.Message = Nothing
                        SaveAsElement.Text.Value = Text

                        'bring message for successful copy of hierarchies to display
                        QDgGlobal.DoEvents()

                        ' Copy fills lpCopyInfo (ByRef) for every copied reusable element, whose
                        ' dependencies then move to the new element.
                        If Not lpCopyInfo Is Nothing Then
                            'copy dependancies to saveas element
                            SaveElement.Exchange(SaveAsElement, lpCopyInfo)
                        End If


                        'for every element additionally switch-in Pointer events
                        '(from QDbUndoRedoManager.StartTransaction)

                        DialogOK = Save(SaveElement, SaveAsElement)

                        ' On success the context is recomputed from the saved element, so later
                        ' commands work on the saved copy.
                        If DialogOK Then
                            'ohne IF geht es nicht!!!!
                            pCustomCommandContext = CalculateContext(SaveAsElement)   'set changed context
                        Else
                            ' On a failed save the copy info is inverted and exchanged back,
                            ' so the dependencies point to the original element again before
                            ' its name is restored. A query's copy is left alone: its areas are
                            ' new and not in the copy info, so they would move to the original's elements.
                            If Not lpCopyInfo Is Nothing AndAlso Not TypeOf SaveAsElement Is QDbQuery Then
                                ' The inverted copy info maps copy back to original, so exchanging
                                ' with it returns the dependencies before the old name is
                                ' restored.
                                lpCopyInfoOut = lpCopyInfo.Invert()
                                SaveAsElement.Exchange(SaveElement, lpCopyInfoOut)
                            End If

                            SaveAsElement.Name.Value = ActualName   'if name is not set, dependancies are not linked correct
                            SaveAsElement.Text.Value = ActualText
                        End If
                        End If

                    End If

                End If
            End If

            ' and and or behaviour
            ReturnValue = ReturnValue AndAlso DialogOK
            ' After the server check has thrown, the remaining elements are not processed.
            If DirectorErrText = 20000 Then
                Exit For
            End If
        Next ElementIndex
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Saves iSaveElement and then updates the model around it according to its type; mIsSaving
    ''' makes a nested call while a save runs return False without saving or showing the success
    ''' message.
    ''' </summary>
    Protected Overridable Overloads Function Save(ByVal iOriginalElement As QDbElement, _
                                                  ByVal iSaveElement As QDbElement) As Boolean
        Dim ReturnValue As Boolean
        Dim FilterDefinitions As QDbFilter

        If Not mIsSaving Then
            mIsSaving = True
            ' The base save gets False as its second argument; everything after it runs only when
            ' that save succeeded.
            ReturnValue = MyBase.Save(iSaveElement, False)

            If ReturnValue Then
                Select Case True
                    Case TypeOf iSaveElement Is QDbQuery
                        ' The original is marked changed only when a copy, not the element itself,
                        ' was saved; the query is then reloaded under its new name.
                        If Not iSaveElement Is iOriginalElement Then
                            iOriginalElement.Changed = True
                        End If
                        ApplicationData.SyncLoadQuery(iSaveElement.Name.Value)
                    Case TypeOf iSaveElement Is QDbStructure
                        ' Structures trigger a full redisplay of their parent area for the current
                        ' area type, but only when the original was reusable.
                        If iOriginalElement.Reusable Then
                            iSaveElement.ParentArea(CurrentCommandContext.AreaType).OnRedisplayNecessary(QDaChangeDetailEventArgs.AllChanged)
                        End If
                    Case TypeOf iSaveElement Is QDbFilter
                        FilterDefinitions = CurrentQuery.Filter
                        Dim parent As QDbElement
                        parent = iOriginalElement.Parent
                        ' An original without a parent is treated as belonging directly to the
                        ' query's filter definitions.
                        If parent Is Nothing Then
                            parent = FilterDefinitions
                        End If

                        ' A reusable original is swapped for the saved copy in its parent;
                        ' otherwise the filter definitions are cleared and hold only the saved
                        ' element afterwards.
                        If iOriginalElement.Reusable Then
                            parent.UsingRemove(iOriginalElement)
                            parent.UsingAdd(iSaveElement)
                        Else
                            FilterDefinitions.Clear()
                            FilterDefinitions.UsingAdd(iSaveElement)
                        End If
                        'Both areas of filter defintion area will be refreshed
                        FilterDefinitions.FilterSpace.OnRedisplayNecessary(QDaChangeDetailEventArgs.AllChanged)
                        FilterDefinitions.FilterState.OnRedisplayNecessary(QDaChangeDetailEventArgs.AllChanged)
                    Case Else
                End Select

            End If
            ' The flag is cleared only by the call that set it.
            mIsSaving = False
        End If
        If ReturnValue Then
            ' The success message is shown only for a successful save, including after the
            ' type-specific updates.
            MessageSuccessfulSave(iSaveElement)
        End If
        Return ReturnValue
    End Function

    Protected Overrides Sub DeriveText(ByVal iElement As QDbElement)
        ' Command text and tooltip get the same value: the element's save-as description, or the
        ' pooled default when no element is given.
        Dim Text As String = ""

        'save as element text
        If iElement Is Nothing Then
            'text and tooltip for empty query
            Text = QDgGlobal.TextPool("032", "Save as...")
        Else
            Text = iElement.Description(QDeDescriptionType.SaveAsCommandText)
        End If

        pToolTip = Text
        Me.Text = Text
    End Sub

    Public Overrides Sub UpdateVisibleState(ByVal iCommandContext As QDbCommandContext)
        ' Enablement depends only on the B4HanaMode capability; the context is ignored.
        Enabled = QDgCapabilities.B4HanaMode
    End Sub

#End Region 'overwriten methods

End Class 'QDbCommandSaveAsElement

''' <summary>
''' Base for the three publish commands; each subclass calls Publish with its own Target from
''' ExecuteCommand.
''' </summary>
Friend Class QDbCommandPublish
    Inherits QDbCommandBase

    ''' <summary>
    ''' Selects the publish route in Publish: Role creates a folder reference, while Portal and
    ''' Broadcaster both launch Broadcaster in the browser.
    ''' </summary>
    Protected Enum Target
        Role
        Portal
        Broadcaster
    End Enum

#Region " class methods "
    Protected Overrides Sub Init()
        ' Icon id -1 and an empty text key are passed; the subclasses supply their own text keys.
        Init("Publish", -1, "", "Publish")
    End Sub


    Protected Overrides Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)    'does not change icon id
        ' Not undoable, not context dependent, needs no selection and forces execution.
        pIsUndoable = False
        pIsChanging = False           'no change of query <=> Where used list is reset 
        pIsContextDependent = False
        pMultiselectType = QDeMultiselect.NoSelectNeeded
        pIsForcingExecution = True
    End Sub

    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub

    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub
#End Region  'class methods

#Region " overwriten methods "
    Public Overrides Sub UpdateVisibleState(Optional ByVal iForce As Boolean = False)
        ' Visible always; enabled only for a query that is neither empty nor new. Publish in role
        ' inherits this rule.
        Dim ReturnValue As Boolean = False

        If CurrentQuery Is Nothing Then
            SetVisibility(True, False, iForce)
        Else
            ReturnValue = Not CurrentQuery.IsEmptyQuery AndAlso Not CurrentQuery.IsNew
            SetVisibility(True, ReturnValue, iForce)
        End If
    End Sub
#End Region  'overwriten methods

#Region " methods "
    Protected Function Publish(ByVal iTarget As QDbCommandPublish.Target) As Boolean
        ' Publishes only a reusable query that is already saved; for any other query it returns
        ' False without doing anything.
        Dim ReturnValue As Boolean

        Dim dbQuery As QDbQuery = Nothing

        dbQuery = CurrentQuery
        If dbQuery.Reusable AndAlso Not dbQuery.IsNew Then
            Select Case iTarget
                Case Target.Role
                    'In Zielrolle veröffentlichen (RSR_OD_SERVICE_I)
                    Dim lpOpenDialogServicesFactory As com.sap.bi.et.BExOpenSaveServices.IOSServicesProvider
                    ' Gets the open/save services provider for the BW data provider type and
                    ' creates a reference to the query in the role folder view; the result is
                    ' whether the reference was created.
                    lpOpenDialogServicesFactory = com.sap.bi.et.BExOpenSaveServices.OSServicesFactory.GetOpenSaveServicesProvider(com.sap.bi.et.BExOpenSaveServices.OSDataProvType.BW)
                    ReturnValue = lpOpenDialogServicesFactory.CreateObjectRefInFolder(com.sap.bi.et.common.BExObjects.BExObjectType.RELERUNDocument, dbQuery.GenUniId, dbQuery.Text.ValueResolvedPlain, com.sap.bi.et.BExOpenSaveServices.OSFolderView.View_Role, Nothing).ReferenceCreated
                Case Target.Portal
                    'Broadcaster certification launches the Broadcaster settings directly also for the portal
                    ReturnValue _
                        = Communication.BExURLServices.LaunchBroadcasterForObjectInBrowser(com.sap.bi.et.common.BExObjects.BExObjectType.RELERUNDocument, dbQuery.Name.Value, "START_WIZARD=X&DISTRIBUTION_TYPE=PCD_EXPORT")
                Case Target.Broadcaster
                    ReturnValue _
                        = Communication.BExURLServices.LaunchBroadcasterForObjectInBrowser(com.sap.bi.et.common.BExObjects.BExObjectType.RELERUNDocument, dbQuery.Name.Value)
            End Select
        End If
        Return ReturnValue
    End Function
#End Region  'methods

#Region " properties "
#End Region  'properties

End Class 'QDbCommandPublish

''' <summary>
''' Publishes the current query to Broadcaster.
''' </summary>
Friend Class QDbCommandPublishInBroadcaster
    Inherits QDbCommandPublish

#Region " class methods "
    Protected Overrides Sub Init()
        Init("PublishInBroadcaster", -1, "541", "BEx Broadcaster")
    End Sub


    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub

    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub
#End Region  'class methods

#Region " overwritten methods "
    Protected Overrides Function ExecuteCommand() As Boolean
        Return Me.Publish(Target.Broadcaster)
    End Function

    Public Overrides Sub UpdateVisibleState(Optional ByVal iForce As Boolean = False)
        Dim ReturnValue As Boolean = False
        Dim blnVisibility As Boolean = False
        ' Hidden on an NGAP_SYSTEM connection; otherwise visible, with enablement following the
        ' same query rule as the base.
        blnVisibility = Not Communication.CommunicationFactory.SAPConnection.NGAP_SYSTEM

        If Me.CurrentQuery Is Nothing Then
            SetVisibility(blnVisibility, False, iForce)
        Else
            ReturnValue = Not Me.CurrentQuery.IsEmptyQuery AndAlso Not Me.CurrentQuery.IsNew
            SetVisibility(blnVisibility, ReturnValue, iForce)
        End If
    End Sub
#End Region  'overwritten methods

End Class 'QDbCommandPublishInBroadcaster

''' <summary>
''' Publishes the current query into a role and keeps the base visibility rule.
''' </summary>
Friend Class QDbCommandPublishInRole
    Inherits QDbCommandPublish

#Region " class methods "
    Protected Overrides Sub Init()
        Init("PublishInRole", -1, "542", "Into Role")
    End Sub


    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub

    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub
#End Region  'class methods

#Region " overwritten methods "
    Protected Overrides Function ExecuteCommand() As Boolean
        Return Me.Publish(Target.Role)
    End Function
#End Region  'overwritten methods

End Class 'QDbCommandPublishInRole

''' <summary>
''' Publishes the current query into the portal.
''' </summary>
Friend Class QDbCommandPublishInPortal
    Inherits QDbCommandPublish

#Region " class methods "
    Protected Overrides Sub Init()
        Init("PublishInPortal", -1, "540", "Into Portal")
    End Sub


    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub

    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub
#End Region  'class methods

#Region " overwritten methods "
    Protected Overrides Function ExecuteCommand() As Boolean
        Return Me.Publish(Target.Portal)
    End Function
    Public Overrides Sub UpdateVisibleState(Optional ByVal iForce As Boolean = False)
        Dim ReturnValue As Boolean = False
        Dim blnVisibility As Boolean = False

        ' Check if user is allowed to change roles in PFCG
        blnVisibility = com.sap.bi.et.Communication.CommunicationFactory.SAPConnection.CanChangePFCGRoles
        ' Portal Integration is not valid for business explorer on NGAP system.
        If blnVisibility Then
            blnVisibility = Not com.sap.bi.et.Communication.CommunicationFactory.SAPConnection.NGAP_SYSTEM
        End If

        ' Without a query the command stays disabled; otherwise it is enabled for a query that is
        ' neither empty nor new.
        If Me.CurrentQuery Is Nothing Then
            SetVisibility(blnVisibility, False, iForce)
        Else
            ReturnValue = Not Me.CurrentQuery.IsEmptyQuery AndAlso Not Me.CurrentQuery.IsNew
            SetVisibility(blnVisibility, ReturnValue, iForce)
        End If
    End Sub
#End Region  'overwritten methods

End Class 'QDbCommandPublishInPortal
