' Models a formula placed in a structure cell by pairing QDbFormula behaviour with a QDbCell
' helper created in each constructor. Loading, saving, deletion lists, display, commands, menus
' and switch dependencies call the base and then the helper, or the helper alone for some members.
' An inverse formula belongs to a group kept in the Using list of the sheet's external cell area
' and is linked upward through mParentCell. Its place in that list is saved as a 1-based MA_POSIT
' and its parent as PARENT in the ELTPROP row, and both are read back on load. Default keys take
' the cell's value unless the cell answers "#", which falls back to the formula default.
Option Strict Off
Option Explicit On

Imports System.Drawing
Imports com.sap.bi.et.Communication.RZX0
Imports com.sap.bi.et.Communication.IRZX0

#If debug Then
Imports System.Diagnostics
#End If

Partial Friend Class QDbCellFormula
    Inherits QDbFormula
    Implements IQDCell
    Implements IQDFormulaInverse

    ''' <summary>
    ''' Shared prototype whose values serve as defaults; PropertyParent returns it when the cell
    ''' part supplies no parent.
    ''' </summary>
    Public Shared Empty As QDbCellFormula

    Shared Sub New()
        Empty = New QDbCellFormula
        Empty.Name.Value = ""
        Empty.Text.Value = TextPool("243", "New cell formula")
        Empty.SignInversion.Value = False
        Empty.ScalingFactor.Value = ""
        Empty.DecimalPlaces.Value = ""
        Empty.TargetCurrency.Value = QDbValue.Empty
        Empty.ConversionTypeCurrency.Value = QDbValue.Empty
        Empty.FormulaCollision.Value = "3"
        Empty.Hidden.Value = ""
        Empty.Highlight.Value = False
    End Sub
    Public Overrides Function EmptyInstance() As QDbElement
        Return Empty
    End Function

    ''' <summary>
    ''' Created in both constructors before Init, so it is set for the whole lifetime of the object;
    ''' almost every member relies on it.
    ''' </summary>
    Private mCell As QDbCell

    ''' <summary>
    ''' True when either the cell part or the formula part is still initial.
    ''' </summary>
    Public Overrides ReadOnly Property IsInitial() As Boolean
        Get
            Return mCell.IsInitial OrElse _
                MyBase.IsInitial
        End Get
    End Property

    ''' <summary>
    ''' The cell part decides the final parent component, starting from the one the formula base
    ''' found.
    ''' </summary>
    Public Overrides Function ParentComponent() As QDbElement
        Dim lElem As QDbElement = MyBase.ParentComponent
        Return mCell.ParentComponent(lElem)
    End Function

    ''' <summary>
    ''' Parent of this formula in its inverse group; it comes from the ELTPROP PARENT column or from
    ''' GroupParent, and is Nothing for the group's root.
    ''' </summary>
    Private mParentCell As QDbCellFormula

    '<summary>Coordinate1, Value of Cell: IQDStructureMember (QDbStructureMember, ...)
    '         only kyf and char</summary>
    Public Property Coordinate1() As IQDStructureMember Implements IQDCell.Coordinate1
        Get
            Return mCell.Coordinate1
        End Get
        Set(ByVal Value As IQDStructureMember)
            mCell.Coordinate1 = Value
        End Set
    End Property

    '<summary>Coordinate2, Value of Cell: IQDStructureMember (QDbStructureMember, ...)
    '         only kyf and char</summary>
    Public Property Coordinate2() As IQDStructureMember Implements IQDCell.Coordinate2
        Get
            Return mCell.Coordinate2
        End Get
        Set(ByVal Value As IQDStructureMember)
            mCell.Coordinate2 = Value
        End Set
    End Property

    Public ReadOnly Property CellType() As QDeCellType Implements IQDCell.CellType
        Get
            Return mCell.CellType
        End Get
    End Property

    ''' <summary>
    ''' The getter reads the cell's area type while the setter stores into the base, so a value just
    ''' set need not be what the getter returns.
    ''' </summary>
    Public Overrides Property AreaType() As QDeAreaType
        Get
            Return mCell.AreaType
        End Get
        Set(ByVal Value As QDeAreaType)
            MyBase.AreaType = Value
        End Set
    End Property

#Region "Default Keys"

    Private ReadOnly Property TextDefault() As String Implements IQDCell.TextDefault
        Get
            Return mCell.TextDefault
        End Get
    End Property

    Protected ReadOnly Property InputModeDefault() As String Implements IQDCell.InputModeDefault
        Get
            ' The cell's value for the InputMode property wins unless it is "#"; for example, "U"
            ' from the cell is returned as is, while "#" yields the formula default.
            Dim lDefault As String = mCell(InputMode)

            If lDefault = "#" Then
                lDefault = MyBase.InputModeDefault
            End If
            Return lDefault
        End Get
    End Property

    Public ReadOnly Property DisaggregationDefault() As String Implements IQDCell.DisaggregationDefault
        Get
            ' Same "#" fallback rule as the input mode default, applied to disaggregation.
            Dim lDefault As String = mCell(Disaggregation)

            If lDefault = "#" Then
                lDefault = MyBase.DisaggregationDefault
            End If

            Return lDefault
        End Get
    End Property

    Public ReadOnly Property DisaggregationFunctionDefault() As String Implements IQDCell.DisaggregationFunctionDefault
        Get
            ' Same "#" fallback rule, applied to the disaggregation function.
            Dim lDefault As String = mCell(DisaggregationFunction)

            If lDefault = "#" Then
                lDefault = MyBase.DisaggregationFunctionDefault
            End If

            Return lDefault
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Runs after mCell exists; the subtype starts as Cell and changes to CellInverse when an
    ''' inverse formula gets an inversion reference.
    ''' </summary>
    Private Sub Init()
        pElementSubType = QDeElementType.Cell
        pIconId = QDgConstants.IconId.StructureMemberFormula
        pRequiredTables = QueryTableName.RSZ_X_CEL Or _
                          QueryTableName.RSZ_X_FORMULA
    End Sub

    Public Sub New(Optional ByVal iIsInverse As Boolean = False)
        MyBase.New(iIsInverse)
        mCell = New QDbCell(Me)
        Init()
    End Sub

    Public Sub New(ByVal iUid As String, Optional ByVal iIsInverse As Boolean = False)
        MyBase.New(iUid, iIsInverse)
        mCell = New QDbCell(Me)
        Init()
    End Sub

    ''' <summary>
    ''' Same one-object-per-Uid rule as the other element classes: reuse a registered instance,
    ''' create a missing one, or throw when the Uid belongs to another class.
    ''' </summary>
    Friend Shared Function Create(ByVal iUid As String) As QDbCellFormula
        Const EH As String = "QDbCellFormula.Create"
        Dim lElement As QDbElement = Elements(iUid)
        If lElement Is Nothing Then
            lElement = New QDbCellFormula(iUid)
        Else
            If Not TypeOf lElement Is QDbCellFormula Then
                Throw New QDxElementException(String.Format("Element {0} ({1}) is of type {2}, requested type is {3}.", _
                                              lElement.Text.Value, lElement.Uid, lElement.GetType.Name, "QDbCellFormula")) With {.Uid = lElement.Uid}
            End If
        End If
        Return DirectCast(lElement, QDbCellFormula)
    End Function

    ''' <summary>
    ''' Base and cell part each read their own columns from the same CEL row.
    ''' </summary>
    Protected Overrides Sub FromTable(ByVal isCel As RSZ_X_CEL, _
                                      ByVal iElements As QDcElement)
        MyBase.FromTable(isCel, iElements)
        mCell.FromTable(isCel, iElements)
    End Sub

    Protected Overrides Sub FromTable(ByVal isEltProp As RSZ_X_ELTPROP, _
                                      ByVal iElements As QDcElement)
        MyBase.FromTable(isEltProp, iElements)

        ' The parent link is resolved only if the parent Uid is already registered, so a parent
        ' loaded later leaves the link Nothing; a registered Uid of another class makes DirectCast
        ' throw.
        If isEltProp.PARENT <> "" Then
            If Elements.Contains(isEltProp.PARENT) Then
                mParentCell = DirectCast(Elements(isEltProp.PARENT), QDbCellFormula)
            End If
        End If

    End Sub

    Friend Overrides Sub FromTableMaPosit(ByVal isEltProp As RSZ_X_ELTPROP, _
                                          ByVal iElements As QDcElement)
        Const EH As String = "QDbCellFormula.FromTableMaPosit"
        ' MA_POSIT is 1-based and values of 0 or less are ignored. For an inverse formula the
        ' value minus one is stored as its position through the group parent, mirroring ToTable,
        ' which writes GroupIndexOf plus one; "3" becomes position 2. This needs the parent link
        ' from the PARENT column already set, and non-inverse formulas use the base handling.
        Dim lMaPosit As Integer = CInt(isEltProp.MA_POSIT)
        If lMaPosit > 0 Then
            If Me.IsInverse Then
                If Me.GroupParent IsNot Nothing Then
                    Me.GroupParent(Me) = lMaPosit - 1
                End If
            Else
                MyBase.FromTableMaPosit(isEltProp, iElements)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Base repair finishes first, then the cell part.
    ''' </summary>
    Public Overrides Sub RepairFinish()
        MyBase.RepairFinish()
        mCell.RepairFinish()
    End Sub

    ''' <summary>
    ''' The cell part is written only when the base part reported success.
    ''' </summary>
    Protected Overrides Function ToTable(ByVal isEltDir As RSZ_X_ELTDIR, _
                                         ByVal iToTableInfo As QDbCopyInfo) As Boolean
        If MyBase.ToTable(isEltDir, iToTableInfo) Then
            Return mCell.ToTable(isEltDir, iToTableInfo)
        End If
    End Function

    ''' <summary>
    ''' Same order as the ELTDIR overload: the cell part is added only after the base part
    ''' succeeded.
    ''' </summary>
    Protected Friend Overrides Function ToTable(ByVal iSource As QDbElement, _
                                                ByVal isEltXRef As RSZ_X_ELTXREF, _
                                                ByVal iToTableInfo As QDbCopyInfo) As Boolean
        If MyBase.ToTable(iSource, isEltXRef, iToTableInfo) Then
            Return mCell.ToTable(iSource, isEltXRef, iToTableInfo)
        End If
    End Function


    ''' <summary>
    ''' Both parts always write the CEL row, but only the cell part's result is returned.
    ''' </summary>
    Protected Overrides Function ToTable(ByVal isCel As RSZ_X_CEL, _
                                         ByVal iToTableInfo As QDbCopyInfo) As Boolean
        MyBase.ToTable(isCel, iToTableInfo)
        Return mCell.ToTable(isCel, iToTableInfo)
    End Function

    Protected Overrides Function ToTable(ByVal isEltProp As RSZ_X_ELTPROP, _
                                         ByVal iToTableInfo As QDbCopyInfo) As Boolean
        ' Only inverse formulas write their group data: the position as index plus one, so index 0
        ' is saved as "1", and the parent resolved through GetValue with the copy info. Both are
        ' read back by FromTableMaPosit and the ELTPROP FromTable.
        Const EH As String = "QDbCellFormula.ToTable#ELTPROP"
        Dim lAddOk As Boolean = MyBase.ToTable(isEltProp, iToTableInfo)
        If Me.IsInverse Then
            isEltProp.MA_POSIT = (Me.GroupIndexOf(Me) + 1).ToString
            isEltProp.PARENT = GetValue(mParentCell, iToTableInfo)
        End If
        Return lAddOk
    End Function

    Protected Overrides Sub DeleteListGet(ByVal iDeleteInfo As QDbDeleteInfo, _
                                          ByVal cDeleteList As QDcElement)
        ' The base builds the list only when the cell part returned False, so a cell that handled
        ' the request replaces the formula behaviour.
        If Not mCell.DeleteListGet(iDeleteInfo, cDeleteList) Then
            MyBase.DeleteListGet(iDeleteInfo, cDeleteList)
        End If
    End Sub

    Protected Overrides Sub DeleteIgnoreListGet(ByVal iDeleteInfo As QDbDeleteInfo, _
                                                ByVal cIgnoreList As QDcElement)
        ' Both parts add to the same ignore list.
        MyBase.DeleteIgnoreListGet(iDeleteInfo, cIgnoreList)
        mCell.DeleteIgnoreListGet(iDeleteInfo, cIgnoreList)
    End Sub

    Public Overrides ReadOnly Property IconId() As Integer
        Get
            ' Only "X" counts as hidden here. For key figures the inverse test comes before the
            ' switch test, so a visible, inverse and switched key figure formula gets the plain
            ' inverse icon; formulas that are not key figures never get an inverse icon.
            If Me.Hidden.ValueResolved() = "X" Then
                If Me.IsKeyfigure Then
                    If Me.IsInverse Then
                        Return QDgConstants.IconId.StructureMemberKeyfigFormulaVeryHiddenInverse
                    ElseIf Me.WithSwitch Then
                        Return QDgConstants.IconId.StructureMemberKeyfigFormulaVeryHiddenSwitched
                    Else
                        Return QDgConstants.IconId.StructureMemberKeyfigFormulaVeryHidden
                    End If
                Else
                    If Me.WithSwitch Then
                        Return QDgConstants.IconId.StructureMemberFormulaVeryHiddenSwitched
                    Else
                        Return QDgConstants.IconId.StructureMemberFormulaVeryHidden
                    End If
                End If
            Else
                If Me.IsKeyfigure Then
                    If Me.IsInverse Then
                        Return QDgConstants.IconId.StructureMemberKeyfigFormulaInverse
                    ElseIf Me.WithSwitch Then
                        Return QDgConstants.IconId.StructureMemberKeyfigFormulaSwitched
                    Else
                        Return QDgConstants.IconId.StructureMemberKeyfigFormula
                    End If
                Else
                    If Me.WithSwitch Then
                        Return QDgConstants.IconId.StructureMemberFormulaSwitched
                    Else
                        Return QDgConstants.IconId.StructureMemberFormula
                    End If
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Only the object name is specific to formula cells; all other texts come from the base.
    ''' </summary>
    Default Public Overrides ReadOnly Property Description(ByVal iDescriptionType As QDeDescriptionType) As String
        Get
            Select Case iDescriptionType
                Case QDeDescriptionType.ObjectName
                    Return TextPool("175", "Formula cell")
                Case Else
                    Return MyBase.Description(iDescriptionType)
            End Select
        End Get
    End Property

    ''' <summary>
    ''' The cell part adds its details after the base, but the result reported is the base's.
    ''' </summary>
    Public Overrides Function ToDisplayDetail(ByVal cView As IQDView, _
                                              ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult
        Const EH As String = "QDbCellFormula.ToDisplayDetail"
        Dim lResult As QDeToDisplayResult = MyBase.ToDisplayDetail(cView, iDisplayContext)

        mCell.ToDisplayDetail(cView, iDisplayContext)
        Return lResult
    End Function

    Public Overrides Sub CommandAllowed(ByVal iCommand As QDbCommandBase, _
                                        ByVal iCommandContext As QDbCommandContext, _
                                        ByRef cResult As QDeCommandAllowed)
        ' The cell part decides first, then the base works on the same ByRef result and can
        ' override it.
        mCell.CommandAllowed(iCommand, iCommandContext, cResult)

        MyBase.CommandAllowed(iCommand, iCommandContext, cResult)
    End Sub

    Public Overrides Sub ContextMenu(ByVal iCommandContext As QDbCommandContext, _
                                     ByRef cPopupMenu As QDePopupMenu)
        ' Cell entries are added before the base adds its own to the same ByRef flags.
        mCell.ContextMenu(iCommandContext, cPopupMenu)

        MyBase.ContextMenu(iCommandContext, cPopupMenu)
    End Sub

    Public Overrides Function IsMultiSelectAllowed(ByVal iIQDDisplayable As IQDDisplayable, _
                                                   Optional ByVal iAreaType As QDeAreaType = QDeAreaType.Nil) As Boolean
        ' The cell part alone decides, without asking the formula base.
        Return mCell.IsMultiSelectAllowed(iIQDDisplayable, iAreaType)
    End Function

#Region "Element Properties"

    Public Overrides Function PropertyParent(ByVal iProperty As QDpPropertyBase) As Object
        ' The cell part may own the parent of cell-specific properties; all others fall back to
        ' the shared Empty prototype.
        Dim lParent As Object = mCell.PropertyParent(iProperty)
        If lParent Is Nothing Then
            lParent = Empty
        End If
        Return lParent
    End Function
#End Region

    Public Overrides ReadOnly Property _Debug() As String
        Get
            ' Debug text is the formula part followed by the cell part.
            Return MyBase._Debug & mCell._Debug
        End Get
    End Property

    ''' <summary>
    ''' All objects have a parent, listed in Element list
    ''' </summary>
    Protected Overrides Function ModelParent() As QDbElement
        ' The cell part chooses the parent, given this formula as context.
        Return mCell.ModelParent(Me)
    End Function

#Region "IQDFormulaInverse Implementation"

    Private Function CreateInverse() As IQDFormulaInverse Implements IQDFormulaInverse.CreateInverse
        ' Gives a new, unnamed inverse instance; it is not added to any group here.
        Return New QDbCellFormula(True)
    End Function


    ''' <summary>
    ''' Let us list the local cells in the current formula
    ''' </summary>
    Public Function GetInvertableTokens() As QDcElement Implements IQDFormulaInverse.GetInvertableTokens
        ' Collects cell operands whose resolved InputMode is "U"; an operand that implements
        ' IQDCell but is not a QDbElement makes the CType throw.
        Dim cTokens As New QDcElement(QDgGlobal.DisplayClassAndMethod)
        Dim lToken As QDbFormulaToken
        Dim lElement As QDbElement
        For Each lToken In Tokens
            If TypeOf lToken.ModelObject Is IQDCell Then
                lElement = CType(lToken.ModelObject, QDbElement)
                If lElement.InputMode.ValueResolved = "U" Then

                    cTokens.Add(lElement, True)
                End If
            End If
        Next
        Return cTokens
    End Function


    Public Function Group() As QDcElement Implements IQDFormulaInverse.Group
        Const EH As String = "QDbCellFormula::Group"
        ' Returns only direct children, in the order of the sheet's Using list: inverse formulas
        ' whose GroupParent is this object. Grandchildren are not included.
        Dim lList As New QDcElement(EH)
        Dim lElement As QDbElement
        For Each lElement In Me.GetAreaCellExternal.Using
            If TypeOf lElement Is IQDFormulaInverse Then
                Dim lCF As IQDFormulaInverse = CType(lElement, IQDFormulaInverse)
                If lCF.GroupParent Is Me AndAlso _
                   lCF.IsInverse Then
                    lList.Add(lElement, False)
                End If
            End If
        Next
        Return lList
    End Function

    Private Function GetAreaCellExternal() As QDbAreaCellExternal
        'AreaType of Inversion details: AGCELA
        'AreaType of Inversion reference: AGCEL
        Const EH As String = "QDbCellFormula.GetAreaCellExternal"
        ' Group storage lives on the sheet, so every group member needs a Sheet ancestor; without
        ' one the CellsExternal access throws.
        Return CType(Parent(QDeElementType.Sheet), QDbSheet).CellsExternal
    End Function

    Public Sub GroupAdd(ByVal iFormulaInverse As IQDFormulaInverse) Implements IQDFormulaInverse.GroupAdd
        ' Membership is kept in the sheet's shared Using list, not in this object; the parent link
        ' is not set here.
        Me.GetAreaCellExternal.UsingAdd(CType(iFormulaInverse, QDbElement))
    End Sub

    Public Sub GroupRemove(ByVal iFormulaInverse As IQDFormulaInverse) Implements IQDFormulaInverse.GroupRemove
        ' Removes the formula from the shared Using list only; its mParentCell is left as it was.
        Me.GetAreaCellExternal.UsingRemove(CType(iFormulaInverse, QDbElement))
    End Sub

    Public Property GroupIndexOf(ByVal iFormulaInverse As IQDFormulaInverse) As Integer Implements IQDFormulaInverse.GroupIndexOf, IQDFormulaInverse.Formula
        Get
            ' The index is taken in the whole Using list, not among siblings only, and setting it
            ' moves the element there; this member also implements Formula.
            Return Me.GetAreaCellExternal.Using.IndexOf(CType(iFormulaInverse, QDbElement))
        End Get
        Set(ByVal value As Integer)
            Me.GetAreaCellExternal.Using.IndexOf(CType(iFormulaInverse, QDbElement)) = value
        End Set
    End Property

    Public Property GroupParent() As IQDFormulaInverse Implements IQDFormulaInverse.GroupParent
        Get
            Return mParentCell
        End Get
        Set(ByVal value As IQDFormulaInverse)
            ' CType throws if the new parent is an IQDFormulaInverse of another class.
            mParentCell = CType(value, QDbCellFormula)
        End Set
    End Property

    ''' <summary>
    ''' The formula at the top of the inverse group: the last GroupParent upwards.
    ''' </summary>
    Public ReadOnly Property Root() As QDbElement Implements IQDFormulaInverse.Root
        Get
            ' Walks GroupParent upward until Nothing; for C with parent B and B with parent A the
            ' result is A, and a formula without a parent is its own root.
            Dim lRoot As IQDFormulaInverse = Me
            Do While lRoot.GroupParent IsNot Nothing
                lRoot = lRoot.GroupParent
            Loop
            Return CType(lRoot, QDbElement)
        End Get
    End Property

    Public Property GroupParentCalculationHint() As Integer Implements IQDFormulaInverse.GroupParentCalculationHint
        Get
            ' Stored as text; Val reads the leading number, so "" or non-numeric text gives 0 and
            ' "12abc" gives 12.
            Return CInt(Val(mInverseFormulaCalculationHint.Value))
        End Get
        Set(ByVal value As Integer)
            mInverseFormulaCalculationHint.Value = value.ToString
        End Set
    End Property

    Public Overrides Property InversionReference() As QDbElement Implements IQDFormulaInverse.InversionReference
        Get
            Return MyBase.InversionReference
        End Get
        Set(ByVal value As QDbElement)
            ' Only an inverse formula becomes CellInverse, and nothing here switches the subtype
            ' back if the reference is later changed.
            MyBase.InversionReference = value
            If Me.IsInverse Then
                'CellFormula (Inverse) <- CellFormula
                Me.pElementSubType = QDeElementType.CellInverse
            End If
        End Set
    End Property

    ''' <summary>
    ''' This pass-through and the three below bind base members to the interface without changing
    ''' their results.
    ''' </summary>
    Protected Overrides ReadOnly Property IsParentPositionIndicator() As Boolean Implements IQDFormulaInverse.IsParentPositionIndicator
        Get
            Return MyBase.IsParentPositionIndicator
        End Get
    End Property

    Public Overrides ReadOnly Property IsInverse() As Boolean Implements IQDFormulaInverse.IsInverse
        Get
            Return MyBase.IsInverse
        End Get
    End Property

    Public Overrides Function IsInvertable() As Boolean Implements IQDFormulaInverse.IsInvertable
        Return MyBase.IsInvertable
    End Function

    Private Function AutoInversionPossible() As Boolean Implements IQDFormulaInverse.AutoInversionPossible
        Return MyBase.AutoInversionPossible
    End Function

#End Region

#Region "Member for SwitchDependencies"

    Public Overrides Function GetSwitchDependencies() As QDcElement
        Return MyBase.GetSwitchDependencies
    End Function

    ''' <summary>
    ''' Base and cell part add to the same collection, base first.
    ''' </summary>
    Protected Overrides Sub GetSwitchDependencies(ByVal cElements As QDcElement)
        MyBase.GetSwitchDependencies(cElements)
        mCell.GetSwitchDependencies(cElements)
    End Sub

    Public Overrides Sub SwitchValueUpdate()
        ' Only the cell part updates switch values; the base update is not called.
        mCell.SwitchValueUpdate()
    End Sub

#End Region


    Public Overrides ReadOnly Property VersionToSave() As Integer
        Get
            ' The highest of the base version, the cell version and 112 when the raw InputMode
            ' value is "U"; for example, base 100 and cell 105 with "U" gives 112.
            Dim lVersion As Integer = MyBase.VersionToSave
            lVersion = Math.Max(lVersion, mCell.VersionToSave(Me))
            If InputMode.Value = "U" Then
                lVersion = Math.Max(lVersion, 112)
            End If
            Return lVersion
        End Get
    End Property

End Class
