Option Strict On
Option Explicit On

Imports com.sap.bi.et.common.appl

''' <summary>
''' A collection containing the selection lines of a selection.
''' </summary>
Partial Friend Class QDcSelectionLine
	Inherits QDcCollectionBase
	Private mIsStandardCollection As Boolean
	''' <summary>The selection whose lines these are.</summary>
	Public Property Selection As QDbSelection
	''' <summary>Whether the lines are the filter space or the filter state lines of the selection.</summary>
	Public Property SelectionObjectType As QDeFilterType
	Private Sub Init(ByVal iIsStandardCollection As Boolean)
		' Decides whether Add and Insert take ownership of the line and trigger a redisplay.
		mIsStandardCollection = iIsStandardCollection
		IsContainingQueryElements = True
	End Sub
	''' <summary>Creates a new SelectionLine collection.</summary>
	''' <param name="iIsStandardCollection">
	''' <c>True</c> if the SelectionLines collection is part of a Selection, <c>False</c> otherwise. 
	''' Default: <c>False</c>.
	''' </param>
	Public Sub New(ByVal iSelection As QDbSelection, _
			ByVal iSelectionObjectType As QDeFilterType, _
			ByVal iDebugId As String, _
			Optional ByVal iIsStandardCollection As Boolean = False)

		MyBase.New(iDebugId)
		Init(iIsStandardCollection)
		Selection = iSelection
		SelectionObjectType = iSelectionObjectType

	End Sub

	'------------------------- BaseCollection ---------------------------
	Public Overridable Overloads Function Add(ByVal iValue As QDbSelectionLine) As Integer
		' If called, this is a standard collection. NOTE: Guaranteed. So: Encapsulation possible!

		If Not mIsStandardCollection Then
			' In a non-standard collection, a line owned by another collection only raises a
			' debug assertion. It is still re-parented to this collection below.
			If iValue.SelectionLines IsNot Nothing _
					AndAlso iValue.SelectionLines IsNot Me Then
				Log.Debug.Assert(False, QDgGlobal.DisplayClassAndMethod _
						& "- SelectionLine cannot belong to more than one SelectionLines collection!")
			End If
			' The back-reference is set and the selection redisplayed before the base add. In
			' a standard collection the line's back-reference stays untouched.
			iValue.SelectionLines = Me
			RefreshSelection()
		End If

		Return Add(CType(iValue, IQDCollectionEntry), False)

	End Function
	Public Overridable Overloads Sub Remove(ByVal iValue As QDbSelectionLine)
		' Removal always clears the back-reference and redisplays, whatever kind of collection
		' this is.
		MyBase.Remove(CType(iValue, IQDCollectionEntry))
		iValue.SelectionLines = Nothing
		RefreshSelection()
	End Sub
	Public Overridable Overloads Function Contains(ByVal iValue As QDbSelectionLine) As Boolean
		Return MyBase.Contains(CType(iValue, IQDCollectionEntry))
	End Function
	Public Overridable Overloads Sub Insert(ByVal iIndex As Integer, ByVal iValue As QDbSelectionLine)
		' If called, this is a standard collection. NOTE: Not guaranteed. So: No encapsulation possible!

		If Not mIsStandardCollection Then
			' Same ownership rule as in Add, written as one assertion.
			Log.Debug.Assert((iValue.SelectionLines Is Nothing) Or (iValue.SelectionLines Is Me), _
					QDgGlobal.DisplayClassAndMethod _
					& "- SelectionLine cannot belong to more than one SelectionLines collection!")
			iValue.SelectionLines = Me
			RefreshSelection()
		End If

		Insert(iIndex, CType(iValue, IQDCollectionEntry), False)

	End Sub
	Default Public Overridable Overloads Property Item(ByVal iIndex As Integer) As QDbSelectionLine
		Get
			Return CType(MyBase.Item(iIndex), QDbSelectionLine)
		End Get
		Set(ByVal Value As QDbSelectionLine)
			' Every assignment by index, key or position is followed by a redisplay of the
			' owning selection.
			MyBase.Item(iIndex) = Value
			RefreshSelection()
		End Set
	End Property
	Default Public Overridable Overloads Property Item(ByVal iKey As String) As QDbSelectionLine
		Get
			Return CType(MyBase.Item(iKey), QDbSelectionLine)
		End Get
		Set(ByVal Value As QDbSelectionLine)
			MyBase.Item(iKey) = Value
			RefreshSelection()
		End Set
	End Property
	Public Overloads Property IndexOf(ByVal iValue As QDbSelectionLine) As Integer
		Get
			Return MyBase.IndexOf(CType(iValue, IQDCollectionEntry))
		End Get
		Set(ByVal Value As Integer)
			MyBase.IndexOf(CType(iValue, IQDCollectionEntry)) = Value
			RefreshSelection()
		End Set
	End Property

	''' <summary>
	''' Does nothing while no selection is attached. Otherwise it requests a redisplay limited
	''' to the UsingOnly change detail.
	''' </summary>
	Private Sub RefreshSelection()

		' Preparation: 
		Dim lSelection As QDbSelection = Selection
		If lSelection Is Nothing Then Exit Sub

		' Necessary adaptations: 
		lSelection.OnRedisplayNecessary(QDaChangeDetailEventArgs.UsingOnly)

	End Sub

	'-------------------- Use characteristic as key ---------------------
	''' <summary>Searches the <see cref="QDbCharacteristic">characteristic</see> and returns the corresponding <see cref="QDbSelectionLine">selection line</see>.</summary>
	''' <param name="iCharacteristic">The characteristic to be searched.</param>
	Public Overridable Overloads Function Contains(ByVal iCharacteristic As QDbCharacteristic) As Boolean

		' The characteristic's name is the key used for lookup, assignment and removal.
		' iCharacteristic must not be Nothing.
		Return Contains(iCharacteristic.Name.Value)

	End Function
	Default Public Overridable Overloads Property Item(ByVal iCharacteristic As QDbCharacteristic) As QDbSelectionLine
		Get
			Return Item(iCharacteristic.Name.Value)
		End Get
		Set(ByVal Value As QDbSelectionLine)
			Item(iCharacteristic.Name.Value) = Value
		End Set
	End Property
	Public Overridable Overloads Sub Remove(ByVal iCharacteristic As QDbCharacteristic)
		Remove(iCharacteristic.Name.Value)
	End Sub

	'------------------------------ Clear -------------------------------
	''' <summary>
	''' Overrides the method <c>QDcCollectionBase.Clear</c>.
	''' </summary>
	Public Overrides Sub Clear()

		' Loop through the collection's entries and clear them: 
		For Each lSelectionLine As QDbSelectionLine In Me
			' Each line is cleared before the base clear, as in the formula line collection.
			lSelectionLine.Clear()
		Next

		' Clear the actual collection content: 
		MyBase.Clear()

	End Sub
	''' <summary>
	''' First see: <see cref="QDinElementsGet">parent interface</see>.
	''' </summary>
	Public Sub ElementsGet(ByVal cElements As QDcElement, _
			Optional ByVal iType As System.Type = Nothing)

		' All lines add their elements to the same cElements collection.
		For Each lSelectionline As QDbSelectionLine In Me
			lSelectionline.ElementsGet(cElements, iType)
		Next

	End Sub

End Class
