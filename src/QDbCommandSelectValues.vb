' Lets the user restrict a characteristic's values through the selector API and writes the result
' back as the ranges of one QDbSelectionLine. ExecuteCommand finds the line from the first view's
' model object, which may be a drilldown, a range or a selection line. It passes any fixed
' presentation hierarchy on, runs the base selector, and then decides which object gets focus and
' expansion on the next refresh. The overridden hooks share mSelectionLine, pElement and
' pCharacteristic as set there: SetContext preloads existing conditions from the filter and
' subfilter, SetValues turns each range into a selector value, and GetValues rebuilds the ranges
' and repairs affected clipboard views.
Imports com.sap.bi.et.selector.api


'-----------------------------------------------------------------------------------------------
' QDbCommandSelectValues
'-----------------------------------------------------------------------------------------------
Friend Class QDbCommandSelectValues
    Inherits QDbCommandSelectorBase

    ''' <summary>
    ''' The selection line whose ranges the dialog shows and replaces.
    ''' </summary>
    Private mSelectionLine As QDbSelectionLine

    '***************************************************************************
    'Description: Init
    '***************************************************************************
    Protected Overrides Sub Init()
        Init("SelectValues", QDgConstants.IconId.Edit, "094", "Restrict...")
    End Sub

    Protected Overrides Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
        WithValues = True
        WithVariables = True
        pIsContextDependent = True
    End Sub

    '***************************************************************************
    'Description: Initializes the object
    '***************************************************************************
    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
        mSelectionLine = Nothing
    End Sub

    '***************************************************************************
    'Description: Initializes the object by copying another one
    '***************************************************************************
    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
        mSelectionLine = Nothing
    End Sub

    '***************************************************************************
    'Description: ExecuteCommand
    '***************************************************************************
    Protected Overrides Function ExecuteCommand() As Boolean
        Dim lView As IQDView
        Dim lDrilldown As QDbDrilldown
        Dim lRange As QDbRange
        Dim lWithNodes As Boolean
        Dim lKey As String
        Dim lSelectionLineIndex As Integer
        Dim lSelection As QDbSelection
        Dim lDisplayable As IQDDisplayable

        ' Only the first view of the context is examined; its model object decides which branch
        ' below supplies the selection line.
        lView = CurrentCommandContext.FirstView
        lDrilldown = Nothing
        lWithNodes = True
        lKey = ""
        lSelectionLineIndex = 0
        ' For a QDbVariable whose VariableType value is "5", the work is handed to the
        ' SelectHierarchyForVar command, which is run queued. Its ExecutionResult is returned
        ' without touching the selection line or the focus.
        If TypeOf lView.ModelObject Is QDbVariable AndAlso DirectCast(lView.ModelObject, QDbVariable).VariableType.Value = "5" Then
            'hierarchy variable-------------------
            Dim lCommand As QDbCommandSelectHierarchyForVar = Nothing
            lCommand = CType(CurrentCommandManager.CommandGet("SelectHierarchyForVar", CurrentCommandContext), QDbCommandSelectHierarchyForVar)
            CurrentCommandManager.DoExecuteCommandQueued(lCommand)
            ExecuteCommand = lCommand.ExecutionResult
            Exit Function
        ElseIf TypeOf lView.ModelObject Is QDbDrilldown Then
            'drilldown---------------------------
            lDrilldown = CType(lView.ModelObject, QDbDrilldown)
            ' Nodes stay allowed when there is no parent filter; otherwise they are allowed only
            ' if edit access on the parent filter is granted, and without it the base selector is
            ' not run at all.
            If Not lDrilldown.ParentFilter Is Nothing Then
                lWithNodes = lDrilldown.ParentFilter.RequestAccessLevel(QDeAccess.Edit)
            End If
            pElement = lDrilldown
            pCharacteristic = lDrilldown.Characteristic
            ' A drilldown gets a newly created selection line for the current area and its
            ' characteristic rather than an existing one.
            mSelectionLine = lDrilldown.CreateSelectionLine(CurrentCommandContext.AreaType, pCharacteristic)
        ElseIf TypeOf lView.ModelObject Is QDbRange Then
            'range-------------------------------
            lRange = CType(lView.ModelObject, QDbRange)
            If TypeOf lRange.Selection Is QDbDrilldown Then
                lDrilldown = CType(lRange.Selection, QDbDrilldown)
                If Not lDrilldown.ParentFilter Is Nothing Then
                    lWithNodes = lDrilldown.ParentFilter.RequestAccessLevel(QDeAccess.Edit)
                End If
            End If
            pElement = lRange.Selection
            mSelectionLine = lRange.SelectionLine
            pCharacteristic = lRange.Characteristic
            lKey = lRange.Key
            ' The position of the edited range is remembered so that, if its key is gone after
            ' editing, the range before it can take the focus.
            lSelectionLineIndex = mSelectionLine.Ranges.IndexOf(lRange)
        ElseIf TypeOf lView.ModelObject Is QDbSelectionLine Then
            'selection line------------------
            mSelectionLine = CType(lView.ModelObject, QDbSelectionLine)
            pElement = mSelectionLine.Selection
            pCharacteristic = mSelectionLine.Characteristic
        Else
            ' Any other model object ends the command with False before mSelectionLine is used.
            Return False
        End If
        lSelection = mSelectionLine.Selection
        If TypeOf lSelection Is QDbDrilldown Then
            lDrilldown = CType(lSelection, QDbDrilldown)
            ' Only a drilldown with a non-variable presentation hierarchy passes that hierarchy to
            ' the selector; in the filter-state area, an active hierarchy additionally may not be
            ' changed there.
            If lDrilldown.WithHierarchy Then
                If Not lDrilldown.PresentationHierarchy.HierarchyIsVariable Then
                    Hierarchy = lDrilldown.PresentationHierarchy
                    If CurrentCommandContext.AreaType = QDeAreaType.FilterState Then
                        If lDrilldown.HierarchyActive.Value Then HierarchyChangeable = False
                    End If
                End If
            End If
        End If
        ' When lWithNodes is False the result stays False, but the focus handling below still
        ' runs.
        If lWithNodes Then
            ExecuteCommand = MyBase.ExecuteCommand
            ' After a successful selection in the filter state, a flat drilldown takes over the
            ' hierarchy of its first state range: if that range's Hierarchy is a real hierarchy,
            ' it becomes the presentation hierarchy and is switched on. Drilldowns that already
            ' show a hierarchy, or that have no ranges in their first state line, are left alone.
            If ExecuteCommand AndAlso CurrentCommandContext.AreaType = QDeAreaType.FilterState Then
                lSelection = mSelectionLine.Selection
                If TypeOf lSelection Is QDbDrilldown Then
                    lDrilldown = CType(lSelection, QDbDrilldown)
                    If Not lDrilldown.WithHierarchy AndAlso lDrilldown.SelectionLinesState(0).Ranges.Count > 0 Then
                        lRange = lDrilldown.SelectionLinesState(0).Ranges(0)
                        If lRange.Hierarchy.IsHierarchy Then
                            lDrilldown.PresentationHierarchy = lRange.Hierarchy
                            lDrilldown.HierarchyActive.Value = True
                        End If
                    End If
                End If
            End If
        End If
        lDisplayable = Nothing
        If Not lView Is Nothing AndAlso Not lView.ModelObject Is Nothing Then
            If TypeOf lView.ModelObject Is QDbRange Then
                ' The range is looked up again by its key in the line's current Ranges rather than
                ' reused, so a range rebuilt under the same key takes the focus.
                lDisplayable = mSelectionLine.Ranges(lKey)
                If lDisplayable Is Nothing Then
                    ' Fallback by position: an edited range at index 0 focuses the first remaining
                    ' range, and one at index 3 focuses Ranges(2) if at least three ranges remain.
                    ' An index of -1 from IndexOf matches neither branch.
                    If lSelectionLineIndex = 0 Then
                        If mSelectionLine.Ranges.Count > 0 Then lDisplayable = mSelectionLine.Ranges(0)
                    ElseIf lSelectionLineIndex > 0 Then
                        If mSelectionLine.Ranges.Count >= lSelectionLineIndex Then lDisplayable = mSelectionLine.Ranges(lSelectionLineIndex - 1)
                    End If
                End If
            End If
            ' If no range was found, focus goes to the drilldown when the view shows one and to
            ' the selection line otherwise, and the view's own model object is marked to expand on
            ' the next refresh.
            If lDisplayable Is Nothing Then
                If TypeOf lView.ModelObject Is QDbDrilldown Then
                    lDisplayable = lView.ModelObject
                Else
                    lDisplayable = mSelectionLine
                End If
                lView.ModelObject.ExpandOnNextRefresh = True
            End If
            ' The focus marker stores the area type taken from the view's display context.
            lDisplayable.FocusOnNextRefresh = lView.DisplayContext.AreaType
        End If

    End Function

    ''' <summary>
    ''' Reports True for any filter area or selection-detail area of the current context; assigned
    ''' values are ignored.
    ''' </summary>
    Public Overrides Property ContextChangedForce() As Boolean
        Get
            Return QDgGlobal.AreaChecks.AreaIsFilter(CurrentCommandContext.AreaType) OrElse QDgGlobal.AreaChecks.AreaIsSelectionDetail(CurrentCommandContext.AreaType)
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    '***************************************************************************
    'Description: Set the context machine-internal in the selector
    '***************************************************************************
    Protected Overrides Sub SetContext(ByVal iContext As ISelContext)
        Dim lInfoObject As QDbCharacteristic
        Dim lDrilldown As QDbDrilldown
        Dim lSelectionPrevious As QDcRange
        Dim lSelectionPreviousCommon As SelSelectionConditions
        Dim lSelectionPreviousExcluded As SelSelectionConditions
        Dim lSelectionCommon As SelSelectionConditions
        Dim lSelectionCondition As SelSelectionCondition
        Dim lDuplicate As Boolean
        ' History and contains patterns are enabled after the base setup. In the filter state,
        ' contains patterns are switched off again and the exclude option is offered only when
        ' Hierarchy is not a real hierarchy.
        MyBase.SetContext(iContext)
        iContext.SelectionObject.AllowHistory = True
        iContext.AllowContainsPattern = True
        If CurrentCommandContext.AreaType = QDeAreaType.FilterState Then
            DirectCast(iContext.SelectionObject, ISelAttribute).AllowExcludeOption = Not Hierarchy.IsHierarchy
            iContext.AllowContainsPattern = False
        End If
        ' For a QDbVariable element whose VariableType value is "2", only hierarchies may be
        ' selected and excluding is not offered.
        If TypeOf pElement Is QDbVariable AndAlso DirectCast(pElement, QDbVariable).VariableType.Value = "2" Then
            iContext.SelectionObject.AllowOnlyHierarchies = True
            DirectCast(iContext.SelectionObject, ISelAttribute).AllowExcludeOption = False
        End If

        lSelectionPrevious = New QDcRange("")
        lInfoObject = Nothing
        lDrilldown = Nothing
        lSelectionPreviousCommon = New SelSelectionConditions("dummy")
        lSelectionPreviousExcluded = New SelSelectionConditions("dummy")
        lSelectionCondition = Nothing
        lDuplicate = False

        ' Without a query, filter or characteristic, no earlier conditions are loaded and the
        ' selector keeps what the base placed in it.
        If Not CurrentQuery Is Nothing AndAlso Not CurrentQuery.Filter Is Nothing AndAlso Not pCharacteristic Is Nothing Then
            ' In the filter state, the characteristic's own conditions are gathered first from the
            ' filter-space drilldown of the filter and then from that of the subfilter. A
            ' drilldown whose first line holds a variable or node range sets lDuplicate, which
            ' discards its conditions and skips the subfilter. Conditions already moved to
            ' lSelectionPreviousCommon stay there.
            If CurrentCommandContext.AreaType = QDeAreaType.FilterState Then
                lDrilldown = CurrentQuery.Filter.FindDrilldownInArea(pCharacteristic, QDeAreaType.FilterSpace)
                If Not lDrilldown Is Nothing Then
                    lSelectionPreviousExcluded = GetSelectionConditions(lDrilldown, QDeAreaType.FilterSpace, lDuplicate)
                    If Not lDuplicate Then
                        lSelectionPreviousCommon.AddRange(lSelectionPreviousExcluded)
                        lSelectionPreviousExcluded.Clear()
                    End If
                End If
                If Not lDuplicate Then
                    If Not CurrentQuery.Filter.SubFilter Is Nothing Then
                        lDrilldown = CurrentQuery.Filter.SubFilter.FindDrilldownInArea(pCharacteristic, QDeAreaType.FilterSpace)
                        If Not lDrilldown Is Nothing Then
                            lSelectionPreviousExcluded = GetSelectionConditions(lDrilldown, QDeAreaType.FilterSpace, lDuplicate)
                            If Not lDuplicate Then
                                lSelectionPreviousCommon.AddRange(lSelectionPreviousExcluded)
                                lSelectionPreviousExcluded.Clear()
                            End If
                        End If
                    End If
                End If
            End If
            ' Each characteristic in Compounds is handled on its own: lDuplicate and the working
            ' list are reset, and conditions from the filter and the subfilter are appended to
            ' lSelectionPreviousExcluded. A cancel from any of them drops all of that compound's
            ' conditions at the end of the pass, while earlier compounds keep theirs.
            For Each lInfoObject In pCharacteristic.Compounds
                lDuplicate = False
                lSelectionPreviousExcluded.Clear()
                ' In the filter space, only filter-space drilldowns of the filter and the
                ' subfilter are searched.
                If CurrentCommandContext.AreaType = QDeAreaType.FilterSpace Then
                    lDrilldown = CurrentQuery.Filter.FindDrilldownInArea(lInfoObject, QDeAreaType.FilterSpace)
                    If Not lDrilldown Is Nothing Then
                        lSelectionCommon = GetSelectionConditions(lDrilldown, QDeAreaType.FilterSpace, lDuplicate)
                        If Not lDuplicate Then lSelectionPreviousExcluded.AddRange(lSelectionCommon)
                    End If
                    If Not lDuplicate AndAlso Not CurrentQuery.Filter.SubFilter Is Nothing Then
                        lDrilldown = CurrentQuery.Filter.SubFilter.FindDrilldownInArea(lInfoObject, QDeAreaType.FilterSpace)
                        If Not lDrilldown Is Nothing Then
                            lSelectionCommon = GetSelectionConditions(lDrilldown, QDeAreaType.FilterSpace, lDuplicate)
                            If Not lDuplicate Then lSelectionPreviousExcluded.AddRange(lSelectionCommon)
                        End If
                    End If
                ElseIf CurrentCommandContext.AreaType = QDeAreaType.FilterState Then
                    ' In the filter state, the compound's filter-state drilldowns are searched
                    ' first.
                    lDrilldown = CurrentQuery.Filter.FindDrilldownInArea(lInfoObject, QDeAreaType.FilterState)
                    If Not lDrilldown Is Nothing Then
                        lSelectionCommon = GetSelectionConditions(lDrilldown, QDeAreaType.FilterState, lDuplicate)
                        If Not lDuplicate Then lSelectionPreviousExcluded.AddRange(lSelectionCommon)
                    End If
                    If Not lDuplicate AndAlso Not CurrentQuery.Filter.SubFilter Is Nothing Then
                        lDrilldown = CurrentQuery.Filter.SubFilter.FindDrilldownInArea(lInfoObject, QDeAreaType.FilterState)
                        If Not lDrilldown Is Nothing Then
                            lSelectionCommon = GetSelectionConditions(lDrilldown, QDeAreaType.FilterState, lDuplicate)
                            If Not lDuplicate Then lSelectionPreviousExcluded.AddRange(lSelectionCommon)
                        End If
                    End If
                    ' Filter-space conditions serve only as a fallback: they are read when the
                    ' filter-state search found no condition and hit no cancel. For example, a
                    ' compound with no filter-state drilldown but two plain ranges in its
                    ' filter-space line contributes two conditions.
                    If Not lDuplicate AndAlso lSelectionPreviousExcluded.Count1 = 0 Then
                        lDrilldown = CurrentQuery.Filter.FindDrilldownInArea(lInfoObject, QDeAreaType.FilterSpace)
                        If Not lDrilldown Is Nothing Then
                            lSelectionCommon = GetSelectionConditions(lDrilldown, QDeAreaType.FilterSpace, lDuplicate)
                            If Not lDuplicate Then lSelectionPreviousExcluded.AddRange(lSelectionCommon)
                        End If
                        If Not lDuplicate AndAlso Not CurrentQuery.Filter.SubFilter Is Nothing Then
                            lDrilldown = CurrentQuery.Filter.SubFilter.FindDrilldownInArea(lInfoObject, QDeAreaType.FilterSpace)
                            If Not lDrilldown Is Nothing Then
                                lSelectionCommon = GetSelectionConditions(lDrilldown, QDeAreaType.FilterSpace, lDuplicate)
                                If Not lDuplicate Then lSelectionPreviousExcluded.AddRange(lSelectionCommon)
                            End If
                        End If
                    End If
                End If
                ' A cancel anywhere during this compound's searches keeps every one of its
                ' conditions out of the result.
                If Not lDuplicate Then
                    lSelectionPreviousCommon.AddRange(lSelectionPreviousExcluded)
                End If
            Next

            ' The selector's conditions are replaced by a new collection only when something was
            ' gathered; otherwise they stay as the base set them.
            If lSelectionPreviousCommon.Count1 > 0 Then
                iContext.SelectionObject.SelectionConditions = New SelSelectionConditions("dummy")
                For Each lSelectionCondition In lSelectionPreviousCommon
                    iContext.SelectionObject.SelectionConditions.Add(lSelectionCondition)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Converts the ranges of the drilldown's first selection line for the given area into selector
    ''' conditions. Any area other than filter space or filter state, or a drilldown without such a
    ''' line, yields an empty collection. The first range with a variable low value or of node type
    ''' sets iCancel and stops the scan, leaving earlier conditions in the returned list for the
    ''' caller to discard. iCancel is only ever set to True here, so callers reset it themselves.
    ''' Ranges that still convert to Nothing, such as one with a variable high value, are skipped
    ''' without cancelling.
    ''' </summary>
    Private Function GetSelectionConditions(ByVal iDrilldown As QDbDrilldown, ByVal iArea As QDeAreaType, ByRef iCancel As Boolean) As SelSelectionConditions
        Dim lSelectionConditions As New SelSelectionConditions("dummy")
        Dim lSelectionLine As QDbSelectionLine = Nothing
        Dim lSelectionCondition As SelSelectionCondition = Nothing
        Dim lRange As QDbRange = Nothing

        If Not iDrilldown Is Nothing Then
            If iArea = QDeAreaType.FilterSpace Then
                If iDrilldown.SelectionLinesSpace.Count > 0 Then
                    lSelectionLine = iDrilldown.SelectionLinesSpace(0)
                End If
            ElseIf iArea = QDeAreaType.FilterState Then
                If iDrilldown.SelectionLinesState.Count > 0 Then
                    lSelectionLine = iDrilldown.SelectionLinesState(0)
                End If
            End If
        End If
        If Not lSelectionLine Is Nothing Then
            For Each lRange In lSelectionLine.Ranges
                If lRange.LowIsVariable OrElse lRange.SelectionType = QDeSelectionType.Node Then
                    iCancel = True
                    Exit For
                Else
                    lSelectionCondition = GetSelectionCondition(lRange)
                    If Not lSelectionCondition Is Nothing Then
                        lSelectionConditions.Add(lSelectionCondition)
                    End If
                End If
            Next
        End If
        Return lSelectionConditions
    End Function

    ''' <summary>
    ''' Returns Nothing for a missing range, a node range, or a range with a variable low or high
    ''' value. Otherwise it copies the characteristic name, the low key, the high key when there is
    ''' a high value, and the sign and operator converted by QDgEnum.
    ''' </summary>
    Private Function GetSelectionCondition(ByVal iRange As QDbRange) As SelSelectionCondition
        Dim lSelectionCondition As SelSelectionCondition = Nothing

        If Not iRange Is Nothing Then
            If iRange.SelectionType <> QDeSelectionType.Node Then
                If Not iRange.LowIsVariable AndAlso Not iRange.HighIsVariable Then
                    lSelectionCondition = New SelSelectionCondition
                    lSelectionCondition.ObjName = iRange.Characteristic.Name.Value
                    lSelectionCondition.LowValue = iRange.Low.Key
                    If Not iRange.High Is Nothing Then
                        lSelectionCondition.HighValue = iRange.High.Key
                    End If
                    lSelectionCondition.Operator = QDgEnum.ToSelTOperatorType(iRange.Operator)
                    lSelectionCondition.Sign = QDgEnum.ToSelTSignType(iRange.Sign)
                    lSelectionCondition.PresentationFormat = SELTPresFormat.SELT_C_PRES_FORMAT_MIN
                End If
            End If
        End If
        Return lSelectionCondition
    End Function

    '***************************************************************************
    'Description: Set the current values in the selector
    '***************************************************************************
    Protected Overrides Sub SetValues(ByVal iValues As ISelFullSelectedValues)
        ' Builds one selector value per range of mSelectionLine, in the line's order, after the
        ' base has set its part; mSelectionLine must already have been set by ExecuteCommand.
        Dim lRange As QDbRange
        Dim lValue As ISelFullSelectedValue
        Dim lHierarchy As QDsHierarchy

        MyBase.SetValues(iValues)
        For Each lRange In mSelectionLine.Ranges
            lValue = iValues.CreateSelectedValue

            lValue.InfoObjectName = pCharacteristic.Name.Value
            lValue.ValueSign = QDgEnum.ToAbap(lRange.Sign)
            lValue.ValueOperator = QDgEnum.ToAbap(lRange.Operator)
            ' For a variable low value, the internal field holds the variable's value and the
            ' external field its name. The text is shown only when AccessAllowed is at least 2, so
            ' a value of 1 yields the text-pool placeholder instead.
            If lRange.LowIsVariable Then
                lValue.ValueLowInt = QDgGlobal.GetValue(lRange.Low)
                lValue.ValueLowExt = lRange.Low.Name
                If CType(lRange.Low, QDbVariable).AccessAllowed >= 2 Then
                    lValue.ValueLowText = lRange.Low.Text.ValueResolvedPlain
                Else
                    lValue.ValueLowText = QDgGlobal.TextPool("ZWD", "(Display not allowed)")
                End If
            Else
                ' A fixed low value is written to both ValueLowExt and ValueLowExtNC; GetValues
                ' later reads the fixed value back from ValueLowExtNC.
                lValue.ValueLowExt = QDgGlobal.GetValue(lRange.Low)
                lValue.ValueLowExtNC = QDgGlobal.GetValue(lRange.Low)
                lValue.ValueLowText = lRange.Low.Text.ValueResolvedPlain
            End If
            lValue.LowFlag = QDgGlobal.GetValueFlag(lRange.Low)
            lValue.ShiftLow = QDgEnum.ToAbap(lRange.ShiftLow)
            ' The high fields are filled only when the range has a high value, following the same
            ' variable and fixed rules as the low value.
            If Not lRange.High Is Nothing Then
                If lRange.HighIsVariable Then
                    lValue.ValueHighInt = QDgGlobal.GetValue(lRange.High)
                    lValue.ValueHighExt = lRange.High.Name
                    If CType(lRange.High, QDbVariable).AccessAllowed >= 2 Then
                        lValue.ValueHighText = lRange.High.Text.ValueResolvedPlain
                    Else
                        lValue.ValueHighText = QDgGlobal.TextPool("ZWD", "(Display not allowed)")
                    End If
                Else
                    lValue.ValueHighExt = QDgGlobal.GetValue(lRange.High)
                    lValue.ValueHighExtNC = QDgGlobal.GetValue(lRange.High)
                    lValue.ValueHighText = lRange.High.Text.ValueResolvedPlain
                End If
            End If
            lValue.HighFlag = QDgGlobal.GetValueFlag(lRange.High)
            lValue.ShiftHigh = QDgEnum.ToAbap(lRange.ShiftHigh)
            lHierarchy = lRange.Hierarchy
            ' HierName holds the hierarchy name's value in both cases; only a variable name adds
            ' its external name in HierNameExt.
            If lHierarchy.NameIsVariable Then
                lValue.HierName = QDgGlobal.GetValue(lHierarchy.Name)
                lValue.HierNameExt = lHierarchy.Name.Name
            Else
                lValue.HierName = QDgGlobal.GetValue(lHierarchy.Name)
            End If
            lValue.HierText = QDgGlobal.GetText(lHierarchy.Name)
            lValue.HierNameFlag = QDgGlobal.GetValueFlag(lRange.Hierarchy.Name)

            ' For a fixed version HierVersionExt receives the version text, and for a variable one
            ' it receives the variable's name.
            If lHierarchy.VersionIsVariable Then
                lValue.HierVersion = QDgGlobal.GetValue(lRange.Hierarchy.Version)
                lValue.HierVersionExt = lHierarchy.Version.Name
            Else
                lValue.HierVersion = QDgGlobal.GetValue(lRange.Hierarchy.Version)
                lValue.HierVersionExt = QDgGlobal.GetText(lHierarchy.Version)
            End If
            lValue.HierVersionText = QDgGlobal.GetText(lHierarchy.Version)
            lValue.HierVersionFlag = QDgGlobal.GetValueFlag(lHierarchy.Version)
            ' A variable date fills HierDateTo with its value and HierDateToExt with its name; a
            ' fixed date fills only HierDateToExt with the value.
            If lHierarchy.DateToIsVariable Then
                lValue.HierDateTo = QDgGlobal.GetValue(lHierarchy.DateTo)
                lValue.HierDateToExt = lHierarchy.DateTo.Name
            Else
                lValue.HierDateToExt = QDgGlobal.GetValue(lHierarchy.DateTo)
            End If
            lValue.HierDateToFlag = QDgGlobal.GetValueFlag(lHierarchy.DateTo)
            ' The date text shows the external date unless a temporary hierarchy join type is set,
            ' in which case that join type is shown instead.
            If lHierarchy.TempHierJoinType = "" Then
                lValue.HierDateToText = lValue.HierDateToExt
            Else
                lValue.HierDateToText = lHierarchy.TempHierJoinType
            End If
            lValue.TempHierValue = lHierarchy.TempHierJoinType
            lValue.TempHierFlag = SELTLowHighFlag.SELT_C_LOWHIGH_ELEM

            iValues.Add(lValue)
        Next
    End Sub

    '***************************************************************************
    'Description: Get and store selection
    '***************************************************************************
    Protected Overrides Sub GetValues(ByVal iValues As ISelFullSelectedValues)
        ' Replaces the line's ranges with what the selector returns. The old ranges are cleared
        ' first, so a Nothing collection leaves the line empty, and entries whose LowFlag is not
        ' above zero are dropped.
        Dim lRange As QDbRange
        Dim lValue As ISelFullSelectedValue
        Dim lHierarchy As QDsHierarchy

        MyBase.GetValues(iValues)
        lHierarchy = Nothing
        mSelectionLine.Ranges.Clear()
        If Not iValues Is Nothing Then
            For Each lValue In iValues
                If lValue.LowFlag > 0 Then
                    lRange = New QDbRange
                    lRange.Sign = QDgEnum.ToSign(lValue.ValueSign)
                    lRange.Operator = QDgEnum.ToOpt(lValue.ValueOperator)
                    lRange.ShiftLow = QDgEnum.ToInteger(lValue.ShiftLow)
                    lRange.ShiftHigh = QDgEnum.ToInteger(lValue.ShiftHigh)
                    ' A variable bound is rebuilt from its internal value, and a fixed one from
                    ' the ExtNC field that SetValues filled with the plain value.
                    If lValue.LowFlag = SELTLowHighFlag.SELT_C_LOWHIGH_VARIABLE Then
                        lRange.Low = QDgGlobal.CreateValue(lValue.LowFlag, lValue.ValueLowInt, lValue.ValueLowText, pCharacteristic)
                    Else
                        lRange.Low = QDgGlobal.CreateValue(lValue.LowFlag, lValue.ValueLowExtNC, lValue.ValueLowText, pCharacteristic)
                    End If
                    If lValue.HighFlag = SELTLowHighFlag.SELT_C_LOWHIGH_VARIABLE Then
                        lRange.High = QDgGlobal.CreateValue(lValue.HighFlag, lValue.ValueHighInt, lValue.ValueHighText, pCharacteristic)
                    Else
                        lRange.High = QDgGlobal.CreateValue(lValue.HighFlag, lValue.ValueHighExtNC, lValue.ValueHighText, pCharacteristic)
                    End If
                    ' Hierarchy name and version are always rebuilt; the version uses its own
                    ' value as its text.
                    lHierarchy.Name = QDgGlobal.CreateValue(lValue.HierNameFlag, lValue.HierName, lValue.HierText, Nothing)
                    lHierarchy.Version = QDgGlobal.CreateValue(lValue.HierVersionFlag, lValue.HierVersion, lValue.HierVersion, QDmMetaBase.MetaHierarchyVersion)
                    ' The hierarchy date is only taken over when the characteristic's hierarchies
                    ' or their structure are time dependent.
                    If mSelectionLine.Characteristic.HierarchiesTimeDependent OrElse mSelectionLine.Characteristic.HierarchiesStructureTimeDependent Then
                        If lValue.HierDateToFlag = SELTLowHighFlag.SELT_C_LOWHIGH_VARIABLE Then
                            lHierarchy.DateTo = QDgGlobal.CreateValue(lValue.HierDateToFlag, lValue.HierDateTo, QDmMetaBase.MetaDate)
                        Else
                            lHierarchy.DateTo = QDgGlobal.CreateValue(lValue.HierDateToFlag, lValue.HierDateToExt, QDmMetaBase.MetaDate)
                        End If
                    End If
                    lHierarchy.TempHierJoinType = lValue.TempHierValue
                    lRange.Hierarchy = lHierarchy
                    mSelectionLine.Ranges.Add(lRange, True)
                End If
            Next
        End If
        ' Clipboard views from the same area that hold a range of this line must follow the
        ' replacement. A view whose range key still exists is pointed at the new range with that
        ' key and marked as in the clipboard, and any other such view is removed.
        If Not CurrentClipboard Is Nothing AndAlso CurrentClipboard.AreaType = CurrentCommandContext.AreaType Then
            Dim i As Integer
            Dim lOldRange As QDbRange = Nothing
            i = 0
            Do While i < CurrentClipboard.Views.Count
                If TypeOf CurrentClipboard.Views(i).ModelObject Is QDbRange Then
                    lOldRange = CType(CurrentClipboard.Views(i).ModelObject, QDbRange)
                    If lOldRange.SelectionLine Is mSelectionLine Then
                        If DirectCast(mSelectionLine.Ranges, QDcCollectionBase).Contains(lOldRange.Key) Then
                            CurrentClipboard.Views(i).ModelObject = mSelectionLine.Ranges(lOldRange.Key)
                            CurrentClipboard.Views(i).IsInClipboard = True
                        Else
                            CurrentClipboard.Views.RemoveAt(i)
                            ' Stepping back after RemoveAt keeps the next view from being skipped:
                            ' with views A, B, C and B removed at index 1, i drops to 0 and the
                            ' increment returns it to 1, which now holds C.
                            i -= 1
                        End If
                    End If
                End If
                i += 1
            Loop
        End If
        ' An empty or missing result triggers a redisplay of the selection with UsingOnly detail.
        If iValues Is Nothing OrElse iValues.Count = 0 Then
            mSelectionLine.Ranges.Selection.OnRedisplayNecessary(QDaChangeDetailEventArgs.UsingOnly)
        End If
        ' The selection's Changed property, with argument False, is set to True on every path
        ' through this method.
        mSelectionLine.Selection.Changed(False) = True
    End Sub

End Class
