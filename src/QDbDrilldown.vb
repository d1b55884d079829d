' Models a drilldown characteristic in a query design. It binds a characteristic to selection
' lines in the filter space and the filter state, and it holds the presentation settings
' (hierarchy, sorting, result display, value presentation and more) as property objects owned by
' the element. FromTable reads an element-property row into those objects, and ToTable writes the
' same fields back under the same capability checks, so the optional fields stay in step across a
' round trip. An optional PropertyProvider drilldown supplies property parents, takes part in
' delete preparation and delete checks, and forwards its redisplay and disposing events to this
' one. Display, paste, delete and remove branch on the area type (filter space, filter state, row,
' column, sheet, flat) and mostly act on the first selection line of the matching side. The Check*
' functions compare filter-state hierarchy ranges with the presentation hierarchy.
Imports Selection_Interfaces
Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.Communication.RZX0
Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.common.services

Friend Class QDbDrilldown
    Inherits QDbSelection

#Region "Constructors"

    ''' <summary>
    ''' A single shared instance is built in the shared constructor. EmptyInstance hands out this
    ''' same object to every caller, so anything that modifies it changes what all of those callers
    ''' see.
    ''' </summary>
    Private Shared Empty As QDbDrilldown

    ''' <summary>
    ''' Runs once for the class. The empty instance is built through the parameterless constructor,
    ''' so Init has already run before its Text is set from the text pool entry.
    ''' </summary>
    Shared Sub New()
        Empty = New QDbDrilldown
        Empty.Text.Value = QDgGlobal.TextPool("ZZW", "<New drilldown characteristic>")
    End Sub

    ''' <summary>
    ''' Every instance constructor calls this right after the base constructor. Element subtype,
    ''' icon id and variable parsing of the text are therefore set the same way whichever
    ''' constructor is used.
    ''' </summary>
    Private Sub Init()
        pElementSubType = QDeElementType.Drilldown
        pIconId = QDgConstants.IconId.Drilldown
        Me(QDeAreaType.Nil) = True
        pParseTextForVariables = True
    End Sub
    Public Overrides Function EmptyInstance() As QDbElement
        Return QDbDrilldown.Empty
    End Function
    Public Sub New()
        MyBase.New()
        Init()
    End Sub
    Public Sub New(ByVal iUid As String)
        MyBase.New(iUid)
        Init()
    End Sub
    ''' <summary>
    ''' Creates a drilldown already bound to iCharacteristic. ToType(iType) selects which of the
    ''' base's selection-line collections receives the line, and exactly one new line for the
    ''' characteristic is added to it.
    ''' </summary>
    Public Sub New(ByVal iCharacteristic As QDbCharacteristic, ByVal iType As QDeAreaType)
        MyBase.New()
        Init()
        Dim lSelectionLines As QDcSelectionLine = SelectionLines(ToType(iType))
        Dim lInt As New QDbSelectionLine(lSelectionLines, iCharacteristic)
        lSelectionLines.Add(lInt)
    End Sub

    ''' <summary>
    ''' Looks up iUid in the global element registry. An existing drilldown is returned as is, an
    ''' unknown uid gets a new drilldown, and a uid held by an element of another type raises
    ''' QDxElementException with that uid attached. Select Case True takes the first true case, so
    ''' the empty middle case just keeps the found element for the final cast.
    ''' </summary>
    Friend Shared Function Create(ByVal iUid As String) As QDbDrilldown
        Dim lElement As QDbElement = QDgGlobal.Elements.Item(iUid)
        Select Case True
            Case lElement Is Nothing
                lElement = New QDbDrilldown(iUid)
            Case TypeOf lElement Is QDbDrilldown
            Case Else
                Throw New QDxElementException(String.Format("Element {0} ({1}) is of type {2}, requested type is {3}.", _
                                                              lElement.Text.Value, _
                                                              lElement.Uid, _
                                                              lElement.GetType.Name, _
                                                              "QDbDrilldown")) With {.Uid = lElement.Uid}
        End Select

        Return CType(lElement, QDbDrilldown)
    End Function

#End Region


#Region "File: Properties & Methods"

    ''' <summary>
    ''' Every presentation setting lives in a property object created with this element as owner.
    ''' FromTable fills these objects from the element-property row through AbapValue, and ToTable
    ''' writes the same fields back.
    ''' </summary>
    Private mDisplayResult As New QDpDisplayResult(Me)
    Private mValuePresentation As QDpValuePresentation = New QDpValuePresentation(Me)
    ''' <summary>
    ''' Built on mValuePresentation. FromTable loads the single IOBJPRSNT field into both objects,
    ''' and ToTable recombines them into that one field through
    ''' mValuePresentation.ToAbap(mValuePresentationText).
    ''' </summary>
    Private mValuePresentationText As QDpValuePresentationText = _
        New QDpValuePresentationText(Me, mValuePresentation)
    Private mHierarchyText As New QDpString(Me, NameOf(HierarchyText))
    Private mHierarchyActive As New QDpHierarchyActive(Me, NameOf(HierarchyActive))
    Private mHierarchyExpandLevel As New QDpHierarchyExpandLevel(Me)
    Private mHierarchySuppressParentsWithOneChild As _
        New QDpHierarchySuppressParentsWithOneChild(Me)
    Private mHierarchyChildPosition As New QDpHierarchyChildPosition(Me)
    Private mHierarchySuppressPostableNodes As New QDpHierarchySuppressPostableNodes(Me)
    Private mHierarchySortDirection As New QDpHierarchySortDirection(Me)
    Private mHierarchySortType As New QDpHierarchySortType(Me)
    Private mSortObject As New QDpSortObject(Me)
    ''' <summary>
    ''' Sort direction and sort type are constructed on mSortObject. FromTable, ToTable and
    ''' ResolveProperties read and write them together with it.
    ''' </summary>
    Private mSortDirection As New QDpSortDirection(Me, mSortObject)
    Private mSortType As New QDpSortType(Me, mSortObject)
    Private mIsEmpty As New QDpIsEmpty(Me)
    Private mF4QueryDesign As New QDpMemberAccessMode(Me, NameOf(F4QueryDesign))
    Private mF4QueryExec As New QDpMemberAccessMode(Me, NameOf(F4QueryExec))
    Private mRestrictOnlyOneValue As _
        New QDpBoolean(Me, NameOf(RestrictOnlyOneValue))
    Private mHierarchyDisaggregation As _
        New QDpHierarchyDisaggregation(Me)
    Private mIniViewPrio As _
        New QDpIniViewPrio(Me)
    Private mVisualizationLevel As New QDpVisualizationLevel(Me)
    Private mCumulated As New QDpCumulated(Me)
    ''' <summary>
    ''' The hierarchy used to present the characteristic. WithHierarchy, HierarchyText, IconId,
    ''' FromTable and ToTable dereference it directly, so it must be assigned before any of them
    ''' runs.
    ''' </summary>
    Private mPresentationHierarchy As QDsHierarchy
    ''' <summary>
    ''' Optional drilldown whose events this one listens to. When it is set, PropertyParent returns
    ''' it for every property, and the delete routines inspect its selection lines.
    ''' </summary>
    Private mPropertyProvider As QDbDrilldown
    Private mDirectDrop As Boolean

    ''' <summary>
    ''' Copies the characteristic's name into the base Name on each read, so the name follows the
    ''' current characteristic. Without a characteristic, the stored base name is returned
    ''' untouched.
    ''' </summary>
    Public ReadOnly Overrides Property Name As QDpName
        Get
            If Characteristic IsNot Nothing Then
                MyBase.Name.Value = Characteristic.Name.Value
            End If
            Return MyBase.Name
        End Get
    End Property

    Property PresentationHierarchy As QDsHierarchy
        Get
            Return mPresentationHierarchy
        End Get
        Set
            mPresentationHierarchy = Value
        End Set
    End Property
    ''' <summary>
    ''' True when the presentation hierarchy is a real hierarchy. The Check* functions pair it with
    ''' HierarchyActive to decide whether hierarchy ranges in the filter state are acceptable.
    ''' </summary>
    ReadOnly Property WithHierarchy As Boolean
        Get
            Return mPresentationHierarchy.IsHierarchy
        End Get
    End Property
    ''' <summary>
    ''' Overwrites the cached string property with the hierarchy's current text on each read and
    ''' returns the same object, so callers always hold one instance with fresh text.
    ''' </summary>
    ReadOnly Property HierarchyText As QDpString
        Get
            mHierarchyText.Value = mPresentationHierarchy.Text(True)
            Return mHierarchyText
        End Get
    End Property
    ReadOnly Property HierarchyActive As QDpHierarchyActive
        Get
            Return mHierarchyActive
        End Get
    End Property
    ReadOnly Property HierarchyExpandLevel As QDpHierarchyExpandLevel
        Get
            Return mHierarchyExpandLevel
        End Get
    End Property
    ReadOnly Property HierarchySuppressParentsWithOneChild _
                                                As QDpHierarchySuppressParentsWithOneChild
        Get
            Return mHierarchySuppressParentsWithOneChild
        End Get
    End Property
    ReadOnly Property HierarchyChildPosition As QDpHierarchyChildPosition
        Get
            Return mHierarchyChildPosition
        End Get
    End Property
    ReadOnly Property HierarchyChildPositionDefault As String
        Get
            Return "2"
        End Get
    End Property
    ReadOnly Property HierarchySuppressPostableNodes _
                                                As QDpHierarchySuppressPostableNodes
        Get
            Return mHierarchySuppressPostableNodes
        End Get
    End Property
    ''' <summary>
    ''' This value is not stored on the drilldown. It comes from the hierarchy metadata for the
    ''' current characteristic, the same metadata PropertyParent uses as parent for several
    ''' hierarchy settings.
    ''' </summary>
    ReadOnly Property HierarchySuppressPostableNodesChangeable As Boolean
        Get
            Return PresentationHierarchy.GetHierachyMeta( _
                                              Characteristic, True).HierarchySuppressPostableNodesChangeable
        End Get
    End Property
    ReadOnly Property HierarchySortDirection As QDpHierarchySortDirection
        Get
            Return mHierarchySortDirection
        End Get
    End Property
    ReadOnly Property HierarchySortDirectionDefault As String
        Get
            Return "A"
        End Get
    End Property
    ReadOnly Property HierarchySortType As QDpHierarchySortType
        Get
            Return mHierarchySortType
        End Get
    End Property
    ReadOnly Property HierarchySortTypeDefault As String
        Get
            Return "H"
        End Get
    End Property
    ''' <summary>
    ''' Resolved from the selection lines. It is Nothing when the element is neither a space nor a
    ''' state selection; otherwise it is the characteristic of the only space line, or else that of
    ''' the only state line. With any other line counts it returns the meta info object that
    ''' QDbInfoObject.Create gives for the fixed name. When both sides hold one line, the space side
    ''' wins.
    ''' </summary>
    Overridable Property Characteristic As QDbCharacteristic
        Get
            If Not IsSelectionSpace And Not IsSelectionState Then
                Return Nothing
            ElseIf SelectionLinesSpace.Count = 1 Then
                Return SelectionLinesSpace(0).Characteristic
            ElseIf SelectionLinesState.Count = 1 Then
                Return SelectionLinesState(0).Characteristic
            Else
                Return QDbInfoObject.Create("1ERROR_IOBJ", QDeInfoObjectType.Meta)
            End If
        End Get
        Set(ByVal value As QDbCharacteristic)
            ' Assigning the current characteristic does nothing. A different one discards all
            ' space and state lines, together with their ranges, and creates a single new space
            ' line for it.
            If Characteristic IsNot value Then
                SelectionLinesSpace.Clear()
                SelectionLinesState.Clear()
                CreateSelectionLine(QDeFilterType.Space, value)
            End If
        End Set
    End Property
    ReadOnly Property SortDirection As QDpSortDirection
        Get
            Return mSortDirection
        End Get
    End Property
    ReadOnly Property SortType As QDpSortType
        Get
            Return mSortType
        End Get
    End Property
    ReadOnly Property SortObject As QDpSortObject
        Get
            Return mSortObject
        End Get
    End Property
    Overridable Property ValuePresentation As QDpValuePresentation
        Get
            Return mValuePresentation
        End Get
        Set(ByVal value As QDpValuePresentation)
            mValuePresentation = value
        End Set
    End Property
    Overridable Property ValuePresentationText As QDpValuePresentationText
        Get
            Return mValuePresentationText
        End Get
        Set(ByVal value As QDpValuePresentationText)
            mValuePresentationText = value
        End Set
    End Property
    ReadOnly Property VisualizationLevel As QDpVisualizationLevel
        Get
            Return mVisualizationLevel
        End Get
    End Property
    ''' <summary>
    ''' FromTable assigns this value to VisualizationLevel when the stored HIERROWSLEVEL is "00".
    ''' </summary>
    ReadOnly Property VisualizationLevelDefault As String
        Get
            Return "02"
        End Get
    End Property
    Property DisplayResult As QDpDisplayResult
        Get
            Return mDisplayResult
        End Get
        Set(ByVal value As QDpDisplayResult)
            mDisplayResult = value
        End Set
    End Property
    ReadOnly Property DisplayResultDefault As String
        Get
            Return "Z"
        End Get
    End Property
    Property PropertyProvider As QDbDrilldown
        Get
            Return mPropertyProvider
        End Get
        Set(ByVal value As QDbDrilldown)
            ' Reassigning the same provider is skipped, so the handlers are never attached twice.
            ' Otherwise the handlers are detached from the old provider before they are attached
            ' to the new one. IsDisposingHandler relies on this setter to unhook a provider that
            ' is going away.
            If mPropertyProvider IsNot value Then
                If mPropertyProvider IsNot Nothing Then
                    RemoveHandler mPropertyProvider.RedisplayNecessary, AddressOf RedisplayNecessaryHandler
                    RemoveHandler mPropertyProvider.IsDisposing, AddressOf IsDisposingHandler
                End If
                mPropertyProvider = value
                If mPropertyProvider IsNot Nothing Then
                    AddHandler mPropertyProvider.RedisplayNecessary, AddressOf RedisplayNecessaryHandler
                    AddHandler mPropertyProvider.IsDisposing, AddressOf IsDisposingHandler
                End If
            End If
        End Set
    End Property
    Property DirectDrop As Boolean
        Get
            Return mDirectDrop
        End Get
        Set(ByVal value As Boolean)
            mDirectDrop = value
        End Set
    End Property
    Property IsEmpty As QDpIsEmpty
        Get
            Return mIsEmpty
        End Get
        Set(ByVal value As QDpIsEmpty)
            mIsEmpty = value
        End Set
    End Property
    ReadOnly Property IsEmptyDefault As String
        Get
            Return "0"
        End Get
    End Property
    ReadOnly Property F4QueryDesign As QDpMemberAccessMode
        Get
            Return mF4QueryDesign
        End Get
    End Property
    ReadOnly Property F4QueryExec As QDpMemberAccessMode
        Get
            Return mF4QueryExec
        End Get
    End Property
    ReadOnly Property RestrictOnlyOneValue As QDpBoolean
        Get
            Return mRestrictOnlyOneValue
        End Get
    End Property
    ReadOnly Property RestrictOnlyOneValueDefault As Boolean
        Get
            Return False
        End Get
    End Property
    ReadOnly Property HierarchyDisaggregation As QDpHierarchyDisaggregation
        Get
            Return mHierarchyDisaggregation
        End Get
    End Property
    ReadOnly Property IniViewPrio As QDpIniViewPrio
        Get
            Return mIniViewPrio
        End Get
    End Property
    ReadOnly Property IniViewPrioDefault As String
        Get
            Return "1"
        End Get
    End Property
    Property Cumulated As QDpCumulated
        Get
            Return mCumulated
        End Get
        Set(ByVal value As QDpCumulated)
            mCumulated = value
        End Set
    End Property
    ReadOnly Property CumulatedDefault As String
        Get
            Return "0"
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Loads the element for a layout type, then moves a dynamic variable filter from the filter
    ''' space into the filter state. Example: in a sheet area, a single space line holding one range
    ''' "Include, Equal, variable with DynamicChange" ends up as a new state line holding that same
    ''' range, an empty space side, and pFilterType set to State.
    ''' </summary>
    Protected Friend Overrides Sub FromTable(ByVal iLaytp As String, ByVal iElements As QDcElement)

        ' Read before the base load, so the test below uses the filter type the element had when
        ' FromTable was entered.
        Dim lFilterType As QDeFilterType = pFilterType
        MyBase.FromTable(iLaytp, iElements)
        If lFilterType = QDeFilterType.Space AndAlso _
           QDgGlobal.AreaChecks.AreaIsSheet(AreaType) AndAlso _
           SelectionLinesSpace.Count = 1 Then
            Dim lSelectionLine As QDbSelectionLine = SelectionLinesSpace(0)
            Dim lRanges As QDcRange = lSelectionLine.Ranges
            If lRanges.Count = 1 Then
                Dim lRange As QDbRange = lRanges(0)
                If lRange.LowIsVariable AndAlso _
                   lRange.Operator = QDeOpt.Equal AndAlso _
                   lRange.Sign = QDeSign.Include AndAlso _
                   DirectCast(lRange.Low, QDbVariable).DynamicChange Then
                    ' The state line is created before the space lines are cleared because
                    ' Characteristic is resolved from the lines. Clearing first would leave no
                    ' space line and no state line, and the getter would return the fixed-name
                    ' info object instead.
                    Dim lNewSelectionLine As QDbSelectionLine = _
                        CreateSelectionLine(QDeFilterType.State, Characteristic)
                    ' The range object itself moves, not a copy: it is removed from the old line's
                    ' ranges and added to the new line.
                    lRanges.Remove(lRange)
                    lNewSelectionLine.Ranges.Add(lRange)
                    SelectionLinesSpace.Clear()
                    pFilterType = QDeFilterType.State
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Loads every drilldown setting from one element-property row after the base fields. ToTable
    ''' writes the same fields back under the same capability checks, so optional fields load and
    ''' save symmetrically.
    ''' </summary>
    Protected Overrides Sub FromTable(ByVal isEltProp As RSZ_X_ELTPROP, ByVal iElements As QDcElement)

        MyBase.FromTable(isEltProp, iElements)

        mDisplayResult.AbapValue = isEltProp.NOSUMS

        mValuePresentation.AbapValue = isEltProp.IOBJPRSNT
        mValuePresentationText.AbapValue = isEltProp.IOBJPRSNT

        ' The trimmed long hierarchy text. It stays empty when HIETXTLG is Nothing, and in that
        ' case the metadata text is used further down.
        Dim lSheetText As String = ""
        If Not (isEltProp.HIETXTLG Is Nothing) Then
            lSheetText = isEltProp.HIETXTLG.Trim()
        End If
        ' First reading of the hierarchy name, governed by the stored HIENMFLAG.
        mPresentationHierarchy.Name = _
                        QDgGlobal.CreateValue(isEltProp.HIENMFLAG, _
                                    isEltProp.HIENM, _
                                    lSheetText, _
                                    iElements)
        ' Fallbacks for a non-empty HIENM that the flagged read could not resolve. A name of
        ' exactly 25 characters is first read as a variable, and if that yields Nothing the name
        ' is read as a plain value. Both fallbacks pass the untrimmed HIETXTLG as text.
        If isEltProp.HIENM <> "" AndAlso mPresentationHierarchy.Name Is Nothing Then
            If isEltProp.HIENM.Length = 25 Then
                mPresentationHierarchy.Name = _
                    QDgGlobal.CreateValue(ToAbap(QDeLowHighFlag.Variable), _
                                isEltProp.HIENM, _
                                isEltProp.HIETXTLG, _
                                iElements)
            End If
            If mPresentationHierarchy.Name Is Nothing Then
                mPresentationHierarchy.Name = _
                    QDgGlobal.CreateValue(ToAbap(QDeLowHighFlag.Value), _
                                isEltProp.HIENM, _
                                isEltProp.HIETXTLG, _
                                iElements)
            End If
        End If

        ' Version, date and temporary join type are read only when a hierarchy name exists. This
        ' mirrors ToTable, which writes them only for a non-empty HIENM.
        If mPresentationHierarchy.Name IsNot Nothing Then
            mPresentationHierarchy.Version = _
                                        QDgGlobal.CreateValue(isEltProp.VERSIONFLAG, _
                                                    isEltProp.VERSION, _
                                                    QDmMetaBase.MetaHierarchyVersion)

            mPresentationHierarchy.DateTo = _
                                QDgGlobal.CreateValue(isEltProp.DATETOFLAG, _
                                            isEltProp.DATETO, _
                                            QDmMetaBase.MetaDate)

            mPresentationHierarchy.TempHierJoinType = isEltProp.THJT
        End If
        '*** Uebergang Hierarchiename in Filterattribute ***
        If lSheetText = "" Then
            ' With no stored text, the metadata text of the hierarchy for this characteristic is
            ' used. The name is then built again through the flagged read, so that it carries this
            ' text.
            lSheetText = mPresentationHierarchy.GetHierachyMeta(Characteristic, True).Text
            If lSheetText <> "" Then
                mPresentationHierarchy.Name = _
                        QDgGlobal.CreateValue(isEltProp.HIENMFLAG, _
                                    isEltProp.HIENM, _
                                    lSheetText, _
                                    iElements)
            End If
        End If

        ' A sort object other than the characteristic's own name is treated as an attribute name.
        ' An attribute meta for the characteristic and the sort object is created, and it is added
        ' to the characteristic unless Contains already finds it there. Characteristic is
        ' dereferenced here, so it must not be Nothing.
        mSortObject.AbapValue = isEltProp.S_OBJ
        If mSortObject.AbapValue <> "" _
           AndAlso mSortObject.AbapValue <> Characteristic.Name.Value Then
            'Convert the S_OBJ of bex3(T_QUERY language) to characteristic Attribute
            Dim lAttribute As QDbAttributeMeta = QDbAttributeMeta.Create(Characteristic.Name.Value, _
                                                                         mSortObject.AbapValue, _
                                                                         "")
            If Not Characteristic.Attributes.Contains(lAttribute) Then
                Characteristic.AttributeAdd(lAttribute)
            End If
        End If

        ' The remaining fields are one-to-one loads, and each has a matching write in ToTable.
        mSortDirection.AbapValue = isEltProp.S_DIR
        mSortType.AbapValue = isEltProp.S_TYP
        mHierarchyActive.AbapValue = isEltProp.HRY_ACTIVE
        mHierarchyChildPosition.AbapValue = isEltProp.HRY_NODE_POSIT
        mHierarchyExpandLevel.AbapValue = isEltProp.STRT_LVL
        mHierarchySuppressParentsWithOneChild.AbapValue = isEltProp.SPOC
        mHierarchySuppressPostableNodes.AbapValue = isEltProp.ALEAFNODSP
        mHierarchySortType.AbapValue = isEltProp.HS_TYP
        mHierarchySortDirection.AbapValue = isEltProp.HS_DIR
        mIsEmpty.AbapValue = isEltProp.IS_EMPTY
        mF4QueryExec.AbapValue = isEltProp.MA_READ_MODE
        ' When a capability is off, the field it gates keeps its current value. ToTable applies
        ' the same gating.
        If QDgCapabilities.IsDisaggregation Then
            mHierarchyDisaggregation.AbapValue = isEltProp.HIER_DIS
        End If
        'INIVIEW_PRIO is for dynamic view and it is used for initial selection of the attributes 
        'in the allocations and queries created prior to 2008.1 backend if there is no attribute
        'assigned to the allocation.
        If QDgCapabilities.IsIniviewPio Then
            mIniViewPrio.AbapValue = isEltProp.INIVIEW_PRIO
        End If
        'QueryDesigner will send HIERROWSLEVEL since DoD istry 2.
        If QDgCapabilities.IsFilterWithSortInfo Then
            'In xml trans of filter state, as characteristic can be transferred but its properties like sort direction
            'are not transferred in 2.x, if HIERROWSLEVEL is being used as sort direction's default property by 2.x
            'the property will have the value of 00. In 3.x after opening and resaving this query in XML trans, value 00
            'is being sent as HIEROWSLEVEL. We are handling the published data from list cells for bold flag. Because of this,
            'when cumulate on the row is chosen,to display bold correctly from the data retrieved from list cells we send "02" as data value
            'for HIERROWSLEVEL if it is 00. We are doing not any backward navigation in the xml trans of bw as well as list cells for 7.0 bex logic
            If isEltProp.HIERROWSLEVEL = "00" Then
                mVisualizationLevel.Value = VisualizationLevelDefault
            Else
                mVisualizationLevel.AbapValue = isEltProp.HIERROWSLEVEL
            End If
        End If
        mCumulated.AbapValue = isEltProp.CUMUL

    End Sub

    ''' <summary>
    ''' Without the filter-with-sort-info capability, a drilldown that sits in the filter space with
    ''' no restriction is removed from the filter space before saving, and the outcome of that
    ''' removal becomes the result. With the capability, the base result is returned unchanged.
    ''' </summary>
    Protected Overrides Function SavePreProcess() As Boolean

        Dim lResult As Boolean = MyBase.SavePreProcess()

        If Not QDgCapabilities.IsFilterWithSortInfo Then
            If lResult AndAlso _
           IsSelectionSpace AndAlso _
           Not IsSelectionSpaceRestricted Then
                'mite show nothing in e.g. columns
                lResult = Remove(New QDbDeleteInfo(QDeMode.Single, QDeAreaType.FilterSpace), Nothing)
            End If
        End If
        Return lResult

    End Function

#Region "Open interfaces"

    ''' <summary>
    ''' Returns the base result. The exception is a target that is an attribute while the copy info
    ''' excludes attributes: then the base call is skipped and False is returned.
    ''' </summary>
    Protected Friend Overrides Function ToTable(ByVal iSource As QDbElement, _
                                    ByVal iTarget As QDbElement, _
                                    ByRef cPosition As Integer, _
                                    ByVal itEltXRef As RSZ_X_ELTXREFTable, _
                                    ByVal iToTableInfo As QDbCopyInfo) As Boolean

        Dim lResult As Boolean = True
        Dim lErrorMsg As Boolean = False

        If TypeOf iTarget Is QDbAttribute AndAlso Not iToTableInfo.CopyWithAttributes Then
            lResult = False
        End If

        If lResult Then

            lErrorMsg = MyBase.ToTable(iSource, iTarget, cPosition, itEltXRef, iToTableInfo)

        End If

        Return lErrorMsg

    End Function

    ''' <summary>
    ''' Attributes are not registered as used elements when the parent filter is reusable. Every
    ''' other element, and attributes under a non-reusable or missing filter, go to the base.
    ''' </summary>
    Public Overrides Sub UsingAdd(ByVal iElement As QDbElement)

        Dim lFilter As QDbFilter = Nothing
        Dim lAdd As Boolean = True
        If TypeOf iElement Is QDbAttribute Then
            lFilter = Parent(QDeElementType.Filter)
            If lFilter IsNot Nothing AndAlso lFilter.Reusable Then
                lAdd = False
            End If
        End If
        If lAdd Then
            MyBase.UsingAdd(iElement)
        End If

    End Sub

    ''' <summary>
    ''' After a successful base write, the layout type is adjusted. A filter source outside copy
    ''' mode gets the aggregated layout, and a sheet source takes the area type of the nearest sheet
    ''' area above this drilldown, if there is one.
    ''' </summary>
    Protected Friend Overrides Function ToTable(ByVal iSource As QDbElement, _
                                    ByVal isEltXRef As RSZ_X_ELTXREF, _
                                    ByVal iToTableInfo As QDbCopyInfo) As Boolean

        If MyBase.ToTable(iSource, isEltXRef, iToTableInfo) Then
            If TypeOf iSource Is QDbFilter Then
                If Not iToTableInfo.IsCopyMode Then
                    isEltXRef.LAYTP = ToAbap(QDeAreaType.Aggregated)
                End If
            ElseIf TypeOf iSource Is QDbSheet Then
                'When we copy another query design the source in that design exists in the query's 
                'structure. The layout will be then taken from the structure: Sheet or Flat.
                Dim lArea As QDbArea = ParentArea(AddressOf QDgGlobal.AreaChecks.AreaIsSheet)
                If lArea IsNot Nothing Then isEltXRef.LAYTP = ToAbap(lArea.AreaType)
            End If
        End If

        ' True is returned even when the base call failed; in that case the layout adjustment is
        ' simply skipped.
        Return True

    End Function

    ''' <summary>
    ''' Writes the drilldown settings into the element-property row after the base fields, mirroring
    ''' FromTable field by field.
    ''' </summary>
    Protected Overrides Function ToTable(ByVal isEltProp As RSZ_X_ELTPROP, _
                                         ByVal iToTableInfo As QDbCopyInfo) As Boolean

        MyBase.ToTable(isEltProp, iToTableInfo)

        isEltProp.NOSUMS = mDisplayResult.AbapValue

        isEltProp.IOBJPRSNT = mValuePresentation.ToAbap(mValuePresentationText)

        isEltProp.HIENM = QDgGlobal.GetValue(mPresentationHierarchy.Name, iToTableInfo)
        ' Hierarchy details are written only when the hierarchy name yields a non-empty value.
        ' Otherwise HRY_ACTIVE is blanked, so no active flag is saved without a hierarchy.
        If isEltProp.HIENM <> "" Then
            isEltProp.HRY_ACTIVE = mHierarchyActive.AbapValue
            isEltProp.HIENMFLAG = ToAbap(QDgGlobal.GetValueFlag(mPresentationHierarchy.Name))
            isEltProp.VERSION = QDgGlobal.GetValue(mPresentationHierarchy.Version, iToTableInfo)
            isEltProp.VERSIONFLAG = ToAbap(QDgGlobal.GetValueFlag(mPresentationHierarchy.Version))
            ' A variable date is resolved with the copy info, like the name and the version. A
            ' fixed date is read without it.
            If mPresentationHierarchy.DateToIsVariable Then
                isEltProp.DATETO = QDgGlobal.GetValue(mPresentationHierarchy.DateTo, iToTableInfo)
            Else
                isEltProp.DATETO = QDgGlobal.GetValue(mPresentationHierarchy.DateTo)
            End If
            isEltProp.DATETOFLAG = ToAbap(QDgGlobal.GetValueFlag(mPresentationHierarchy.DateTo))
            isEltProp.THJT = mPresentationHierarchy.TempHierJoinType
        Else
            isEltProp.HRY_ACTIVE = ""
        End If

        ' AS_IN_QUERY is normalized to an empty value on the property itself. Saving therefore
        ' also changes the in-memory sort object, not only the written field.
        If mSortObject.Value = "AS_IN_QUERY" Then
            mSortObject.Value = ""
        End If

        ' S_OBJ is read after that normalization, so the row holds an empty sort object where the
        ' property held AS_IN_QUERY.
        isEltProp.S_OBJ = mSortObject.AbapValue

        isEltProp.S_DIR = mSortDirection.AbapValue
        isEltProp.S_TYP = mSortType.AbapValue

        isEltProp.HRY_NODE_POSIT = mHierarchyChildPosition.AbapValue
        isEltProp.STRT_LVL = mHierarchyExpandLevel.AbapValue
        isEltProp.SPOC = mHierarchySuppressParentsWithOneChild.AbapValue
        isEltProp.ALEAFNODSP = mHierarchySuppressPostableNodes.AbapValue
        isEltProp.HS_TYP = mHierarchySortType.AbapValue
        isEltProp.HS_DIR = mHierarchySortDirection.AbapValue
        isEltProp.IS_EMPTY = mIsEmpty.AbapValue
        isEltProp.MA_READ_MODE = mF4QueryExec.AbapValue
        If QDgCapabilities.IsDisaggregation Then
            isEltProp.HIER_DIS = mHierarchyDisaggregation.AbapValue
        End If
        'INIVIEW_PRIO is for dynamic view and it is used for initial selection of the attributes.
        'in the allocations and queries created prior to 2008.1 backend if there is no attribute
        'assigned to the allocation.
        If QDgCapabilities.IsIniviewPio Then
            isEltProp.INIVIEW_PRIO = mIniViewPrio.AbapValue
        End If

        ' HIERROWSLEVEL is written only under the same capability that FromTable checks before
        ' reading it.
        If QDgCapabilities.IsFilterWithSortInfo Then
            isEltProp.HIERROWSLEVEL = mVisualizationLevel.AbapValue
        End If
        isEltProp.CUMUL = mCumulated.AbapValue

        Return True

    End Function

#End Region

#Region " ExpandedProperty"

    'Expanded is "distributed"
    Default Overrides Property Expanded(ByVal iAreaType As QDeAreaType) As Boolean
        Get
            ' Filter-space and filter-state expansion is kept on the first selection line of that
            ' side, so it applies only while such a selection exists. Row, column and aggregated
            ' areas use the base flag. For any other area, or a missing selection, the getter
            ' returns False and the setter does nothing.
            Select Case iAreaType
                Case QDeAreaType.FilterSpace
                    If IsSelectionSpace Then
                        Return SelectionLinesSpace(0).Expanded(iAreaType)
                    End If
                Case QDeAreaType.FilterState
                    If IsSelectionState Then
                        Return SelectionLinesState(0).Expanded(iAreaType)
                    End If
                Case QDeAreaType.Row, _
                    QDeAreaType.Column, _
                    QDeAreaType.Aggregated
                    Return MyBase.Expanded(iAreaType)
            End Select
        End Get
        Set(ByVal value As Boolean)
            Select Case iAreaType
                Case QDeAreaType.FilterSpace
                    If IsSelectionSpace Then
                        SelectionLinesSpace(0).Expanded(iAreaType) = value
                    End If
                Case QDeAreaType.FilterState
                    If IsSelectionState Then
                        SelectionLinesState(0).Expanded(iAreaType) = value
                    End If
                Case QDeAreaType.Row, _
                    QDeAreaType.Column, _
                    QDeAreaType.Aggregated
                    MyBase.Expanded(iAreaType) = value
            End Select
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Only the object-name description is overridden, with a text-pool caption; every other
    ''' description type comes from the base.
    ''' </summary>
    Overrides ReadOnly Property Description(ByVal iDescriptionType As QDeDescriptionType) As String
        Get
            Select Case iDescriptionType
                Case QDeDescriptionType.ObjectName
                    Return QDgGlobal.TextPool("170", "Drilldown")
            End Select
            Return MyBase.Description(iDescriptionType)
        End Get
    End Property
    ''' <summary>
    ''' Sets the permission for a few commands and then always passes cResult on to the base, which
    ''' sees the value set here. Copy and text editing are refused for key figure drilldowns, and
    ''' constant selection is always refused. Value selection needs more than display access and a
    ''' drilldown that is not a key figure.
    ''' </summary>
    Overrides Sub CommandAllowed(ByVal iCommand As QDbCommandBase, _
                                         ByVal iCommandContext As QDbCommandContext, _
                                         ByRef cResult As QDeCommandAllowed)

        'For key figure selection no copy needed
        Select Case iCommand.Name
            Case "Copy"
                If TypeOf Characteristic Is QDmKeyfigure Then
                    ToCommandAllowed(False, cResult)
                End If
            Case "ConstantSelection"
                ToCommandAllowed(False, cResult)
            Case "Paste"
                ' Paste is allowed, and the command is told to paste on and below this item.
                DirectCast(iCommand, QDbCommandPaste).RelativePosition = QDeRelativePositions.OnAndBelow
                ToCommandAllowed(True, cResult)
            Case "SelectValues"
                ToCommandAllowed(AccessAllowed > QDeAccess.Display AndAlso Not IsKeyfigure, cResult)

            Case "EditText"
                If IsKeyfigure Then
                    ToCommandAllowed(False, cResult)
                End If
            Case "NewStructure"
                ' A new structure is allowed only when the info provider is loaded and the current
                ' query has a sheet with fewer than two structures. For example, a sheet with one
                ' structure gives Yes, while one with two gives No.
                Dim lSetting As QDeCommandAllowed = QDeCommandAllowed.No
                If iCommand.ApplicationData.InfoProvider.IsLoaded Then
                    If (iCommand.CurrentQuery.Sheet IsNot Nothing) AndAlso _
                       (iCommand.CurrentQuery.Sheet.StructureCount < 2) Then
                        lSetting = QDeCommandAllowed.Yes
                    End If
                End If
                ToCommandAllowed(lSetting, cResult)
        End Select
        MyBase.CommandAllowed(iCommand, iCommandContext, cResult)

    End Sub

    ''' <summary>
    ''' Adds menu groups to the flags already collected: the rows/columns group for row and column
    ''' areas, and the range group in filter areas unless this is a key figure. The base adds its
    ''' own groups afterwards.
    ''' </summary>
    Overrides Sub ContextMenu(ByVal iCommandContext As QDbCommandContext, ByRef cPopupMenu As QDePopupMenu)

        Select Case iCommandContext.AreaType
            Case QDeAreaType.Row, _
                 QDeAreaType.Column
                cPopupMenu = cPopupMenu Or QDePopupMenu.RowsColsArea
            Case QDeAreaType.FilterSpace, _
                 QDeAreaType.FilterState
                If Not IsKeyfigure Then
                    cPopupMenu = cPopupMenu Or QDePopupMenu.Range
                End If
        End Select

        MyBase.ContextMenu(iCommandContext, cPopupMenu)

    End Sub

    ''' <summary>
    ''' Chooses the icon by precedence. An active presentation hierarchy wins (switched or plain
    ''' hierarchy icon), then an extended drilldown, then a switched one, and only otherwise the
    ''' plain drilldown icon.
    ''' </summary>
    Public Overrides ReadOnly Property IconId() As Integer
        Get
            If PresentationHierarchy.IsHierarchy AndAlso HierarchyActive.Value Then
                If WithSwitch(False) Then
                    Return QDgConstants.IconId.DrilldownHierarchySwitched
                Else
                    Return QDgConstants.IconId.DrilldownHierarchy
                End If
            Else
                If pIsExtended Then
                    Return QDgConstants.IconId.DrilldownExtended
                Else
                    If WithSwitch(False) Then
                        Return QDgConstants.IconId.DrilldownSwitched
                    Else
                        Return QDgConstants.IconId.Drilldown
                    End If
                End If
            End If
        End Get
    End Property
    ''' <summary>
    ''' In filter areas the header is drawn only when the matching selection exists, after the first
    ''' line's ExpandOnNextRefresh is copied into this element. Other areas go straight to the base.
    ''' </summary>
    Public Overrides Function ToDisplayHeader(ByVal cView As IQDView, _
                                              ByVal iDisplayContext As QDbDisplayContext) _
                                              As QDeToDisplayResult

        Dim lResult As QDeToDisplayResult
        Select Case iDisplayContext.AreaType
            Case QDeAreaType.FilterSpace

                If IsSelectionSpace Then
                    ExpandOnNextRefresh = SelectionLinesSpace(0).ExpandOnNextRefresh
                    lResult = MyBase.ToDisplayHeader(cView, iDisplayContext)
                    ' Expanded is set on the view only after the base call, and for filter areas
                    ' it reads the first selection line of the side being displayed.
                    cView.Expanded = Expanded(iDisplayContext.AreaType)
                End If

            Case QDeAreaType.FilterState

                If IsSelectionState Then
                    Dim lSelectionLine As QDbSelectionLine = SelectionLinesState(0)
                    Dim lCheckResult As Boolean = True

                    If Not lCheckResult Then
                        Dim lParentFilter As QDbFilter = ParentFilter()
                        If lParentFilter IsNot Nothing Then
                            lCheckResult = lParentFilter.Reusable
                        End If
                    End If
                    If lCheckResult Then
                        ExpandOnNextRefresh = lSelectionLine.ExpandOnNextRefresh
                        lResult = MyBase.ToDisplayHeader(cView, iDisplayContext)
                        cView.Expanded = Expanded(iDisplayContext.AreaType)
                    End If

                End If

            Case Else
                lResult = MyBase.ToDisplayHeader(cView, iDisplayContext)

        End Select
        ' Under the filter-with-sort-info capability, a filter-space header is suppressed when
        ' three conditions hold: a property provider exists, the space selection has no
        ' restriction, and the filter space's SortedDisplay.ValueResolved is False.
        If QDgCapabilities.IsFilterWithSortInfo AndAlso iDisplayContext.AreaType = QDeAreaType.FilterSpace Then
            If PropertyProvider IsNot Nothing AndAlso Not IsSelectionSpaceRestricted Then
                Dim lAreaFS As QDbAreaFilterSpace = DirectCast(ParentArea(QDeAreaType.FilterSpace), QDbAreaFilterSpace)
                If lAreaFS IsNot Nothing AndAlso Not lAreaFS.SortedDisplay.ValueResolved Then
                    lResult = QDeToDisplayResult.Suppress
                End If
            End If
        End If
        Return lResult

    End Function

    ''' <summary>
    ''' Starts from Dispose, so a filter area without selection lines removes the detail. Filter
    ''' areas show the ranges of their first line, and flat areas always display. Sheet areas draw
    ''' the base detail and then take their result from the used elements, and other areas use the
    ''' base result.
    ''' </summary>
    Public Overrides Function ToDisplayDetail(ByVal cView As IQDView, _
                                              ByVal iDisplayContext As QDbDisplayContext) _
                                              As QDeToDisplayResult

        Dim lResult As QDeToDisplayResult = QDeToDisplayResult.Dispose
        Dim lSelectionLine As QDcSelectionLine
        Select Case iDisplayContext.AreaType
            Case QDeAreaType.FilterSpace

                lSelectionLine = pSelectionLinesSpace
                If lSelectionLine.Count > 0 Then
                    ' Both filter cases render the ranges of the first line only; further lines on
                    ' the same side are not displayed here.
                    lResult = lSelectionLine(0).Ranges.ToDisplay(cView, iDisplayContext)
                End If

            Case QDeAreaType.FilterState

                lSelectionLine = pSelectionLinesState
                If lSelectionLine.Count > 0 Then
                    lResult = lSelectionLine(0).Ranges.ToDisplay(cView, iDisplayContext)
                End If

            Case Else

                If QDgGlobal.AreaChecks.AreaIsFlat(iDisplayContext) Then
                    lResult = QDeToDisplayResult.Display

                ElseIf QDgGlobal.AreaChecks.AreaIsSheet(iDisplayContext) Then
                    ' The base result is discarded; the value returned is that of the Using
                    ' collection.
                    MyBase.ToDisplayDetail(cView, iDisplayContext)
                    lResult = [Using].ToDisplay(cView, iDisplayContext)
                Else
                    lResult = MyBase.ToDisplayDetail(cView, iDisplayContext)
                End If

        End Select
        Return lResult

    End Function

#Region "File: Paste"

    ''' <summary>
    ''' Decides where a dragged source may land relative to this drilldown; Nil means no drop. A
    ''' source that already contains this drilldown is refused outright. Select Case True takes the
    ''' first matching case, so flat targets are handled before the source kind is looked at.
    ''' </summary>
    Public Overrides Function PasteAllowed(ByVal cPasteInfo As QDbPasteInfo) As QDeRelativePositions

        Dim lSubResult As QDeRelativePositions = QDeRelativePositions.Nil

        If Not cPasteInfo.SourceContains(Me) Then

            Dim lTargetArea As QDbArea = _
                ParentArea(cPasteInfo.TargetAreaType)
            Select Case True

                ' For flat targets the target area decides, and the paste info is marked as
                ' forwarded.
                Case cPasteInfo.TargetAreaIsFlat
                    cPasteInfo.IsForwarded = True
                    lSubResult = lTargetArea.PasteAllowed(cPasteInfo)

                ' A value of this same characteristic may be dropped on the filter item, except
                ' the current member, which resets the result to Nil.
                Case cPasteInfo.SourceIsValueType
                    If cPasteInfo.TargetAreaIsFilter Then
                        If DirectCast(cPasteInfo.Source, IQDValueType).DisplayCharacteristic( _
                                                                   cPasteInfo.SourceView) _
                           Is Characteristic Then
                            lSubResult = QDeRelativePositions.OnItem
                        End If
                        If cPasteInfo.SourceIsCurrentMember() Then lSubResult = QDeRelativePositions.Nil
                    End If
                ' Attributes are accepted only in sheet areas. An attribute meta of this
                ' characteristic is accepted on and below unless an attribute already in Using
                ' refers to the same meta. Despite its name, lPasteAllowed becomes True exactly
                ' when such a duplicate is found.
                Case cPasteInfo.SourceIsAttribute
                    If cPasteInfo.TargetAreaIsSheet Then
                        Dim lAttributeMeta As QDbAttributeMeta
                        If TypeOf cPasteInfo.Source Is QDbAttributeMeta Then

                            lAttributeMeta = CType(cPasteInfo.Source, QDbAttributeMeta)

                            If lAttributeMeta.DisplayCharacteristic(cPasteInfo.SourceView) _
                                Is Characteristic Then
                                'Allow paste if there is no related attribute used in
                                'the drilldown
                                Dim lPasteAllowed As Boolean
                                For Each lCandidateAttribute As QDbElement In [Using]
                                    If TypeOf lCandidateAttribute Is QDbAttribute AndAlso _
                                    CType(lCandidateAttribute, QDbAttribute).AttributeMeta Is lAttributeMeta Then
                                        lPasteAllowed = True
                                        Exit For
                                    End If
                                Next
                                If Not lPasteAllowed Then
                                    lSubResult = QDeRelativePositions.OnAndBelow
                                End If
                            End If
                        ElseIf TypeOf cPasteInfo.Source Is QDbAttribute Then
                            ' An attribute instance is accepted on and below when it belongs to
                            ' this characteristic, without the duplicate test.
                            If DirectCast(cPasteInfo.Source, QDbAttribute).Characteristic Is Characteristic Then
                                lSubResult = QDeRelativePositions.OnAndBelow
                            End If
                        End If
                    End If
                ' A range is accepted on the filter item only when its selection line belongs to
                ' the same characteristic.
                Case cPasteInfo.SourceIsRange
                    If cPasteInfo.TargetAreaIsFilter Then
                        If CType(cPasteInfo.Source, QDbRange).Ranges.SelectionLine.Characteristic Is Characteristic Then
                            lSubResult = QDeRelativePositions.OnItem
                        End If
                    End If

                ' Other query-view sources are judged by the target area. NewTargetView is cleared
                ' after that check, and any allowed position is widened to AboveAndBelow.
                Case cPasteInfo.SourceIsAllowedInQueryView AndAlso _
                        lTargetArea IsNot Nothing

                    lSubResult = lTargetArea.PasteAllowed(cPasteInfo)
                    cPasteInfo.NewTargetView = Nothing
                    If lSubResult <> QDeRelativePositions.Nil Then
                        lSubResult = QDeRelativePositions.AboveAndBelow
                    End If
            End Select

        End If

        Return lSubResult

    End Function

    ''' <summary>
    ''' Mirrors PasteAllowed. Values and ranges of this characteristic, and attributes, are pasted
    ''' into this drilldown at position 0. Other values or ranges, query-view sources, key figures
    ''' and flat targets are handed to the target area. When no case matches, the function ends
    ''' without Return and yields False.
    ''' </summary>
    Public Overrides Function Paste(ByVal iPasteInfo As QDbPasteInfo, _
                                    ByVal iRelativePosition As QDeRelativePositions, _
                                    ByRef eUndoBuffer As QDbUndoRedoBuffer) As Boolean

        Dim lTargetArea As QDbArea = ParentArea(iPasteInfo.TargetAreaType)
        Select Case True

            Case iPasteInfo.SourceIsValueType
                If DirectCast(iPasteInfo.Source, IQDValueType).DisplayCharacteristic( _
                                                      iPasteInfo.SourceView) _
                    Is Characteristic Then
                    ' A value of this characteristic goes into the base overload with this
                    ' characteristic at position 0, not through the target area.
                    Return Paste(Characteristic, 0, iPasteInfo, eUndoBuffer)
                Else
                    Return lTargetArea.DoAreaPaste(Me, iRelativePosition, iPasteInfo, eUndoBuffer)
                End If

            Case iPasteInfo.SourceIsRange
                If CType(iPasteInfo.Source, QDbRange).Ranges.SelectionLine.Characteristic Is Characteristic Then
                    Return Paste(0, iPasteInfo, eUndoBuffer)
                Else
                    Return lTargetArea.DoAreaPaste(Me, iRelativePosition, iPasteInfo, eUndoBuffer)
                End If

            Case iPasteInfo.SourceIsAllowedInQueryView OrElse _
                 iPasteInfo.SourceIsKeyfigure OrElse _
                 iPasteInfo.TargetAreaIsFlat
                Return lTargetArea.DoAreaPaste(Me, iRelativePosition, iPasteInfo, eUndoBuffer)
            Case iPasteInfo.SourceIsAttribute
                Return Paste(0, iPasteInfo, eUndoBuffer)
        End Select
    End Function

    ''' <summary>
    ''' Pastes at iPosition into this drilldown's own characteristic through the base overload.
    ''' </summary>
    Public Overloads Function Paste(ByVal iPosition As Integer, _
                          ByVal iPasteInfo As QDbPasteInfo, _
                          ByRef eUndoBuffer As QDbUndoRedoBuffer) As Boolean

        Return MyBase.Paste(Characteristic, iPosition, iPasteInfo, eUndoBuffer)

    End Function

#End Region

#Region "File: Refresh"

    ''' <summary>
    ''' After the base refresh, variables referenced by the presentation hierarchy are added to the
    ''' new element list, so they count as used by this drilldown.
    ''' </summary>
    Protected Overrides Sub UsingRefreshGet(ByVal eElementsOld As QDcElement, _
                                            ByVal eElementsNew As QDcElement)
        MyBase.UsingRefreshGet(eElementsOld, eElementsNew)
        PresentationHierarchy.ElementsGet(eElementsNew, GetType(QDbVariable))
    End Sub

#End Region

#Region "File: Copy"

    ''' <summary>
    ''' In single mode the drilldown is always offered for copying. In other modes it joins the copy
    ''' list only when its parent filter is already on that list; otherwise False is returned.
    ''' </summary>
    Protected Overrides Function CopyListAdd(ByVal iCopyMode As QDeMode, _
                                             ByVal cCopyList As QDcElement) As Boolean

        Dim lParentFilter As QDbFilter = ParentFilter()
        If iCopyMode = QDeMode.Single OrElse _
           (lParentFilter IsNot Nothing AndAlso _
            cCopyList.Contains(lParentFilter)) Then

            Return MyBase.CopyListAdd(iCopyMode, cCopyList)
        End If

        Return False

    End Function

#End Region

#Region "File: Delete"

    ''' <summary>
    ''' Applies when the delete happens in a sheet, in the filter state, or in the filter space with
    ''' the sort-info capability. In those cases a property provider that still has selection lines
    ''' on the matching side is added to the delete list. If the provider's filter refuses edit
    ''' access, preparation fails and the base is not called.
    ''' </summary>
    Protected Overrides Function DeletePrepare(ByVal iDeleteInfo As QDbDeleteInfo, _
                                               ByRef cDeleteList As QDcElement, _
                                               ByRef eWhereUsed As QDcWhereUsedInfo) As Boolean

        Dim lResult As Boolean = True

        If QDgGlobal.AreaChecks.AreaIsSheet(iDeleteInfo.AreaType) OrElse _
           iDeleteInfo.AreaType = QDeAreaType.FilterState OrElse _
          (QDgCapabilities.IsFilterWithSortInfo AndAlso iDeleteInfo.AreaType = QDeAreaType.FilterSpace) Then
            If PropertyProvider IsNot Nothing Then
                Dim lSelLinesCount As Integer
                ' With the capability, a filter-space delete counts the provider's space lines;
                ' every other case counts its state lines.
                If QDgCapabilities.IsFilterWithSortInfo AndAlso iDeleteInfo.AreaType = QDeAreaType.FilterSpace Then
                    lSelLinesCount = PropertyProvider.SelectionLinesSpace.Count
                Else
                    lSelLinesCount = PropertyProvider.SelectionLinesState.Count
                End If
                If lSelLinesCount > 0 Then
                    Dim lParentFilter As QDbFilter = PropertyProvider.ParentFilter()
                    If lParentFilter IsNot Nothing Then
                        ' The access request on the provider's filter decides whether the provider
                        ' may be deleted along with this drilldown.
                        If lParentFilter.RequestAccessLevel(QDeAccess.Edit) Then
                            cDeleteList.Add(PropertyProvider, True)
                        Else
                            lResult = False
                        End If
                    End If
                End If
            End If
        End If

        If lResult Then
            lResult = MyBase.DeletePrepare(iDeleteInfo, cDeleteList, eWhereUsed)
        End If

        Return lResult

    End Function

    ''' <summary>
    ''' The full check runs for report and filter-space deletes, for drilldowns without a provider,
    ''' and for deletes that also remove the provider. It calls the base check, and then, under a
    ''' non-reusable filter, any query condition that uses this characteristic and is not being
    ''' deleted blocks the delete. A filter-state delete of a drilldown whose provider still has
    ''' state lines is blocked directly.
    ''' </summary>
    Protected Overrides Function DeleteCheck(ByVal iDeleteInfo As QDbDeleteInfo, _
                                             ByVal iDeleteList As QDcElement, _
                                             ByVal iIgnoreList As QDcElement, _
                                             ByRef cWhereUsed As QDcWhereUsedInfo) As Boolean

        Dim lResult As Boolean = True
        'for private drilldowns we need to check if they occur in a condition
        'that is used in another query.
        If iDeleteInfo.AreaType = QDeAreaType.Report OrElse _
           iDeleteInfo.AreaType = QDeAreaType.FilterSpace OrElse _
           PropertyProvider Is Nothing OrElse _
           iDeleteList.Contains(PropertyProvider) Then

            lResult = MyBase.DeleteCheck(iDeleteInfo, iDeleteList, iIgnoreList, cWhereUsed)

            If lResult Then

                Dim lQuery As QDbQuery = Nothing
                Dim lFilter As QDbFilter = ParentFilter()

                If lFilter IsNot Nothing AndAlso Not lFilter.Reusable Then
                    lQuery = Parent(QDeElementType.Query)
                    If lQuery IsNot Nothing Then
                        'look for a condition, that is not deleted, but uses the drilldown characteristic
                        For Each lCondition As QDbCondition In lQuery.Conditions.[Using]
                            If lCondition.Characteristics.Contains(Characteristic) AndAlso _
                               Not iDeleteList.Contains(lCondition) Then

                                ' Each blocking condition records the provider as an internal
                                ' where-used entry. The loop does not stop, so several conditions
                                ' can each add one.
                                cWhereUsed.Add(PropertyProvider, QDeWhereUsedType.UsingNodeInternal)
                                lResult = False

                            End If
                        Next
                    End If
                End If
            End If
        ElseIf iDeleteInfo.AreaType = QDeAreaType.FilterState Then
            'Check only with Property provider if it is in filter state
            If PropertyProvider IsNot Nothing AndAlso _
               PropertyProvider.SelectionLinesState.Count > 0 Then

                cWhereUsed.Add(PropertyProvider, QDeWhereUsedType.UsingNodeInternal)
                lResult = False

            End If
        End If

        Return lResult

    End Function

    ''' <summary>
    ''' Handles a drilldown that has both a space and a state selection, outside a report delete.
    ''' Only the selection line of the area being deleted is removed, that area's view is disposed,
    ''' and the parent area stops using the drilldown. The element itself survives with its other
    ''' line. Any other case goes to the base delete.
    ''' </summary>
    Protected Overrides Sub DeleteInternalSingle(ByVal iDeleteInfo As QDbDeleteInfo)

        If iDeleteInfo.AreaType = QDeAreaType.Report OrElse _
           Not IsSelectionSpace OrElse _
           Not IsSelectionState Then
            MyBase.DeleteInternalSingle(iDeleteInfo)
            Exit Sub
        End If
        '2 filter lines have to be removed
        Dim lParent As QDbArea = ParentArea(iDeleteInfo.AreaType)
        ' Sheet areas count as the state side here, so a sheet delete removes the first state
        ' line.
        If iDeleteInfo.AreaType = QDeAreaType.FilterSpace Then
            SelectionLinesSpace.RemoveAt(0)
        ElseIf QDgGlobal.AreaChecks.AreaIsSheet(iDeleteInfo.AreaType) OrElse _
               iDeleteInfo.AreaType = QDeAreaType.FilterState Then
            SelectionLinesState.RemoveAt(0)
        End If
        If iDeleteInfo.AreaType = QDeAreaType.Report Then
            UsingClear()
        End If
        'View of that area has to be deleted
        Dim lView As IQDView = FindMyView(iDeleteInfo.AreaType)
        ' Only the view belonging to the deleted area is disposed; the view of the other area
        ' stays.
        If lView IsNot Nothing Then
            lView.Dispose()
        End If
        'Drilldown has to be removed also from the Using of the 'lParent' area
        If lParent IsNot Nothing Then
            lParent.UsingRemove(Me)
        End If

    End Sub

    Protected Overrides Sub DeleteIgnoreListGet(ByVal iDeleteInfo As QDbDeleteInfo, _
                                                ByVal cIgnoreList As QDcElement)
        MyBase.DeleteIgnoreListGet(iDeleteInfo, cIgnoreList)
    End Sub

#End Region

#Region "Handling Of Tools Options"

    ''' <summary>
    ''' Chooses the object a property falls back to. With a provider, every property resolves
    ''' against the provider. Without one, child position, expand level, postable-node suppression,
    ''' single-child suppression and disaggregation come from the presentation hierarchy's metadata
    ''' for this characteristic.
    ''' </summary>
    Public Overrides Function PropertyParent(ByVal iProperty As QDpPropertyBase) As Object

        If PropertyProvider Is Nothing Then

            'Some properties are to be taken from the presentation hierarchy
            'and not from the characteristic. Behavior like in BW-BEx
            If iProperty Is mHierarchyChildPosition Then
                Return PresentationHierarchy.GetHierachyMeta( _
                                  Characteristic, True)
            ElseIf iProperty Is mHierarchyExpandLevel Then
                Return PresentationHierarchy.GetHierachyMeta( _
                                  Characteristic, True)
            ElseIf iProperty Is mHierarchySuppressPostableNodes Then
                Return PresentationHierarchy.GetHierachyMeta( _
                                  Characteristic, True)
            ElseIf iProperty Is mHierarchySuppressParentsWithOneChild Then
                Return PresentationHierarchy.GetHierachyMeta( _
                                  Characteristic, True)
            ElseIf iProperty Is mIsEmpty Then
                Return PropertyProvider
            ElseIf iProperty Is mRestrictOnlyOneValue Then
                Return PropertyProvider
            ElseIf iProperty Is mHierarchyDisaggregation Then
                Return PresentationHierarchy.GetHierachyMeta( _
                                  Characteristic, True)
            ElseIf iProperty Is mIniViewPrio Then
                Return PropertyProvider
            Else

                ' Any property not singled out above, such as sorting or value presentation,
                ' resolves against the characteristic.
                Return Characteristic
            End If

        Else

            Return PropertyProvider

        End If

    End Function
#End Region

#Region "File: Change"

    'raised by QDbFilter when this (or the filter) is switched.
    Private Sub RedisplayNecessaryHandler(ByVal iSender As Object, _
                                          ByVal iE As QDaChangeDetailEventArgs)

        ' Only text changes of the provider are forwarded, with the same event data, to this
        ' element's listeners.
        If iE.TextChanged Then
            OnRedisplayNecessary(iE)
        End If

    End Sub

#End Region

#Region "File: Dispose"

    ''' <summary>
    ''' Reacts only when the disposing sender is the current provider. Clearing PropertyProvider
    ''' goes through the setter and detaches both handlers, and then a text-only redisplay is
    ''' requested.
    ''' </summary>
    Private Sub IsDisposingHandler(ByVal iSender As IQDCollectionEntry, ByVal iE As QDaDisposeEventArgs)

        If PropertyProvider Is iSender Then
            PropertyProvider = Nothing
            OnRedisplayNecessary(QDaChangeDetailEventArgs.TextOnly)
        End If

    End Sub

#End Region

#Region "File: Drillup"

    'ist Parent ohne Test
    'This can be called from bAPI as well
    Function ParentFilter() As QDbFilter

        'Arbitrary values from AreaType are send to find the parent
        'Decision for the performance bug 915639. Just consider the parent of filterspace first.
        'This order may change after checking the regression due to that.
        Dim lArea As QDbArea = Nothing
        Dim lFilter As QDbFilter = Nothing
        ' The filter-state area is tried only when no filter-space area is found above this
        ' element; whichever area is found is asked for its filter.
        lArea = ParentArea(QDeAreaType.FilterSpace)
        If lArea Is Nothing Then
            lArea = ParentArea(QDeAreaType.FilterState)
            If lArea IsNot Nothing Then
                lFilter = DirectCast(lArea, QDbAreaFilterState).ParentFilter()
            End If
        Else
            lFilter = DirectCast(lArea, QDbAreaFilterSpace).ParentFilter()
        End If


        ' Outside variables, a missing filter triggers the debug assertion, yet Nothing is still
        ' returned, so callers must handle it.
        Log.Debug.Assert(lFilter IsNot Nothing OrElse TypeOf Me Is QDbVariable, _
                     QDgGlobal.DisplayClassAndMethod() & "- No filter area found", "")
        Return lFilter

    End Function

    ''' <summary>
    ''' Checks that the ranges of the first state line do not mix a fixed hierarchy with anything
    ''' else. Without state lines the result is True. Examples: two ranges on hierarchy H1 give
    ''' True, and H1 with H2 gives False. A plain value or a hierarchy variable with a non-empty
    ''' name followed by H1 gives False, and H1 followed by either of them also gives False. Plain
    ''' values and hierarchy variables may mix freely.
    ''' </summary>
    Function CheckHierarchiesInFilterState() As Boolean

        Dim lReturnResult As Boolean = True
        Dim lSelectionLine As QDbSelectionLine = Nothing
        Dim lRange As QDbRange = Nothing
        Dim lHierarchyKey As String = ""
        Dim lVariableName As String = ""

        If Me.SelectionLinesState.Count > 0 Then
            lSelectionLine = Me.SelectionLinesState(0)
            For Each lRange In lSelectionLine.Ranges

                If lRange.Hierarchy.IsHierarchy Then

                    If Not (lRange.Hierarchy.HierarchyIsVariable) Then
                        'if there is a already hierarchy and the new one is different, return false
                        If (lHierarchyKey <> "") Then
                            If lHierarchyKey <> lRange.Hierarchy.Key Then
                                lReturnResult = False
                                Exit For
                            End If
                        ElseIf (lVariableName <> "") Then
                            lReturnResult = False
                            Exit For
                        Else
                            ' The first fixed hierarchy sets the key that every later hierarchy
                            ' range must match.
                            lHierarchyKey = lRange.Hierarchy.Key
                        End If
                    Else
                        'variables should not be or'ed with hierarchies
                        If (lHierarchyKey <> "") Then
                            lReturnResult = False
                            Exit For
                        End If
                        lVariableName = lRange.Name(False)
                    End If
                Else
                    If (lHierarchyKey <> "") Then
                        lReturnResult = False
                        Exit For
                    Else
                        lVariableName = lRange.Name(False)
                    End If

                End If
            Next
        End If

        Return lReturnResult

    End Function


#End Region

    ''' <summary>
    ''' Checks the first state line of this drilldown, and then that of its provider, against the
    ''' presentation hierarchy. Ranges on a variable hierarchy are not checked, and the provider is
    ''' examined only when the drilldown's own check passed.
    ''' </summary>
    Function CheckPresentationHierarchyForFilterState() As Boolean

        Dim lReturnResult As Boolean = True
        Dim lSelectionLine As QDbSelectionLine = Nothing
        Dim lRange As QDbRange = Nothing
        Dim i As Integer = 0

        ' If Presentation Heirarchy is an hierarchy, it should also be present 
        ' in filter state. If there are numerous ranges in Filter State, none of them
        ' should be hierarchy other than the selected Presentation Hierarchy

        '1. Check Query View Drilldown for Filter

        If Me.SelectionLinesState.Count > 0 Then

            lSelectionLine = Me.SelectionLinesState(0)
            ' Number of ranges in the drilldown's own state line. It stays 0 without state lines,
            ' and a non-zero count makes the provider check below stricter.
            i = lSelectionLine.Ranges.Count

            For Each lRange In lSelectionLine.Ranges
                If lRange.Hierarchy.IsHierarchy Then
                    If Not (lRange.Hierarchy.HierarchyIsVariable) Then
                        'Compare the names of Hierarchy presented in Ranges and the 
                        'Presentation Hierarchy opened in Properties Window provided 
                        If Not (Me.WithHierarchy) OrElse Not (Me.HierarchyActive.Value) Then

                            ' A fixed-hierarchy range of the drilldown's own fails when no active
                            ' presentation hierarchy exists. It also fails when a fixed
                            ' presentation hierarchy has another name.
                            lReturnResult = False
                            Exit For

                        ElseIf Not Me.PresentationHierarchy.HierarchyIsVariable() AndAlso (lRange.Hierarchy.Name.Name <> Me.PresentationHierarchy.Name.Name) Then

                            lReturnResult = False
                            Exit For

                        End If

                    End If

                End If
            Next
        End If
        If lReturnResult AndAlso PropertyProvider IsNot Nothing AndAlso PropertyProvider.SelectionLinesState.Count > 0 Then

            '2. Check Model View Drilldown for Filter

            lSelectionLine = PropertyProvider.SelectionLinesState(0)

            For Each lRange In lSelectionLine.Ranges

                If lRange.Hierarchy.IsHierarchy Then

                    If Not lRange.Hierarchy.HierarchyIsVariable Then

                        ' Example: the own state line has 2 ranges (i = 2) and the presentation
                        ' hierarchy is inactive, so a fixed hierarchy range in the provider fails.
                        ' With i = 0 and no hierarchy at all, the same range passes, because the
                        ' name comparison also requires WithHierarchy.
                        If i > 0 AndAlso (Not Me.WithHierarchy OrElse Not Me.HierarchyActive.Value) Then

                            lReturnResult = False
                            Exit For

                        ElseIf Me.WithHierarchy AndAlso _
                               Not Me.PresentationHierarchy.HierarchyIsVariable AndAlso _
                               lRange.Hierarchy.Name.Name <> Me.PresentationHierarchy.Name.Name Then
                            lReturnResult = False
                            Exit For
                        End If
                    End If

                End If
            Next
        End If

        Return lReturnResult

    End Function

    ''' <summary>
    ''' Returns True unless an active presentation hierarchy exists. In that case every range in the
    ''' drilldown's own first state line, and then in the provider's, must be a hierarchy range. A
    ''' fixed one must also have the presentation hierarchy's name unless that hierarchy is a
    ''' variable. A single plain range on either side gives False.
    ''' </summary>
    Function CheckFilterStateForPresentationHierarchy() As Boolean

        Dim lResult As Boolean = True
        Dim lSelectionLine As QDbSelectionLine = Nothing
        Dim lRange As QDbRange = Nothing

        'If there is only one drilldown then if Prof is activated and
        'if the drilldown is not a hierarchy, check the same case

        If Me.WithHierarchy AndAlso Me.HierarchyActive.Value Then

            If Me.SelectionLinesState.Count > 0 Then

                lSelectionLine = Me.SelectionLinesState(0)

                For Each lRange In lSelectionLine.Ranges

                    If lRange.Hierarchy.IsHierarchy Then

                        If Not (lRange.Hierarchy.HierarchyIsVariable) Then
                            If Not (Me.PresentationHierarchy.HierarchyIsVariable) AndAlso lRange.Hierarchy.Name.Name <> Me.PresentationHierarchy.Name.Name Then
                                lResult = False
                                Exit For
                            End If
                        End If

                        lResult = lRange.Hierarchy.IsHierarchy() OrElse lRange.High Is Nothing

                    Else
                        lResult = False
                        Exit For
                    End If
                Next

            End If

            ' The provider's state line is checked only when the drilldown's own line passed,
            ' using the same rules.
            If lResult AndAlso PropertyProvider IsNot Nothing AndAlso PropertyProvider.SelectionLinesState.Count > 0 Then

                lSelectionLine = PropertyProvider.SelectionLinesState(0)

                For Each lRange In lSelectionLine.Ranges
                    If lRange.Hierarchy.IsHierarchy Then
                        If Not (lRange.Hierarchy.HierarchyIsVariable) Then
                            If Not (Me.PresentationHierarchy.HierarchyIsVariable) AndAlso lRange.Hierarchy.Name.Name <> Me.PresentationHierarchy.Name.Name Then
                                lResult = False
                                Exit For
                            End If
                        End If
                        lResult = lRange.Hierarchy.IsHierarchy() OrElse lRange.High Is Nothing
                    Else
                        lResult = False
                        Exit For
                    End If
                Next
            End If

        End If

        Return lResult
    End Function


    ''' <summary>
    ''' Returns False when any hierarchy range in the first state line is an equal-and-exclude
    ''' range. Other operators, included ranges and non-hierarchy ranges do not affect the result,
    ''' and the loop visits every range.
    ''' </summary>
    Function CheckExcludedHierarchiesInFilterState() As Boolean

        Dim lReturnResult As Boolean = True
        Dim lSelectionLine As QDbSelectionLine = Nothing
        Dim lRange As QDbRange = Nothing

        If Me.SelectionLinesState.Count > 0 Then
            lSelectionLine = Me.SelectionLinesState(0)

            For Each lRange In lSelectionLine.Ranges

                If lRange.Hierarchy.IsHierarchy Then

                    If lRange.Operator = QDeOpt.Equal AndAlso lRange.Sign = QDeSign.Exclude Then

                        lReturnResult = False

                    End If

                End If

            Next

        End If

        Return lReturnResult

    End Function


#Region "REMOVE"

    ''' <summary>
    ''' Removes the drilldown from one area, with three filter-space cases. With the sort-info
    ''' capability and a sorted display, the base removes the whole drilldown and its space lines
    ''' are cleared. If a state selection also exists, only the space side is dropped and the filter
    ''' space stops using the element, without the base. Otherwise the base removes it. For the
    ''' filter state, a successful base removal is followed by clearing the state lines, and every
    ''' other case goes to the base.
    ''' </summary>
    Overrides Function Remove(ByVal iRemoveInfo As QDbDeleteInfo, _
                     Optional ByRef eWhereUsed As QDcWhereUsedInfo = Nothing) As Boolean

        Dim lResult As Boolean = False
        Dim lFilterSpace As QDbAreaFilterSpace = Nothing
        Dim lRemoveList As QDcElement = _
            New QDcElement(QDgGlobal.DisplayClassAndMethod() & "- RemoveList")


        If IsSelectionSpace AndAlso iRemoveInfo.AreaType = QDeAreaType.FilterSpace Then
            'If the filter area is context menu is invoked
            lFilterSpace = DirectCast(ParentArea(QDeAreaType.FilterSpace), QDbAreaFilterSpace)
            If QDgCapabilities.IsFilterWithSortInfo AndAlso Not lFilterSpace Is Nothing AndAlso lFilterSpace.SortedDisplay.ValueResolved Then
                'sorted filter should and state is not required to be checked.
                'Because of sorted filter the drilldown should be removed completely.
                lResult = MyBase.Remove(iRemoveInfo, eWhereUsed)
                If lResult Then
                    Me.SelectionLinesSpace.Clear()
                    pIsDisposing = False
                End If
            ElseIf IsSelectionState Then
                ' Success is reported without calling the base, because the drilldown still has
                ' its state selection.
                lResult = True
                If Not lFilterSpace Is Nothing Then
                    lFilterSpace.UsingRemove(Me)
                End If
                Me.SelectionLinesSpace.Clear()
            Else
                lResult = MyBase.Remove(iRemoveInfo, eWhereUsed)

            End If
        ElseIf (IsSelectionState AndAlso _
                 iRemoveInfo.AreaType = QDeAreaType.FilterState) Then
            lResult = MyBase.Remove(iRemoveInfo, eWhereUsed)
            If lResult Then
                ' A failed base removal leaves the state lines intact.
                Me.SelectionLinesState.Clear()
            End If
        Else
            lResult = MyBase.Remove(iRemoveInfo, eWhereUsed)
        End If

        Return lResult

    End Function

#End Region

#Region "Save"

    ''' <summary>
    ''' Returns the highest format version the current settings need, starting from the base value.
    ''' Example: a base of 100 with a non-default IsEmpty gives 102, a non-default IniViewPrio
    ''' raises it to 103, and an attribute in Using that reports 110 raises it to 110.
    ''' </summary>
    Public Overrides Readonly Property VersionToSave As Integer
        Get

            Dim lResult As Integer = MyBase.VersionToSave()

            If QDgGlobal.TypeChecks.IsDrilldown(Me) Then
                '*****KNA1.1.2008 & Powerbase 2008.1
                'Save routine shall be modified as the above metadata is not added.
                If CType(IsEmpty, QDpString).IsDefault = False Then
                    ' Math.Max keeps the highest requirement found so far, so the order of these
                    ' checks does not change the result.
                    lResult = Math.Max(lResult, 102)
                End If
                If CType(F4QueryExec, QDpString).IsDefault = False Then
                    lResult = Math.Max(lResult, 102)
                End If
                If CType(HierarchyDisaggregation, QDpString).IsDefault = False Then
                    lResult = Math.Max(lResult, 102)
                End If
                '2008.1 Dynamic view will be introduced.Update name as INIVIEW_PRIO_DISPLAY 
                If CType(IniViewPrio, QDpString).IsDefault = False Then
                    lResult = Math.Max(lResult, 103)
                End If
                ' Unlike the checks above, this one raises the version when postable-node
                ' suppression is still at its default and the capability flag for that default is
                ' set.
                If HierarchySuppressPostableNodes.IsDefault AndAlso _
                   QDgCapabilities.HierarchySuppressPostableNodesEnableDefault Then
                    lResult = Math.Max(lResult, 128)
                End If

            End If

            ' Attributes in Using are included whether or not the IsDrilldown check passed.
            For Each lAttribute As QDbElement In [Using]
                If TypeOf lAttribute Is QDbAttribute Then
                    lResult = Math.Max(lResult, lAttribute.VersionToSave)
                End If
            Next

            Return lResult

        End Get
    End Property

#End Region

#Region "Drilldown Characteristic to set the Text Pool texts for Myname"


    ''' <summary>
    ''' Fills in settings from another drilldown of the same characteristic. A property is taken
    ''' over only when it is still at its default here and holds a non-default value there, so
    ''' explicit settings on this element are not overwritten. For a different characteristic
    ''' nothing changes.
    ''' </summary>
    Public Sub ResolveProperties(ByVal iDrilldown As QDbDrilldown)

        If iDrilldown.Characteristic Is Characteristic Then

            ' Text follows the same default-only rule, so a caption already set on this drilldown
            ' is kept.
            If CType(Text, QDpString).IsDefault AndAlso Not (CType(iDrilldown.Text, QDpString).IsDefault) Then
                Text.Value = iDrilldown.Text.Value
            End If

            If (CType(ValuePresentation, QDpString).IsDefault) AndAlso Not (CType(iDrilldown.ValuePresentation, QDpString).IsDefault) Then
                ValuePresentation.Value = iDrilldown.ValuePresentation.Value
            End If

            If (CType(ValuePresentationText, QDpString).IsDefault) AndAlso Not (CType(iDrilldown.ValuePresentationText, QDpString).IsDefault) Then
                ValuePresentationText.Value = iDrilldown.ValuePresentationText.Value
            End If

            If CType(SortObject, QDpString).IsDefault AndAlso Not (CType(iDrilldown.SortObject, QDpString).IsDefault) Then
                SortObject.Value = iDrilldown.SortObject.Value
            End If


            If CType(SortDirection, QDpString).IsDefault AndAlso Not (CType(iDrilldown.SortDirection, QDpString).IsDefault) Then
                SortDirection.Value = iDrilldown.SortDirection.Value
            End If

            If CType(SortType, QDpString).IsDefault AndAlso Not (CType(iDrilldown.SortType, QDpString).IsDefault) Then
                SortType.Value = iDrilldown.SortType.Value
            End If

            If CType(DisplayResult, QDpString).IsDefault AndAlso Not (CType(iDrilldown.DisplayResult, QDpString).IsDefault) Then
                DisplayResult.Value = iDrilldown.DisplayResult.Value
            End If

            ' The hierarchy is handled as a whole. When this drilldown has no hierarchy and the
            ' other one does, its presentation hierarchy and active flag are both taken over,
            ' regardless of defaults.
            If Not (Me.WithHierarchy) AndAlso iDrilldown.WithHierarchy Then
                Me.PresentationHierarchy = iDrilldown.PresentationHierarchy
                Me.HierarchyActive.Value = iDrilldown.HierarchyActive.Value
            End If


            If (CType(HierarchyChildPosition, QDpString).IsDefault) AndAlso Not (CType(iDrilldown.HierarchyChildPosition, QDpString).IsDefault) Then
                HierarchyChildPosition.Value = iDrilldown.HierarchyChildPosition.Value
            End If


            If CType(HierarchyExpandLevel, QDpString).IsDefault AndAlso Not (CType(iDrilldown.HierarchyExpandLevel, QDpString).IsDefault) Then
                HierarchyExpandLevel.Value = iDrilldown.HierarchyExpandLevel.Value
            End If

            If CType(HierarchySuppressParentsWithOneChild, QDpString).IsDefault AndAlso Not (CType(iDrilldown.HierarchySuppressParentsWithOneChild, QDpString).IsDefault) Then
                HierarchySuppressParentsWithOneChild.Value = iDrilldown.HierarchySuppressParentsWithOneChild.Value
            End If
            If HierarchySuppressPostableNodes.IsDefault AndAlso Not (iDrilldown.HierarchySuppressPostableNodes.IsDefault) Then
                HierarchySuppressPostableNodes.Value = iDrilldown.HierarchySuppressPostableNodes.Value
            End If
            If CType(HierarchySortDirection, QDpString).IsDefault AndAlso Not (CType(iDrilldown.HierarchySortDirection, QDpString).IsDefault) Then
                HierarchySortDirection.Value = iDrilldown.HierarchySortDirection.Value
            End If

            If CType(HierarchySortType, QDpString).IsDefault AndAlso Not (CType(iDrilldown.HierarchySortType, QDpString).IsDefault) Then
                HierarchySortType.Value = iDrilldown.HierarchySortType.Value
            End If

            If CType(HierarchyDisaggregation, QDpString).IsDefault AndAlso Not (CType(iDrilldown.HierarchyDisaggregation, QDpString).IsDefault) Then
                HierarchyDisaggregation.Value = iDrilldown.HierarchyDisaggregation.Value
            End If

            If CType(IsEmpty, QDpString).IsDefault AndAlso Not (CType(iDrilldown.IsEmpty, QDpString).IsDefault) Then
                IsEmpty.Value = iDrilldown.IsEmpty.Value
            End If

            If CType(F4QueryDesign, QDpString).IsDefault AndAlso Not (CType(iDrilldown.F4QueryDesign, QDpString).IsDefault) Then
                F4QueryDesign.Value = iDrilldown.F4QueryDesign.Value
            End If

            If CType(F4QueryExec, QDpString).IsDefault AndAlso Not (CType(iDrilldown.F4QueryExec, QDpString).IsDefault) Then
                F4QueryExec.Value = iDrilldown.F4QueryExec.Value
            End If

            If RestrictOnlyOneValue.IsDefault AndAlso Not (iDrilldown.RestrictOnlyOneValue.IsDefault) Then
                RestrictOnlyOneValue.Value = iDrilldown.RestrictOnlyOneValue.Value
            End If

        End If

    End Sub

    'Select variables used in switches for characteristic and properties
    Protected Overrides Sub GetSwitchDependencies(ByVal cElements As QDcElement)

        ' After the base dependencies, this adds the conditions and exceptions that list this
        ' drilldown in WhereUsed, plus the attribute elements in its Using collection.
        MyBase.GetSwitchDependencies(cElements)
        'now find the conditions, where this variable is used
        For Each lWU As QDbElement In WhereUsed
            Select Case True
                Case TypeOf lWU Is QDbCondition
                    cElements.Add(lWU, True)
                Case TypeOf lWU Is QDbException
                    cElements.Add(lWU, True)
            End Select
        Next
        'Now the attribute and the drilldown needs to be added in the cElements, the remaining conditions will
        'be added in the refresh method
        For Each lCandidateAttribute As QDbElement In [Using]
            If TypeOf lCandidateAttribute Is QDbAttribute Then
                cElements.Add(lCandidateAttribute, True)
            End If
        Next
    End Sub

#End Region

End Class
