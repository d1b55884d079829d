' Models a query area, a group that holds drilldowns, structures, conditions and exceptions, and
' decides which commands, context-menu entries and drops it accepts. PasteAllowed judges a drop by
' the source and target area types and can redirect the target view. The Paste overloads then find
' or create drilldowns through FindDrilldown and CreateDrilldown, collect the entries in a list,
' record undo and hand the list to PasteEntries at a computed position. UsingAdd and UsingRemove
' raise a redisplay after every membership change. QDbAreaAggregated adapts the area to a sheet's
' aggregated section and screens drops before the base check runs.
Option Explicit On
Option Strict On
Option Compare Binary

Imports com.sap.bi.et.common
Imports com.sap.bi.et.common.communication
Imports com.sap.bi.et.common.data
Imports com.sap.bi.et.common.appl

Imports System.Xml
Imports System.Windows.Forms

'/// <exclude/>
'''<summary>
'''Represents a query area 
'''</summary>
'''<version>    V1.000   28-Jun-2006</version>
'''<example>    QDbArea lArea = new QDbArea(...)</example>
Friend Class QDbArea
    Inherits QDbGroup

    ''' <summary>
    ''' One placeholder area shared by every caller of EmptyInstance, so any change made to it is
    ''' seen everywhere.
    ''' </summary>
    Private Shared Empty As QDbArea

    ''' <summary>
    ''' Builds the placeholder once per type load; the text is set between BeginInit and EndInit so
    ''' it is treated as initialisation rather than as an edit.
    ''' </summary>
    Shared Sub New()
        Empty = New QDbArea
        Empty.BeginInit()
        Empty.Text.Value = "<New area>"
        Empty.EndInit()
    End Sub

    ''' <summary>
    ''' Returns the shared placeholder rather than a new object, so callers get the same reference
    ''' each time.
    ''' </summary>
    Public Overrides Function EmptyInstance() As QDbElement
        Return Empty
    End Function

#Region "Construction / Initialisation"

    '''<summary>
    ''' constructor 
    '''</summary>
    '''<remarks> 
    ''' <ul> 
    ''' </ul> 
    '''</remarks>
    '''<example>Dim lArea As QDbArea = New QDbArea()</example>
    Public Sub New()
        MyBase.New()
    End Sub

    '''<summary>
    '''   constructor 
    '''</summary>
    '''<remarks>  
    '''</remarks>
    '''<param name="iUid">uniqueID</param>
    '''<example>Dim lArea As New QDbArea(iUid)</example>
    Public Sub New(ByVal iUid As String)
        MyBase.New(iUid)
    End Sub

    ''' <summary>   constructor  </summary>
    ''' <remarks>   </remarks>  
    ''' <param name="iText"></param>
    ''' <param name="iIconId"></param>
    ''' <param name="iAreaType"> </param>
    ''' <example></example>
    Public Sub New(ByVal iText As String, _
                   ByVal iIconId As Integer, _
                   ByVal iAreaType As QDeAreaType)

        ' Sets text, icon and area type directly after base construction; no BeginInit/EndInit
        ' bracket is used here, unlike the shared constructor and QDbAreaAggregated.Init.
        MyBase.New()
        Me.Text.Value = iText
        pIconId = iIconId
        AreaType = iAreaType
    End Sub

#End Region


    ''' <summary>
    ''' Looks only at this area's own Using list and returns the first drilldown whose
    ''' Characteristic is the same object as iCharacteristic (reference identity, not equality);
    ''' returns Nothing when there is no match or the list is empty.
    ''' </summary>
    Public Overridable Function FindDrilldown( _
        ByVal iCharacteristic As QDbCharacteristic _
        ) As QDbDrilldown

        Dim lDrilldownFound As QDbDrilldown = Nothing

        Dim lElement As QDbElement
        Dim lDrilldown As QDbDrilldown
        For Each lElement In [Using]
            If TypeOf lElement Is QDbDrilldown Then
                lDrilldown = CType(lElement, QDbDrilldown)
                ' Is compares references, so a different characteristic object with the same
                ' content does not match.
                If lDrilldown.Characteristic Is iCharacteristic Then
                    lDrilldownFound = lDrilldown
                    Exit For
                End If
            End If
        Next

        Return lDrilldownFound
    End Function

    ''' <summary>
    ''' Reuses a drilldown already in this area, otherwise asks the parent group chain to create
    ''' one, and only the topmost group without a QDbGroup parent constructs a new QDbDrilldown; the
    ''' result is not added to Using here, so callers add it through PasteEntries or UsingAdd.
    ''' </summary>
    Public Overridable Function CreateDrilldown(ByVal iCharacteristic As QDbCharacteristic, _
                                                ByVal iType As QDeAreaType _
                                                ) As QDbDrilldown

        Dim lDrilldown As QDbDrilldown = FindDrilldown(iCharacteristic)
        If lDrilldown Is Nothing Then
            Dim lParentGroup As QDbGroup = Nothing
            ' Parent() is typed as an element, so the type test decides whether creation can be
            ' delegated upwards.
            If TypeOf Parent() Is QDbGroup Then
                lParentGroup = CType(Parent(), QDbGroup)
            End If
            If lParentGroup Is Nothing Then
                lDrilldown = New QDbDrilldown(iCharacteristic, iType)
            Else
                ' Delegation is recursive: each ancestor group first looks in its own Using list
                ' before going further up.
                lDrilldown = lParentGroup.CreateDrilldown(iCharacteristic, iType)
            End If
        Else
            ' An existing drilldown gets a selection line of the requested type instead of a
            ' second drilldown being created.
            lDrilldown.CreateSelectionLine(iType, iCharacteristic)
        End If

        Return lDrilldown
   End Function

    '''<summary>
    ''' An area is always private.
    '''</summary>
    Public Overrides ReadOnly Property IsPrivate() As Boolean
        Get
            ' Fixed regardless of content or parent.
            Return True
        End Get
    End Property

    Public Overrides Function ToDisplayHeader(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult
        ' The base result is kept as the return value; only the view name is cleared afterwards,
        ' so the area header shows no name.
        ToDisplayHeader = MyBase.ToDisplayHeader(cView, iDisplayContext)
        cView.Name = ""
    End Function

    Public Overrides Function ToDisplayDetail(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult
        ToDisplayDetail = MyBase.ToDisplayDetail(cView, iDisplayContext)

        ' Text is bold everywhere except in the property selector context, and the area node is
        ' always shown expanded.
        cView.Bold = Not (iDisplayContext.AreaType = QDeAreaType.PropertySelector)
        cView.Expanded = True
    End Function

    ''' <summary>
    ''' Sets cResult for the commands this area decides itself, forwards an AskArea answer to the
    ''' nearest Filter, Sheet or Query ancestor, and in every case ends by calling the base, which
    ''' can still change cResult.
    ''' </summary>
    Public Overrides Sub CommandAllowed(ByVal iCommand As QDbCommandBase, ByVal iCommandContext As QDbCommandContext, ByRef cResult As QDeCommandAllowed)
        Dim ldbParent As QDbElement

        ' Matching is by exact, case-sensitive command name (Option Compare Binary), so only Paste
        ' is enabled among the listed clipboard and tree commands.
        Select Case iCommand.Name
            Case "WhereUsed"
                ToCommandAllowed(False, cResult)
            Case "Paste"
                ToCommandAllowed(True, cResult)
            Case "RemoveModelObject"
                ToCommandAllowed(False, cResult)
            Case "Cut"
                ToCommandAllowed(False, cResult)
            Case "Copy"
                ToCommandAllowed(False, cResult)
            Case "Collapse"
                ToCommandAllowed(False, cResult)
            Case Else
                ' New condition and new exception are offered only in the matching area type and
                ' only once the InfoProvider is loaded.
                If iCommand.Name = "NewCondition" AndAlso Me.AreaType = QDeAreaType.Condition Then
                    ToCommandAllowed(iCommand.ApplicationData.InfoProvider.IsLoaded, cResult)
                ElseIf iCommand.Name = "NewException" AndAlso Me.AreaType = QDeAreaType.Exception Then
                    ToCommandAllowed(iCommand.ApplicationData.InfoProvider.IsLoaded, cResult)
                Else
                    ' AskArea is cleared to Nil first so that, when no ancestor is found, the
                    ' command stays not allowed rather than still asking.
                    If cResult = QDeCommandAllowed.AskArea Then
                        'QDbArea stands for FilterSpace, QDbGroup stands for FilterState
                        cResult = QDeCommandAllowed.Nil
                        ' Ancestors are tried in fixed order: the enclosing filter, then the
                        ' sheet, then the query; the first one found answers.
                        ldbParent = Parent(QDeElementType.Filter)
                        If ldbParent Is Nothing Then
                            ldbParent = Parent(QDeElementType.Sheet)
                            If ldbParent Is Nothing Then
                                ldbParent = Parent(QDeElementType.Query)
                            End If
                        End If
                        If ldbParent IsNot Nothing Then
                            ' The ancestor writes its answer into the same cResult passed by
                            ' reference.
                            ldbParent.CommandAllowed(iCommand, iCommandContext, cResult)
                        End If
                    End If
                End If
        End Select
        ' Runs after every branch, including the explicit ones above.
        MyBase.CommandAllowed(iCommand, iCommandContext, cResult)
    End Sub

    ''' <summary>
    ''' Allowed and disallowed context menu commands. 
    ''' </summary>
    ''' <param name="iCommandContext">Command context.</param>
    ''' <param name="cPopupMenu">Popup menu code.</param>        
    Public Overrides Sub ContextMenu(ByVal iCommandContext As QDbCommandContext, ByRef cPopupMenu As QDePopupMenu)
        ' Flags are ORed in, keeping the menu bits the caller already set; Condition and Exception
        ' areas each add only their own entry.
        If Me.AreaType = QDeAreaType.Condition Then
            cPopupMenu = cPopupMenu Or QDePopupMenu.NewCondition
        ElseIf Me.AreaType = QDeAreaType.Exception Then
            cPopupMenu = cPopupMenu Or QDePopupMenu.NewException
        End If
        MyBase.ContextMenu(iCommandContext, cPopupMenu)
    End Sub

    ''' <summary>
    ''' Returns a QDbElement description.
    ''' </summary>		
    ''' <param name="iDescriptionType">Type of requested description.</param>        
    ''' <returns>Element type description.</returns>        
    Default Public Overrides ReadOnly Property Description(ByVal iDescriptionType As QDeDescriptionType) As String
        Get
            ' Only the object name is overridden with this area's text-pool entry; all other
            ' description types come from the base.
            Select Case iDescriptionType
                Case QDeDescriptionType.ObjectName
                    Return QDgGlobal.TextPool("ZVL", "Area")
                Case Else
                    Return MyBase.Description(iDescriptionType)
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Defines how "iCopySource" can be pasted into "iView".
    ''' </summary>
    ''' <param name="iView">Target.</param>
    ''' <param name="cPasteInfo">Further paste information.</param>
    ''' <param name="iResultPositions">Result positions.</param>
    ''' <returns>Result positions, what are possible.</returns>        
    Protected Function DoDefaultPasteAllowed(ByVal iView As IQDView, _
                                             ByVal cPasteInfo As QDbPasteInfo, _
                                             ByVal iResultPositions As QDeRelativePositions, _
                                             ByRef eNewTarget As IQDView _
                                             ) As QDeRelativePositions

        ' Starts from the caller's positions and iView; if iView is not a QDbViewNode both are
        ' returned unchanged.
        Dim lResultPositions As QDeRelativePositions = iResultPositions
        eNewTarget = iView
        Dim lTarget As QDbViewNode

        If TypeOf iView Is QDbViewNode Then
            lTarget = CType(iView, QDbViewNode)
            ' For an expanded node that has children and whose model object is not a filter area,
            ' the drop is moved to the last child and restricted to Below, so the new entry lands
            ' after the existing ones.
            If lTarget.Expanded AndAlso _
                lTarget.Nodes.Count > 0 AndAlso _
                Not QDgGlobal.TypeChecks.IsFilterArea(lTarget.ModelObject) Then
                ' An expanded node with children: paste below the last child node
                eNewTarget = CType(lTarget.LastNode, QDbViewNode)
                lResultPositions = QDeRelativePositions.Below 'Below 
            Else
                ' Collapsed, childless or filter-area nodes keep the original target and
                ' positions.
                eNewTarget = lTarget
                lResultPositions = iResultPositions
            End If
        End If

        Return lResultPositions
    End Function

    '''<summary>
    '''Specifies how the copy source may be pasted relative to this object.
    '''</summary>
    '''<param name="cPasteInfo"> essential informationen to confirm to paste logic. </param>
    '''<returns></returns>
    '''<remarks>  
    '''<ul> 
    '''<li> </li> 
    '''<li> </li> 
    '''</ul> 
    '''</remarks>
    '''<example></example>
    Public Overrides Function PasteAllowed(ByVal cPasteInfo As QDbPasteInfo) As QDeRelativePositions
        ' Starts at Nil, so a drop is refused unless a branch below allows it.
        Dim lPositions As QDeRelativePositions

        lPositions = QDeRelativePositions.Nil
        ' Without an available copy source nothing is allowed, and the Condition/Exception checks
        ' further down are skipped too.
        If cPasteInfo.SourceAvailable Then
            Dim lView As IQDView

            Select Case cPasteInfo.SourceAreaType
                ' AreaType here means a source coming from an area of this same type, handled like
                ' a source from the InfoProvider.
                Case QDeAreaType.InfoProvider, AreaType
                    ' Objects that may appear in the query view use the default positioning on
                    ' this area's own view; DoDefaultPasteAllowed writes the chosen target back
                    ' into cPasteInfo.NewTargetView.
                    If cPasteInfo.SourceIsAllowedInQueryView Then
                        lView = FindMyView(AreaType)
                        lPositions = DoDefaultPasteAllowed(lView, cPasteInfo, QDeRelativePositions.OnAndBelow, cPasteInfo.NewTargetView)
                    ElseIf TypeOf cPasteInfo.Source Is QDbAttributeMeta Then
                        Dim lCharacteristic As QDbCharacteristic = CType(cPasteInfo.Source, QDbAttributeMeta).DisplayCharacteristic(cPasteInfo.SourceView)
                        Dim lDrilldown As QDbDrilldown = FindDrilldown(lCharacteristic)
                        If lDrilldown Is Nothing Then
                            ' Drilldown creation allowed?
                            If cPasteInfo.ApplicationData.Query.Sheet.IsCharacteristicAllowed(lCharacteristic) Then
                                lPositions = QDeRelativePositions.OnAndBelow
                            End If
                        Else
                            ' When the existing drilldown accepts the drop, the target view is
                            ' redirected to that drilldown's view so the drop lands on it.
                            lPositions = lDrilldown.PasteAllowed(cPasteInfo)
                            If lPositions <> QDeRelativePositions.Nil Then
                                cPasteInfo.NewTargetView = lDrilldown.FindMyView(AreaType)
                            End If
                        End If
                    End If
                ' From column, row or aggregated areas only drilldowns and structures may be
                ' dropped.
                Case QDeAreaType.Column, _
                    QDeAreaType.Row, _
                    QDeAreaType.Aggregated
                    If cPasteInfo.SourceIsDrilldown OrElse cPasteInfo.SourceIsStructure Then
                        lView = FindMyView(AreaType)
                        lPositions = DoDefaultPasteAllowed(lView, cPasteInfo, QDeRelativePositions.OnAndBelow, cPasteInfo.NewTargetView)
                    End If
                ' From filter areas only drilldowns are accepted, with all positions allowed.
                Case QDeAreaType.FilterState, _
                     QDeAreaType.FilterSpace
                    If cPasteInfo.SourceIsDrilldown Then
                        ' cPasteInfo.NewTargetView gets set in FilterSpace.PasteAllowed
                        lPositions = QDeRelativePositions.All
                    End If
            End Select

            'Paste from Grid
            If cPasteInfo.TargetAreaType = QDeAreaType.Condition Then
                ' A Condition or Exception target overrides whatever the switch above decided: for
                ' example an OnAndBelow result for a non-condition source dropped on a Condition
                ' target becomes Nil.
                If cPasteInfo.SourceIsCondition Then
                    lPositions = QDeRelativePositions.All
                Else
                    lPositions = QDeRelativePositions.Nil
                End If
            ElseIf cPasteInfo.TargetAreaType = QDeAreaType.Exception Then
                If cPasteInfo.SourceIsException Then
                    lPositions = QDeRelativePositions.All
                Else
                    lPositions = QDeRelativePositions.Nil
                End If
            End If
        End If

        Return lPositions
    End Function

    ''' <summary>
    ''' Converts a drop relative to a child element into an absolute index in this area: for a
    ''' caller at index 3, Above pastes at 3 and Below or On pastes at 4.
    ''' </summary>
    Public Function DoAreaPaste(ByVal iCaller As QDbElement, _
                                ByVal iRelativePosition As QDeRelativePositions, _
                                ByVal iPasteInfo As QDbPasteInfo, _
                                ByRef eUndoBuffer As QDbUndoRedoBuffer) As Boolean
        Dim lPosition As Integer
        lPosition = UsingIndexOf(iCaller)
        ' Tests only the Above bit, so any combination that includes Above keeps the caller's
        ' index.
        If (iRelativePosition And QDeRelativePositions.Above) <> QDeRelativePositions.Above Then
            lPosition += 1
        End If

        ' Delegates to the index-based Paste overload, which does the actual work.
        Return Paste(lPosition, iRelativePosition, iPasteInfo, eUndoBuffer)
    End Function

    '''<summary>
    '''Pastes the copy source at the first position of this area.
    '''</summary>
    '''<remarks></remarks>
    '''<param name="iPasteInfo"></param>
    '''<returns>
    ''' <ul>  
    ''' <li> true: object is available </li>
    ''' <li> fase: object has to be recreated from ModelObject </li>
    ''' </ul>
    ''' </returns>
    '''<example></example>
    Public Overrides Function Paste(ByVal iPasteInfo As QDbPasteInfo, _
                                    ByVal iRelativePosition As QDeRelativePositions, _
                                    ByRef eUndoBuffer As QDbUndoRedoBuffer) As Boolean
        ' Pasting onto the area itself always inserts at index 0, the first position.
        Return Paste(0, iRelativePosition, iPasteInfo, eUndoBuffer)
    End Function

    ''' <summary>
    ''' Builds the list of elements to paste according to the source area type, creating, reusing or
    ''' linking drilldowns along the way, then records undo and inserts the list at iPosition plus
    ''' the number of drilldowns already placed directly into filter spaces; returns the
    ''' PasteEntries result, or False when the list stays empty.
    ''' </summary>
    Public Overridable Overloads Function Paste(ByVal iPosition As Integer, _
                                      ByVal iRelativePosition As QDeRelativePositions, _
                                      ByVal iPasteInfo As QDbPasteInfo, _
                                      ByRef eUndoBuffer As QDbUndoRedoBuffer) As Boolean
        ' Collects the elements handed to PasteEntries at the end; Add with True is used
        ' throughout.
        Dim lPasteEntries As New QDcElement(QDgGlobal.DisplayClassAndMethod)
        Dim lOldState As Boolean
        Dim lCommandResult As Boolean
        Dim lEntry As QDbElement = Nothing
        ' Reset to Nil in branches that have already given the drilldown its drop direction, so
        ' PasteEntries receives no target area type for them.
        Dim lTargetAreaType As QDeAreaType = iPasteInfo.TargetAreaType
        Dim lEntryData As QDbElement = Nothing
        ' Counts drilldowns added straight into a filter space by UsingAdd; the final insert index
        ' moves past them, for example iPosition 2 with two such additions gives 4.
        Dim lIndexAdd As Integer = 0
        Dim lDrilldown As QDbDrilldown
        Dim lNewDrilldown As QDbDrilldown
        Dim lCharacteristic As QDbCharacteristic
        Dim lFilter As QDbFilter = Nothing
        Dim lFilterType As QDeAreaType
        Dim lIsInRange As Boolean
        Dim lDBObject As IQDDisplayable

        ' .-------------------------------------------------------------.
        ' | 1. Copy source contains a Characteristic or an Attribute    |
        ' |                                                             |
        ' |    Paste able to Filter, Sheet                              |
        ' '-------------------------------------------------------------'
        If iPasteInfo.SourceAvailable Then
            ' The source area type selects the branch, mirroring the cases in PasteAllowed.
            lFilterType = iPasteInfo.SourceAreaType
            Select Case lFilterType
                Case QDeAreaType.InfoProvider, _
                    AreaType
                    ' Constant True, so each comparison below simply tests whether the
                    ' corresponding source flag is True.
                    lIsInRange = True
                    ' Value types and attributes are resolved to a characteristic: an attribute
                    ' uses its own Characteristic, a value type uses the one it displays in the
                    ' source view.
                    If lIsInRange = iPasteInfo.SourceIsValueType OrElse _
                        lIsInRange = iPasteInfo.SourceIsAttribute Then
                        If TypeOf iPasteInfo.Source Is QDbAttribute Then
                            lCharacteristic = CType(iPasteInfo.Source, QDbAttribute).Characteristic
                        Else
                            lCharacteristic = CType(iPasteInfo.Source, IQDValueType).DisplayCharacteristic(iPasteInfo.SourceView)
                        End If
                        ' Reuses this area's drilldown for the characteristic or obtains one from
                        ' the parent chain.
                        lDrilldown = CreateDrilldown(lCharacteristic, AreaType)
                        ' Like in scenario 9 of the change request
                        lDrilldown(iPasteInfo.TargetAreaType) = True    'Droplet direction
                        ' The drop direction has already been set on the drilldown, so no target
                        ' area type is passed on.
                        lTargetAreaType = QDeAreaType.Nil
                        lPasteEntries.Add(lDrilldown, True)
                        ToUndo(eUndoBuffer, iPasteInfo.TargetContext)
                        ' Undo is recorded before the source is pasted into the drilldown, so that
                        ' paste can be undone.
                        lDrilldown.Paste(0, iPasteInfo, eUndoBuffer)
                    ElseIf lIsInRange = iPasteInfo.SourceIsAllowedInQueryView Then
                        ' copy of a characteristic, a structure or an a area
                        ' in this case we want to create all objects in one
                        ' transaction
                        Dim lCharacteristicsAdded As New QDcCharacteristic(QDgGlobal.DisplayClassAndMethod & "added characteristics")

                        ' Each selected source view is handled in turn; lCharacteristicsAdded
                        ' spans all views, so a characteristic shared by several sources is added
                        ' only once.
                        Dim lSourceView As IQDView
                        For Each lSourceView In iPasteInfo.SourceViews
                            lDBObject = lSourceView.ModelObject
                            com.sap.bi.et.common.appl.Log.Debug.Assert(lDBObject IsNot Nothing, QDgGlobal.DisplayClassAndMethod & "- Missing ModelObject!", "")
                            If TypeOf lDBObject Is QDbCharacteristic Then
                                Dim lNewComp As New QDcCharacteristic(QDgGlobal.DisplayClassAndMethod)
                                Dim lExistComp As New QDcCharacteristic(QDgGlobal.DisplayClassAndMethod)
                                ' lNewComp holds the characteristic and its compounds, while
                                ' lExistComp holds only the compounds; membership in lExistComp
                                ' therefore tells whether the loop item is a compound or the
                                ' characteristic itself.
                                lCharacteristic = CType(lDBObject, QDbCharacteristic)
                                'Add the characteristic and his compounds to lNewComp
                                lNewComp.Add(lCharacteristic, True)
                                lNewComp.AddRange(lCharacteristic.Compounds, True)
                                'Only add the compounds so you can check if the compound already exist in the FilterSpace
                                lExistComp.AddRange(lCharacteristic.Compounds, True)

                                ' The loop variable reuses lCharacteristic, so after the loop it
                                ' refers to the last item of lNewComp.
                                For Each lCharacteristic In lNewComp
                                    'look if the compounds or the
                                    'charakteristic it self is filtered
                                    If lExistComp.Contains(lCharacteristic) Then
                                        ' Compounds become filter-space drilldowns and are put
                                        ' directly into a filter space, never into lPasteEntries.
                                        lDrilldown = CreateDrilldown(lCharacteristic, QDeAreaType.FilterSpace)
                                        If lDrilldown IsNot Nothing Then
                                            lFilter = Nothing
                                            ' Only filter-space and filter-state areas have a
                                            ' parent filter; for other area types the compound
                                            ' drilldown is created but not placed here.
                                            If TypeOf Me Is QDbAreaFilterSpace Then
                                                lFilter = CType(Me, QDbAreaFilterSpace).ParentFilter
                                            ElseIf TypeOf Me Is QDbAreaFilterState Then
                                                lFilter = CType(Me, QDbAreaFilterState).ParentFilter
                                            End If
                                            If lFilter IsNot Nothing Then
                                                ' Filter lPasteElements to FilterSpace
                                                'if Filter in reusable mode, paste to selfspace
                                                If lFilter.Reusable Then
                                                    ' A reusable filter always takes the compound into
                                                    ' its own filter space, once per characteristic.
                                                    If Not lCharacteristicsAdded.Contains(lCharacteristic) Then
                                                        CType(lFilter.FilterSpace, QDbArea).UsingAdd(lDrilldown)
                                                        lCharacteristicsAdded.Add(lCharacteristic, True)
                                                        lIndexAdd += 1
                                                    End If
                                                Else
                                                    ' if subfilter exists, paste to subfilter
                                                    ' not exists only add in filter's selfspace
                                                    If lFilter.SubFilter Is Nothing Then
                                                        If Not lCharacteristicsAdded.Contains(lCharacteristic) Then
                                                            CType(lFilter.FilterSpace, QDbArea).UsingAdd(lDrilldown)
                                                            lCharacteristicsAdded.Add(lCharacteristic, True)
                                                            lIndexAdd += 1
                                                        End If
                                                    ElseIf lFilter.SubFilter.FindDrilldownInArea(lCharacteristic, QDeAreaType.FilterSpace) Is Nothing Then
                                                        ' find the characteristic in subfilter's selfspace, if not found, then paste to subfilter's selfspace
                                                        If Not lCharacteristicsAdded.Contains(lCharacteristic) Then
                                                            CType(lFilter.SubFilter.FilterSpace, QDbArea).UsingAdd(lDrilldown)
                                                            lCharacteristicsAdded.Add(lCharacteristic, True)
                                                            lIndexAdd += 1
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Else
                                        ' The characteristic itself becomes a drilldown in this
                                        ' area and goes into the paste list; DirectDrop is True
                                        ' only when the drop targets a filter state.
                                        lDrilldown = CreateDrilldown(lCharacteristic, AreaType)
                                        lDrilldown.DirectDrop = (iPasteInfo.TargetAreaType = QDeAreaType.FilterState)
                                        If Not lCharacteristicsAdded.Contains(lCharacteristic) Then
                                            lPasteEntries.Add(lDrilldown, True)
                                            lCharacteristicsAdded.Add(lCharacteristic, True)
                                        End If
                                    End If
                                    ' After each item the drilldown is linked for property
                                    ' sharing: with a subfilter this drilldown takes the
                                    ' subfilter's matching drilldown as provider; without one, the
                                    ' enclosing filter's matching drilldown takes this drilldown
                                    ' as provider.
                                    lFilter = Nothing
                                    If TypeOf Me Is QDbAreaFilterSpace Then
                                        lFilter = CType(Me, QDbAreaFilterSpace).ParentFilter
                                    ElseIf TypeOf Me Is QDbAreaFilterState Then
                                        lFilter = CType(Me, QDbAreaFilterState).ParentFilter
                                    End If
                                    If lFilter IsNot Nothing Then
                                        If lFilter.WithSubFilter Then
                                            lNewDrilldown = lFilter.SubFilter.FindDrilldownInArea(lCharacteristic, AreaType)
                                            If lNewDrilldown IsNot Nothing Then
                                                lDrilldown.PropertyProvider = lNewDrilldown
                                            End If
                                        Else
                                            ' The parent filter of the current filter is looked
                                            ' up; when there is none, no link is made.
                                            lFilter = CType(lFilter.Parent(QDeElementType.Filter), QDbFilter)
                                            If lFilter IsNot Nothing Then
                                                lNewDrilldown = lFilter.FindDrilldownInArea(lCharacteristic, AreaType)
                                                If lNewDrilldown IsNot Nothing Then
                                                    lNewDrilldown.PropertyProvider = lDrilldown
                                                End If
                                            End If
                                        End If
                                    End If

                                Next
                            ElseIf TypeOf lDBObject Is QDbDrilldown Then
                                ' Existing drilldowns and structures are pasted as they are, and
                                ' lCommandResult is set so PasteEntries receives True for them.
                                lPasteEntries.Add(CType(lDBObject, QDbDrilldown), True)
                                lCommandResult = True
                            ElseIf TypeOf lDBObject Is QDbStructure Then
                                lPasteEntries.Add(CType(lDBObject, QDbStructure), True)
                                lCommandResult = True
                            End If
                        Next
                    ElseIf lIsInRange = iPasteInfo.SourceIsFilter Then
                        ' filters: return false, because we only want to create the copy of the filter,
                        ' not the underlying scenario, so we call SourceFilter in PasteFilter right away

                        ' structure copy choice : return false, because we only want to create the copy 
                        ' of the structure, not the underlying scenario, so create the structure in PasteStructure
                        If iPasteInfo.SourceViews.Count = 1 Then
                            ' Only a single selected filter is added to the query's filter list;
                            ' lPasteEntries stays empty, so PasteEntries is skipped and False is
                            ' returned.
                            lFilter = Nothing
                            lFilter = CType(iPasteInfo.Source, QDbFilter)
                            iPasteInfo.ApplicationData.Query.Filter.UsingAdd(lFilter)
                        End If
                    ElseIf (lIsInRange = iPasteInfo.SourceIsException) OrElse (lIsInRange = iPasteInfo.SourceIsCondition) Then
                        '.------------------------------------------------------------
                        ' | copy of an area of type ConditionFilter or ExceptionFilter
                        ' All for filter pasting the whole functionality is handled 
                        ' in the area type filter class.
                        ' This implies that this function will never be called for areas
                        ' of type filter.
                        ' For areas of type conditions and exceptions it it basically the 
                        ' same approach
                        ' We have to paste a copy of the source element, if source element 
                        ' is a Condion, copy it with mode CalledFromOtherCopy
                        Dim lSource As IQDView
                        ' Cut moves the original element into this area, while copy inserts a
                        ' FromOtherCopy copy; each entry is added and then placed at iPosition,
                        ' and PasteEntries is not used for these.
                        For Each lSource In iPasteInfo.SourceViews
                            lEntry = CType(lSource.ModelObject, QDbElement)
                            If iPasteInfo.IsCut Then
                                lCommandResult = True
                                lEntryData = lEntry
                            Else
                                lEntryData = lEntry.Copy(QDeMode.FromOtherCopy, Nothing)
                            End If
                            UsingAdd(lEntryData)
                            UsingIndexOf(lEntryData) = iPosition
                        Next
                    End If
                ' Sources from filter areas: a range, a drilldown dropped onto a filter, or a
                ' drilldown dropped onto a sheet.
                Case QDeAreaType.FilterSpace, QDeAreaType.FilterState
                    If iPasteInfo.SourceIsRange Then
                        ' Drilldown has nothing todo with it
                        lDrilldown = CType(CType(iPasteInfo.Source, QDbRange).Selection, QDbDrilldown)
                        ' For a range, the drilldown owning the range's selection is matched by
                        ' characteristic; if a different drilldown results, it takes the source
                        ' drilldown as property provider.
                        lNewDrilldown = CreateDrilldown(lDrilldown.Characteristic, AreaType)
                        If lDrilldown IsNot lNewDrilldown Then
                            lNewDrilldown.PropertyProvider = lDrilldown
                        End If
                        ' Marks the drop direction on the drilldown before its own paste runs,
                        ' mirroring the value-type branch.
                        lNewDrilldown(iPasteInfo.TargetAreaType) = True    'Droplet direction
                        lTargetAreaType = QDeAreaType.Nil
                        lPasteEntries.Add(lNewDrilldown, True)
                        ToUndo(eUndoBuffer, iPasteInfo.TargetContext)
                        lNewDrilldown.Paste(0, iPasteInfo, eUndoBuffer)
                    ElseIf iPasteInfo.SourceIsDrilldown AndAlso iPasteInfo.TargetAreaIsFilter Then
                        ' For each dropped drilldown, a matching one is obtained here and the
                        ' ranges of the first source selection line are cloned into a target-type
                        ' selection line.
                        ToUndo(eUndoBuffer, iPasteInfo.TargetContext)
                        Dim lOldDrilldown As QDbDrilldown
                        Dim lSource As IQDView
                        For Each lSource In iPasteInfo.SourceViews
                            lOldDrilldown = CType(lSource.ModelObject, QDbDrilldown)

                            lNewDrilldown = CreateDrilldown(lOldDrilldown.Characteristic, AreaType)
                            If lOldDrilldown IsNot lNewDrilldown Then
                                lNewDrilldown.PropertyProvider = lOldDrilldown
                            End If
                            ' Filter result is NOT allowed, therefore paste inside filter!
                            lPasteEntries.Add(lNewDrilldown, True)

                            ' The source and target area types are mapped to filter types,
                            ' choosing which selection line is read and which one is written.
                            Dim lType As QDeFilterType = lNewDrilldown.ToType(iPasteInfo.SourceAreaType)
                            Dim lSelection As QDeFilterType = lNewDrilldown.ToType(iPasteInfo.TargetAreaType)

                            Dim lNewRanges As QDcRange
                            Dim lRanges As QDcRange
                            Dim lRange As QDbRange

                            'Clone lDrilldown to paste in area
                            Dim lSelectionLine As QDcSelectionLine = Nothing
                            ' Nothing is copied when the source has no selection line of that type
                            ' or the line is empty.
                            lSelectionLine = lOldDrilldown.SelectionLines(lType)
                            If lSelectionLine IsNot Nothing AndAlso lSelectionLine.Count > 0 Then

                                lRanges = lOldDrilldown.SelectionLines(lType)(0).Ranges
                                lNewRanges = lNewDrilldown.CreateSelectionLine(lSelection, lNewDrilldown.Characteristic).Ranges
                                For Each lRange In lRanges
                                    ' Ranges whose key already exists in the target are skipped;
                                    ' for example, with source keys A and B and target key B, only
                                    ' A is cloned and added.
                                    If Not CType(lNewRanges, QDcCollectionBase).Contains(lRange.Key) Then
                                        lNewRanges.Add(CType(lRange.Clone, QDbRange))
                                    End If
                                Next
                            End If
                        Next
                    ElseIf iPasteInfo.SourceIsDrilldown AndAlso iPasteInfo.TargetAreaIsSheet Then
                        ' convert the filter element(drilldown) to  state(drilldown)
                        Dim lSource As IQDView
                        ' Moving filter drilldowns to a sheet creates or reuses a drilldown for
                        ' each characteristic; DirectDrop is set only for filter-state targets.
                        For Each lSource In iPasteInfo.SourceViews
                            lDBObject = lSource.ModelObject
                            com.sap.bi.et.common.appl.Log.Debug.Assert(lDBObject IsNot Nothing, QDgGlobal.DisplayClassAndMethod & "- Missing ModelObject!", "")
                            If TypeOf lDBObject Is QDbDrilldown Then
                                lDrilldown = CType(lDBObject, QDbDrilldown)
                                lCharacteristic = lDrilldown.Characteristic
                                lDrilldown = CreateDrilldown(lCharacteristic, AreaType)
                                lDrilldown.DirectDrop = (iPasteInfo.TargetAreaType = QDeAreaType.FilterState)
                                lPasteEntries.Add(lDrilldown, True)
                            End If
                        Next
                    End If
                Case QDeAreaType.Aggregated, _
                     QDeAreaType.Column, _
                     QDeAreaType.Row
                    ' Drilldowns and structures coming from column, row or aggregated areas are
                    ' pasted as they are.
                    If iPasteInfo.SourceIsDrilldown OrElse iPasteInfo.SourceIsStructure Then
                        Dim lSource As IQDView
                        For Each lSource In iPasteInfo.SourceViews
                            lEntry = CType(lSource.ModelObject, QDbElement)
                            com.sap.bi.et.common.appl.Log.Debug.Assert(lEntry IsNot Nothing, QDgGlobal.DisplayClassAndMethod & "- Missing ModelObject!", "")
                            If TypeOf lEntry Is QDbDrilldown Then
                                ' This inner branch runs only when this area is itself a filter
                                ' area: a matching drilldown is then created, added and given the
                                ' source as its paste content.
                                If AreaType = QDeAreaType.FilterState OrElse _
                                    AreaType = QDeAreaType.FilterSpace Then
                                    lDrilldown = CType(lEntry, QDbDrilldown)
                                    lNewDrilldown = CreateDrilldown(lDrilldown.Characteristic, AreaType)
                                    lTargetAreaType = QDeAreaType.Nil
                                    lPasteEntries.Add(lNewDrilldown, True)
                                    ToUndo(eUndoBuffer, iPasteInfo.TargetContext)
                                    lNewDrilldown.Paste(0, iPasteInfo, eUndoBuffer)
                                End If
                            End If
                            ' The source element is added in every case, including after a new
                            ' drilldown was added for it.
                            lPasteEntries.Add(lEntry, True)
                        Next
                    End If
            End Select
        End If

        ' Undo is recorded only when there is something to insert; with an empty list the method
        ' returns False.
        If lPasteEntries.Count > 0 Then
            ToUndo(eUndoBuffer, iPasteInfo.TargetContext)
            ' The insert index is shifted by lIndexAdd so the list lands after the drilldowns
            ' already placed directly into filter spaces.
            lOldState = PasteEntries(iPasteInfo, _
                                     lPasteEntries, _
                                     iPosition + lIndexAdd, _
                                     iRelativePosition, _
                                     lCommandResult, _
                                     lTargetAreaType)
        End If
        Return lOldState
    End Function

    ''' <summary>
    ''' After the base adds the element, a UsingOnly redisplay is raised so views refresh the area's
    ''' children.
    ''' </summary>
    Public Overrides Sub UsingAdd(ByVal iElement As QDbElement)
        MyBase.UsingAdd(iElement)
        OnRedisplayNecessary(QDaChangeDetailEventArgs.UsingOnly)
    End Sub

    ''' <summary>
    ''' Mirrors UsingAdd: a UsingOnly redisplay follows every removal.
    ''' </summary>
    Public Overrides Sub UsingRemove(ByVal iElement As QDbElement)
        MyBase.UsingRemove(iElement)
        OnRedisplayNecessary(QDaChangeDetailEventArgs.UsingOnly)
    End Sub

#Region "Properties and AccessMethods"

    ''' <summary>
    ''' An area is its own parent area, whatever type is requested.
    ''' </summary>
    Public Overrides Function ParentArea(Optional ByVal iAreaType As QDeAreaType = QDeAreaType.Nil) As QDbArea
        Return Me
    End Function

#End Region

End Class

'''<summary>
'''   Represents a query area of type 'Aggregated', means the drilldown(s) is(are)
'''   shown in columns | rows . 
'''</summary>
'''<example>Dim lArea As newQDbAreaAggregated(iUid, iParentSheet)</example>
'''<remarks>  
'''</remarks>
Friend Class QDbAreaAggregated
    Inherits QDbArea

    ''' <summary>
    ''' Set only in Init and exposed read-only through ParentSheet.
    ''' </summary>
    Private mParentSheet As QDbSheet

#Region "Construction / Initialisation"

    '''<summary>
    '''   Initialisation 
    '''</summary>
    '''<remarks>  
    '''</remarks>
    '''<param name="iParentSheet">Parent sheet</param>
    Private Sub Init(ByVal iParentSheet As QDbSheet)
        ' All settings are made between BeginInit and EndInit, so type, icon, localized text and
        ' sheet are applied as one initialisation.
        BeginInit()

        AreaType = QDeAreaType.Aggregated
        pIconId = QDgConstants.IconId.Aggregated

        Text.Value = QDgGlobal.TextPool("055", "Aggregated")

        mParentSheet = iParentSheet

        EndInit()
    End Sub

    '''<summary>
    '''   constructor 
    '''</summary>
    '''<remarks>  
    '''</remarks>
    '''<param name="iParentSheet">Parent sheet</param>
    '''<example>Dim lArea As New QDbAreaAggregated(iParentSheet)</example>
    Public Sub New(ByVal iParentSheet As QDbSheet)
        ' Both constructors run the same Init, so the fixed area type Aggregated does not depend
        ' on which one is used.
        MyBase.New()
        Init(iParentSheet)
    End Sub

    '''<summary>
    '''   constructor 
    '''</summary>
    '''<remarks>  
    '''</remarks>
    '''<param name="iUid">uniqueID</param>
    '''<param name="iParentSheet">Parent sheet</param>
    '''<example>Dim lArea As newQDbAreaAggregated(iUid, iParentSheet)</example>
    Public Sub New(ByVal iUid As String, ByVal iParentSheet As QDbSheet)
        MyBase.New(iUid)
        Init(iParentSheet)
    End Sub

#End Region

#Region "Properties and AccessMethods"


    ''' <summary>
    ''' Returns the sheet given at construction.
    ''' </summary>
    Public ReadOnly Property ParentSheet() As QDbSheet
        Get
            ParentSheet = mParentSheet
        End Get
    End Property

#End Region

#Region "Business Methods"

    ''' <summary>
    ''' Rejects structures and key-figure drilldowns or ranges, checks plain characteristics against
    ''' the sheet, and lets the base QDbArea.PasteAllowed decide whatever is still accepted.
    ''' </summary>
    Public Overrides Function PasteAllowed(ByVal cPasteInfo As QDbPasteInfo) As QDeRelativePositions
        Dim lPositions As QDeRelativePositions

        lPositions = QDeRelativePositions.Nil

        'handle default case 
        Dim lDefault As Boolean = True

        ' Without an available source the result stays Nil and the base check is not called.
        If cPasteInfo.SourceAvailable Then

            'structures cannot be dropped onto a sheet
            If cPasteInfo.SourceIsStructure _
                OrElse (cPasteInfo.SourceIsDrilldown AndAlso TypeOf CType(cPasteInfo.Source, QDbDrilldown).Characteristic Is QDmKeyfigure) _
                OrElse (cPasteInfo.SourceIsRange AndAlso TypeOf CType(cPasteInfo.Source, QDbRange).Characteristic Is QDmKeyfigure) Then

                ' A structure, or a drilldown or range whose characteristic is a key figure, is
                ' refused unless a later check sets lDefault back to True.
                lDefault = False
            End If

            'check if drilldown can be created
            If cPasteInfo.SourceIsCharacteristic Then
                Dim lCharacteristic As QDbCharacteristic = CType(cPasteInfo.Source, QDbCharacteristic)
                ' For a characteristic source, the sheet's check replaces lDefault outright.
                lDefault = cPasteInfo.ApplicationData.Query.Sheet.IsCharacteristicAllowed(lCharacteristic)

                ' A characteristic the sheet refuses but which already has a drilldown here yields
                ' SameObject, with the target view redirected to that drilldown.
                If lDefault = False Then
                    Dim lDrilldown As QDbDrilldown = FindDrilldown(lCharacteristic)
                    If lDrilldown IsNot Nothing Then
                        cPasteInfo.NewTargetView = lDrilldown.FindMyView(cPasteInfo.TargetAreaType)
                        lPositions = QDeRelativePositions.SameObject
                    End If
                End If

            ElseIf cPasteInfo.SourceIsAttribute Then
                ' Attributes always go on to the base check.
                lDefault = True
            End If

            ' Only accepted sources reach the base; otherwise the result is Nil, or SameObject
            ' from the branch above.
            If lDefault Then
                lPositions = MyBase.PasteAllowed(cPasteInfo)
            End If
        End If

        Return lPositions
    End Function

    ''' <summary>
    ''' Adds an element to the area.
    ''' </summary>		
    ''' <param name="iElement"> </param>
    Public Overrides Sub UsingAdd(ByVal iElement As QDbElement)
        ' Adds nothing of its own; the base QDbArea.UsingAdd still raises the UsingOnly redisplay.
        MyBase.UsingAdd(iElement)
    End Sub

#End Region

End Class
