' Represents a query cell that refers to other cells. It adds the shared cell behaviour to a
' general query element by delegating to one QDbCell helper held in mCell. Table reads and writes,
' delete lists, display, commands, switches and parent lookups usually run the base QDbElement
' step and then the helper step. In this way each side fills its own part of the same rows, lists
' or views. Create reuses an element already registered under a Uid, and the shared Empty instance
' serves as a placeholder. Cell type, aggregation type and several defaults are derived here from
' the two coordinates and the helper's values.
Option Explicit On
Option Strict On

Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.Communication.RZX0
Imports com.sap.bi.et.Communication.IRZX0
Imports BExCommon

''' -----------------------------------------------------------------------
''' Class:  	QDbCellReference
'''
''' Corresponding table: RSZ_ELTDIR, RSZ_X_ELTXREF, RSZ_X_CEL
''' <summary>
''' Superclass for any reference to more than one cell
''' </summary>
''' <remarks>
''' </remarks>
''' <history>
''' </history>
''' -----------------------------------------------------------------------
''' 
Class QDbCellReference
    Inherits QDbElement
    Implements IQDCell, IQDPropertyProvider

#Region "Sub component access"
    ''' <summary>
    ''' Cell helper created with this element as its owner; most overrides below forward to it,
    ''' either alone or after the base step.
    ''' </summary>
    Private mCell As New QDbCell(Me)
#End Region

#Region "Constructor, class methods, and class properties"
    ''' <summary>
    ''' Called from both constructors to set the element type, subtype, icon and the query tables
    ''' this element reads and writes; the table flags are added together into one QueryTableName
    ''' value.
    ''' </summary>
    Private Sub Init()
        pElementType = QDeElementType.Cell
        pElementSubType = QDeElementType.Cell
        pIconId = QDgConstants.IconId.Cell
        pRequiredTables = CType(QueryTableName.RSZ_XREF_DATA + _
                          QueryTableName.RSZ_XREF_TEXT + _
                          QueryTableName.RSZ_ATTENTION + _
                          QueryTableName.RSZ_X_ELTXREF + _
                          QueryTableName.RSZ_X_ELTPROP + _
                          QueryTableName.RSZ_X_CEL + _
                          QueryTableName.RSZ_X_CELDEP + _
                          QueryTableName.RSZ_X_CELDYNFIL + _
                          QueryTableName.RSZ_X_CELFILTER, QueryTableName)
        'Also: Graph
    End Sub

    ''' <summary>
    ''' Required for registration of type of instances of Me at 'Instanciable'
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' Created          02-Feb-2007
    ''' </history>
    Public Overrides Function EmptyInstance() As QDbElement
        ' Returns the shared placeholder rather than a new object, so every caller gets the same
        ' instance.
        Return Empty
    End Function

#Region "Template for constructors and class methods"
    Public Sub New()
        MyBase.New()
        Init()
    End Sub

    Public Sub New(ByVal iUid As String)
        MyBase.New(iUid)
        Init()
    End Sub

    ''' <summary>
    ''' Looks up the global element registry by Uid first. An existing element of this class is
    ''' returned as is, and a missing one is created. An existing element of any other class raises
    ''' QDxElementException carrying its Uid instead of producing a second object.
    ''' </summary>
    Friend Shared Function Create(ByVal iUid As String) As QDbCellReference
        Dim oDbElement As QDbElement = QDgGlobal.Elements(iUid)
        If oDbElement Is Nothing Then
            oDbElement = New QDbCellReference(iUid)
        ElseIf TypeOf oDbElement Is QDbCellReference = False Then
            Throw New QDxElementException(String.Format("Element {0} ({1}) is of type {2}, requested type is {3}.", _
                                                        oDbElement.Text.Value, oDbElement.Uid, oDbElement.GetType.Name, _
                                                        GetType(QDbCellReference).Name)) With {.Uid = oDbElement.Uid}
        End If
        Return CType(oDbElement, QDbCellReference)
    End Function
#End Region
#End Region

#Region "Identifiers (Uid + ElementType + Parent-Child-Relationship)"
    Public Overrides ReadOnly Property IsInitial() As Boolean
        Get
            ' The element is initial only when both the base part and the cell helper are initial;
            ' a non-initial base ends the check before the helper is asked.
            If Not MyBase.IsInitial Then Return False
            Return mCell.IsInitial
        End Get
    End Property
    Public Overrides Function ParentComponent() As QDbElement
        ' The base parent is handed to the helper, which decides the parent to report.
        Return mCell.ParentComponent(MyBase.ParentComponent)
    End Function

#End Region

#Region "Static Properties"
    ''' <summary>
    ''' Empty instance of object Dummy
    ''' </summary>
    ''' <remarks>
    ''' Never <see cref="Lock">locked</see>, can't be locked, is used instead 
    ''' of Nothing.
    ''' </remarks>
    ''' <history>
    ''' Created 		May, 30, 2006
    ''' </history>
    Public Shared ReadOnly Empty As QDbCellReference
    ''' <summary>
    ''' Runs once for the type before its first use and gives the placeholder fixed property values,
    ''' which code reading Empty then sees.
    ''' </summary>
    Shared Sub New()
        Empty = New QDbCellReference
        Empty.Name.Value = ""
        ' The placeholder's display text is taken from QDgGlobal.TextPool under key 241, with the
        ' given English text passed along.
        Empty.Text.Value = QDgGlobal.TextPool("241", "New cell reference")
        Empty.SignInversion.Value = False
        Empty.ScalingFactor.Value = ""
        Empty.DecimalPlaces.Value = ""
        Empty.TargetCurrency.Value = QDbValue.Empty
        Empty.ConversionTypeCurrency.Value = QDbValue.Empty
        Empty.FormulaCollision.Value = CStr(3)
        Empty.Hidden.Value = ""
        Empty.Highlight.Value = False
    End Sub
#End Region

#Region "Properties (Mixed-In) subsequently transferred to QDbCell"

#Region "Properties (within composite 'Cell')"

#Region "Properties implementing those of interface IQDCell"

    ''' <summary>
    ''' Both coordinates are stored only in the helper; this class passes them through, and CellType
    ''' below reads them back.
    ''' </summary>
    Public Property Coordinate1() As IQDStructureMember Implements QDmCell.IQDCell.Coordinate1
        Get
            Return mCell.Coordinate1
        End Get
        Set(ByVal Value As IQDStructureMember)
            mCell.Coordinate1 = Value
        End Set
    End Property

    Public Property Coordinate2() As IQDStructureMember Implements QDmCell.IQDCell.Coordinate2
        Get
            Return mCell.Coordinate2
        End Get
        Set(ByVal Value As IQDStructureMember)
            mCell.Coordinate2 = Value
        End Set
    End Property


    Public ReadOnly Property CellType() As QDeCellType Implements QDmCell.IQDCell.CellType
        Get
            ' A cell with both coordinates set is a Mark cell; if either is Nothing it is
            ' External. Example: Coordinate1 set and Coordinate2 Nothing gives External.
            If Not Coordinate1 Is Nothing AndAlso Not Coordinate2 Is Nothing Then
                Return QDeCellType.Mark

            Else
                Return QDeCellType.External
            End If
        End Get
    End Property

#End Region

#Region "QDbElement properties 'overwarmed' for specific behaviour "
    ''' <summary>
    ''' Reads come from the helper, while writes go to the base element.
    ''' </summary>
    Public Overrides Property AreaType() As QDeAreaType
        Get
            Return mCell.AreaType
        End Get
        Set(ByVal Value As QDeAreaType)
            MyBase.AreaType = Value
        End Set
    End Property

    Private ReadOnly Property TextDefault() As String Implements QDmCell.IQDCell.TextDefault
        Get
            Return mCell.TextDefault
        End Get
    End Property

    'Only for Back End Reasons:
    Protected ReadOnly Property InputModeDefault() As String Implements QDmCell.IQDCell.InputModeDefault
        Get
            ' When the helper's InputMode value is "#", the base default is returned instead; any
            ' other value, an empty string included, is returned unchanged. The Disaggregation
            ' defaults below follow the same rule.
            InputModeDefault = mCell(InputMode)
            If InputModeDefault = "#" Then InputModeDefault = MyBase.InputModeDefault
        End Get
    End Property

    Public ReadOnly Property DisaggregationDefault() As String Implements QDmCell.IQDCell.DisaggregationDefault
        Get
            DisaggregationDefault = mCell(Disaggregation)
            If DisaggregationDefault = "#" Then DisaggregationDefault = MyBase.DisaggregationDefault
        End Get
    End Property

    ''' <summary>
    ''' Takes the key figure of the first coordinate that is a key figure and returns its general
    ''' aggregation type, or Nil when none qualifies.
    ''' </summary>
    Public ReadOnly Property AggregationType() As QDeAggregationType
        Get
            Dim lAggregationType As QDeAggregationType = QDeAggregationType.Nil

            Dim lKeyfigure As IQDPropertiesKeyfigure = Nothing

            ' Coordinate1 takes precedence. If it is a key figure but not a QDbSelection,
            ' Coordinate2 is never examined and the result stays Nil.
            If Not mCell.Coordinate1 Is Nothing AndAlso mCell.Coordinate1.IsKeyfigure Then

                If TypeOf mCell.Coordinate1 Is QDbSelection Then
                    lKeyfigure = CType(mCell.Coordinate1, QDbSelection).Keyfigure
                End If

            ElseIf Not mCell.Coordinate2 Is Nothing AndAlso mCell.Coordinate2.IsKeyfigure Then

                If TypeOf mCell.Coordinate2 Is QDbSelection Then
                    lKeyfigure = CType(mCell.Coordinate2, QDbSelection).Keyfigure
                End If

            End If

            ' Only a key figure that also implements IQDKeyfigure yields an aggregation type; any
            ' other kind leaves Nil.
            If Not lKeyfigure Is Nothing _
            AndAlso TypeOf lKeyfigure Is IQDKeyfigure Then
                lAggregationType = CType(lKeyfigure, IQDKeyfigure).AggregationGeneral
            End If

            Return lAggregationType

        End Get
    End Property

    Public ReadOnly Property DisaggregationFunctionDefault() As String _
    Implements QDmCell.IQDCell.DisaggregationFunctionDefault
        Get
            DisaggregationFunctionDefault = mCell(DisaggregationFunction)
            If DisaggregationFunctionDefault = "#" Then DisaggregationFunctionDefault = _
                MyBase.DisaggregationFunctionDefault
        End Get
    End Property

    Public ReadOnly Property DisaggregationNO2Default() As String
        Get
            DisaggregationNO2Default = mCell(DisaggregationNO2)
            If DisaggregationNO2Default = "#" Then DisaggregationNO2Default = _
                MyBase.DisaggregationNO2Default
        End Get
    End Property

#End Region

#End Region

#End Region


#Region "Sending and receiving table rows"
    ''' <summary>
    ''' The base fields are read from the cell row first, then the helper reads its own fields from
    ''' the same row.
    ''' </summary>
    Protected Overrides Sub FromTable(ByVal isCel As RSZ_X_CEL, _
        ByVal iElements As QDcElement)
        MyBase.FromTable(isCel, iElements)
        mCell.FromTable(isCel, iElements)
    End Sub

    ''' <summary>
    ''' Base repair completes before the helper's repair runs.
    ''' </summary>
    Public Overrides Sub RepairFinish()
        MyBase.RepairFinish()
        mCell.RepairFinish()
    End Sub

    ''' <summary>
    ''' The helper writes its part only when the base reported a transfer; otherwise Nothing is
    ''' returned, which converts to False.
    ''' </summary>
    Protected Overrides Function ToTable(ByVal isEltDir As RSZ_X_ELTDIR, _
    ByVal iToTableInfo As QDbCopyInfo) As Boolean
        If MyBase.ToTable(isEltDir, iToTableInfo) Then
            Return mCell.ToTable(isEltDir, iToTableInfo)
        Else
            Return Nothing
        End If
    End Function

    Protected Friend Overrides Function ToTable(ByVal iSource As QDbElement, ByVal isEltXRef As RSZ_X_ELTXREF, _
    ByVal iToTableInfo As QDbCopyInfo) As Boolean
        Dim lHasDataTransfered As Boolean
        ' Same gating for the cross-reference row: the helper is skipped when the base transferred
        ' nothing, and when it runs its answer is the result.
        lHasDataTransfered = MyBase.ToTable(iSource, isEltXRef, iToTableInfo)
        If lHasDataTransfered Then _
            lHasDataTransfered = mCell.ToTable(iSource, isEltXRef, iToTableInfo)
        Return lHasDataTransfered
    End Function

    Protected Overrides Function ToTable(ByVal isCel As RSZ_X_CEL, _
    ByVal iToTableInfo As QDbCopyInfo) As Boolean
        ' The base result is discarded here; the return value is the helper's alone.
        MyBase.ToTable(isCel, iToTableInfo)
        ToTable = mCell.ToTable(isCel, iToTableInfo)
        ' After the helper has written the row, CELLTP is forced to Mark unless the cell counts as
        ' hidden, and what counts as hidden depends on a capability switch. Example: Hidden "X"
        ' keeps the helper's CELLTP in both modes, and Hidden "" becomes Mark in both. Any other
        ' value becomes Mark only with the capability on.
        If QDgCapabilities.IsNewPropertyDefaultValue Then
            'One null means : hidden
            If Hidden.Value <> "X" Then
                isCel.CELLTP = QDgEnum.ToAbap(QDeCellType.Mark)
            End If
        Else
            'No value means : hidden
            If Hidden.Value = "" Then
                isCel.CELLTP = QDgEnum.ToAbap(QDeCellType.Mark)
            End If
        End If
    End Function
#End Region

#Region "Sending and receiving delete and ignore lists;Structure and Text"
    Protected Overrides Sub DeleteListGet(ByVal iDeleteInfo As QDbDeleteInfo, _
    ByVal cDeleteList As QDcElement)
        ' The helper returns True when it has filled the delete list itself; only then is the base
        ' step skipped.
        If Not mCell.DeleteListGet(iDeleteInfo, cDeleteList) Then
            MyBase.DeleteListGet(iDeleteInfo, cDeleteList)
        End If
    End Sub

    Protected Overrides Sub DeleteIgnoreListGet(ByVal iDeleteInfo As QDbDeleteInfo, _
    ByVal cIgnoreList As QDcElement)
        ' Both parts contribute to the ignore list, base first.
        MyBase.DeleteIgnoreListGet(iDeleteInfo, cIgnoreList)
        mCell.DeleteIgnoreListGet(iDeleteInfo, cIgnoreList)
    End Sub
#End Region

#Region "Display related"
    ''' <summary>
    ''' Only the object name is specific to this class; every other description type comes from the
    ''' base.
    ''' </summary>
    Public Overrides ReadOnly Property Description(ByVal iDescriptionType As QDeDescriptionType) As String
        Get
            Select Case iDescriptionType
                Case QDeDescriptionType.ObjectName
                    Return QDgGlobal.TextPool("174", "Reference cell")
                Case Else
                    Return MyBase.Description(iDescriptionType)
            End Select
        End Get
    End Property
    ''' <summary>
    ''' The resolved Hidden value "X" selects the very-hidden icon family, and WithSwitch(False)
    ''' picks the switched variant within each family, giving four possible icons.
    ''' </summary>
    Public Overrides ReadOnly Property IconId As Integer
        Get
            'still not existing icons
            If Hidden.ValueResolved = "X" Then
                'very hidden
                If WithSwitch(False) Then
                    Return QDgConstants.IconId.CellVeryHiddenSwitched
                Else
                    Return QDgConstants.IconId.CellVeryHidden
                End If
            Else
                If WithSwitch(False) Then
                    Return QDgConstants.IconId.CellSwitched
                Else
                    Return QDgConstants.IconId.Cell
                End If
            End If
        End Get
    End Property
    ''' <summary>
    ''' The result comes from the base only; the helper adds its details to the same view, but its
    ''' return value is ignored.
    ''' </summary>
    Public Overrides Function ToDisplayDetail(ByVal cView As QDmView.IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult
        ToDisplayDetail = MyBase.ToDisplayDetail(cView, iDisplayContext)
        mCell.ToDisplayDetail(cView, iDisplayContext)
    End Function
#End Region


#Region "Command related"
    ''' <summary>
    ''' cResult is ByRef: the branches below may set it, then the base always runs last and can
    ''' still change it.
    ''' </summary>
    Public Overrides Sub CommandAllowed(ByVal iCommand As QDbCommandBase, ByVal iCommandContext As QDbCommandContext, ByRef cResult As QDeCommandAllowed)
        Select Case iCommand.Name
            ' Editing is refused for this element in every context.
            Case "EditElement"
                ToCommandAllowed(False, cResult)
            Case "Copy"
                ' Copy is allowed from formula edit or operand areas, or when this element itself
                ' sits among formula operands. Otherwise it is refused across several views and
                ' left unchanged with one view.
                If iCommandContext.AreaType = QDeAreaType.FormulaEdit _
                OrElse iCommandContext.AreaType = QDeAreaType.FormulaOperands _
                OrElse AreaType = QDeAreaType.FormulaOperands Then
                    ToCommandAllowed(True, cResult)
                ElseIf iCommandContext.ViewsCount > 1 Then
                    ToCommandAllowed(False, cResult)
                End If
            Case "Cut"
                ' Cut is refused when more than one view is involved; with a single view cResult
                ' is left for the base to decide.
                If iCommandContext.ViewsCount > 1 Then
                    ToCommandAllowed(False, cResult)
                End If
            Case Else
                ' Every other command is decided by the helper before the base.
                mCell.CommandAllowed(iCommand, iCommandContext, cResult)
        End Select
        MyBase.CommandAllowed(iCommand, iCommandContext, cResult)
    End Sub
    Public Overrides Sub ContextMenu(ByVal iCommandContext As QDbCommandContext, ByRef cPopupMenu As QDePopupMenu)
        ' Helper menu entries are added before the base's entries.
        mCell.ContextMenu(iCommandContext, cPopupMenu)
        MyBase.ContextMenu(iCommandContext, cPopupMenu)
    End Sub
#End Region
#Region "MultiSelect related"
    Public Overrides Function IsMultiSelectAllowed(ByVal iIQDDisplayable As IQDDisplayable, _
                Optional ByVal iAreaType As QDeAreaType = QDeAreaType.Nil) As Boolean
        ' Multi-select rules come from the helper alone.
        Return mCell.IsMultiSelectAllowed(iIQDDisplayable, iAreaType)
    End Function
#End Region

#Region "Others"
    Public Overridable Function PropertyParent(ByVal iProperty As QDpPropertyBase) As Object _
    Implements IQDPropertyProvider.PropertyParent
        ' Asks the helper which object owns the property; if it returns Nothing, the shared Empty
        ' is returned, so this method always yields an object.
        PropertyParent = mCell.PropertyParent(iProperty)
        If PropertyParent Is Nothing Then
            PropertyParent = Empty
        End If
    End Function

    Public Overrides ReadOnly Property _Debug() As String
        Get
            ' Base debug text followed by the helper's.
            Return MyBase._Debug & mCell._Debug
        End Get
    End Property
#End Region

#Region "Overloaded methods for recursive access to the parent element"
    Protected Overrides Function ModelParent() As QDbElement
        ' The helper decides the model parent, given this element.
        Return mCell.ModelParent(Me)
    End Function
#End Region

#Region "Switches"
    ''' <summary>
    ''' Initial overwarming for upper layers
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function GetSwitchDependencies() As QDcElement
        Return MyBase.GetSwitchDependencies()
    End Function


    ''' <summary>
    ''' Get switch dependent object from this element
    ''' </summary>
    ''' <param name="cElements">Object found here. Is Initialized before.</param>
    ''' <remarks>Overwarmed for specific behaviour in QDbCell</remarks>
    Protected Overrides Sub GetSwitchDependencies(ByVal cElements As QDcElement)
        ' The base adds its dependencies to cElements first, then the helper adds its own to the
        ' same collection.
        MyBase.GetSwitchDependencies(cElements)
        mCell.GetSwitchDependencies(cElements)
    End Sub

    Public Overrides Sub SwitchValueUpdate()
        ' Only the helper updates; the base update is not called.
        mCell.SwitchValueUpdate()
    End Sub

#End Region

End Class
