' Models a structure member whose content is a selection, combining selection behaviour inherited
' from QDbSelection with structure-member behaviour supplied by a QDbStructureMember helper that
' is created for and bound to this instance. Most overrides forward to both parts in a fixed
' order, and several let the helper decide first whether the base runs at all. Loading fills the
' object from element directory, property and cross-reference rows, and saving writes the same
' rows back, including an empty-text marker and a default hint taken from the first selection
' line. A shared template instance and a shared element counter support defaults and the automatic
' "Selection &1" naming.
Imports com.sap.bi.et.common.appl

Friend Class QDbStructureMemberSelection
	Inherits QDbSelection
	Implements IQDStructureMember

#Region "Declarations"

	'Interfaces
    Private WithEvents mStructureMember As New QDbStructureMember(Me)
	Private mConstantSelection As New QDpBoolean(Me, "ConstantSelection")

	''' <summary>
	''' Map name as it was read in FromTable; it stays "" for elements that were never loaded, which
	''' CheckMapNameChanged treats as unchanged.
	''' </summary>
	Private mMapNameLoaded As String = ""

#End Region

#Region "Empty"

	''' <summary>
	''' Shared template that EmptyInstance returns and PropertyParent falls back to. It is built
	''' once by the shared constructor, so it runs Init like any other new instance.
	''' </summary>
	Public Shared Empty As QDbStructureMemberSelection

	''' <summary>
	''' Sets the template's defaults. The literal codes for FormulaCollision, Hidden and DrillState
	''' are stored as they are, without interpretation here.
	''' </summary>
	Shared Sub New()
		Empty = New QDbStructureMemberSelection
		Empty.Name.Value = ""
		Empty.Text.Value = QDgGlobal.TextPool("219", "New selection", New String() {})
		Empty.SignInversion.Value = False
		Empty.ScalingFactor.Value = ""
		Empty.DecimalPlaces.Value = ""
		Empty.TargetCurrency.Value = QDbValue.Empty
		Empty.ConversionTypeCurrency.Value = QDbValue.Empty
		Empty.ConstantSelection.Value = False
		Empty.FormulaCollision.Value = "3"
		Empty.Hidden.Value = ""
		Empty.Highlight.Value = False
		Empty.DrillState.Value = "L"
	End Sub

	Public Overrides Function EmptyInstance() As QDbElement
		Return Empty
	End Function

#End Region

#Region "Initialization"

#Region "Element Number"

	''' <summary>
	''' Counter shared by all instances of this class, separate from the base class's counter,
	''' because ResetElementNumber and psElementNumber both shadow or override the base members.
	''' </summary>
	Private Shared sElementNumber As Integer

	Public Shared Shadows Sub ResetElementNumber()
		sElementNumber = 0
	End Sub

	''' <summary>
	''' Lets base-class numbering code read and advance this class's own shared counter, so
	''' selection members are numbered on their own.
	''' </summary>
	Protected Overrides Property psElementNumber() As Integer
		Get
			Return sElementNumber
		End Get
		Set(ByVal Value As Integer)
			sElementNumber = Value
		End Set
	End Property

#End Region

#Region "Uid"

    ''' <exclude />
    <Obsolete("Do not use from External project. ", False)>
    Public Shadows Property Uid() As String Implements IQDStructureMember.Uid
        Get
			Return MyBase.Uid
		End Get
		Set(ByVal Value As String)
			MyBase.Uid = Value
		End Set
	End Property

#End Region

    ''' <summary>
    ''' Prefers the parent that the structure-member helper reports and falls back to the base
    ''' parent only when the helper returns Nothing.
    ''' </summary>
    Public Overrides Function ParentComponent() As QDbElement
        Dim lParentStructure As QDbElement = mStructureMember.ParentComponent()
        If lParentStructure Is Nothing Then lParentStructure = MyBase.ParentComponent
        Return lParentStructure
    End Function

    ''' <summary>
    ''' Parent structure, parent member and child members are all stored in the helper rather than
    ''' in this class.
    ''' </summary>
    Public Property ParentStructure() As QDbStructure Implements IQDStructureMember.ParentStructure
        Get
            Return mStructureMember.ParentStructure
        End Get
        Set(ByVal Value As QDbStructure)
            mStructureMember.ParentStructure = Value
        End Set
    End Property

    Public Property ParentMember() As IQDStructureMember Implements IQDStructureMember.ParentMember
        Get
            Return mStructureMember.ParentMember
        End Get
        Set(ByVal Value As IQDStructureMember)
            mStructureMember.ParentMember = Value
        End Set
    End Property

    Public ReadOnly Property ChildMembers() As QDcElement Implements IQDStructureMember.ChildMembers
        Get
            Return mStructureMember.ChildMembers
        End Get
    End Property

#Region "IsKeyfigure"

    ''' <exclude />
    <System.Obsolete("Do not use from External project. ", False)>
    Public Overrides ReadOnly Property IsKeyfigure() As Boolean Implements IQDStructureMember.IsKeyfigure
		Get
			Return MyBase.IsKeyfigure
		End Get
	End Property

#End Region

#Region "ConstantSelection Property"

	Public ReadOnly Property ConstantSelection() As QDpBoolean
		Get
			Return mConstantSelection
		End Get
	End Property

#End Region

#Region "IsChangeGranted"

	''' <summary>
	''' Change permission comes only from the structure-member helper, not from the selection base.
	''' </summary>
	Public Overrides ReadOnly Property IsChangeGranted() As Boolean
		Get
			Return mStructureMember.IsChangeGranted
		End Get
	End Property

#End Region

#Region "SelectionTextDefault Property"

	''' <summary>
	''' Builds a default caption. With a selection space of two or more lines, it uses the first
	''' line's text: for example, "North, ..." when the new-default capability is on, or just
	''' "North" when it is off. In every other case, including a single line, it takes the
	''' "Selection &amp;1" text-pool entry and passes this element's number as the parameter.
	''' </summary>
	Private ReadOnly Property TextDefault() As String
		Get
			Dim lReturn As String
			If Me.IsSelectionSpace AndAlso SelectionLinesSpace.Count > 1 Then
                If QDgCapabilities.IsSelectionDefaultTextNew() Then
                    lReturn = String.Format("{0}, ...", SelectionLinesSpace(0).Text.Value)
                Else
                    lReturn = String.Format("{0}", SelectionLinesSpace(0).Text.Value)
                End If
            Else
				lReturn = QDgGlobal.TextPool("ZWJ", "Selection &1", New String() {Me.GetElementNumber(False)})
			End If
			Return lReturn
		End Get
	End Property

#End Region

#End Region

#Region "Conversion to Objects of other Formats"

#Region "From Table"

#Region "EltDir"

    ''' <summary>
    ''' Reads the directory row. Raising the shared counter to this element's number keeps the
    ''' counter from falling below any loaded element: with the counter at 4 and a loaded element
    ''' numbered 7, the counter becomes 7.
    ''' </summary>
    Friend Overloads Overrides Sub FromTable(ByVal isEltDir As com.sap.bi.et.Communication.RZX0.RSZ_X_ELTDIR, ByVal iElements As QDcElement)
        MyBase.FromTable(isEltDir, iElements)
		sElementNumber = Math.Max(sElementNumber, mElementNumber)
        mMapNameLoaded = isEltDir.MAPNAME
        ' The "E" marker reverses what ToTable writes for an explicitly empty text. Clearing
        ' IsDefault keeps the empty text as a set value instead of letting it fall back to a
        ' default.
        If QDgCapabilities.IsEmptyStrMemText() AndAlso isEltDir.DEFAULTTEXT = "E" Then
            DirectCast(Me.Text, QDpString).IsDefault = False
        End If
    End Sub

#End Region

#Region "EltProp"

	''' <summary>
	''' The base selection properties are read first, then the helper's structure-member properties,
	''' then the constant-selection flag from CONSTSEL.
	''' </summary>
	Protected Overrides Sub FromTable(ByVal isEltProp As com.sap.bi.et.Communication.RZX0.RSZ_X_ELTPROP, ByVal iElements As QDcElement)
		MyBase.FromTable(isEltProp, iElements)
        mStructureMember.FromTable(isEltProp, iElements)
        mConstantSelection.AbapValue = isEltProp.CONSTSEL
    End Sub

#End Region

#Region "EltXRef"

    Protected Overrides Sub FromTableChildMembersSort()
        mStructureMember.FromTableChildMembersSort()
    End Sub

    ''' <summary>
    ''' Undo restore of child-member and priority rows goes only to the helper; the priority variant
    ''' also passes this element as owner.
    ''' </summary>
    Protected Overrides Sub FromUndoStrMemChildTable(ByVal isStrMemChild As com.sap.bi.et.Communication.RZX0.RSZ_X_ELTXREF, ByVal iElements As QDcElement)
        mStructureMember.FromUndoStrMemChildTable(isStrMemChild, iElements)
    End Sub

    Protected Overrides Sub FromUndoStrMemPrioTable(ByVal isStrMemPrio As com.sap.bi.et.Communication.RZX0.RSZ_X_ELTPRIO, ByVal iElements As QDcElement)
        mStructureMember.FromUndoStrMemPrioTable(isStrMemPrio, iElements, Me)
    End Sub

    ''' <summary>
    ''' Base repair finishes before the helper's repair.
    ''' </summary>
    Public Overrides Sub RepairFinish()
        MyBase.RepairFinish()
        mStructureMember.RepairFinish()
    End Sub

#End Region

#End Region

#Region "To Table"

#Region "EltDir"

    Public Overrides Function UidGet(ByVal iToTableInfo As QDbCopyInfo) As String Implements IQDStructureMember.UidGet
        Return MyBase.UidGet(iToTableInfo)
    End Function

    ''' <summary>
    ''' Writes the directory row. The base fills it first, and this override then adds the default
    ''' hint and the empty-text marker.
    ''' </summary>
    Protected Overloads Overrides Function ToTable(ByVal isEltDir As com.sap.bi.et.Communication.RZX0.RSZ_X_ELTDIR, ByVal iToTableInfo As QDbCopyInfo) As Boolean
        Dim lReturn As Boolean = MyBase.ToTable(isEltDir, iToTableInfo)

        Dim lSelectionLines As QDcSelectionLine = SelectionLinesSpace
        'Lower case in Backend
        'Set in Backend if it is nothing. But this is not recognised.
        'Requesten: Only Set is we have a default text
        If Text.GetDefaultObject Is Me Then
            If lSelectionLines.Count > 1 Then
                If lSelectionLines(0).Ranges.Count > 0 Then
                    Dim lRange As IQDNamedObject = lSelectionLines(0).Ranges.Item(0).Low
                    isEltDir.DEFAULTHINT = QDgGlobal.GetValue(lRange)
                    isEltDir.DEFAULTHINTFLAG = QDgEnum.ToAbap(QDgGlobal.GetValueFlag(lRange))
                End If
            End If
        End If

        ' An explicitly set empty text, one with IsDefault False and value "", is flagged with "E"
        ' so that FromTable can restore it as set rather than default.
        If QDgCapabilities.IsEmptyStrMemText() AndAlso DirectCast(Text, QDpString).IsDefault = False AndAlso Text.Value = "" Then
            isEltDir.DEFAULTTEXT = "E"
        End If

        Return lReturn
    End Function

#End Region

#Region "EltProp"

	''' <summary>
	''' The helper's properties are written only if the base write succeeded, and its result becomes
	''' the return value. CONSTSEL is written in either case.
	''' </summary>
	Protected Overloads Overrides Function ToTable(ByVal isEltProp As com.sap.bi.et.Communication.RZX0.RSZ_X_ELTPROP, ByVal iToTableInfo As QDbCopyInfo) As Boolean
		Dim lReturn As Boolean = MyBase.ToTable(isEltProp, iToTableInfo)

        If lReturn Then
            lReturn = mStructureMember.ToTable(isEltProp, iToTableInfo)
        End If

        isEltProp.CONSTSEL = mConstantSelection.AbapValue

		Return lReturn
    End Function

#End Region

#Region "EltXRefTable"

    ''' <summary>
    ''' Cross-references to cell targets are skipped and reported as success; all other targets go
    ''' through the base.
    ''' </summary>
    Protected Friend Overloads Overrides Function ToTable(ByVal iSource As QDbElement, ByVal iTarget As QDbElement, ByRef cPosition As Integer, ByVal itEltXRef As Communication.RZX0.RSZ_X_ELTXREFTable, ByVal iToTableInfo As QDbCopyInfo) As Boolean

        If TypeOf iTarget Is IQDCell Then
            Return True
        Else
            Return MyBase.ToTable(iSource, iTarget, cPosition, itEltXRef, iToTableInfo)
        End If

    End Function

#End Region

#Region "EltXRef"

    ''' <summary>
    ''' Runs the base mapping and then the helper's mapping on the same row. The method returns True
    ''' whatever either call reports.
    ''' </summary>
    Protected Friend Overloads Overrides Function ToTable(ByVal iSource As QDbElement, ByVal isEltXRef As com.sap.bi.et.Communication.RZX0.RSZ_X_ELTXREF, ByVal iToTableInfo As QDbCopyInfo) As Boolean

        Dim lReturn As Boolean = MyBase.ToTable(iSource, isEltXRef, iToTableInfo)

        mStructureMember.ToTable(iSource, isEltXRef, iToTableInfo)
        Return True

    End Function

#End Region

#Region "EltXRefTable"

    Protected Overrides Function ToUndoStrMemTable(ByVal itStrMemChildMembers As Communication.RZX0.RSZ_X_ELTXREFTable, ByVal iToTableInfo As QDbCopyInfo) As Boolean
        Return mStructureMember.ToUndoStrMemTable(itStrMemChildMembers, iToTableInfo)
    End Function

#End Region

#Region "EltPrioTable"

    Protected Overrides Function ToUndoStrMemPrioTable(ByVal itStrMemPrio As Communication.RZX0.RSZ_X_ELTPRIOTable, ByVal iToTableInfo As QDbCopyInfo) As Boolean
        Return mStructureMember.ToUndoStrMemPrioTable(itStrMemPrio, iToTableInfo, Me)
    End Function

#End Region

#End Region

#End Region

#Region "Constructors"

#Region "Init"

    ''' <summary>
    ''' Shared setup for every constructor and for Create with iWithInit. It fixes the element
    ''' subtype and icon, resets DrillState to "L", and detaches the member from any parent
    ''' structure. Running it on an existing element therefore also clears its parent structure.
    ''' </summary>
    Private Sub Init()

        pElementSubType = QDeElementType.StructureMember
        pIconId = QDgConstants.IconId.StructureMemberSelection
        DrillState.Value = "L"
        ParentStructure = Nothing
		pParseTextForVariables = True

    End Sub

    Public Sub New()
        Init()
    End Sub

    Public Sub New(ByVal iUid As String)
        MyBase.New(iUid)
        Init()
    End Sub

#End Region

#Region "Create from View"

    ''' <summary>
    ''' Builds a selection for a view's model object. The model object must be an IQDValueType. Its
    ''' display characteristic gets one Space selection line holding a single Include/Equal range;
    ''' the range's low is the model object when it is a named object, and a model object that is an
    ''' element is registered as used. A missing or non-value-type model object is reported through
    ''' the debug log, and the selection is left empty.
    ''' </summary>
    Public Sub New(ByVal iView As IQDView)

        Dim lCharacteristic As QDbCharacteristic
        Dim lSelectionLine As QDbSelectionLine
        Dim lModelObject As IQDNamedObject
        Dim lModelElement As QDbElement
        Dim lRange As QDbRange

        Call Init()

        If Not iView.ModelObject Is Nothing Then
            If TypeOf iView.ModelObject Is IQDValueType Then
                lCharacteristic = CType(iView.ModelObject, IQDValueType).DisplayCharacteristic(iView)
                Log.Debug.Assert(lCharacteristic IsNot Nothing, QDgGlobal.DisplayClassAndMethod & " lCharacteristic is nothing", "")
                lSelectionLine = CreateSelectionLine(QDeFilterType.Space, lCharacteristic)
                lRange = New QDbRange(lSelectionLine.Ranges)
                lRange.Sign = QDeSign.Include
                lRange.Operator = QDeOpt.Equal
                If TypeOf iView.ModelObject Is IQDNamedObject Then
                    lModelObject = CType(iView.ModelObject, IQDNamedObject)
                    lRange.Low = lModelObject
                End If
                If TypeOf iView.ModelObject Is QDbElement Then
                    lModelElement = CType(iView.ModelObject, QDbElement)
                    UsingAdd(lModelElement)
                End If
            Else
                Log.Debug.Fail(QDgGlobal.DisplayClassAndMethod & " typeof iView.ModelObject is not IQDValueType", "")
            End If
        Else
            Log.Debug.Fail(QDgGlobal.DisplayClassAndMethod & " iView.ModelObject is nothing", "")
        End If

    End Sub

#End Region

#Region "Create"

    ''' <summary>
    ''' Returns the element already registered under iUid, or creates a new one. An existing element
    ''' of any other type raises QDxElementException carrying its uid. With iWithInit, Init runs on
    ''' the returned element, whether it was reused or new.
    ''' </summary>
    Friend Overloads Shared Function Create(ByVal iUid As String, ByVal iWithInit As Boolean) As QDbStructureMemberSelection

        Dim lElement As QDbElement

        lElement = QDgGlobal.Elements.Item(iUid)
        If lElement Is Nothing Then
            lElement = New QDbStructureMemberSelection(iUid)
        Else
            If Not TypeOf lElement Is QDbStructureMemberSelection Then
                Throw New QDxElementException(String.Format("Element {0} ({1}) is of type {2}, requested type is {3}.", lElement.Text.Value, lElement.Uid, lElement.GetType.Name, NameOf(QDbStructureMemberSelection))) With {.Uid = lElement.Uid}
            End If
        End If
        If iWithInit Then
            DirectCast(lElement, QDbStructureMemberSelection).Init()
        End If
        Return DirectCast(lElement, QDbStructureMemberSelection)

    End Function

#End Region

#End Region

#Region "Copy"

#Region "Copy - Access DBC"

	''' <summary>
	''' The base copy list is built only when the helper accepts the copy; otherwise the function
	''' returns the Boolean default, False.
	''' </summary>
	Protected Overrides Function CopyListAdd(ByVal iCopyMode As QDeMode, ByVal cCopyList As QDcElement) As Boolean

        If mStructureMember.CopyListAdd(iCopyMode, cCopyList) Then
            Return MyBase.CopyListAdd(iCopyMode, cCopyList)
        End If

    End Function

#End Region

#End Region

#Region "Delete"

	''' <summary>
	''' The base collects its delete list only when the helper reports that it did not handle the
	''' request.
	''' </summary>
	Protected Overrides Sub DeleteListGet(ByVal iDeleteInfo As QDbDeleteInfo, ByVal cDeleteList As QDcElement)

		If mStructureMember.DeleteListGet(iDeleteInfo, cDeleteList) = False Then
			MyBase.DeleteListGet(iDeleteInfo, cDeleteList)
		End If

	End Sub

    Protected Overrides Sub DeleteIgnoreListGet(ByVal iDeleteInfo As QDbDeleteInfo, ByVal cIgnoreList As QDcElement)
        MyBase.DeleteIgnoreListGet(iDeleteInfo, cIgnoreList)
        mStructureMember.DeleteIgnoreListGet(iDeleteInfo, cIgnoreList)
    End Sub

	''' <summary>
	''' Both preparations must succeed: the base runs first, and the helper runs only if the base
	''' returned True.
	''' </summary>
	Protected Overrides Function DeletePrepare(ByVal iDeleteInfo As QDbDeleteInfo, ByRef cDeleteList As QDcElement, ByRef eWhereUsed As QDcWhereUsedInfo) As Boolean

        Dim lReturn As Boolean = MyBase.DeletePrepare(iDeleteInfo, cDeleteList, eWhereUsed)

        If lReturn Then
            lReturn = mStructureMember.DeletePrepare(iDeleteInfo, cDeleteList, eWhereUsed)
        End If

		Return lReturn

    End Function

    ''' <summary>
    ''' The helper removes its structure links before the base deletes the selection itself.
    ''' </summary>
    Protected Overrides Sub DeleteInternalSingle(ByVal iDeleteInfo As QDbDeleteInfo)
        mStructureMember.DeleteInternalSingle(iDeleteInfo)
        MyBase.DeleteInternalSingle(iDeleteInfo)
    End Sub

#Region "Changed"

    Protected Overrides Function ChangedChildGet() As QDbElement
        Return mStructureMember.ChangedChildGet
    End Function

    ''' <summary>
    ''' Clearing changes goes only to the helper; the base ChangedClear is not called here.
    ''' </summary>
    Protected Overrides Sub ChangedClear(ByVal iResetRepair As Boolean)
        mStructureMember.ChangedClear(iResetRepair)
    End Sub

#End Region

#Region "WhereUsed"

    Public Overrides Sub WhereUsedAdd(ByVal iElement As QDbElement)
        MyBase.WhereUsedAdd(iElement)
        mStructureMember.WhereUsedAdd(iElement)
    End Sub

    Public Overrides Sub WhereUsedRemove(ByVal iElement As QDbElement)
        MyBase.WhereUsedRemove(iElement)
        mStructureMember.WhereUsedRemove(iElement)
    End Sub

#End Region

#Region "Using"

    ''' <summary>
    ''' Changes coming from cell elements are ignored; every other used element is forwarded to the
    ''' base.
    ''' </summary>
    Protected Overrides Sub UsingChanged(ByVal iElement As QDbElement)

        If Not TypeOf iElement Is IQDCell Then
            MyBase.UsingChanged(iElement)
        End If

    End Sub

#End Region

#Region "Display"

#Region "IconId (function of Hidden)"

    ''' <summary>
    ''' Chooses the icon from three inputs: the resolved Hidden code ("X", "Y" or anything else),
    ''' whether the member is a key figure, and then its extended or switched state. For key
    ''' figures, extended takes precedence over switched. For non-key figures only the switched
    ''' state is checked, so pIsExtended has no effect there.
    ''' </summary>
    Public Overrides ReadOnly Property IconId() As Integer
        Get
            Dim lReturn As Integer

            Select Case Hidden.ValueResolved
                Case "X"
                    If (IsKeyfigure) Then
                        If (pIsExtended = True) Then
                            lReturn = QDgConstants.IconId.StructureMemberKeyfigSelectionVeryHiddenExtended
                        Else
                            If WithSwitch(False) Then
                                lReturn = QDgConstants.IconId.StructureMemberKeyfigSelectionVeryHiddenSwitched
                            Else
                                lReturn = QDgConstants.IconId.StructureMemberKeyfigSelectionVeryHidden
                            End If
                        End If
                    Else
                        If WithSwitch(False) Then
                            lReturn = QDgConstants.IconId.StructureMemberSelectionVeryHiddenSwitched
                        Else
                            lReturn = QDgConstants.IconId.StructureMemberSelectionVeryHidden
                        End If
                    End If

                Case "Y"
                    If (IsKeyfigure) Then
                        If (pIsExtended = True) Then
                            lReturn = QDgConstants.IconId.StructureMemberKeyfigSelectionHiddenExtended
                        Else
                            If WithSwitch(False) Then
                                lReturn = QDgConstants.IconId.StructureMemberKeyfigSelectionHiddenSwitched
                            Else
                                lReturn = QDgConstants.IconId.StructureMemberKeyfigSelectionHidden
                            End If
                        End If
                    Else
                        If WithSwitch(False) Then
                            lReturn = QDgConstants.IconId.StructureMemberSelectionHiddenSwitched
                        Else
                            lReturn = QDgConstants.IconId.StructureMemberSelectionHidden
                        End If
                    End If

                Case Else
                    If (IsKeyfigure) Then
                        If (pIsExtended = True) Then
                            lReturn = QDgConstants.IconId.StructureMemberKeyfigSelectionExtended
                        Else
                            If WithSwitch(False) Then
                                lReturn = QDgConstants.IconId.StructureMemberKeyfigSelectionSwitched
                            Else
                                lReturn = QDgConstants.IconId.StructureMemberKeyfigSelection
                            End If
                        End If
                    Else
                        If WithSwitch(False) Then
                            lReturn = QDgConstants.IconId.StructureMemberSelectionSwitched
                        Else
                            lReturn = QDgConstants.IconId.StructureMemberSelection
                        End If
                    End If

            End Select

            Return lReturn
        End Get
    End Property

#End Region

    ''' <summary>
    ''' The helper first sets a three-state visibility. Inherited defers to the base and then sets
    ''' the view name: the key figure's name for a key figure with exactly one space line, otherwise
    ''' the first range's name when there is exactly one line with one range, otherwise "". True
    ''' gives Display and False gives Suppress. Any other state keeps the initial Dispose.
    ''' </summary>
    Public Overrides Function ToDisplayHeader(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult

        Dim lReturn As QDeToDisplayResult = QDeToDisplayResult.Dispose
        Dim lDisplayShow As QDeThreeState
        Dim lAreaType As QDeAreaType = iDisplayContext.AreaType
        Dim lSelectionLine As QDbSelectionLine

        mStructureMember.ToDisplayHeader(cView, iDisplayContext, lDisplayShow)

        If lDisplayShow = QDeThreeState.Inherited Then

            lReturn = MyBase.ToDisplayHeader(cView, iDisplayContext)

            If Me.IsKeyfigure AndAlso SelectionLinesSpace.Count = 1 Then
                cView.Name = Keyfigure.Name
            Else
                If SelectionLinesSpace.Count = 1 AndAlso SelectionLinesSpace(0).Ranges.Count = 1 Then
                    lSelectionLine = SelectionLinesSpace(0)
                    cView.Name = lSelectionLine.Ranges(0).Name(False)
                Else
                    cView.Name = ""
                End If
            End If

        Else

            If lDisplayShow = QDeThreeState.[True] Then
                lReturn = QDeToDisplayResult.Display
            Else
                If lDisplayShow = QDeThreeState.[False] Then
                    lReturn = QDeToDisplayResult.Suppress
                End If
            End If

        End If

        Return lReturn

    End Function

    ''' <summary>
    ''' Like the header, but a helper state of False is not mapped to Suppress, so it keeps Dispose.
    ''' Views in the selection-detail and property-selector areas are expanded whatever the result.
    ''' </summary>
    Public Overrides Function ToDisplayDetail(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult

        Dim lReturn As QDeToDisplayResult = QDeToDisplayResult.Dispose
        Dim lDisplayShow As QDeThreeState
        Dim lAreaType As QDeAreaType = iDisplayContext.AreaType

        mStructureMember.ToDisplayDetail(cView, iDisplayContext, lDisplayShow)

        If lDisplayShow = QDeThreeState.Inherited Then
            lReturn = MyBase.ToDisplayDetail(cView, iDisplayContext)
        Else
            If lDisplayShow = QDeThreeState.[True] Then
                lReturn = QDeToDisplayResult.Display
            End If
        End If

        If lAreaType = QDeAreaType.SelectionDetail OrElse lAreaType = QDeAreaType.PropertySelector Then
            cView.Expanded = True
        End If

        Return lReturn

    End Function

#End Region

#Region "Commands"

    ''' <summary>
    ''' The helper rules on every command first. The base rules on all commands except
    ''' QDbCommandChangeEditDisplay, so for that command the helper's verdict stands alone.
    ''' </summary>
    Public Overrides Sub CommandAllowed(ByVal iCommand As QDbCommandBase, ByVal iCommandContext As QDbCommandContext, ByRef cResult As QDeCommandAllowed)
        mStructureMember.CommandAllowed(iCommand, iCommandContext, cResult)
        If Not TypeOf iCommand Is QDbCommandChangeEditDisplay Then
            MyBase.CommandAllowed(iCommand, iCommandContext, cResult)
        End If
    End Sub

    ''' <summary>
    ''' Member menu entries are added outside the selection-detail area, and the base adds its own
    ''' after them. In info-provider areas the finished menu is then replaced with Nil, so no menu
    ''' shows there.
    ''' </summary>
    Public Overrides Sub ContextMenu(ByVal iCommandContext As QDbCommandContext, ByRef cPopupMenu As QDePopupMenu)
        If iCommandContext.AreaType <> QDeAreaType.SelectionDetail Then
            mStructureMember.ContextMenu(iCommandContext, cPopupMenu)
        End If
        MyBase.ContextMenu(iCommandContext, cPopupMenu)
        If QDgGlobal.AreaChecks.AreaIsInfoProvider(iCommandContext.AreaType) Then
            cPopupMenu = QDePopupMenu.Nil
        End If
    End Sub

#End Region

#Region "IsMultiSelectAllowed"

    Public Overrides Function IsMultiSelectAllowed(ByVal iIQDDisplayable As IQDDisplayable, Optional ByVal iAreaType As QDeAreaType = QDeAreaType.Nil) As Boolean
        Return mStructureMember.IsMultiSelectAllowed(iIQDDisplayable, iAreaType)
    End Function

#End Region

#Region "Position (Cut&Paste)"

    Public Overrides Function PasteAllowed(ByVal cPasteInfo As QDbPasteInfo) As QDeRelativePositions
        Return mStructureMember.PasteAllowed(cPasteInfo)
    End Function

    ''' <summary>
    ''' Pasting into a sheet or flat area rearranges structure members through the helper; pasting
    ''' into any other area uses the selection base.
    ''' </summary>
    Public Overrides Function Paste(ByVal iPasteInfo As QDbPasteInfo, ByVal iRelativePosition As QDeRelativePositions, ByRef eUndoBuffer As QDbUndoRedoBuffer) As Boolean
        Dim lReturn As Boolean
        If iPasteInfo.TargetAreaIsSheet OrElse iPasteInfo.TargetAreaIsFlat Then
            lReturn = mStructureMember.Paste(iPasteInfo, iRelativePosition, eUndoBuffer)
        Else
            lReturn = MyBase.Paste(iPasteInfo, iRelativePosition, eUndoBuffer)
        End If
        Return lReturn
    End Function

#End Region

#Region "Undo"

    ''' <summary>
    ''' The helper undoes its part first, and the base undo runs only if the helper succeeded.
    ''' </summary>
    Public Overrides Function Undo(ByVal cUndoBuffer As QDbUndoRedoBuffer, ByRef cRedoBuffer As QDbUndoRedoBuffer) As Boolean
        Dim lReturn As Boolean = mStructureMember.Undo(cUndoBuffer, cRedoBuffer)
        If lReturn Then
            lReturn = MyBase.Undo(cUndoBuffer, cRedoBuffer)
        End If
        Return lReturn
    End Function

#End Region

#Region "DebugProtocol"

    ''' <exclude />
    <System.Obsolete("Do not use from External project. ", False)>
    Public Overrides Sub DebugProtocol(ByVal cProtocol As IQDProtocolOutput)
        cProtocol.WriteLine(_Debug)
    End Sub

#End Region

#Region "PropertyParent"

    ''' <summary>
    ''' Finds the object a property inherits its value from. Order: the key figure; otherwise, for a
    ''' selection space, its first line, except that Text with several lines gets Nothing; otherwise
    ''' the helper's parent, falling back to the shared Empty template. Two overrides then apply
    ''' last: any QDpName property gets Nothing, and the property named "DisaggregationReference"
    ''' gets this element.
    ''' </summary>
    Public Overrides Function PropertyParent(ByVal iProperty As QDpPropertyBase) As Object
        Dim lReturn As Object

        lReturn = Keyfigure
        If lReturn Is Nothing Then
            If Me.IsSelectionSpace Then
                lReturn = SelectionLinesSpace.Item(0)
                If iProperty Is Text Then
                    If SelectionLinesSpace.Count > 1 Then
                        lReturn = Nothing
                    End If
                End If
            Else
                lReturn = mStructureMember.PropertyParent(iProperty)
                If lReturn Is Nothing Then lReturn = Empty
            End If
        End If

        If TypeOf iProperty Is QDpName Then
            lReturn = Nothing
        Else
            If iProperty.Name = "DisaggregationReference" Then
                lReturn = Me
            End If
        End If

        Return lReturn
    End Function

#End Region

    Public Overrides Sub Clear()
        MyBase.Clear()
        mStructureMember.Clear()
    End Sub

#Region "Access"

    ''' <summary>
    ''' All four access-level members delegate entirely to the helper.
    ''' </summary>
    Public Overrides Function AccessAchieved() As QDeAccess
        Return mStructureMember.AccessAchieved()
    End Function
    Public Overrides Function AccessAllowed() As QDeAccess
        Return mStructureMember.AccessAllowed()
    End Function
    Public Overrides Function RequestAccessLevel(ByVal iLevel As QDeAccess) As Boolean
        Return mStructureMember.RequestAccessLevel(iLevel)
    End Function
    Public Overrides Function ReleaseAccessLevel(ByVal iLevel As QDeAccess) As Boolean
        Return mStructureMember.ReleaseAccessLevel(iLevel)
    End Function

#End Region

#Region "IsChild"

    Public Overridable Function IsChild(ByVal iParent As IQDStructureMember) As Boolean Implements IQDStructureMember.IsChild
        Return mStructureMember.IsChild(iParent)
    End Function

#End Region

#Region "ChildMembersDeep"

    ''' <summary>
    ''' Adds this element once, skipping duplicates, before the helper adds the descendants, so the
    ''' collection begins with the root when it is empty.
    ''' </summary>
    Public Sub ChildMembersDeep(ByVal cMembers As QDcElement) Implements IQDStructureMember.ChildMembersDeep

        If cMembers.Contains(Me) = False Then cMembers.Add(Me, False)

        mStructureMember.ChildMembersDeep(cMembers)

    End Sub

#End Region

#Region "GetSwitchDependencies"

    Public Overrides Function GetSwitchDependencies() As QDcElement
        Return MyBase.GetSwitchDependencies()
    End Function

    ''' <summary>
    ''' Collects switch dependencies from the base first and then from the helper into the same
    ''' collection.
    ''' </summary>
    Protected Overrides Sub GetSwitchDependencies(ByVal cElements As QDcElement)

        MyBase.GetSwitchDependencies(cElements)
        mStructureMember.GetSwitchDependencies(cElements)

    End Sub

#End Region

#End Region

#Region "Implementation IQDStructureMember"

    ''' <exclude/>
    Private Sub IncreasePrioForAllNonDefalutProperties() Implements IQDStructureMember.IncreasePrioForAllNonDefalutProperties
        mStructureMember.IncreasePrioForAllNonDefalutProperties()
    End Sub

#End Region

#Region "Priorities"

    ' need for remove SelectionMember within a MemberHierachy
    Public Overrides Function Remove(ByVal iRemoveInfo As QDbDeleteInfo, Optional ByRef eWhereUsedInfo As QDcWhereUsedInfo = Nothing) As Boolean

        ' The priority entry is removed before the base removal, and its Boolean result is not
        ' used.
        RemovePriorityEntry()
        Return MyBase.Remove(iRemoveInfo, eWhereUsedInfo)

    End Function

    ''' <summary>
    ''' Removes this element's entry from the helper's priority data; returns True when there is no
    ''' helper.
    ''' </summary>
    Public Function RemovePriorityEntry() As Boolean Implements IQDStructureMember.RemovePriorityEntry

        Dim lRetVal As Boolean = True

        If Not mStructureMember Is Nothing Then
            lRetVal = mStructureMember.RemovePriorityEntry(Me)
        End If

        Return lRetVal

    End Function

    ' For Exchange selectionMember -> selectionMember which are in HierarchyMember
    Protected Overrides Function ExchangeElement(ByVal iElementTarget As QDbElement, ByVal iCopyInfo As QDbCopyInfo) As Boolean

        ' The priority entry is moved to the target element before the base exchange, and its
        ' result is not used.
        ExchangePriorityEntry(iElementTarget)
        Return MyBase.ExchangeElement(iElementTarget, iCopyInfo)

    End Function

    Private Function ExchangePriorityEntry(ByVal iElementTarget As QDbElement) As Boolean

        Dim lRetVal As Boolean = True

        If Not mStructureMember Is Nothing Then
            lRetVal = mStructureMember.ExChangePriorityEntry(Me, iElementTarget)
        End If

        Return lRetVal

    End Function

#End Region

#Region "VersionToSave"

	''' <summary>
	''' The required save version is the largest of the base version, the helper's version, and 103
	''' when the text is explicitly empty. For example, base 100, helper 101 and an explicitly empty
	''' text give 103.
	''' </summary>
	Public Overrides ReadOnly Property VersionToSave() As Integer
		Get
			Dim lVersion As Integer = MyBase.VersionToSave
			lVersion = Math.Max(lVersion, mStructureMember.VersionToSave(Me))
			If DirectCast(Me.Text, QDpString).IsDefault = False AndAlso Me.Text.Value = "" Then
                lVersion = Math.Max(lVersion, 103)
            End If
			Return lVersion
		End Get
	End Property

#End Region

#Region "MapNameChanged"

    ''' <summary>
    ''' Returns True when no map name was loaded or the current map name still equals the loaded
    ''' one. With "A" loaded and "B" current, it returns False.
    ''' </summary>
    Public Function CheckMapNameChanged() As Boolean Implements IQDStructureMember.CheckMapNameChanged
        Dim lReturn As Boolean = True

        If mMapNameLoaded <> "" Then lReturn = (MapName.Value = mMapNameLoaded)

        Return lReturn

    End Function

#End Region

#Region "IsSelectionSpace"
    ''' <summary>
    ''' Narrows the base result: a space made of exactly one line whose characteristic is named
    ''' "1KYFNM" and that has no ranges does not count as a selection space. Any other line count,
    ''' characteristic, or a non-empty range list keeps the base value.
    ''' </summary>
    Public Overrides ReadOnly Property IsSelectionSpace As Boolean
        Get
            Dim l1KYFNMLine As QDbSelectionLine
            Dim lReturn As Boolean = False

            lReturn = MyBase.IsSelectionSpace

            If lReturn AndAlso pSelectionLinesSpace.Count = 1 Then
                l1KYFNMLine = pSelectionLinesSpace.Item(0)
                If l1KYFNMLine.Characteristic.Name.Value = "1KYFNM" Then
                    If l1KYFNMLine.Ranges.Count <= 0 Then
                        lReturn = False
                    End If
                End If
            End If

            Return lReturn
        End Get
    End Property

#End Region

End Class
