' Defines an abstract base for technical characteristics whose value lists are normally built on
' the client rather than read from the backend, plus a concrete subclass for scaling factors.
' Shared fields hold one instance per meta characteristic, each obtained through its type's Create
' factory. Every constructed instance subscribes to one shared InitializeMeta event, so
' OnInitializeMeta empties the values of all of them at once. FromTable switches an instance to
' backend loading when the backend row carries its own name. Otherwise the base LoadValues returns
' False, and subclasses such as the scaling factor then create their values themselves.
Imports com.sap.bi.et.Communication

''' <summary>
''' Superclass for InfoObjects for which a meta model exists. 
''' Superclass for SAP delivery characteristics.
''' </summary>
''' <remarks></remarks>
Friend MustInherit Class QDmMetaBase
    Inherits QDbCharacteristic
    Implements IQDLoadOnDemand

    ''' <summary>
    ''' True from construction until FromTable sees a backend row with this object's name; while
    ''' True, the base LoadValues skips the backend and returns False.
    ''' </summary>
    Protected pValuesLocalOnly As Boolean
    ''' <summary>
    ''' IsAllowed reports this flag directly; no shown code assigns it, so it keeps the Boolean
    ''' default False unless a subclass sets it.
    ''' </summary>
    Protected pLoadOnDemand As Boolean

#Region "Event InitializeMeta"
    Private Delegate Sub InitializeMetaEventHandler()

    ''' <summary>
    ''' Because the event is Shared, handlers from every instance land in one invocation list, and
    ''' raising it once reaches all of them.
    ''' </summary>
    Private Shared Event InitializeMeta As InitializeMetaEventHandler
    ''' <summary>
    ''' Clears the value lists of every instance constructed so far. The handlers are never removed,
    ''' so the event also keeps those instances referenced.
    ''' </summary>
    Public Shared Sub OnInitializeMeta()
        RaiseEvent InitializeMeta()
    End Sub
#End Region

#Region "Metamodel"

    Shared Sub New()
        ' Declared so that the shared initializers below run on first use and not earlier:
        ' Mono runs them early for a class without one, while QDgGlobal.InfoObjects is Nothing.
    End Sub

    ''' <summary>
    ''' For QDmScalingFactor, Create returns the object already registered under its name in
    ''' QDgGlobal.InfoObjects if there is one, else a new instance. These initializers run in
    ''' declaration order when the shared constructor fires on first use of the class.
    ''' </summary>
    Friend Shared MetaKeyfigure As QDmKeyfigure = QDmKeyfigure.Create
    Friend Shared MetaDate As QDmDate = QDmDate.Create
    Friend Shared MetaCalendarDay As QDmCalendarDay = QDmCalendarDay.Create
    Friend Shared MetaHierarchyVersion As QDmHierarchyVersion = QDmHierarchyVersion.Create
    Friend Shared MetaHierarchyNode As QDmHierarchyNode = QDmHierarchyNode.Create
    Friend Shared MetaCurrency As QDmCurrency = QDmCurrency.Create
    Friend Shared MetaTranslationTypeCurrency As QDmTranslationTypeCurrency = QDmTranslationTypeCurrency.Create
    Friend Shared MetaUnit As QDmUnit = QDmUnit.Create
    Friend Shared MetaTranslationTypeUnit As QDmTranslationTypeUnit = QDmTranslationTypeUnit.Create
    Friend Shared MetaCondition As QDmCondition = QDmCondition.Create
    Friend Shared MetaException As QDmException = QDmException.Create
    Friend Shared MetaStructure As QDmStructure = QDmStructure.Create
    Friend Shared MetaStructureAll As QDmStructureAll = QDmStructureAll.Create
    Friend Shared MetaValue As QDmValue = QDmValue.Create
    Friend Shared MetaRow As QDmRow = QDmRow.Create
    Friend Shared MetaColumn As QDmColumn = QDmColumn.Create
    Friend Shared MetaText As QDmText = QDmText.Create
    Friend Shared MetaFormula As QDmFormula = QDmFormula.Create
    Friend Shared MetaVariable As QDmVariable = QDmVariable.Create
    Friend Shared MetaFormulaCollision As QDmFormulaCollision = QDmFormulaCollision.Create
    Friend Shared MetaOperatorGroup As QDmOperatorGroup = QDmOperatorGroup.Create

    ' Layout
    Friend Shared MetaScalingFactor As QDmScalingFactor = QDmScalingFactor.Create
    Friend Shared MetaDecimalPlaces As QDmDecimalPlaces = QDmDecimalPlaces.Create
    Friend Shared MetaValuePresentation As QDmValuePresentation = QDmValuePresentation.Create
    Friend Shared MetaValuePresentationText As QDmValuePresentationText = QDmValuePresentationText.Create
    Friend Shared MetaDataChange As QDmDataChange = QDmDataChange.Create
    Friend Shared MetaResultCols As QDmResultCols = QDmResultCols.Create
    Friend Shared MetaResultRows As QDmResultRows = QDmResultRows.Create
    Friend Shared MetaZeroSuppression As QDmZeroSuppression = QDmZeroSuppression.Create
    Friend Shared MetaZeroSuppressionUsage As QDmZeroSuppressionUsage = QDmZeroSuppressionUsage.Create
    Friend Shared MetaSignPresentation As QDmSignPresentation = QDmSignPresentation.Create
    Friend Shared MetaZeroPresentation As QDmZeroPresentation = QDmZeroPresentation.Create
    Friend Shared MetaDisplayResult As QDmDisplayResult = QDmDisplayResult.Create
    Friend Shared MetaIsEmpty As QDmIsEmpty = QDmIsEmpty.Create
    Friend Shared MetaActualData As QDmActualData = QDmActualData.Create

    ' NLS 2004s
    Friend Shared MetaAddNLS As QDmAddNLS = QDmAddNLS.Create

    ' NLS 2005
    Friend Shared MetaWithVariable As QDmWithVariable = QDmWithVariable.Create

    ' Variable
    Friend Shared MetaProcessingType As QDmProcessingType = QDmProcessingType.Create
    Friend Shared MetaVariableType As QDmVariableType = QDmVariableType.Create
    Friend Shared MetaParameterSelection As QDmParameterSelection = QDmParameterSelection.Create
    Friend Shared MetaEntryType As QDmEntryType = QDmEntryType.Create
    Friend Shared MetaReplaceWith As QDmReplaceWith = QDmReplaceWith.Create
    Friend Shared MetaReplaceAttribute As QDmReplaceAttribute = QDmReplaceAttribute.Create
    Friend Shared MetaReplaceObject As QDmReplaceObject = QDmReplaceObject.Create
    Friend Shared MetaReplaceInterval As QDmReplaceInterval = QDmReplaceInterval.Create

    ' Restricted Keyfigure
    Friend Shared MetaDimensionSign As QDmDimensionSign = QDmDimensionSign.Create
    Friend Shared MetaAggregationException As QDmAggregationException = QDmAggregationException.Create
    Friend Shared MetaCharacteristic As QDmCharacteristic = QDmCharacteristic.Create
    Friend Shared MetaCharacteristicWithEmptyValue As QDmCharacteristicWithEmptyValue = QDmCharacteristicWithEmptyValue.Create

    ' Input Ready Query
    Friend Shared MetaInputMode As QDmInputMode = QDmInputMode.Create
    Friend Shared MetaInputModeFormula As QDmInputModeFormula = QDmInputModeFormula.Create

    ' Local Aggregation
    Friend Shared MetaLocalAggregationAxis As QDmLocalAggregationAxis = QDmLocalAggregationAxis.Create
    Friend Shared MetaLocalAggregationOnItems As QDmLocalAggregationOnItems = QDmLocalAggregationOnItems.Create
    Friend Shared MetaLocalAggregationOnResult As QDmLocalAggregationOnResult = QDmLocalAggregationOnResult.Create

    ' Sort
    Friend Shared MetaSortType As QDmSortType = QDmSortType.Create
    Friend Shared MetaSortDirection As QDmSortDirection = QDmSortDirection.Create
    Friend Shared MetaSortObject As QDmSortObject = QDmSortObject.Create

    ' Hierarchy
    Friend Shared MetaHierarchySortType As QDmHierarchySortType = QDmHierarchySortType.Create
    Friend Shared MetaHierarchyChildPosition As QDmHierarchyChildPosition = QDmHierarchyChildPosition.Create
    Friend Shared MetaHierarchySuppressParentsWithOneChild As QDmHierarchySuppressParentsWithOneChild = QDmHierarchySuppressParentsWithOneChild.Create
    Friend Shared MetaHierarchySuppressPostableNodes As QDmHierarchySuppressPostableNodes = QDmHierarchySuppressPostableNodes.Create
    Friend Shared MetaHierarchyExpandLevel As QDmHierarchyExpandLevel = QDmHierarchyExpandLevel.Create

    ' Characteristic Properties (dynamic member property)
    Friend Shared MetaCharacteristicRowsCols As QDmCharacteristicRowsCols = QDmCharacteristicRowsCols.Create
    Friend Shared MetaCharacteristicAssignment As QDmCharacteristicAssignment = QDmCharacteristicAssignment.Create

    ' Conditions / Exceptions
    Friend Shared MetaConditionType As QDmConditionType = QDmConditionType.Create
    Friend Shared MetaOperator As QDmOperator = QDmOperator.Create
    Friend Shared MetaExceptionPresentationOnCells As QDmExceptionPresentationOnCells = QDmExceptionPresentationOnCells.Create
    Friend Shared MetaExceptionPresentationOnTuple As QDmExceptionPresentationOnTuple = QDmExceptionPresentationOnTuple.Create
    Friend Shared MetaExceptionType As QDmExceptionType = QDmExceptionType.Create
    Friend Shared MetaCellRestrictionOperator As QDmExceptionCellRestrictionOperator = QDmExceptionCellRestrictionOperator.Create
    Friend Shared MetaAlertLevel As QDmAlertLevel = QDmAlertLevel.Create
    Friend Shared MetaCuDim As QDmCuDim = QDmCuDim.Create

    ' Hier Rest
    Friend Shared MetaHierRest As QDmHierRest = QDmHierRest.Create

    ' Design Time Properties (unordered)
    Friend Shared MetaMemberAccessMode As QDmMemberAccessMode = QDmMemberAccessMode.Create
    Friend Shared MetaDrillState As QDmDrillstate = QDmDrillstate.Create
    Friend Shared MetaHidden As QDmHidden = QDmHidden.Create

    ' Disaggregation
    Friend Shared MetaDisaggregation As QDmDisaggregation = QDmDisaggregation.Create
    Friend Shared MetaDisaggregationNO2 As QDmDisaggregationNO2 = QDmDisaggregationNO2.Create
    Friend Shared MetaDisaggregationFunction As QDmDisaggregationFunction = QDmDisaggregationFunction.Create
    Friend Shared MetaHierarchyDisaggregation As QDmHierarchyDisaggregation = QDmHierarchyDisaggregation.Create

    ' Web Laufzeitfehler 17972
    Friend Shared MetaIniViewPrio As QDmIniViewPrio = QDmIniViewPrio.Create

    Friend Shared MetaValueSet As QDmValueSet = QDmValueSet.Create

    Friend Shared MetaVisualizationLevel As QDmVisualizationLevel = QDmVisualizationLevel.Create

    Friend Shared MetaCumulated As QDmCumulated = QDmCumulated.Create


#End Region

    ''' <summary>
    ''' The constant each subclass returns here also goes to the base constructor, and the Name
    ''' property below returns it.
    ''' </summary>
    Protected MustOverride ReadOnly Property InfoObjectName() As String

    ''' <summary>
    ''' Marks the object as a technical characteristic whose values exist and are local-only by
    ''' default, so no backend request is needed to obtain them.
    ''' </summary>
    Protected Sub New(ByVal iName As String)
        MyBase.New(iName)

        pInfoObjectType = QDeInfoObjectType.Characteristic

        ' automatically get the values for those characteristics,
        ' because the values are cheap.
        ' With values the member property is created for free.
        pValuesExist = True

        ' FromTable may reset this to False later; until then LoadValues never reaches the
        ' backend.
        pValuesLocalOnly = True

        ' Diese Merkmale sind technische Merkmale, die in den Stammdaten nicht auftauchen.
        pIsTechnical = True

        ' Each new instance adds one handler, so raising InitializeMeta clears this instance's
        ' Values together with all the others.
        AddHandler InitializeMeta, AddressOf InitializeMetaHandler
    End Sub

    Private Sub InitializeMetaHandler()
        ' Any values created earlier are dropped, so the list stays empty until something fills it
        ' again.
        Values.Clear()
    End Sub

    Friend Overrides Sub FromTable(ByVal isInfoObject As RZX0.RSZ_X_COBPRO, ByVal itCompound As RZX0.RSZ_X_IOBJ_CMPTable)
        MyBase.FromTable(isInfoObject, itCompound)
        ' Name binds to the Overloads property of this class, which returns InfoObjectName. Only a
        ' backend row whose IOBJNM equals that constant, for example "1SCALING_FACTOR", enables
        ' backend loading.
        If Name = isInfoObject.IOBJNM Then
            pValuesLocalOnly = False
        End If
    End Sub

    ''' <summary>
    ''' Get the values from backend.
    ''' Meta-objects are already filled during initial load.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function LoadValues() As Boolean
        ' Returning False for local-only objects is the signal subclass overrides use to fall back
        ' to building their own values.
        If pValuesLocalOnly = False Then
            Return MyBase.LoadValues()
        Else
            Return False
        End If
    End Function

    Public Overrides Function GetValues(Optional ByVal iReload As Boolean = False) As Boolean Implements IQDLoadOnDemand.GetValues
        ' Delegates unchanged; the override exists to bind the inherited method to
        ' IQDLoadOnDemand.GetValues.
        Return MyBase.GetValues(iReload)
    End Function

    Public Overridable ReadOnly Property IsAllowed() As Boolean Implements IQDLoadOnDemand.IsAllowed
        Get
            Return pLoadOnDemand
        End Get
    End Property

    ''' <summary>
    ''' The setter discards its argument, so the loaded state can only change through Values.Loaded.
    ''' </summary>
    Public Overridable Property Loaded() As Boolean Implements IQDLoadOnDemand.Loaded
        Get
            Return Values.Loaded
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    ''' <summary>
    ''' The setter ignores assignments, so the name always stays the subclass constant, whatever
    ''' callers write.
    ''' </summary>
    Public Overloads Property Name() As String
        Get
            Return InfoObjectName
        End Get
        Set(ByVal Value As String)
        End Set
    End Property

End Class

Friend Class QDmScalingFactor
    Inherits QDmMetaBase

    ''' <summary>
    ''' Serves as the constructor argument, the lookup key in QDgGlobal.InfoObjects and the name
    ''' FromTable compares against.
    ''' </summary>
    Private Const cInfoObjectName As String = "1SCALING_FACTOR"
    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    ''' <summary>
    ''' Protected, so outside code obtains instances through Create, which reuses an already
    ''' registered object.
    ''' </summary>
    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub

    ''' <summary>
    ''' An existing entry is returned as is. A fresh instance is only constructed here, not added to
    ''' QDgGlobal.InfoObjects. The type check runs before the DirectCast, which would throw
    ''' InvalidCastException for an entry of another type.
    ''' </summary>
    Public Shared Function Create() As QDmScalingFactor
        Dim lInfoObject As QDbInfoObject = QDgGlobal.InfoObjects(cInfoObjectName)
        If lInfoObject Is Nothing Then
            lInfoObject = New QDmScalingFactor
        End If
        CreateTypeCheck(lInfoObject, GetType(QDmScalingFactor))

        Return DirectCast(lInfoObject, QDmScalingFactor)
    End Function

    Public Overrides Function LoadValues() As Boolean
        ' The fallback runs whenever the base returns False, which happens for local-only objects
        ' or when the backend load itself fails.
        If MyBase.LoadValues = False Then
            ' Backend does not support scaling factors
            If QDgCapabilities.IsNumberInfoAvailable Then
                ' Key k stands for the factor 10^k, with labels formatted in the backend culture.
                ' For example, k = 3 formats 1000 with "{0:n0}", giving "1,000" under en-US and
                ' "1.000" under de-DE.
                Dim lProvider As IFormatProvider = QDgGlobal.CultureInfoBackend
                CreateValue("0", String.Format(lProvider, "{0:n0}", 1))
                CreateValue("1", String.Format(lProvider, "{0:n0}", 10))
                CreateValue("2", String.Format(lProvider, "{0:n0}", 100))
                CreateValue("3", String.Format(lProvider, "{0:n0}", 1000))
                CreateValue("4", String.Format(lProvider, "{0:n0}", 10000))
                CreateValue("5", String.Format(lProvider, "{0:n0}", 100000))
                CreateValue("6", String.Format(lProvider, "{0:n0}", 1000000))
                CreateValue("7", String.Format(lProvider, "{0:n0}", 10000000))
                CreateValue("8", String.Format(lProvider, "{0:n0}", 100000000))
                ' 1000000000 still fits in Integer, so the largest factor formats without
                ' overflow.
                CreateValue("9", String.Format(lProvider, "{0:n0}", 1000000000))
            Else
                ' Without number info the labels come from QDgGlobal.TextPool by text id, with the
                ' English-formatted literal passed as the second argument. The keys "0" to "9"
                ' match the other branch, so stored values mean the same either way.
                CreateValue("0", QDgGlobal.TextPool("187", "1"))
                CreateValue("1", QDgGlobal.TextPool("188", "10"))
                CreateValue("2", QDgGlobal.TextPool("189", "100"))
                CreateValue("3", QDgGlobal.TextPool("190", "1,000"))
                CreateValue("4", QDgGlobal.TextPool("191", "10,000"))
                CreateValue("5", QDgGlobal.TextPool("192", "100,000"))
                CreateValue("6", QDgGlobal.TextPool("193", "1,000,000"))
                CreateValue("7", QDgGlobal.TextPool("194", "10,000,000"))
                CreateValue("8", QDgGlobal.TextPool("195", "100,000,000"))
                CreateValue("9", QDgGlobal.TextPool("196", "1,000,000,000"))
            End If
            ' Set after either branch, so the fallback path always reports success even though the
            ' backend returned nothing.
            Values.Loaded = True
        End If
        ' When the base load succeeded, this simply returns the Values.Loaded state that the base
        ' load left behind.
        Return Values.Loaded
    End Function


End Class
