' Adds to QDbCell the link between a cell element (mCell) and its two structure members, the
' coordinates. Assigning a coordinate keeps the cell's where-used links and its RedisplayNecessary
' subscription in step with the member. A cell that lacks either coordinate is treated as external
' throughout: in CellType, TextDefault, ToTable, ToDisplayDetail and _Debug. FromTable resolves
' the coordinates by uid and moves half-resolved cells to external, leaving a "MoveToExternal"
' marker in the error bag. RepairFinish later turns that marker into messages. The ToTable
' overloads write the cell into transfer records, and CommandAllowed, ContextMenu and PasteAllowed
' decide the editing actions.
#Region "Using Statements"
Imports com.sap.bi.et.common.appl
#End Region

Partial Friend Class QDbCell



#Region "Events"

#Region "IQDCollectionEntry"
	Public Event KeyChanged(ByVal iSender As IQDCollectionEntry, ByVal iOldKey As String)
#End Region
#Region "IQDDisposable"
	Public Event IsDisposing(ByVal iSender As IQDDisposable)
#End Region

#End Region

#Region "private and protected fields (pxxxx)"
	''' <summary>
	''' The element whose state this code reads and writes. Most members dereference it without a
	''' check, so the constructor must receive a non-null element.
	''' </summary>
	Private mCell As QDbElement
	''' <summary>
	''' Assign these only through Coordinate1 and Coordinate2, because writing the fields directly
	''' skips the where-used and event bookkeeping.
	''' </summary>
	Private mCoordinate1 As IQDStructureMember
	Private mCoordinate2 As IQDStructureMember
#End Region

#Region "Constructors"
	Public Sub New(ByVal iCell As QDbElement)
		mCell = iCell
	End Sub

#End Region

#Region "Event Handlers"
	''' <summary>
	''' Event handler for the RedisplayNecessary event of local structures.
	''' </summary>
	''' <param name="iSender">the sender of the event</param>
	''' <param name="iE">event parameters: there is nothing more but the fact it happened</param>
	Private Sub RedisplayNecessaryHandler(ByVal iSender As Object, ByVal iE As QDaChangeDetailEventArgs)
		' If one of the members changes' structure, also the text might change. E.g. ZERO changes to Ø and also the current characteristic.
		' The used structures may change. Therefore we must consider the structures of the used members.
		If iE.TextChanged Then
			' Forwards the same event arguments to the cell. Changes that do not alter text are
			' ignored.
			mCell.OnRedisplayNecessary(iE)
		End If
	End Sub
#End Region

#Region "Properties (default Access)"
	Public Property Cell() As QDbElement
		Get
			Return mCell
		End Get
		Set(ByVal Value As QDbElement)
			mCell = Value
		End Set
	End Property

	''' <summary>
	''' Walks up the ParentComponent chain and stops at Nothing, at this object or at the first
	''' QDbQuery. A candidate that is already a query is returned unchanged, and Nothing is returned
	''' when no query lies above it.
	''' </summary>
	Public Function ParentComponent(ByVal iParentCandidate As QDbElement) As QDbElement
		Dim lModelParent As QDbElement

		lModelParent = iParentCandidate

		While Not (lModelParent Is Nothing OrElse lModelParent Is Me OrElse TypeOf lModelParent Is QDbQuery)
			lModelParent = lModelParent.ParentComponent()
		End While

		Return lModelParent
	End Function

	''' <summary>
	''' Picks the coordinate whose query priority for the property is higher. Priorities 5 and 2
	''' give Coordinate1; on a tie, for example 3 and 3, Coordinate2 wins. The result is Nothing
	''' when the query, either coordinate or either priority entry is missing.
	''' </summary>
	Friend Function PropertyProvider(ByVal iProperty As IQDPropertyPrio) As QDbElement
		Dim lProvider As QDbElement = Nothing
		Dim lQuery As QDbQuery


		lQuery = ModelParent(mCell)

		If Not (Coordinate1 Is Nothing OrElse Coordinate2 Is Nothing OrElse lQuery Is Nothing) Then
			Dim lPrio1 As QDbPriority = lQuery.Priorities(Coordinate1.Uid)
			Dim lPrio2 As QDbPriority = lQuery.Priorities(Coordinate2.Uid)

			If Not (lPrio1 Is Nothing OrElse lPrio2 Is Nothing) Then
				If lPrio1.Value(iProperty) > lPrio2.Value(iProperty) Then
					lProvider = Coordinate1
				Else
					lProvider = Coordinate2
				End If
			End If
		End If
		Return lProvider
	End Function

	''' <summary>
	''' Yields "#" unless the property is prioritized and a provider coordinate exists. In that case
	''' it yields the property's resolved value on that provider.
	''' </summary>
	Friend Default ReadOnly Property GenericPropertyDefault(ByVal iProperty As QDpPropertyBase) As String
		Get

			Dim lDefaultValue As String = "#"
			Dim lGenericPropertyDefault As String
			Dim lProvider As QDbElement

			If TypeOf (iProperty) Is IQDPropertyPrio Then
				lProvider = PropertyProvider(iProperty)
				If Not (lProvider Is Nothing) Then
					lDefaultValue = iProperty.PropertyGet(lProvider).ValueResolved
				End If
			End If

			lGenericPropertyDefault = lDefaultValue
			Return lGenericPropertyDefault
		End Get
	End Property

	''' <summary>
	''' External cells get the "Helpcell" text with their 1-based position in the parent area's
	''' Using list: the third entry, at index 2, gives "3". The position stays 0 when there is no
	''' area or the cell is not in the list. Other cells get "Coordinate2 text/Coordinate1 text".
	''' </summary>
	Friend ReadOnly Property TextDefault() As String
		Get
			Dim lPostfix As String

			If mCoordinate1 Is Nothing OrElse mCoordinate2 Is Nothing Then
				Dim lArea As QDbArea = mCell.ParentArea
				Dim lPosition As Integer

				If lArea IsNot Nothing Then
					lPosition = lArea.Using.IndexOf(mCell) + 1
				End If
				lPostfix = QDgGlobal.TextPool("ZWI", "Helpcell &1", lPosition.ToString)
			Else
				lPostfix = mCoordinate2.Text & "/" & mCoordinate1.Text
			End If
			Return lPostfix
		End Get
	End Property

	Public ReadOnly Property IsInitial() As Boolean
		Get
			Return False
		End Get
	End Property

	''' <summary>
	''' The setter unlinks the old member before linking the new one. Without the removal, the old
	''' member would stay in where-used and keep raising redisplays into this cell. Assigning
	''' Nothing simply clears the link.
	''' </summary>
	Public Property Coordinate1() As IQDStructureMember
		Get
			Return mCoordinate1
		End Get
		Set(ByVal Value As IQDStructureMember)
			' delete links
			If mCoordinate1 IsNot Nothing Then
				mCell.WhereUsedRemove(mCoordinate1)
				RemoveHandler mCoordinate1.RedisplayNecessary, AddressOf RedisplayNecessaryHandler
			End If

			mCoordinate1 = Value

			' add links
			If mCoordinate1 IsNot Nothing Then
				mCell.WhereUsedAdd(mCoordinate1)
				AddHandler mCoordinate1.RedisplayNecessary, AddressOf RedisplayNecessaryHandler
			End If
		End Set
	End Property

	''' <summary>
	''' Keeps the same unlink-then-link order as Coordinate1.
	''' </summary>
	Public Property Coordinate2() As IQDStructureMember
		Get
			Return mCoordinate2
		End Get
		Set(ByVal Value As IQDStructureMember)

			' delete links
			If mCoordinate2 IsNot Nothing Then
				mCell.WhereUsedRemove(mCoordinate2)
				RemoveHandler mCoordinate2.RedisplayNecessary, AddressOf RedisplayNecessaryHandler
			End If

			mCoordinate2 = Value

			' add links
			If mCoordinate2 IsNot Nothing Then
				mCell.WhereUsedAdd(mCoordinate2)
				AddHandler mCoordinate2.RedisplayNecessary, AddressOf RedisplayNecessaryHandler
			End If
		End Set
	End Property

	Public ReadOnly Property CellType() As QDeCellType
		Get
			' Missing either coordinate makes the cell External.
			If mCoordinate1 Is Nothing OrElse mCoordinate2 Is Nothing Then
				Return QDeCellType.External
			Else
				' Without the new-default capability, any non-empty Hidden marks the cell Deleted.
				' With the capability, only Hidden "X" does. Every other case is Redefine.
				If Not (mCell.Hidden.Value = "" OrElse QDgCapabilities.IsNewPropertyDefaultValue()) Then
					Return QDeCellType.Deleted
				Else
					If QDgCapabilities.IsNewPropertyDefaultValue() AndAlso mCell.Hidden.Value = "X" Then
						Return QDeCellType.Deleted
					Else
						Return QDeCellType.Redefine
					End If
				End If
			End If
		End Get
	End Property

	''' <summary>
	''' The getter always returns CellNormal, and the setter writes through to the cell element.
	''' </summary>
	Public Property AreaType() As QDeAreaType
		Get
			Return QDeAreaType.CellNormal
		End Get
		Set(ByVal Value As QDeAreaType)
			mCell.AreaType = Value
		End Set
	End Property
#End Region


#Region "Methods Default Access"

	Public Function GetSwitchDependencies() As QDcElement
		Return New QDcElement("QDbElement::GetSwitchDependencies")
	End Function

	''' <summary>
	''' Collects each formula that uses this cell, since those formulas depend on its switch.
	''' </summary>
	Public Sub GetSwitchDependencies(ByVal cElements As QDcElement)
		For Each lCurrentElement As QDbElement In mCell.WhereUsed
			If TypeOf lCurrentElement Is QDbFormula Then
				cElements.Add(lCurrentElement, True)
			End If
		Next lCurrentElement
	End Sub

	Public Sub SwitchValueUpdate()
		Dim lElement As QDbElement

		' Coordinate1 is tried first. The second block checks WithSwitch again, so Coordinate2 is
		' consulted only if the cell still reports no switch afterwards.
		If Not mCell.WithSwitch Then
			lElement = Coordinate1
			If Not lElement Is Nothing Then
				If lElement.WithSwitch Then
					mCell.Switch.Value = lElement.Switch.Value
				End If
			End If
		End If

		If Not mCell.WithSwitch Then
			lElement = Coordinate2
			If Not lElement Is Nothing Then
				If lElement.WithSwitch Then
					mCell.Switch.Value = lElement.Switch.Value
				End If
			End If
		End If
	End Sub

	'
	' copy all attributes from given record iCellAttr.
	' pointer should not be changed
	'
	Public Sub FromTable(ByVal isCel As Communication.RZX0.RSZ_X_CEL, ByVal iElements As QDcElement)
		' The passed element collection is searched first and the global element registry is the
		' fallback. Because the assignments go through the property setters, where-used links and
		' handlers are created here.
		Coordinate1 = iElements(isCel.MEMUID1)
		Coordinate2 = iElements(isCel.MEMUID2)
		If Coordinate1 Is Nothing Then
			Coordinate1 = QDgGlobal.Elements(isCel.MEMUID1)
		End If
		If Coordinate2 Is Nothing Then
			Coordinate2 = QDgGlobal.Elements(isCel.MEMUID2)
		End If


		' Defekte Zellen muessen nach "external" verschoben werden.
		If Coordinate1 Is Nothing Xor Coordinate2 Is Nothing Then
			Coordinate1 = Nothing
			Coordinate2 = Nothing
			mCell.ErrorBag.Add("MoveToExternal", Nothing)
		End If
	End Sub

	Public Sub RepairFinish()
		Dim lQuery As QDbQuery

		' Acts only on a repaired cell carrying the marker. Removing the marker first means each
		' marker produces its messages once.
		If (mCell.IsRepaired AndAlso mCell.ErrorBag.Contains("MoveToExternal")) Then
			mCell.ErrorBag.Remove("MoveToExternal")
			lQuery = mCell.Parent(QDeElementType.Query)
			' The query gets edit access and an information message only if it has no messages
			' yet. The cell warning below is added in either case.
			If Not (lQuery Is Nothing OrElse lQuery.HasMessages) Then
				lQuery.RequestAccessLevel(QDeAccess.Edit)
				lQuery.MessageList.Add(lQuery, QDeAreaType.Nil, QDeMessageType.Information, 980, lQuery.Description(QDeDescriptionType.ObjectName), lQuery.Description(QDeDescriptionType.Text), "", "")
			End If
			mCell.MessageList.Add(mCell, QDeAreaType.CellExternal, QDeMessageType.Warning, 986, mCell.Description(QDeDescriptionType.ObjectName), "<Replace>", "", "")
		End If
	End Sub

	Public Function ToTable(ByVal isEltDir As Communication.RZX0.RSZ_X_ELTDIR, ByVal iToTableInfo As QDbCopyInfo) As Boolean
		isEltDir.ISCELL = QDgEnum.ToAbap(True)
		Return True
	End Function

	Public Function ToTable(ByVal iSource As QDbElement, ByVal isEltXRef As Communication.RZX0.RSZ_X_ELTXREF, ByVal iToTableInfo As QDbCopyInfo) As Boolean
		' Query and sheet sources mark the reference as optional with CellNormal layout; any other
		' source gets Nil and not optional.
		If TypeOf (iSource) Is QDbQuery OrElse TypeOf (iSource) Is QDbSheet Then
			isEltXRef.LAYTP = QDgEnum.ToAbap(QDeAreaType.CellNormal)
			isEltXRef.OPTIONAL = QDgEnum.ToAbap(True)
		Else
			isEltXRef.LAYTP = QDgEnum.ToAbap(QDeAreaType.Nil)
			isEltXRef.OPTIONAL = QDgEnum.ToAbap(False)
		End If

		' FLAT_POSN must copy POSN before the next step can reset POSN to zero, so these two steps
		' cannot be swapped.
		If CellType = QDeCellType.External Then
			isEltXRef.FLAT_POSN = isEltXRef.POSN
		End If

		' Der Hack bewirkt, dass die Formelzellen ausserhalb der Spalte nach Id sortiert werden
		If Not TypeOf (iSource) Is QDbFormula Then
			isEltXRef.POSN = QDgEnum.ToAbap(0, 10)
		End If
		Return True
	End Function

	Public Function ToTable(ByVal isCel As Communication.RZX0.RSZ_X_CEL, ByVal iToTableInfo As QDbCopyInfo) As Boolean
		Dim lSheet As QDbSheet = Nothing
		Dim lFirstStructure As QDbStructure

		' External cells write the same constant uid string into both member fields.
		If mCoordinate1 Is Nothing OrElse mCoordinate2 Is Nothing Then
			isCel.MEMUID1 = "0000000000000000000000000"
			isCel.MEMUID2 = "0000000000000000000000000"
		Else
			lSheet = mCoordinate1.ParentStructure.Parent(QDeElementType.Sheet)
			' A missing sheet is traced, and execution breaks here when a debugger is attached.
			Log.Trace.Assert(lSheet IsNot Nothing, QDgGlobal.DisplayClassAndMethod & "no sheet found for structure")
			If lSheet Is Nothing AndAlso System.Diagnostics.Debugger.IsAttached Then
				Stop
			End If

			lFirstStructure = lSheet.FirstStructure

			' MEMUID1 always receives the member from the sheet's first structure. If Coordinate1
			' belongs to the second structure, the two uids are written swapped.
			If mCoordinate1.ParentStructure Is lFirstStructure Then
				isCel.MEMUID1 = mCoordinate1.UidGet(iToTableInfo)
				isCel.MEMUID2 = mCoordinate2.UidGet(iToTableInfo)
			Else
				isCel.MEMUID2 = mCoordinate1.UidGet(iToTableInfo)
				isCel.MEMUID1 = mCoordinate2.UidGet(iToTableInfo)
			End If
		End If
		isCel.CELLTP = QDgEnum.ToAbap(CellType)
		Return True
	End Function

	' DeleteListGet: static separation
	Public Overridable Function DeleteListGet(ByVal iDeleteInfo As QDbDeleteInfo, ByVal cDeleteList As QDcElement) As Boolean
		Dim lHadToDelete As Boolean = False
		' Only the flat delete modes put the cell itself on the delete list, and the return value
		' reports whether it did.
		If ((iDeleteInfo.DeleteType = QDeMode.Flat) OrElse (iDeleteInfo.DeleteType = QDeMode.FlatWithRoot)) Then
			cDeleteList.Add(mCell, True)
			lHadToDelete = True
		End If
		Return lHadToDelete
	End Function

	' DeleteIgnoreListGet: static separation
	Public Sub DeleteIgnoreListGet(ByVal iDeleteInfo As QDbDeleteInfo, ByVal cIgnoreList As QDcElement)
		Dim lElement As QDbElement
		Dim lFormula As QDbFormula = Nothing
		Dim lFormulaLine As QDbFormulaLine = Nothing
		Dim isUsedInFormula As Boolean = False

		' In the report area, when nothing is being deleted, both coordinates are ignored without
		' further checks.
		If (iDeleteInfo.AreaType = QDeAreaType.Report AndAlso iDeleteInfo.IsDelete = False) Then

			lElement = Coordinate1
			If (Not lElement Is Nothing) Then
				cIgnoreList.Add(lElement, True)
			End If

			lElement = Coordinate2
			If (Not lElement Is Nothing) Then
				cIgnoreList.Add(lElement, True)
			End If
		Else

			' Otherwise a coordinate is ignored unless it is a formula with a line that uses this
			' cell as an operand.
			lElement = Coordinate1
			If (Not lElement Is Nothing) Then
				If TypeOf lElement Is QDbFormula Then
					lFormula = DirectCast(lElement, QDbFormula)
					For Each lFormulaLine In lFormula.FormulaLines
						If lFormulaLine.Operand1 Is Cell OrElse _
						   lFormulaLine.Operand2 Is Cell Then
							isUsedInFormula = True
						End If
					Next lFormulaLine
				End If

				If isUsedInFormula = False Then
					cIgnoreList.Add(lElement, True)
				End If
			End If


			lElement = Coordinate2
			' Reset so that a match found for Coordinate1 does not carry over to Coordinate2.
			isUsedInFormula = False
			If (Not lElement Is Nothing) Then
				If TypeOf lElement Is QDbFormula Then
					lFormula = DirectCast(lElement, QDbFormula)
					For Each lFormulaLine In lFormula.FormulaLines
						If lFormulaLine.Operand1 Is Cell OrElse _
						   lFormulaLine.Operand2 Is Cell Then
							isUsedInFormula = True
						End If
					Next
				End If

				If isUsedInFormula = False Then
					cIgnoreList.Add(lElement, True)
				End If
			End If
		End If
	End Sub

	''' <summary>
	''' Calls the overridable Dispose(True) and then suppresses finalization. The Dispose(Boolean)
	''' declared here does nothing itself.
	''' </summary>
	Public Sub Dispose()
		Dispose(True)
		System.GC.SuppressFinalize(Me)
	End Sub

	Protected Overridable Sub Dispose(ByVal disposing As Boolean)
	End Sub

	Public Function ToDisplayDetail(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult
		' Only cell areas set view coordinates, and every path returns Display.
		If QDgGlobal.AreaChecks.AreaIsCell(iDisplayContext) Then
			Dim lViewCell As QDbViewCell = DirectCast(cView, QDbViewCell)
			If CellType() = QDeCellType.External Then
				Dim lArea As QDbArea
				If mCell IsNot Nothing Then
					lArea = mCell.ParentArea(QDeAreaType.CellExternal)
					If lArea IsNot Nothing Then
						' display cell in external area column over 
						' everything else
						lViewCell.RowModel = 0
						' External cells sit in row 0, with the column given by their 1-based
						' position in the external area.
						lViewCell.ColumnModel = lArea.UsingIndexOf(mCell) + 1
					End If
				End If
			Else
				Dim lStructure1 As QDbStructure = Nothing
				Dim lStructure2 As QDbStructure = Nothing
				Dim lCoordinate1Ndx As Integer = 0
				Dim lCoordinate2Ndx As Integer = 0

				If Coordinate1 IsNot Nothing Then
					lStructure1 = Coordinate1.ParentStructure
					If lStructure1 IsNot Nothing Then
						lCoordinate1Ndx = lStructure1.UsingIndexOf(DirectCast(Coordinate1, QDbElement))
					End If
				End If

				If Coordinate2 IsNot Nothing Then
					lStructure2 = Coordinate2.ParentStructure
					If lStructure2 IsNot Nothing Then
						lCoordinate2Ndx = lStructure2.UsingIndexOf(DirectCast(Coordinate2, QDbElement))
					End If
				End If

				' A coordinate with no parent structure keeps index 0 and lands at model position
				' 1. If Coordinate1's structure is the context's column structure, it supplies the
				' column. For example, Coordinate1 at index 2 and Coordinate2 at index 0 give row
				' 1, column 3; otherwise the roles swap.
				If lStructure1 IsNot Nothing Then
					If lStructure1 Is iDisplayContext.ColumnStructure Then
						lViewCell.RowModel = lCoordinate2Ndx + 1
						lViewCell.ColumnModel = lCoordinate1Ndx + 1
					Else
						lViewCell.RowModel = lCoordinate1Ndx + 1
						lViewCell.ColumnModel = lCoordinate2Ndx + 1
					End If
				End If
			End If
		End If
		Return QDeToDisplayResult.Display
	End Function

	Public Sub CommandAllowed(ByVal iCommand As QDbCommandBase, ByVal iCommandContext As QDbCommandContext, ByRef cResult As QDeCommandAllowed)
		Select Case iCommand.Name
			Case "EditText"
				QDgGlobal.ToCommandAllowed(False, cResult)
			Case "EditElement"
				QDgGlobal.ToCommandAllowed(True, cResult)
			Case "Cut"
				' With several views, Cut is always refused. Copy is then limited to the formula
				' areas, while a single view also allows CellNormal.
				If iCommandContext.ViewsCount > 1 Then
					QDgGlobal.ToCommandAllowed(False, cResult)
				Else
					QDgGlobal.ToCommandAllowed(QDgGlobal.AreaChecks.AreaIsCell(iCommandContext.AreaType), cResult)
				End If
			Case "Copy"
				If iCommandContext.ViewsCount > 1 Then
					QDgGlobal.ToCommandAllowed(((iCommandContext.AreaType = QDeAreaType.FormulaEdit) OrElse (iCommandContext.AreaType = QDeAreaType.FormulaOperands)), cResult)
				Else
					QDgGlobal.ToCommandAllowed(((iCommandContext.AreaType = QDeAreaType.FormulaEdit) OrElse (iCommandContext.AreaType = QDeAreaType.FormulaOperands) OrElse (iCommandContext.AreaType = QDeAreaType.CellNormal)), cResult)
				End If
			Case "Paste"
				' Paste is not decided here; it is passed on as AskArea. Commands not listed leave
				' cResult unchanged.
				QDgGlobal.ToCommandAllowed(QDeCommandAllowed.AskArea, cResult)

			Case "RemoveModelObject"
				QDgGlobal.ToCommandAllowed(True, cResult)
		End Select
	End Sub

	Public Overridable Sub ContextMenu(ByVal iCommandContext As QDbCommandContext, ByRef cPopupMenu As QDePopupMenu)
		' EditElement is always added. InsertToken is added only in the formula areas.
		cPopupMenu = cPopupMenu Or QDePopupMenu.EditElement
		If (iCommandContext.AreaType = QDeAreaType.FormulaEdit) OrElse (iCommandContext.AreaType = QDeAreaType.FormulaOperands) Then
			cPopupMenu = cPopupMenu Or QDePopupMenu.InsertToken
		End If
	End Sub

	Public Function IsMultiSelectAllowed(ByVal iIQDDisplayable As IQDDisplayable, Optional ByVal iAreaType As QDeAreaType = QDeAreaType.Nil) As Boolean
		Return TypeOf (iIQDDisplayable) Is IQDCell
	End Function

	Public Function PasteAllowed(ByVal cPasteInfo As QDbPasteInfo) As QDeRelativePositions
		Dim lAllowedPositions As QDeRelativePositions

		' Positions are offered only when the source does not already contain this cell, is
		' available, and is either a value type or neither a drilldown nor a structure. In every
		' other case the local's zero enum value is returned.
		If (cPasteInfo.SourceContains(mCell) = False) AndAlso (cPasteInfo.SourceAvailable) Then
			If (cPasteInfo.SourceIsValueType() OrElse (cPasteInfo.SourceIsDrilldown() = False AndAlso cPasteInfo.SourceIsStructure() = False)) Then
				lAllowedPositions = QDeRelativePositions.AboveAndBelow
				' Following is stupid, but necessary, to avoid compiler error and warning
				If lAllowedPositions <> QDeRelativePositions.Nil Then
					lAllowedPositions = QDeRelativePositions.AboveAndBelow
				End If
			End If
		End If
		Return lAllowedPositions
	End Function

	Public ReadOnly Property _Debug() As String
		Get
			If (mCoordinate1 Is Nothing OrElse mCoordinate2 Is Nothing) Then
				Return String.Format("- at (External)")
			Else
				Return String.Format("- at ({0},{1})", mCoordinate1._Debug, mCoordinate2._Debug)
			End If
		End Get
	End Property

	Public Function PropertyParent(ByVal iProperty As QDpPropertyBase) As Object
		' Text and input mode belong to the cell element; for every other property this returns
		' Nothing.
		If (TypeOf (iProperty) Is QDpText OrElse TypeOf (iProperty) Is QDpInputMode) Then
			Return mCell
		Else
			Return Nothing
		End If
	End Function

#End Region

#Region "Methods Private Access"
	Private Property IQDCollectionEntry_Key() As String
		Get
			' The key is always empty, and assignments are ignored.
			Return ""
		End Get
		Set(ByVal Value As String)
		End Set
	End Property

	Public Function ModelParent(ByVal iCell As QDbElement) As QDbElement
		Return iCell.Parent(QDeElementType.Query)
	End Function

	Public ReadOnly Property VersionToSave(ByVal iCell As QDbElement) As Integer
		Get
			Dim lVersionToSave As Integer = 0

			' Version increase on InputMode <> N
			If (iCell.InputMode.IsDefault = False AndAlso iCell.InputMode.Value <> "N") Then
				lVersionToSave = Math.Max(lVersionToSave, 100)
			End If

			If (iCell.ConversionTypeUnit.IsDefault = False) Then
				lVersionToSave = Math.Max(lVersionToSave, 100)
			End If

			If (iCell.Disaggregation.IsDefault = False Or iCell.DisaggregationNO2.IsDefault = False) Then
				lVersionToSave = Math.Max(102, 100)
			End If

			Return lVersionToSave
		End Get
	End Property

#End Region

End Class
