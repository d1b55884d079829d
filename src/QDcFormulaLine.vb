Option Strict On
Option Explicit On

''' <summary>
''' A collection containing the formula lines of a formula.
''' </summary>
''' <remarks>Each formula consists of exactly one anchor and one or more additional formula lines.</remarks>
Partial Friend Class QDcFormulaLine
	Inherits QDcCollectionBase
	Private Sub Init()
		' Marks this collection as one whose entries are query elements.
		IsContainingQueryElements = True
	End Sub
	''' <summary>Creates a new FormulaLine collection.</summary>
	Public Sub New(ByVal iFormula As QDbFormula, ByVal iDebugId As String)
		MyBase.New(iDebugId)
		Init()
		Formula = iFormula
	End Sub
	Private mFormula As QDbFormula
	''' <summary>The formula whose lines these are.</summary>
	Public Property Formula() As QDbFormula
		Get
			Return mFormula
		End Get
		Set(ByVal Value As QDbFormula)
			mFormula = Value
		End Set
	End Property
#Region "BaseCollection"
	Public Overridable Overloads Function Add(ByVal iValue As QDbFormulaLine) As Integer
		' The back-reference is set before the base add, so the line already points to this
		' collection while it is being added.
		iValue.FormulaLines = Me
		Return Add(CType(iValue, IQDCollectionEntry), False)
	End Function
	Public Overridable Overloads Sub Remove(ByVal iValue As QDbFormulaLine)
		' The back-reference is cleared before the base removal.
		iValue.FormulaLines = Nothing
		MyBase.Remove(CType(iValue, IQDCollectionEntry))
	End Sub
	Public Overridable Overloads Function Contains(ByVal iValue As QDbFormulaLine) As Boolean
		Return MyBase.Contains(CType(iValue, IQDCollectionEntry))
	End Function
	Public Overridable Overloads Sub Insert(ByVal iIndex As Integer, ByVal iValue As QDbFormulaLine)
		Insert(iIndex, CType(iValue, IQDCollectionEntry), False)
	End Sub
	Default Public Overridable Overloads Property Item(ByVal iIndex As Integer) As QDbFormulaLine
		Get
			Return CType(MyBase.Item(iIndex), QDbFormulaLine)
		End Get
		Set(ByVal Value As QDbFormulaLine)
			MyBase.Item(iIndex) = CType(Value, IQDCollectionEntry)
		End Set
	End Property
	Default Public Overridable Overloads Property Item(ByVal iKey As String) As QDbFormulaLine
		Get
			Return CType(MyBase.Item(iKey), QDbFormulaLine)
		End Get
		Set(ByVal Value As QDbFormulaLine)
			MyBase.Item(iKey) = CType(Value, IQDCollectionEntry)
		End Set
	End Property
	Public Overloads Property IndexOf(ByVal iValue As QDbFormulaLine) As Integer
		Get
			Return MyBase.IndexOf(CType(iValue, IQDCollectionEntry))
		End Get
		Set(ByVal Value As Integer)
			MyBase.IndexOf(CType(iValue, IQDCollectionEntry)) = Value
		End Set
	End Property
#End Region
	''' <summary>
	''' Determines whether the formula lines are referencing a selection.
	''' </summary>
	''' <returns><c>True</c> if the formula line is referencing a saved selection, <c>False</c> otherwise.</returns>
	Public Overridable Function ContainsSelectionReference() As Boolean
		' Stops at the first line that returns True. An empty collection returns False, the
		' default value of the function result.
		For Each lFormulaLine As QDbFormulaLine In Me
			ContainsSelectionReference = lFormulaLine.ContainsSelectionReference
			If ContainsSelectionReference Then Exit Function
		Next
	End Function
	''' <summary>
	''' Determines whether the formula lines contain the FIX operator.
	''' </summary>
	''' <returns><c>True</c> if the formula contains the FIX operator, <c>False</c> otherwise.</returns>
	Public Overridable Function ContainsFixOperator() As Boolean
		For Each lFormulaLine As QDbFormulaLine In Me
			ContainsFixOperator = lFormulaLine.ContainsFixOperator
			If ContainsFixOperator Then Exit Function
		Next
	End Function
	''' <summary>Specifies whether the formula line refers to a key figure.</summary>
	''' <returns><c>True</c> if the formula line contains a key figure, <c>False</c> otherwise.</returns>
	Public ReadOnly Property IsKeyfigure() As Boolean
		Get
			' Same early exit as above. An empty collection yields False.
			For Each lFormulaLine As QDbFormulaLine In Me
				IsKeyfigure = lFormulaLine.IsKeyfigure
				If IsKeyfigure Then Exit Property
			Next
		End Get
	End Property
	''' <summary>
	''' Overrides the method <c>QDcCollectionBase.Clear</c>.
	''' </summary>
	Public Overrides Sub Clear()

		' Loop through the collection's entries and clear them: 
		For Each lFormulaLine As QDbFormulaLine In Me
			' Each line is cleared while it is still reachable through this collection. The
			' base clear then drops the entries.
			lFormulaLine.Clear()
		Next

		' Clear the actual collection content: 
		MyBase.Clear()

	End Sub
	''' <summary>
	''' First see: <see cref="QDinElementsGet">parent interface</see>.
	''' </summary>
	Public Sub ElementsGet(ByVal cElements As QDcElement, _
			Optional ByVal iType As System.Type = Nothing)

		' Every line receives the same target collection and type filter, so the results of
		' all lines accumulate in cElements.
		For Each lFormulaLine As QDbFormulaLine In Me
			lFormulaLine.ElementsGet(cElements, iType)
		Next

	End Sub
End Class
