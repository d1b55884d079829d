Imports System.Xml.Serialization
Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.common.xml.QueryClassModel

#Region "QDcElement"

''' <summary>
''' maintains a collection of all QDbElement objects
''' </summary>
Friend Class QDcElement : Inherits QDcCollectionBase
#Region " Empty Instance "
	''' <summary>
	''' One shared placeholder used by every caller. The mutating members below assert they are
	''' not called on it, because a change would be seen everywhere it is used.
	''' </summary>
	Public Shared Empty As QDcElement = New QDcElement("QDcElement-Empty instance")

#End Region

	' ===================
	' === Constructor ===
	' ===================

	''' <summary>Private: init</summary>
	Private Sub Init()
		' === General Infos ===
		IsContainingQueryElements = True
	End Sub

	''' <summary>Constructor</summary>
	''' <param name="iDebugId">debug id</param>
	Public Sub New(ByVal iDebugId As String)
		MyBase.New(iDebugId)														                         ' let the base constructor do his work
		' Marks the collection as holding query elements. QDcElementMeta sets this back to
		' False after this Init has run.
		Init()
	End Sub

	''' <summary>Constructor</summary>
	''' <param name="iCollectionParent">owner od this collection</param>
	''' <param name="iDebugId">debug id</param>
	Public Sub New(ByVal iCollectionParent As IQDDisplayable, ByVal iDebugId As String)
		MyBase.New(iCollectionParent, iDebugId)												                        ' let the base constructor do his work

		Init()
	End Sub

#Region "IList Members"
       ''' <summary>Adds an element to the Query's collection of elements</summary>
       ''' <param name="iValue">query element to be added</param>
       ''' <param name="iWithDuplicates">Allow duplcate keys. If false and the collection already contains the element, the value of the supplied element will be returned</param>
       ''' <returns>Index of value in the collection</returns>
       Public Overridable Overloads Function Add(ByVal iValue As QDbElement, Optional ByVal iWithDuplicates As Boolean = False) As Integer
           ' Guards the shared Empty instance. The same assertion precedes the other mutating
           ' members.
           Log.Debug.Assert(Not (Me Is Me.Empty), QDgGlobal.DisplayClassAndMethod & "- Empty cannot be changed!", "")

           ' The cast selects the base overload that takes an IQDCollectionEntry.
           Return MyBase.Add(CType(iValue, IQDCollectionEntry), iWithDuplicates)
       End Function

	''' <summary>add the content of one collection to another collection</summary>
	''' <param name="iEntries">collection of elements to be added</param>
	''' <param name="iWithDuplicates">duplicate keys are accepted</param>
	Public Overridable Overloads Sub AddRange(ByVal iEntries As QDcElement, ByVal iWithDuplicates As Boolean)
           Log.Debug.Assert(Not (Me Is Me.Empty), QDgGlobal.DisplayClassAndMethod & "- Empty cannot be changed!", "")

           MyBase.AddRange(iEntries, iWithDuplicates)
	End Sub

	''' <summary>add the content of one collection to another collection</summary>
	''' <param name="iEntries">collection of elements to be added</param>
	Public Overridable Overloads Sub AddRange(ByVal iEntries As QDcElement)
           Log.Debug.Assert(Not (Me Is Me.Empty), QDgGlobal.DisplayClassAndMethod & "- Empty cannot be changed!", "")

           ' Without a flag, entries whose keys are already present fall under the base
           ' no-duplicates rule.
           MyBase.AddRange(iEntries, False)
	End Sub

       ''' <summary>Removes an element from the query's collection</summary>
       ''' <param name="iValue">Query element to be removed from the collection</param>
       Public Overridable Overloads Sub Remove(ByVal iValue As QDbElement)
           MyBase.Remove(iValue)
       End Sub

       ''' <summary>Determines whether the query's collection of elements contains a specific element</summary>
       ''' <param name="iValue">Element to search For In the query's collection of elements.</param>
       ''' <returns>
       ''' true if iValue Is found In the Query's collection of elements; otherwise, false.
       ''' </returns>
       Public Overridable Overloads Function Contains(ByVal iValue As QDbElement) As Boolean
           Return MyBase.Contains(iValue)
       End Function
	''' <summary>
	''' Determines whether the query's collection of elements contains a specific element type
	''' </summary>
	''' <param name="iType">type of query element to be checked for existence in the query</param>
	''' <returns>True if the type is found in the query is found in the element collection. False otherwise</returns>
	Public Overridable Overloads Function Contains(ByVal iType As QDeElementType) As Boolean
		' Linear scan that returns on the first match, and an empty collection returns False.
		' The loop casts every entry to QDbElement, so an entry of another type throws.
		For Each cElement As QDbElement In Me
			If cElement.ElementType = iType Then
				Return True
			End If
		Next
		Return False
	End Function 'Contains()

	''' <summary>inserts an element into the query's collection at a specified offset index</summary>
	''' <param name="iIndex">offset index where the element is to be inserted</param>
	''' <param name="iValue">value of the query element to be inserted into the collection.</param>
	Public Overridable Overloads Sub Insert(ByVal iIndex As Int32, ByVal iValue As QDbElement)
		Log.Debug.Assert(Not (Me Is Me.Empty), QDgGlobal.DisplayClassAndMethod & "- Empty cannot be changed!", "")

		' Resolves to the base three-argument Insert with duplicate keys disallowed.
		Me.Insert(iIndex, iValue, False)
	End Sub

	''' <summary>Sets the value of the element at a specified offset index</summary>
	''' <param name="iIndex">offset index of the value to get or set</param>
	''' <returns>the element at the supplied index</returns>
	Default Public Overridable Overloads Property Item(ByVal iIndex As Int32) As QDbElement
		Get
			Return CType(MyBase.Item(iIndex), QDbElement)
		End Get
		Set(ByVal Value As QDbElement)
			Log.Debug.Assert(Not (Me Is Me.Empty), QDgGlobal.DisplayClassAndMethod & "- Empty cannot be changed!", "")
			MyBase.Item(iIndex) = Value
		End Set
	End Property

	''' <summary>Sets the value of the element at a specified offset index</summary>
	''' <param name="iKey">offset index of the value to get or set</param>
	Default Public Overridable Overloads Property Item(ByVal iKey As String) As QDbElement
		Get
			Return CType(MyBase.Item(iKey), QDbElement)
		End Get
		Set(ByVal Value As QDbElement)
			Log.Debug.Assert(Not (Me Is Me.Empty), QDgGlobal.DisplayClassAndMethod & "- Empty cannot be changed!", "")

               MyBase.Item(iKey) = Value
		End Set
	End Property

	''' <summary>returns or sets the index of a specified object in the query's collection of elements</summary>
	''' <param name="iValue">value to be searched ofr in the collection</param>
	''' <returns>index of value in the collection</returns>
	Public Overridable Overloads Property IndexOf(ByVal iValue As QDbElement) As Integer
		Get
			Return MyBase.IndexOf(iValue)
		End Get
		Set(ByVal Value As Integer)
			MyBase.IndexOf(iValue) = Value
		End Set
	End Property
#End Region

#Region " Clone "
	Public Function Clone() As QDcElement
		Dim cClone As QDcElement

		' Always builds a plain QDcElement with the same collection parent, so cloning a
		' subclass instance such as QDcElementMeta yields this base type.
		cClone = New QDcElement(pCollectionParent, "QDcElement::Clone")
		Log.Debug.Assert(Not (Me Is Me.Empty), QDgGlobal.DisplayClassAndMethod & "- Empty cannot be changed!", "")

		' Entries are passed to Add in their current order with duplicates disallowed.
		For Each cEntry As QDbElement In Me
			cClone.Add(cEntry, False)
		Next

		Return cClone
	End Function 'Clone
#End Region

#Region "QDcValue"
	Public Overrides Function ToDisplayHeader(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult
		Dim cResult As QDeToDisplayResult = QDeToDisplayResult.Display

		Dim cDisplayElement As QDbElement = Nothing
		Dim cCheck As Boolean = True
		' check if element should be displayed or skipped:
		If Not iDisplayContext.SkipElements(True) Is Nothing AndAlso TypeOf Me.CollectionParent Is QDbElement Then
			cDisplayElement = CType(Me.CollectionParent, QDbElement)
			' An owner in the skip list suppresses this header, but the method still returns
			' Display.
			If iDisplayContext.SkipElements(True).Contains(cDisplayElement) Then
				cCheck = False
			End If
		End If

		If cCheck Then
			cResult = MyBase.ToDisplayHeader(cView, iDisplayContext)
		End If

		Return cResult
	End Function 'ToDisplayHeader

	Public Overrides Function ToDisplayDetail(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult
		Dim cDisplayElement As QDbElement
		Dim cDisplay As Boolean
		' An empty collection skips BeginInit and EndInit entirely.
		If Me.Count > 0 Then
			cView.BeginInit()
			For Each cDisplayElement In Me.ToArray()
				cDisplay = True
				If iDisplayContext.SkipElements(True).Contains(cDisplayElement) Then			 ' check if element itself should be skipped
					cDisplayElement.ToDisplayDetail(cView, iDisplayContext)						 ' element itself should be displayed but not its children
					cView.RedisplayForwardEvents(cDisplayElement)
					' Elements in SkipElements(True) still get their own detail and forwarded
					' events, but are not expanded through this collection.
					cDisplay = False
				ElseIf iDisplayContext.SkipElements(False).Contains(cDisplayElement) Then
					cDisplay = False
				End If
				If cDisplay Then
					' display element in detail
					Me.ToDisplayDetail(cView, iDisplayContext, CType(cDisplayElement, IQDDisplayable))
				End If
			Next
			cView.EndInit()
		End If
		' Returns Display even when the collection is empty or every entry was skipped.
		Return QDeToDisplayResult.Display
	End Function 'ToDisplayDetail
#End Region

End Class

#End Region
