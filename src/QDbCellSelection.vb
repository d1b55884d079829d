' Represents a cell that is itself a selection. It extends QDbSelection and mixes in the shared
' cell behaviour through a QDbCell helper in mCell, plus a ConstantSelection flag stored in the
' element property row. Most overrides run the selection base step and the helper step in turn
' over the same table rows, lists and views. Some commands and formula display areas are handled
' without the helper. The aggregation type and the property parent check the selection's own key
' figure before the cell coordinates or the helper. Create reuses an element already registered
' under a Uid, and the shared Empty instance serves as a placeholder.
Option Explicit On
Option Strict On

Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.Communication.RZX0
Imports com.sap.bi.et.Communication.IRZX0

''' -----------------------------------------------------------------------
''' Class:  	QDbCellSelection
'''
''' Corresponding table: RSZ_ELTDIR, RSZ_X_ELTPROP, RSZ_X_CEL
''' <summary>
''' Chace the selection process for the individual cells
''' NOTE: The table definition and properties are a merge of RSZ_X_ELTPROP AND RSZ_X_CEL
''' </summary>
''' <remarks>
''' </remarks>
''' <history>
''' </history>
''' -----------------------------------------------------------------------
''' 
Class QDbCellSelection
    Inherits QDbSelection
    Implements IQDCell

#Region "Sub component access"
    ''' <summary>
    ''' Cell helper created with this element as its owner; coordinates, cell type, defaults and
    ''' most cell logic are forwarded to it.
    ''' </summary>
    Private mCell As New QDbCell(Me)


#End Region

#Region "ConstantSelection"
    ''' <summary>
    ''' Boolean property declared WithEvents; its ABAP value is read from and written to the
    ''' CONSTSEL field of the element property row.
    ''' </summary>
    Private WithEvents mConstantSelection As New QDpBoolean(Me, "ConstantSelection")
    Public ReadOnly Property ConstantSelection() As QDpBoolean
        Get
            Return mConstantSelection
        End Get
    End Property
#End Region

#Region "Identifiers (Uid + ElementType + Parent-Child-Relationship)"
    Public Overrides ReadOnly Property IsInitial() As Boolean
        Get
            ' The helper is checked first; a non-initial cell part ends the check before the
            ' selection base is asked.
            If Not mCell.IsInitial Then Return False
            Return MyBase.IsInitial
        End Get
    End Property
    Public Overrides Function ParentComponent() As QDbElement
        ' The selection's own parent is passed to the helper, which decides the parent reported.
        Return mCell.ParentComponent(MyBase.ParentComponent)
    End Function

#End Region

#Region "Constructor, class methods, and class properties"
    ''' <summary>
    ''' Sets only the subtype, so the element type stays as the base constructor left it. The
    ''' required tables here also include RSZ_X_ELTDIR, with all flags added together into one
    ''' QueryTableName value.
    ''' </summary>
    Private Sub Init()
        pElementSubType = QDeElementType.Cell
        pIconId = QDgConstants.IconId.StructureMemberSelection
        pRequiredTables = CType(QueryTableName.RSZ_XREF_DATA + _
                          QueryTableName.RSZ_XREF_TEXT + _
                          QueryTableName.RSZ_ATTENTION + _
                          QueryTableName.RSZ_X_ELTXREF + _
                          QueryTableName.RSZ_X_ELTDIR + _
                          QueryTableName.RSZ_X_ELTPROP + _
                          QueryTableName.RSZ_X_CEL + _
                          QueryTableName.RSZ_X_CELDEP + _
                          QueryTableName.RSZ_X_CELDYNFIL + _
                          QueryTableName.RSZ_X_CELFILTER, QueryTableName)
        'Also SelLine
    End Sub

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
    Public Shared ReadOnly Empty As QDbCellSelection
    ''' <summary>
    ''' Runs once for the type before its first use and gives the placeholder fixed values,
    ''' including ConstantSelection False.
    ''' </summary>
    Shared Sub New()
        Empty = New QDbCellSelection
        'Same as QDbSelection 
        Empty.Name.Value = ""
        Empty.Text.Value = QDgGlobal.TextPool("242", "New cell selection")
        Empty.SignInversion.Value = False
        Empty.ScalingFactor.Value = ""
        Empty.DecimalPlaces.Value = ""
        Empty.TargetCurrency.Value = QDbValue.Empty
        Empty.ConversionTypeCurrency.Value = QDbValue.Empty
        Empty.FormulaCollision.Value = CStr(3)
        'Different from QDbSelection 
        Empty.Hidden.Value = ""
        Empty.Highlight.Value = False
        Empty.ConstantSelection.Value = False
    End Sub


    Public Overrides Function EmptyInstance() As QDbElement
        ' Returns the same shared placeholder on every call.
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
    ''' Registry lookup by Uid. An existing QDbCellSelection is reused, and a missing one is
    ''' created. An element of any other class raises QDxElementException carrying its Uid.
    ''' </summary>
    Friend Shared Function Create(ByVal iUid As String) As QDbCellSelection
        Dim oDbElement As QDbElement = QDgGlobal.Elements(iUid)
        If oDbElement Is Nothing Then
            oDbElement = New QDbCellSelection(iUid)
        ElseIf TypeOf oDbElement Is QDbCellSelection = False Then
            Throw New QDxElementException(String.Format("Element {0} ({1}) is of type {2}, requested type is {3}.", _
                                                        oDbElement.Text.Value, oDbElement.Uid, oDbElement.GetType.Name, _
                                                        GetType(QDbCellSelection).Name)) With {.Uid = oDbElement.Uid}
        End If
        Return CType(oDbElement, QDbCellSelection)
    End Function

#End Region
#End Region

#Region "Properties (Mixed-In) subsequently transferred to QDbCell"

#Region "Properties (within composite 'Cell')"

#Region "Properties implementing those of interface IQDCell"


    ''' <summary>
    ''' Coordinates are stored only in the helper and passed through here.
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
            ' Unlike the reference cell, the cell type here is taken straight from the helper, not
            ' derived from the coordinates.
            Return mCell.CellType
        End Get
    End Property


#End Region


#End Region

#End Region


#Region "QDbElement properties 'overwarmed' for specific behaviour "
    Public Overrides Property AreaType() As QDeAreaType
        Get
            ' Reads come from the helper, writes go to the selection base.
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
            ' A "#" from the helper makes this fall back to the base default; any other value, an
            ' empty string included, is returned unchanged. The Disaggregation defaults below
            ' follow the same rule.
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

    Public ReadOnly Property DisaggregationNO2Default() As String
        Get
            DisaggregationNO2Default = mCell(DisaggregationNO2)
            If DisaggregationNO2Default = "#" Then DisaggregationNO2Default = MyBase.DisaggregationNO2Default

        End Get
    End Property

    ''' <summary>
    ''' Search order is the selection's own key figure, then Coordinate1, then Coordinate2, and only
    ''' the first branch that applies is used. Example: when this selection is a key figure, its
    ''' Keyfigure is taken even if both coordinates are key figures too.
    ''' </summary>
    Public Overrides ReadOnly Property AggregationType() As QDeAggregationType
        Get
            Dim lAggregationType As QDeAggregationType = QDeAggregationType.Nil

            Dim lKeyfigure As IQDPropertiesKeyfigure = Nothing

            If IsKeyFigure Then
                lKeyfigure = Keyfigure
            ElseIf Not mCell.Coordinate1 Is Nothing AndAlso mCell.Coordinate1.IsKeyfigure Then

                ' If Coordinate1 is a key figure but not a QDbSelection, lKeyfigure stays Nothing
                ' and Coordinate2 is not tried.
                If TypeOf mCell.Coordinate1 Is QDbSelection Then
                    lKeyfigure = CType(mCell.Coordinate1, QDbSelection).Keyfigure
                End If

            ElseIf Not mCell.Coordinate2 Is Nothing AndAlso mCell.Coordinate2.IsKeyfigure Then

                If TypeOf mCell.Coordinate2 Is QDbSelection Then
                    lKeyfigure = CType(mCell.Coordinate2, QDbSelection).Keyfigure
                End If

            End If

            ' Without an IQDKeyfigure the result stays Nil.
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

#End Region

#Region "Sending and receiving table rows"
    Protected Overrides Sub FromTable(ByVal isCel As RSZ_X_CEL, _
        ByVal iElements As QDcElement)
        ' The base fields are read from the cell row first, then the helper reads its own fields
        ' from it.
        MyBase.FromTable(isCel, iElements)
        mCell.FromTable(isCel, iElements)
    End Sub

    Protected Overrides Sub FromTable(ByVal isEltProp As RSZ_X_ELTPROP, _
    ByVal iElements As QDcElement)
        MyBase.FromTable(isEltProp, iElements)
        ' ConstantSelection is read from CONSTSEL after the base has read the rest of the property
        ' row.
        mConstantSelection.AbapValue = isEltProp.CONSTSEL
    End Sub

    Public Overrides Sub RepairFinish()
        ' Base repair completes before the helper's repair runs.
        MyBase.RepairFinish()
        mCell.RepairFinish()
    End Sub

    Protected Overrides Function ToTable(ByVal isEltDir As RSZ_X_ELTDIR, _
    ByVal iToTableInfo As QDbCopyInfo) As Boolean
        ' The helper writes only after a base transfer; otherwise Nothing converts to False.
        If MyBase.ToTable(isEltDir, iToTableInfo) Then
            Return mCell.ToTable(isEltDir, iToTableInfo)
        Else
            Return Nothing
        End If
    End Function

    Protected Friend Overrides Function ToTable(ByVal iSource As QDbElement, ByVal isEltXRef As RSZ_X_ELTXREF, _
    ByVal iToTableInfo As QDbCopyInfo) As Boolean
        ' Same gating for the cross-reference row: no base transfer means no helper write and a
        ' False result.
        If MyBase.ToTable(iSource, isEltXRef, iToTableInfo) Then
            Return mCell.ToTable(iSource, isEltXRef, iToTableInfo)
        Else
            Return Nothing
        End If
    End Function

    Protected Overrides Function ToTable(ByVal isCel As RSZ_X_CEL, _
    ByVal iToTableInfo As QDbCopyInfo) As Boolean
        ' The base result is ignored, and only the helper decides the return value; unlike the
        ' reference cell, CELLTP is not adjusted here.
        MyBase.ToTable(isCel, iToTableInfo)
        Return mCell.ToTable(isCel, iToTableInfo)
    End Function
    Protected Overrides Function ToTable(ByVal isEltProp As RSZ_X_ELTPROP, _
    ByVal iToTableInfo As QDbCopyInfo) As Boolean
        Dim lHasDataTransfered As Boolean
        ' CONSTSEL is written whatever the base returns, but the returned value is the base's
        ' alone.
        lHasDataTransfered = MyBase.ToTable(isEltProp, iToTableInfo)
        isEltProp.CONSTSEL = mConstantSelection.AbapValue
        Return lHasDataTransfered
    End Function

#End Region

#Region "Sending and receiving delete and ignore lists"
    Protected Overrides Sub DeleteListGet(ByVal iDeleteInfo As QDbDeleteInfo, _
    ByVal cDeleteList As QDcElement)
        ' A True from the helper means it filled the delete list, and the base step is then
        ' skipped.
        If Not mCell.DeleteListGet(iDeleteInfo, cDeleteList) Then MyBase.DeleteListGet(iDeleteInfo, cDeleteList)
    End Sub

    Protected Overrides Sub DeleteIgnoreListGet(ByVal iDeleteInfo As QDbDeleteInfo, _
    ByVal cIgnoreList As QDcElement)
        ' The base adds to the ignore list first, then the helper.
        MyBase.DeleteIgnoreListGet(iDeleteInfo, cIgnoreList)
        mCell.DeleteIgnoreListGet(iDeleteInfo, cIgnoreList)
    End Sub
#End Region

#Region "Display related"
    ''' <summary>
    ''' Three tests choose among eight icons: resolved Hidden "X" picks the very-hidden family,
    ''' IsKeyfigure the key figure variant, and WithSwitch(False) the switched one. Example: not
    ''' hidden, a key figure and with a switch gives StructureMemberKeyfigSelectionSwitched.
    ''' </summary>
    Public Overrides ReadOnly Property IconId As Integer
        Get
            'still not existing icons
            If Hidden.ValueResolved = "X" Then
                'very hidden
                If IsKeyfigure Then
                    If WithSwitch(False) Then
                        Return QDgConstants.IconId.StructureMemberKeyfigSelectionVeryHiddenSwitched
                    Else
                        Return QDgConstants.IconId.StructureMemberKeyfigSelectionVeryHidden
                    End If
                Else
                    If WithSwitch(False) Then
                        Return QDgConstants.IconId.StructureMemberSelectionVeryHiddenSwitched
                    Else
                        Return QDgConstants.IconId.StructureMemberSelectionVeryHidden
                    End If
                End If
            Else
                If IsKeyfigure Then
                    If WithSwitch(False) Then
                        Return QDgConstants.IconId.StructureMemberKeyfigSelectionSwitched
                    Else
                        Return QDgConstants.IconId.StructureMemberKeyfigSelection
                    End If
                Else
                    If WithSwitch(False) Then
                        Return QDgConstants.IconId.StructureMemberSelectionSwitched
                    Else
                        Return QDgConstants.IconId.StructureMemberSelection
                    End If
                End If
            End If
        End Get
    End Property
    ''' <summary>
    ''' Only the object name is specific to this class; every other description type comes from the
    ''' base.
    ''' </summary>
    Public Overrides ReadOnly Property Description(ByVal iDescriptionType As QDeDescriptionType) As String
        Get
            Select Case iDescriptionType
                Case QDeDescriptionType.ObjectName
                    Return QDgGlobal.TextPool("173", "Selection cell")
                Case Else
                    Return MyBase.Description(iDescriptionType)
            End Select
        End Get
    End Property
    Public Overrides Function ToDisplayDetail(ByVal cView As QDmView.IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult
        ' In formula operand and formula edit areas the cell is always shown, and neither the base
        ' nor the helper adds any detail.
        If iDisplayContext.AreaType = QDeAreaType.FormulaOperands _
        OrElse iDisplayContext.AreaType = QDeAreaType.FormulaEdit Then
            Return QDeToDisplayResult.Display
        Else
            ' Otherwise the base decides the result, and the helper only adds its details to the
            ' view.
            ToDisplayDetail = MyBase.ToDisplayDetail(cView, iDisplayContext)
            mCell.ToDisplayDetail(cView, iDisplayContext)
        End If
    End Function

#End Region


#Region "Command related"
    ''' <summary>
    ''' EditElement and Paste bypass the helper, so only the base sets cResult for them;
    ''' PasteAllowed below delegates paste positions to the helper.
    ''' </summary>
    Public Overrides Sub CommandAllowed(ByVal iCommand As QDbCommandBase, ByVal iCommandContext As QDbCommandContext, ByRef cResult As QDeCommandAllowed)
        Select Case iCommand.Name
            Case "EditElement"
            Case "Paste"
            Case Else
                mCell.CommandAllowed(iCommand, iCommandContext, cResult)
        End Select
        ' The base runs last for every command and can still change cResult.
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

#Region "Paste Related"
    Public Overrides Function PasteAllowed(ByVal cPasteInfo As QDbPasteInfo) As QDeRelativePositions
        ' The allowed paste positions come from the helper alone.
        Return mCell.PasteAllowed(cPasteInfo)
    End Function
#End Region

#Region "Others"
    Public Overrides Function PropertyParent(ByVal iProperty As QDpPropertyBase) As Object
        ' Resolution order: the selection's key figure, then the first selection line for a
        ' selection space, then the helper's answer, and finally the shared Empty.
        PropertyParent = Keyfigure
        If PropertyParent Is Nothing Then
            ' Returns at once without asking the helper; Item(0) requires at least one selection
            ' line.
            If IsSelectionSpace Then Return SelectionLinesSpace.Item(0)
            PropertyParent = mCell.PropertyParent(iProperty)
            If PropertyParent Is Nothing Then
                PropertyParent = Empty
            End If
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
