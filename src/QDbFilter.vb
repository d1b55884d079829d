' Implements a filter element that owns two areas, a filter space and a filter state, both created
' in Init and kept in its own Using list, and that may embed one other filter as a sub-filter.
' When a filter is added to Using it becomes the sub-filter: its drilldowns are copied or linked
' into this filter's areas with PropertyProvider pointing back at the source, and event handlers
' keep the copies in step as the sub-filter's areas change. Sheets registered through
' RegisterSheet feed elements placed in their rows, columns and aggregated areas into the filter
' state, and take them out again once the sheet no longer uses them. Loading reads cross-reference
' and property rows from server tables and spreads them over both areas, while the ToTable
' overrides write through the base only when the ApolloBeta capability is on or a copy is made.
' While the filter is initializing, copying the sub-filter's drilldowns waits until EndInit.
Option Strict On

Imports com.sap.bi.et.Communication

Friend Class QDbFilter
	Inherits QDbGroup


#Region " Constructors "

	''' <summary>
	''' Shared placeholder built once by the shared constructor; EmptyInstance returns it and Load
	''' passes it to LoadCheck. It comes from the parameterless constructor, which does not run
	''' Init, so its areas and related-groups collection stay Nothing.
	''' </summary>
	Private Shared Empty As QDbFilter

	''' <summary>
	''' Runs once before the type is first used; the text comes from the text pool with "&lt;New
	''' filter&gt;" as fallback.
	''' </summary>
	Shared Sub New()

		Empty = New QDbFilter
		Empty.Text.Value = QDgGlobal.TextPool("ZZU", "<New filter>")
		Empty.AreaType = QDeAreaType.Filter

	End Sub

	Public Overrides Function EmptyInstance() As QDbElement
		Return Empty
	End Function

	''' <summary>
	''' Handles ElementAdd from a sub-filter's areas (see RegisterFilter) and from a registered
	''' sheet's rows, columns and aggregated areas (see RegisterSheet); the sender's AreaType
	''' decides which branch applies.
	''' </summary>
	Private Sub ElementAddHandler(ByVal iSender As QDbElement, ByVal iEventArgs As QDaElementEventArgs)

		Dim aElement As QDbElement = iEventArgs.Element

		If QDgGlobal.AreaChecks.AreaIsFilter(iSender.AreaType) Then

			' Elements arriving from a filter area are expected to be drilldowns; any other type
			' makes this CType throw InvalidCastException.
			Dim aFilterDD As QDbDrilldown = CType(aElement, QDbDrilldown)
			' A drilldown for the same characteristic is obtained in this filter and placed in the
			' area matching the sender, so a drilldown added to the sub-filter's filter space
			' lands in this filter's filter space.
			Dim cFilterStateDD As QDbDrilldown = CreateDrilldown(aFilterDD.Characteristic, iSender.AreaType)
			If iSender.AreaType = QDeAreaType.FilterSpace Then
				FilterSpace.UsingAdd(cFilterStateDD)
			ElseIf iSender.AreaType = QDeAreaType.FilterState Then
				FilterState.UsingAdd(cFilterStateDD)
			End If
			' Linking through PropertyProvider after the drilldown joins its area is the same
			' order CopyDrilldowns uses for drilldowns that already existed in the sub-filter.
			cFilterStateDD.PropertyProvider = aFilterDD

		ElseIf QDgGlobal.AreaChecks.AreaIsSheet(iSender.AreaType) Then

			' Structures coming from a sheet are mirrored only when the sort-info capability is
			' on; every other element type is mirrored regardless.
			If Not TypeOf aElement Is QDbStructure _
				OrElse QDgCapabilities.IsFilterWithSortInfo() Then

				' check if element already exists
				If Not FilterState.UsingContains(aElement) Then
					' The UsingContains check keeps one entry per element even when the element is
					' added to several sheet areas, for example rows and then columns.
					FilterState.UsingAdd(aElement)
				End If

			End If
		End If
	End Sub

	''' <summary>
	''' Counterpart to ElementAddHandler for the same senders; for filter areas it removes nothing
	''' from this filter and only triggers a text redisplay of the matching local drilldown.
	''' </summary>
	Private Sub ElementRemoveHandler(ByVal iSender As QDbElement, ByVal iEventArgs As QDaElementEventArgs)

		Dim aElement As QDbElement = iEventArgs.Element
		Dim aSheet As QDbSheet = Nothing

		If QDgGlobal.AreaChecks.AreaIsFilter(iSender.AreaType) Then

			Dim aDrilldown As QDbDrilldown = CType(aElement, QDbDrilldown)
			Dim cFilterStateDD As QDbDrilldown = CreateDrilldown(aDrilldown.Characteristic, iSender.AreaType)
			cFilterStateDD.OnRedisplayNecessary(QDaChangeDetailEventArgs.TextOnly)

		ElseIf QDgGlobal.AreaChecks.AreaIsSheet(iSender.AreaType) Then

			If Not TypeOf aElement Is QDbStructure _
				OrElse QDgCapabilities.IsFilterWithSortInfo() Then

				' The parent sheet is read from whichever sheet area type raised the event; for
				' any other sender aSheet stays Nothing and nothing is removed.
				If TypeOf iSender Is QDbAreaAggregated Then
					aSheet = CType(iSender, QDbAreaAggregated).ParentSheet
				ElseIf TypeOf iSender Is QDbAreaRowsCols Then
					aSheet = CType(iSender, QDbAreaRowsCols).ParentSheet
				End If

				If aSheet IsNot Nothing Then
					' An element leaves the filter state only when the whole sheet no longer uses
					' it, so an element the sheet still holds in another area stays in the filter
					' state.
					If Not aSheet.UsingContains(aElement) Then
						If FilterState.UsingContains(aElement) Then
							FilterState.UsingRemove(aElement)
						End If
					End If
				End If

			End If
		End If
	End Sub

	''' <summary>
	''' Called only from the uid constructor; it creates both areas and puts them into Using before
	''' any loading, so FromTable, IsInitial and the area properties can rely on them.
	''' </summary>
	Private Sub Init()

		pElementType = QDeElementType.Filter
		pElementSubType = QDeElementType.Filter
		pRequiredTables = IRZX0.QueryTableName.FilterFilter
		AreaType = QDeAreaType.Filter

		mRelatedGroups = New QDcElement("QDbFilter::RelatedGroups")

		mFilterSpace = New QDbAreaFilterSpace(Me)
		mFilterState = New QDbAreaFilterState(Me)
		' At this point SubFilter is Nothing and neither area is a filter, so the overridden
		' UsingAdd hands both straight to the base.
		UsingAdd(mFilterSpace)
		UsingAdd(mFilterState)
	End Sub

	''' <summary>
	''' Used only to build the shared Empty instance.
	''' </summary>
	Private Sub New()
	End Sub

	Private Sub New(ByVal iUid As String)
		MyBase.New(iUid)

		Init()
	End Sub

	''' <summary>
	''' Returns the element already registered under iUid in QDgGlobal.Elements when it is a filter,
	''' otherwise constructs a new one; a uid that belongs to an element of another type raises
	''' QDxElementException carrying that uid.
	''' </summary>
	Friend Shared Function Create(ByVal iUid As String) As QDbFilter

		Dim aElement As QDbElement = QDgGlobal.Elements.Item(iUid)
		If aElement Is Nothing Then
			aElement = New QDbFilter(iUid)
		ElseIf Not TypeOf aElement Is QDbFilter Then

			' Falschen Element Typ in Liste
			' vorhanden. Das darf nicht passieren.
			Throw New QDxElementException(String.Format("Element {0} ({1}) is of type {2}, requested type is {3}.", _
													aElement.Text.Value, aElement.Uid, aElement.GetType.Name, NameOf(QDbFilter))) With {.Uid = aElement.Uid}
		End If

		Return CType(aElement, QDbFilter)
	End Function

#End Region

#Region " General Properties "

	''' <summary>
	''' The saved version is the highest requirement found: the base version, a capability floor of
	''' 101 (ApolloBeta) or 15 (pre-Apollo), each non-variable drilldown in either area, and 110 for
	''' sorted display. Example: base 12 under pre-Apollo gives 15, a drilldown asking for 20 raises
	''' it to 20, and a resolved SortedDisplay on a local filter with sort info lifts it to 110.
	''' </summary>
	Public Overrides ReadOnly Property VersionToSave As Integer
		Get
			Dim aVersion As Integer = MyBase.VersionToSave

			If QDgCapabilities.IsApolloBeta Then
				aVersion = System.Math.Max(aVersion, 101)
			ElseIf QDgCapabilities.IsPreApollo Then
				aVersion = System.Math.Max(aVersion, 15)
			End If

			If QDgCapabilities.IsEmptyFlag() Then
				' for empty condition the version is more important
				' see QDbDrilldown.VersionToSave
			End If

			Dim aElement As QDbElement = Nothing
			Dim aDrilldown As QDbDrilldown = Nothing

			' Variables are drilldowns too but are skipped in both loops, so their VersionToSave
			' never raises the result.
			For Each aElement In FilterState.Using
				If TypeOf aElement Is QDbDrilldown AndAlso Not TypeOf aElement Is QDbVariable Then
					aDrilldown = CType(aElement, QDbDrilldown)
					aVersion = System.Math.Max(aVersion, aDrilldown.VersionToSave)
				End If
			Next

			aDrilldown = Nothing
			For Each aElement In FilterSpace.Using
				If TypeOf aElement Is QDbDrilldown AndAlso Not TypeOf aElement Is QDbVariable Then
					aDrilldown = CType(aElement, QDbDrilldown)
					aVersion = System.Math.Max(aVersion, aDrilldown.VersionToSave)
				End If
			Next

			' From version 110 on the filter space is saved in
			' display sequence - see #1682754
			If QDgCapabilities.IsFilterWithSortInfo() AndAlso Not Reusable Then
				' Only the sorted-display flag of either area triggers version 110; a local filter
				' with neither flag resolved keeps the lower version.
				If mFilterSpace.SortedDisplay.ValueResolved() OrElse _
					mFilterState.SortedDisplay.ValueResolved() Then
					aVersion = System.Math.Max(aVersion, 110)
				End If
			End If

			Return aVersion
		End Get
	End Property

	''' <summary>
	''' Holds the filter most recently added to Using, set by AddFilter and cleared by RemoveFilter;
	''' Nothing when no filter is embedded.
	''' </summary>
	Public ReadOnly Property SubFilter() As QDbFilter
		Get
			Return mSubFilter
		End Get
	End Property

	Public ReadOnly Property WithSubFilter() As Boolean
		Get
			Return SubFilter IsNot Nothing
		End Get
	End Property

	''' <summary>
	''' Only area children count; the result is False as soon as one area is not initial, and True
	''' when every area is initial or Using holds no areas at all.
	''' </summary>
	Public Overrides ReadOnly Property IsInitial() As Boolean
		Get
			Dim cElement As QDbElement
			Dim cInitial As Boolean = True

			For Each cElement In [Using]

				If TypeOf cElement Is QDbArea Then

					cInitial = cElement.IsInitial
				End If

				If Not cInitial Then Exit For
			Next

			Return cInitial
		End Get
	End Property

	''' <summary>
	''' The filter counts as private exactly when the pre-Apollo capability is active, whatever the
	''' instance's own state.
	''' </summary>
	Public Overrides ReadOnly Property IsPrivate() As Boolean
		Get
			Return QDgCapabilities.IsPreApollo()
		End Get
	End Property


	Public ReadOnly Property FilterSpace() As QDbAreaFilterSpace
		Get
			Return mFilterSpace
		End Get
	End Property

	Public ReadOnly Property FilterState() As QDbAreaFilterState
		Get
			Return mFilterState
		End Get
	End Property

	''' <summary>
	''' Scans only the filter state; selections in the filter space never make this True.
	''' </summary>
	Public ReadOnly Property IsFilterStateRestricted() As Boolean
		Get
			Dim aElement As QDbElement
			For Each aElement In FilterState.Using
				If TypeOf aElement Is QDbSelection Then
					If CType(aElement, QDbSelection).IsSelectionStateRestricted Then
						' one selection with restricted state has been found
						Return True
					End If
				End If
			Next
			' no selection with restricted state found
			Return False
		End Get
	End Property
#End Region

#Region " Load "

	''' <summary>
	''' Returns Nothing when LoadCheck rejects the loaded element, so callers must test the result.
	''' </summary>
	Public Shared Function Load(ByVal iName As String) As QDbFilter

		Dim cSelection As QDbFilter = Nothing

		Dim aElement As QDbElement = QDbElement.Load(QDeElementType.Filter, iName)
		If QDbElement.LoadCheck(aElement, Empty) Then
			cSelection = CType(aElement, QDbFilter)
		End If

		Return cSelection
	End Function

	''' <summary>
	''' Asks the server for the filters of one info provider and returns only the QDbFilter elements
	''' built from the answer; when GetServerError returns False the returned collection is empty.
	''' </summary>
	Friend Shared Function Load(ByVal iInfoProvider As QDbInfoProvider, ByVal iSelectionObjectType As QDeInfoObjectType) As QDcElement

		Dim aTable As Hashtable = Nothing
		Dim aCount As Integer
		Dim cSelObject As QDcElement

		Dim cSelections As New QDcElement("QDbSelectionObject::Load")


		Dim aAccessMode As String
		' FilterRecent requests access mode "R"; every other type, including Nil from the public
		' overload, sends a single blank.
		Dim aAct As QDeInfoObjectType = iSelectionObjectType
		Select Case aAct
			Case QDeInfoObjectType.FilterRecent
				aAccessMode = "R"
			Case Else
				aAccessMode = " "
		End Select

		QDgDebug.WriteTime(QDgGlobal.DisplayClassAndMethod & "- FunctionModule ComponentGet")

		Dim ex As BExRfcException = Nothing
		Try
			Dim aTypeName As String = Nothing
			Dim aInfo As Boolean
			CommunicationFactory.RZX0.rszxComponentGet(Nothing,
													   Nothing,
													   Nothing,
													   True,
													   QDgEnum.ToAbap(QDeElementType.Filter),
													   iInfoProvider.Name.Value,
													   Nothing,
													   aAccessMode,
													   aTypeName,
													   aInfo,
													   aTable,
													   aCount,
													   "")
		Catch exception As BExRfcException
			' The exception and a count of 20000 are both handed to GetServerError, which decides
			' whether the table is processed.
			ex = exception
			aCount = 20000
		End Try

		If QDbMessageManager.GetServerError(aCount, ex) Then

			QDgDebug.WriteTime()


			' CreateListElements may build elements of other types from the table; only filters
			' are copied into the result, and the temporary collection is disposed afterwards.
			cSelObject = CreateListElements(aTable)

			For Each cElement As QDbElement In cSelObject
				If TypeOf cElement Is QDbFilter Then
					cSelections.Add(cElement)
				End If
			Next cElement

			cSelObject.Dispose()
		End If

		Return cSelections
	End Function

	Public Shared Function Load(ByVal iInfoProvider As QDbInfoProvider) As QDcElement

		Return Load(iInfoProvider, QDeInfoObjectType.Nil)
	End Function

	''' <summary>
	''' Dispatches one cross-reference row by the type of the element it points to.
	''' </summary>
	Friend Overrides Sub FromTable(ByVal isEltXRef As RZX0.RSZ_X_ELTXREF, ByVal iElements As QDcElement)

		Dim aElement As QDbElement = iElements.Item(isEltXRef.TELTUID)
		' A referenced filter becomes the sub-filter through UsingAdd; while the filter is
		' initializing, copying its drilldowns waits for EndInit.
		If TypeOf aElement Is QDbFilter Then
			UsingAdd(aElement)
		ElseIf TypeOf aElement Is QDbStructure Then
			' structure text and short text may have been changed
		Else
			' Every other element is offered to both areas, and each area's own FromTable decides
			' what to do with the row.
			mFilterSpace.FromTable(isEltXRef, iElements)
			mFilterState.FromTable(isEltXRef, iElements)
		End If

	End Sub

	''' <summary>
	''' HIERROWS carries the filter space's sorted-display value and HIERCOLS the filter state's;
	''' the ToTable override for property rows writes the same mapping back.
	''' </summary>
	Protected Overrides Sub FromTable(ByVal isEltProp As RZX0.RSZ_X_ELTPROP, ByVal iElements As QDcElement)

		If QDgCapabilities.IsFilterWithSortInfo() Then
			mFilterSpace.SortedDisplay.AbapValue = isEltProp.HIERROWS
			mFilterState.SortedDisplay.AbapValue = isEltProp.HIERCOLS
		End If
	End Sub

	''' <summary>
	''' FLAT_POSN is one-based while UsingIndexOf is zero-based: a row with 3 moves the element to
	''' index 2, and rows with 0 or less leave the order unchanged.
	''' </summary>
	Friend Overrides Sub FromTableFlatPosn(ByVal isEltXRef As RZX0.RSZ_X_ELTXREF, ByVal iElements As QDcElement)

		Dim aElement As QDbElement = Nothing
		Dim aFlatPosition As Integer = CInt(isEltXRef.FLAT_POSN)

		If aFlatPosition > 0 Then
			QDbElement.ElementLookup(isEltXRef.TELTUID, aElement, iElements)
			mFilterState.UsingIndexOf(aElement) = Math.Max(0, aFlatPosition - 1)
		End If
	End Sub

	''' <summary>
	''' Defaults the node to "0000000000" and forwards to the three-argument Save with Nothing as
	''' the last argument.
	''' </summary>
	Public Overloads Function Save(Optional iRole As String = Nothing, Optional iNode As String = "0000000000") As Boolean

		Return Save(iRole, iNode, Nothing)
	End Function

	''' <summary>
	''' The directory row goes through the base writer only under ApolloBeta or in copy mode;
	''' otherwise it is not written and False is returned.
	''' </summary>
	Protected Overrides Function ToTable(ByVal isEltDir As RZX0.RSZ_X_ELTDIR, ByVal iToTableInfo As QDbCopyInfo) As Boolean

		If QDgCapabilities.IsApolloBeta _
			OrElse iToTableInfo.IsCopyMode Then

			Return MyBase.ToTable(isEltDir, iToTableInfo)
		Else
			Return False
		End If
	End Function

	Protected Overrides Function ToTable(ByVal itEltXRef As RZX0.RSZ_X_ELTXREFTable, ByVal iToTableInfo As QDbCopyInfo) As Boolean

		If QDgCapabilities.IsApolloBeta _
			OrElse iToTableInfo.IsCopyMode Then

			Return MyBase.ToTable(itEltXRef, iToTableInfo)
		Else
			Return False
		End If
	End Function

	Protected Friend Overrides Function ToTable(ByVal iSource As QDbElement, ByRef cPosition As Integer, ByVal itEltXRef As RZX0.RSZ_X_ELTXREFTable, ByVal iToTableInfo As QDbCopyInfo) As Boolean

		If QDgCapabilities.IsApolloBeta _
			OrElse iToTableInfo.IsCopyMode Then

			Return MyBase.ToTable(iSource, cPosition, itEltXRef, iToTableInfo)
		Else
			' Without ApolloBeta or copy mode the filter writes no rows of its own; each used
			' element (both areas and any sub-filter) is passed to the per-element ToTable with
			' cPosition handed on by reference, and True is reported.
			Dim aElement As QDbElement
			For Each aElement In [Using]
				ToTable(iSource, aElement, cPosition, itEltXRef, iToTableInfo)
			Next
			Return True
		End If
	End Function

	Protected Friend Overrides Function ToTable(ByVal iSource As QDbElement, ByVal isEltXRef As RZX0.RSZ_X_ELTXREF, ByVal iToTableInfo As QDbCopyInfo) As Boolean

		Dim aRetVal As Boolean
		If QDgCapabilities.IsApolloBeta _
			OrElse iToTableInfo.IsCopyMode Then

			aRetVal = MyBase.ToTable(iSource, isEltXRef, iToTableInfo)
		Else
			aRetVal = False
		End If
		Return aRetVal
	End Function

	''' <summary>
	''' After the base fills the property row, HIERROWS and HIERCOLS are overwritten with the two
	''' areas' sorted-display values when the sort-info capability is on, mirroring the FromTable
	''' override for property rows.
	''' </summary>
	Protected Overrides Function ToTable(ByVal isEltProp As RZX0.RSZ_X_ELTPROP, ByVal iToTableInfo As QDbCopyInfo) As Boolean

		If QDgCapabilities.IsApolloBeta _
			OrElse iToTableInfo.IsCopyMode Then

			Dim aRetVal As Boolean = MyBase.ToTable(isEltProp, iToTableInfo)
			If QDgCapabilities.IsFilterWithSortInfo() Then
				isEltProp.HIERROWS = mFilterSpace.SortedDisplay.AbapValue
				isEltProp.HIERCOLS = mFilterState.SortedDisplay.AbapValue
			End If
			Return aRetVal
		Else
			Return False
		End If
	End Function

	''' <summary>
	''' A local filter shown in a filter area always displays its header; reusable filters and other
	''' areas defer to the base.
	''' </summary>
	Public Overrides Function ToDisplayHeader(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult

		Dim aAreaType As QDeAreaType = iDisplayContext.AreaType

		If Not Reusable AndAlso QDgGlobal.AreaChecks.AreaIsFilter(aAreaType) Then

			Return QDeToDisplayResult.Display
		Else
			Return MyBase.ToDisplayHeader(cView, iDisplayContext)
		End If

	End Function

	''' <summary>
	''' A local filter renders its detail through the area matching the context and bypasses the
	''' base. A reusable filter shown in a filter area registers both areas with SkipElementAdd
	''' before the base runs, and one shown in an info-provider area returns Display without calling
	''' the base.
	''' </summary>
	Public Overrides Function ToDisplayDetail(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult

		Dim aAreaType As QDeAreaType = iDisplayContext.AreaType
		Dim aTransmitToBase As Boolean = True
		Dim aToBaseResult As QDeToDisplayResult

		If Not Reusable Then
			If aAreaType = QDeAreaType.FilterSpace Then
				aToBaseResult = CType(FilterSpace, IQDDisplayable).ToDisplay(cView, iDisplayContext)
				aTransmitToBase = False
			ElseIf aAreaType = QDeAreaType.FilterState Then
				aToBaseResult = CType(FilterState, IQDDisplayable).ToDisplay(cView, iDisplayContext)
				aTransmitToBase = False
			End If
		Else
			If aAreaType = QDeAreaType.FilterSpace Then
				iDisplayContext.SkipElementAdd(FilterSpace)
				iDisplayContext.SkipElementAdd(FilterState, False)
			ElseIf aAreaType = QDeAreaType.FilterState Then
				iDisplayContext.SkipElementAdd(FilterState)
				iDisplayContext.SkipElementAdd(FilterSpace, False)
			Else
				If QDgGlobal.AreaChecks.AreaIsInfoProvider(aAreaType) Then
					aTransmitToBase = False
					aToBaseResult = QDeToDisplayResult.Display
				End If
			End If
		End If

		If aTransmitToBase Then
			aToBaseResult = MyBase.ToDisplayDetail(cView, iDisplayContext)
		End If

		Return aToBaseResult
	End Function

	''' <summary>
	''' Sheets added by RegisterSheet and removed by UnregisterSheet; RelatedGroups exposes this
	''' collection.
	''' </summary>
	Private mRelatedGroups As QDcElement
	''' <summary>
	''' Three description types get filter-specific texts from the text pool with the English
	''' strings as fallback; all others come from the base.
	''' </summary>
	Default Public Overrides ReadOnly Property Description(ByVal iDescriptionType As QDeDescriptionType) As String
		Get

			Select Case iDescriptionType
				Case QDeDescriptionType.ObjectName
					Return QDgGlobal.TextPool("159", "Selection object")
				Case QDeDescriptionType.SaveCommandText
					Return QDgGlobal.TextPool("ZVT", "Save filter")
				Case QDeDescriptionType.SaveAsCommandText
					Return QDgGlobal.TextPool("ZVF", "Save filter as...")
				Case Else
					Return MyBase.Description(iDescriptionType)
			End Select
		End Get
	End Property

	''' <summary>
	''' Reusable filters show the shared selection-object icon, local ones the local icon.
	''' </summary>
	Public Overrides ReadOnly Property IconId() As Integer
		Get
			If Reusable Then
				Return QDgConstants.IconId.SelectionObjectShared
			Else
				Return QDgConstants.IconId.SelectionObjectLocal
			End If
		End Get
	End Property

	''' <summary>
	''' Key-figure status is taken from the filter space alone.
	''' </summary>
	Public Overrides ReadOnly Property IsKeyfigure() As Boolean
		Get
			Return FilterSpace.IsKeyfigure
		End Get
	End Property
#End Region

#Region " Command/UndoRedo "

	''' <summary>
	''' Decides the filter's own commands, then always calls the base with the possibly updated
	''' cResult so the base can still adjust it.
	''' </summary>
	Public Overrides Sub CommandAllowed(ByVal iCommand As QDbCommandBase, _
						ByVal iCommandContext As QDbCommandContext, _
						ByRef cResult As QDeCommandAllowed)

		Dim aOwener As QDbElement

		Dim aIsInfoProvider As Boolean = QDgGlobal.AreaChecks.AreaIsInfoProvider(iCommandContext.AreaType)
		' Saving is blocked in an info-provider area, for an initial filter, while a sub-filter is
		' embedded, and when the filter space reports key figures.
		Dim aIsChangeAllowed As Boolean = Not aIsInfoProvider _
			AndAlso Not Me.IsInitial _
			AndAlso Not Me.WithSubFilter _
			AndAlso Not Me.IsKeyfigure
		Select Case iCommand.Name
			Case "Copy"
				' Copy is allowed only from an info-provider area, exactly where saving is not.
				ToCommandAllowed(aIsInfoProvider, cResult)
			Case "SaveElement"
				' SaveElement additionally requires IsChangeGranted, while SaveAsElement does not.
				ToCommandAllowed(IsChangeGranted AndAlso aIsChangeAllowed, cResult)
			Case "SaveAsElement"
				ToCommandAllowed(aIsChangeAllowed, cResult)
			Case "Dereference"
				ToCommandAllowed(Reusable, cResult)

			Case Else
				' Only an AskArea result is forwarded: it is reset to Nil and the owning query, if
				' any, decides; without a query the result stays Nil.
				If cResult = QDeCommandAllowed.AskArea Then
					cResult = QDeCommandAllowed.Nil
					aOwener = Parent(QDeElementType.Query)
					If aOwener IsNot Nothing Then
						aOwener.CommandAllowed(iCommand, iCommandContext, cResult)
					End If
				End If
		End Select

		MyBase.CommandAllowed(iCommand, iCommandContext, cResult)
	End Sub

	''' <summary>
	''' TextOnly changes are handled by the base alone, and every other change is passed on to both
	''' areas; the test compares by reference against the shared TextOnly instance.
	''' </summary>
	Public Overrides Sub OnRedisplayNecessary(ByVal iEventArgs As QDaChangeDetailEventArgs)

		MyBase.OnRedisplayNecessary(iEventArgs)

		If iEventArgs IsNot QDaChangeDetailEventArgs.TextOnly Then
			FilterSpace.OnRedisplayNecessary(iEventArgs)
			FilterState.OnRedisplayNecessary(iEventArgs)
		End If

	End Sub

	''' <summary>
	''' Pasting is allowed only with at least Change access, from an info-provider source that is
	''' not a filter, into the filter space or filter state; the target area then decides the
	''' relative position, and every other combination returns Nil.
	''' </summary>
	Public Overrides Function PasteAllowed(ByVal cPasteInfo As QDbPasteInfo) As QDeRelativePositions

		Dim aRelativePosition As QDeRelativePositions = QDeRelativePositions.Nil

		If AccessAchieved() >= QDeAccess.Change _
			AndAlso Not cPasteInfo.SourceIsFilter Then  ' change not as filter 

			Select Case cPasteInfo.SourceAreaType
				Case QDeAreaType.InfoProvider

					Select Case cPasteInfo.TargetAreaType
						Case QDeAreaType.FilterSpace
							aRelativePosition = FilterSpace.PasteAllowed(cPasteInfo)
						Case QDeAreaType.FilterState
							aRelativePosition = FilterState.PasteAllowed(cPasteInfo)
					End Select

			End Select
		End If

		Return aRelativePosition

	End Function

	''' <summary>
	''' The target must be the filter space or filter state, as PasteAllowed permits; for any other
	''' target type aTargetArea stays Nothing and the call on it throws NullReferenceException.
	''' </summary>
	Public Overrides Function Paste(ByVal iPasteInfo As QDbPasteInfo, _
					  ByVal iRelativePosition As QDeRelativePositions, _
					  ByRef eUndoBuffer As QDbUndoRedoBuffer) As Boolean

		Dim aTargetArea As QDbArea = Nothing

		Select Case iPasteInfo.TargetAreaType
			Case QDeAreaType.FilterSpace
				aTargetArea = FilterSpace
			Case QDeAreaType.FilterState
				aTargetArea = FilterState
		End Select

		Return aTargetArea.Paste(iPasteInfo, iRelativePosition, eUndoBuffer)

	End Function

#End Region

#Region " Methoden "

	''' <summary>
	''' Subscribes this filter's handlers to a sub-filter's areas so later additions and removals
	''' there reach this filter; the filter space is hooked only with the sort-info capability.
	''' </summary>
	Public Sub RegisterFilter(ByVal iFilter As QDbFilter)

		AddHandler iFilter.FilterState.ElementAdd, AddressOf ElementAddHandler
		AddHandler iFilter.FilterState.ElementRemove, AddressOf ElementRemoveHandler
		If QDgCapabilities.IsFilterWithSortInfo() Then
			AddHandler iFilter.FilterSpace.ElementAdd, AddressOf ElementAddHandler
			AddHandler iFilter.FilterSpace.ElementRemove, AddressOf ElementRemoveHandler
		End If
	End Sub

	''' <summary>
	''' Must see the same capability value as RegisterFilter did, or the filter-space handlers stay
	''' attached.
	''' </summary>
	Public Sub UnregisterFilter(ByVal iFilter As QDbFilter)

		RemoveHandler iFilter.FilterState.ElementAdd, AddressOf ElementAddHandler
		RemoveHandler iFilter.FilterState.ElementRemove, AddressOf ElementRemoveHandler
		If QDgCapabilities.IsFilterWithSortInfo() Then
			RemoveHandler iFilter.FilterSpace.ElementAdd, AddressOf ElementAddHandler
			RemoveHandler iFilter.FilterSpace.ElementRemove, AddressOf ElementRemoveHandler
		End If
	End Sub

	''' <summary>
	''' Hooks all three areas of the sheet so elements placed in them are mirrored into the filter
	''' state, and records the sheet among the related groups.
	''' </summary>
	Public Sub RegisterSheet(ByVal iSheet As QDbSheet)

		AddHandler iSheet.Aggregated.ElementAdd, AddressOf ElementAddHandler
		AddHandler iSheet.Aggregated.ElementRemove, AddressOf ElementRemoveHandler
		AddHandler iSheet.Rows.ElementAdd, AddressOf ElementAddHandler
		AddHandler iSheet.Rows.ElementRemove, AddressOf ElementRemoveHandler
		AddHandler iSheet.Columns.ElementAdd, AddressOf ElementAddHandler
		AddHandler iSheet.Columns.ElementRemove, AddressOf ElementRemoveHandler

		RelatedGroups.Add(iSheet, False)
	End Sub

	Public Sub UnregisterSheet(ByVal iSheet As QDbSheet)

		RemoveHandler iSheet.Aggregated.ElementAdd, AddressOf ElementAddHandler
		RemoveHandler iSheet.Aggregated.ElementRemove, AddressOf ElementRemoveHandler
		RemoveHandler iSheet.Rows.ElementAdd, AddressOf ElementAddHandler
		RemoveHandler iSheet.Rows.ElementRemove, AddressOf ElementRemoveHandler
		RemoveHandler iSheet.Columns.ElementAdd, AddressOf ElementAddHandler
		RemoveHandler iSheet.Columns.ElementRemove, AddressOf ElementRemoveHandler

		RelatedGroups.Remove(iSheet)
	End Sub

	Public Overrides Function RelatedGroups() As QDcElement
		Return mRelatedGroups
	End Function

	''' <summary>
	''' Empties both areas; a sub-filter, if any, stays in Using.
	''' </summary>
	Public Overrides Sub Clear()

		mFilterSpace.Clear()
		mFilterState.Clear()
	End Sub

	''' <summary>
	''' With iKeepStructure the filter space is emptied fully while structures remain in the filter
	''' state. The loop runs over a ToArray snapshot because UsingRemove changes the list being
	''' iterated.
	''' </summary>
	Public Overloads Sub Clear(iKeepStructure As Boolean)

		If iKeepStructure Then
			mFilterSpace.Clear()
			For Each aElement As QDbElement In mFilterState.Using.ToArray()
				If Not TypeOf aElement Is QDbStructure Then
					mFilterState.UsingRemove(aElement)
				End If
			Next
		Else
			Clear()
		End If
	End Sub

	''' <summary>
	''' An element already used by the sub-filter is not added again; adding a filter makes it the
	''' sub-filter, and mSubFilter then points to it.
	''' </summary>
	Public Overrides Sub UsingAdd(ByVal iElement As QDbElement)

		' Abort if the element to be added has was already created by Filter 
		If SubFilter Is Nothing _
			OrElse Not SubFilter.UsingContains(iElement) Then

			MyBase.UsingAdd(iElement)

			If TypeOf iElement Is QDbFilter Then
				AddFilter(CType(iElement, QDbFilter))
			End If
		End If
	End Sub

	''' <summary>
	''' Removing the sub-filter detaches it and its links; removing a drilldown also takes it out of
	''' both areas.
	''' </summary>
	Public Overrides Sub UsingRemove(ByVal iElement As QDbElement)

		MyBase.UsingRemove(iElement)

		If TypeOf iElement Is QDbFilter Then
			RemoveFilter(CType(iElement, QDbFilter))
		ElseIf TypeOf iElement Is QDbDrilldown Then
			' Needed for PreApollo.
			FilterSpace.UsingRemove(iElement)
			FilterState.UsingRemove(iElement)
		End If
	End Sub

#End Region

#Region " DeleteCheck "

	Protected Overrides Sub DeleteIgnoreListGet(ByVal iDeleteInfo As QDbDeleteInfo, ByVal cIgnoreList As QDcElement)

		MyBase.DeleteIgnoreListGet(iDeleteInfo, cIgnoreList)

		If Reusable AndAlso TypeOf Parent() Is QDbFilter Then
			' Ignore warning only message for delete dialog. Object will se se later deleted.
			cIgnoreList.Add(Parent, True)
		End If

	End Sub

#End Region

#Region " Dispose "

	''' <summary>
	''' When a reusable filter is disposed with RemoveQueryElementsOnly set, it detaches itself from
	''' its parent, which must be a QDbFilter here or the CType throws.
	''' </summary>
	Protected Overrides Sub OnIsDisposing(ByVal iEventArgs As QDaDisposeEventArgs)

		MyBase.OnIsDisposing(iEventArgs)

		If Reusable AndAlso iEventArgs.RemoveQueryElementsOnly Then
			CType(Parent, QDbFilter).RemoveFilter(Me)
		End If
	End Sub

#End Region

#Region " Private vars and methods "

	''' <summary>
	''' The two areas created in Init and held in Using for the filter's lifetime.
	''' </summary>
	Private mFilterSpace As QDbAreaFilterSpace
	Private mFilterState As QDbAreaFilterState
	Private mSubFilter As QDbFilter

	''' <summary>
	''' mSubFilter is set first because CopyDrilldowns reads it; while Initializing the copy is left
	''' to EndInit, whereas handler registration and redisplay happen immediately.
	''' </summary>
	Private Sub AddFilter(ByVal iFilter As QDbFilter)

		mSubFilter = iFilter
		If Not Initializing Then
			' Copy Filter's Drilldown and delegate Properties to them.
			CopyDrilldowns()
		End If
		RegisterFilter(iFilter)

		FilterSpace.OnRedisplayNecessary(QDaChangeDetailEventArgs.AllChanged)
		FilterState.OnRedisplayNecessary(QDaChangeDetailEventArgs.AllChanged)
	End Sub

	Protected Overrides Function ElementsToSave() As QDcElement

		Return MyBase.ElementsToSave()
	End Function

	''' <summary>
	''' Every drilldown of the sub-filter's state gets a local counterpart with the same area type
	''' and fresh attributes, linked by PropertyProvider. Space drilldowns are created only when the
	''' sort-info capability is on and the space's SortedDisplay is resolved; otherwise an existing
	''' drilldown for the characteristic is linked, and a characteristic with none here is skipped.
	''' </summary>
	Private Sub CopyDrilldowns()

		Dim aElement As QDbElement
		Dim aDrilldown, cDrilldown As QDbDrilldown

		For Each aElement In mSubFilter.FilterState.Using
			If QDgGlobal.TypeChecks.IsDrilldown(aElement) Then

				aDrilldown = CType(aElement, QDbDrilldown)
				cDrilldown = FilterState.CreateDrilldown(aDrilldown.Characteristic, QDeAreaType.FilterState)
				cDrilldown.AreaType = aDrilldown.AreaType

				Dim aUsingElement As QDbElement = Nothing
				Dim aAttribute As QDbAttribute = Nothing

				For Each aUsingElement In aDrilldown.Using
					If TypeOf aUsingElement Is QDbAttribute Then
						' for dependent properties
						aAttribute = QDbAttribute.Create(CType(aUsingElement, QDbAttribute).AttributeMeta, aDrilldown.Characteristic)
						' The attribute is rebuilt from the same metadata and characteristic
						' rather than shared, and its where-used information is cleared before it
						' joins the local drilldown.
						aAttribute.WhereUsedClear()
						cDrilldown.UsingAdd(aAttribute)
					End If
				Next
				FilterState.UsingAdd(cDrilldown)
				cDrilldown.PropertyProvider = aDrilldown

			End If
		Next

		For Each aElement In mSubFilter.FilterSpace.Using
			If QDgGlobal.TypeChecks.IsDrilldown(aElement) Then

				aDrilldown = CType(aElement, QDbDrilldown)
				If QDgCapabilities.IsFilterWithSortInfo() AndAlso FilterSpace.SortedDisplay.ValueResolved Then
					cDrilldown = FilterSpace.CreateDrilldown(aDrilldown.Characteristic, QDeAreaType.FilterSpace)
					cDrilldown.AreaType = aDrilldown.AreaType
					FilterSpace.UsingAdd(cDrilldown)
				Else
					cDrilldown = FilterSpace.FindDrilldown(aDrilldown.Characteristic)
				End If
				If cDrilldown IsNot Nothing Then
					cDrilldown.PropertyProvider = aDrilldown
				End If

			End If
		Next
	End Sub

	''' <summary>
	''' Merges another filter's selections into this one and empties the source as it goes: ranges
	''' are moved, not copied, out of iFilter's selection lines. Variables are skipped in both
	''' areas.
	''' </summary>
	Public Sub MergeFilter(ByVal iFilter As QDbFilter)

		Dim aElement As QDbElement
		Dim aDrilldown, cDrilldown As QDbDrilldown

		Dim aSelectionLine As QDbSelectionLine = Nothing
		Dim aSelectionLineCached As QDbSelectionLine = Nothing
		Dim aRange As QDbRange = Nothing

		For Each aElement In iFilter.FilterState.Using

			If TypeOf aElement Is QDbDrilldown AndAlso Not TypeOf aElement Is QDbVariable Then
				aDrilldown = CType(aElement, QDbDrilldown)
				cDrilldown = FilterState.CreateDrilldown(aDrilldown.Characteristic, QDeAreaType.FilterState)
				If Not FilterState.UsingContains(cDrilldown) Then
					FilterState.UsingAdd(cDrilldown)
				End If
				cDrilldown.ResolveProperties(aDrilldown)

				For Each aSelectionLine In aDrilldown.SelectionLinesState
					aSelectionLineCached = cDrilldown.SelectionLinesState(aSelectionLine.Characteristic)
					' State lines with no matching line here are left as they are, so their ranges
					' stay in the source filter.
					If aSelectionLineCached IsNot Nothing Then

						' Each range is removed from the source before being added here, and one
						' already present in the target line is dropped without being added.
						' Example: source ranges A and B with target A leave the target holding A
						' and B and the source line empty.
						Do While aSelectionLine.Ranges.Count > 0
							aRange = aSelectionLine.Ranges(0)
							aSelectionLine.Ranges.Remove(aRange)
							If Not aSelectionLineCached.Ranges.Contains(aRange) Then
								aSelectionLineCached.Ranges.Add(aRange)
							End If
						Loop

					Else
						' Sollte nicht vorkommen, da keine Variablen 
						' von einem Filter in einen anderen Filter 
						' übernommen werden dürfen
					End If
				Next aSelectionLine
				If cDrilldown IsNot Nothing Then
					cDrilldown.UsingRefresh()
				End If
			End If
		Next aElement

		For Each aElement In iFilter.FilterSpace.Using

			If TypeOf aElement Is QDbDrilldown AndAlso Not TypeOf aElement Is QDbVariable Then

				aDrilldown = CType(aElement, QDbDrilldown)
				' Unlike the state pass, the space pass first looks for an existing drilldown and
				' creates one only if none is found, and it creates a missing selection line
				' instead of skipping it.
				cDrilldown = FilterSpace.FindDrilldown(aDrilldown.Characteristic)
				If cDrilldown Is Nothing Then
					cDrilldown = FilterSpace.CreateDrilldown(aDrilldown.Characteristic, QDeAreaType.FilterSpace)
					FilterSpace.UsingAdd(cDrilldown)
				End If
				If cDrilldown IsNot Nothing Then
					cDrilldown.ResolveProperties(aDrilldown)
				End If
				For Each aSelectionLine In aDrilldown.SelectionLinesSpace
					aSelectionLineCached = cDrilldown.SelectionLinesSpace(aSelectionLine.Characteristic)
					If aSelectionLineCached Is Nothing Then
						aSelectionLineCached = cDrilldown.CreateSelectionLine(QDeFilterType.Space, aDrilldown.Characteristic)
					End If
					Do While aSelectionLine.Ranges.Count > 0
						aRange = aSelectionLine.Ranges(0)
						aSelectionLine.Ranges.Remove(aRange)
						If Not aSelectionLineCached.Ranges.Contains(aRange) Then
							aSelectionLineCached.Ranges.Add(aRange)
						End If
					Loop
				Next aSelectionLine
				If cDrilldown IsNot Nothing Then
					cDrilldown.UsingRefresh()
				End If

			End If
		Next aElement
	End Sub

	''' <summary>
	''' Clears mSubFilter and drops the PropertyProvider link from every non-variable drilldown in
	''' both areas, including drilldowns not taken from the sub-filter, then unsubscribes and asks
	''' both areas to redisplay.
	''' </summary>
	Private Sub RemoveFilter(ByVal iFilter As QDbFilter)

		Dim aElement As QDbElement

		mSubFilter = Nothing

		For Each aElement In FilterSpace.Using
			If TypeOf aElement Is QDbDrilldown AndAlso Not TypeOf aElement Is QDbVariable Then
				CType(aElement, QDbDrilldown).PropertyProvider = Nothing
			End If
		Next
		For Each aElement In FilterState.Using
			If TypeOf aElement Is QDbDrilldown AndAlso Not TypeOf aElement Is QDbVariable Then
				CType(aElement, QDbDrilldown).PropertyProvider = Nothing
			End If
		Next
		UnregisterFilter(iFilter)
		FilterSpace.OnRedisplayNecessary(QDaChangeDetailEventArgs.AllChanged)
		FilterState.OnRedisplayNecessary(QDaChangeDetailEventArgs.AllChanged)
	End Sub

#End Region

#Region "EndInit"

	''' <summary>
	''' Runs the copy deferred by AddFilter, but only if the sub-filter is still in Using when
	''' initialization ends, and before the base finishes.
	''' </summary>
	Public Overrides Sub EndInit()

		If Initializing AndAlso mSubFilter IsNot Nothing AndAlso UsingContains(mSubFilter) Then
			' Copy Filter's Drilldown and delegate Properties to them.
			CopyDrilldowns()
		End If
		MyBase.EndInit()
	End Sub

#End Region

#Region " Reusable "

	''' <summary>
	''' Filters of this type may always be made reusable.
	''' </summary>
	Protected Overrides ReadOnly Property ReusableAllowed As Boolean
		Get
			Return True
		End Get
	End Property

#End Region

End Class
