Option Strict On
Option Explicit On

''' <summary>Represents the collection of (internal) elements used by an element.</summary>
Partial Friend Class QDcUsingList
	Inherits QDcElement

	''' <summary>
	''' Parent element the current element is used by....
	''' </summary>
	Private mParentElement As QDbElement

	''' <summary>
	''' <c>True</c> if actual list is the (internal) WhereUsed list, <c>False</c> if it's the (internal) Using list.
	''' </summary>
	Private mIsWhereUsed As Boolean

	Private mIsReadOnly As Boolean

	''' <summary>Creates a new (internal) UsingList collection.</summary>
	''' <param name="iParentElement">Element as parent for <paramref name="iIsWhereUsed"/> is used.</param>
	''' <param name="iIsWhereUsed">True, if collection contains WhereUsed list of element,
	'''   or False, if it contains its Using list.</param>
	Public Sub New(ByVal iParentElement As QDbElement, _
			ByVal iIsWhereUsed As Boolean, _
			ByVal iDebugId As String)

		' The parent's Uid is part of the debug id, so iParentElement must not be Nothing.
		MyBase.New(iDebugId & "-Element(" & iParentElement.Uid & ")")

		' The list starts locked. Every Add, Insert, Remove or Clear needs IsReadOnly set to
		' False right before the call.
		mIsReadOnly = True

		mParentElement = iParentElement
		mIsWhereUsed = iIsWhereUsed

	End Sub

	''' <summary>
	''' Overrides the method <c>QDbUnivident.IsDisposingHandler</c>.
	''' </summary>
	''' <param name="iSender">Element to be disposed.</param>
	''' <param name="iEventArgs">Event argument for disposing element.</param>
	Protected Overrides Sub IsDisposingHandler(ByVal iSender As IQDCollectionEntry, _
			ByVal iEventArgs As QDaDisposeEventArgs)

		' Preparation: 
		Dim lContained As Boolean = CType(Me, QDcCollectionBase).Contains(iSender)

		' Default handling: 
		MyBase.IsDisposingHandler(iSender, iEventArgs)

		' Handle (internal) Using or WhereUsed: 
		If lContained AndAlso Not CType(Me, QDcCollectionBase).Contains(iSender) Then

			' Preparation: 
			Dim lElement As QDbElement = CType(iSender, QDbElement)

			' Adapt other involved elements: 
			If Not mIsWhereUsed Then
				' For a Using list, the parent is told that an element left. Then the parent
				' is dropped from that element's WhereUsed list, so both directions stay
				' consistent.
				mParentElement.OnElementRemove( _
						New QDaElementEventArgs(lElement))
				If lElement.WhereUsed.Contains(mParentElement) Then
					' Unlocks the opposite list for exactly one Remove, which locks it again.
					lElement.WhereUsed.IsReadOnly = False
					lElement.WhereUsed.Remove(mParentElement)
				End If
			Else
				' For a WhereUsed list, only the element's Using list is adjusted. No
				' ElementRemove event is raised on this side.
				If lElement.Using.Contains(mParentElement) Then
					lElement.Using.IsReadOnly = False
					lElement.Using.Remove(mParentElement)
				End If
			End If ' of: If Not mIsWhereUsed Then

		End If

	End Sub
#Region "Collection functionality"
	''' <summary>Overridden public "Add" function for (internal) Using/WhereUsed list:
	'''  Added elements have to be registered in the <c>cUsing/cWhereUsed</c> list, which may never
	'''  take place outside of the "QDbElement" object directly. So, the list is "read-only".</summary>
	''' <param name="iValue">Element to be added.</param>
	''' <param name="iWithDuplicates">Add also duplicates.</param>
	''' <returns>Corresponding field position.</returns>
	Public Overrides Overloads Function Add(ByVal iValue As QDbElement, _
			Optional ByVal iWithDuplicates As Boolean = False) As Integer

		' One unlock permits exactly one change. A second call without a new unlock throws
		' ReadOnlyException.
		If mIsReadOnly Then
			Throw New ReadOnlyException("Using collection cannot be changed here. Use QDbElement.UsingAdd or QDbElement.WhereUsedAdd instead!")
		End If
		' The list is locked again before the base call. It therefore stays locked even if the
		' base call throws.
		mIsReadOnly = True
		Add = MyBase.Add(iValue, iWithDuplicates)
	End Function
	''' <summary>Overridden public "Insert" sub procedure for (internal) Using/WhereUsed list:
	'''  Registered elements have to be registered in the <c>cUsing/cWhereUsed</c> list, which may never
	'''  take place outside of the "QDbElement" object directly. So, the list is "read-only".</summary>
	''' <param name="iIndex">Position (index) where the element has to be inserted.</param>
	''' <param name="iValue">Element to be inserted.</param>
	Public Overrides Overloads Sub Insert(ByVal iIndex As Integer, ByVal iValue As QDbElement)

		' Same one-shot unlock rule as Add.
		If mIsReadOnly Then
			Throw New ReadOnlyException("Using collection cannot be changed here. Use QDbElement.UsingAdd instead!")
		End If
		mIsReadOnly = True
		MyBase.Insert(iIndex, iValue)
	End Sub
	''' <summary>Overridden public "Remove" sub procedure for (internal) Using/WhereUsed list:
	'''  Registered elements have to be unregistered from the <c>cUsing/cWhereUsed</c> list, which may never
	'''  take place outside of the "QDbElement" object directly. So, the list is "read-only".</summary>
	''' <param name="iValue">Element to be removed.</param>
	Public Overrides Sub Remove(ByVal iValue As QDbElement)

		' Same one-shot unlock rule as Add.
		If mIsReadOnly Then
			Throw New ReadOnlyException("Using collection cannot be changed here. Use QDbElement.UsingRemove instead!")
		End If
		mIsReadOnly = True
		MyBase.Remove(iValue)
	End Sub
	''' <summary>Overridden public "Clear" sub procedure for (internal) Using/WhereUsed list:
	'''  Elements have to be cleared from the <c>cUsing/cWhereUsed</c> list (including other side (dereference)),
	'''  which may never take place outside of the "QDbElement" object directly. So, the list is "read-only".</summary>
	Public Overrides Sub Clear()

		' Same one-shot unlock rule as Add. The whole clear counts as one change.
		If mIsReadOnly Then
			Throw New ReadOnlyException("Using collection cannot be changed here. Use QDbElement.UsingClear instead!")
		End If
		mIsReadOnly = True
		MyBase.Clear()
	End Sub

	''' <summary>Indicates whether the list should be protected by a sub procedure "...readonly"
	'''  wherever a "add", "remove", "clear" or comparable sub procedure is called. This controls, that
	'''  a call to the list has to by performed exactly once. In the code, you can temporarily
	'''  set/reset this parameter with a try...finally block surrounding the call to the list
	'''  procedure.<br/>
	''' Remember: As just said, this is done to prevent using a list twice in a row, to avoid
	'''  double-adjustments. So, it's one "elementary proof" to check, if the called list/sub procedure
	'''  is handled correct.</summary>
	''' <value>True, if procedures for list have to be done protected with "...readonly",
	'''  False if the combination of add/remove protocoled data is correctly checked.</value>
	''' <remarks>If In carefully developing, this value should always be True.</remarks>
	Public Property IsReadOnly() As Boolean
		Get
			' Reports the lock state. Add, Insert, Remove and Clear set it back to True after
			' one permitted call.
			Return mIsReadOnly
		End Get
		Set(ByVal Value As Boolean)
			mIsReadOnly = Value
		End Set
	End Property

	''' <summary>
	'''  Creates a deep clone of the actual object.<br/>
	'''  This is done with the help of a <see cref="QDbCopyInfo">QDbCopyInfo</see> object.<br/>
	'''  Additionally, the new object may share same information or parts with the original. In
	'''  this case, the original contains only one reference to the shared part, whereas the
	'''  new object (and all its copies after cloning) points to the same part as well.<br/>
	'''  You should always see, <u>how</u> you copy shared object parts. Always use only <b>new objects</b>
	'''  or a reference to an <b>already used object/part</b>, but never mix things up.<br/>
	'''  Sometimes, it may be a good idea not to clone in a lower procedure level by default. 
	'''  You can define something like a "<c>iWithClone</c>" variable to optionally trigger
	'''  whether or not to create a copy of particular <c>QDb*</c> parts and if it should
	'''  be shared or not.<br/>
	'''  In such case, our "copy technology" works following: If <c>iWithClone = False</c>
	'''  or it is not used in a particular function or sub-routine, one can simply refer to
	'''  the original's part, not creating a clone. In other words, a reference is simply
	'''  forwarded (like: <c>Attributes = iAttributes</c>). If not, a clone has to be
	'''  created from this part (like: <c>Attributes = iAttributes.clone)</c>.</summary>
	''' <returns>Actual object as a new deep clone.
	''' <example><code>
	'''   'Create a new collection as a deep clone: 
	'''   lUsingListClone = cUsingList.Clone
	''' </code></example></returns>
	Public Function Clone() As QDcUsingList

		' Preparation: 
		Dim lUsingListClone As New QDcUsingList(mParentElement, mIsWhereUsed, "QDcUsingList::Clone")
		Dim lElement As QDbElement

		' Transfer list content item by item into the QDcUsingList-collection: 
		For Each lElement In Me
			' Entries are added by reference to a list with the same parent and direction.
			lUsingListClone.IsReadOnly = False
			lUsingListClone.Add(lElement, False)
		Next

		' Clone completed: 
		Clone = lUsingListClone

	End Function

	''' <summary>
	''' Overrides method <c>QDbElement.ToDisplayHeader</c>.
	''' </summary>
	Public Overrides Overloads Function ToDisplayHeader( _
			ByVal cView As IQDView, _
			ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult

		' Preparation: 
		ToDisplayHeader = QDeToDisplayResult.Display

		' When the parent is in the context's skip list, the header is not built and the
		' result stays Display.
		If Not iDisplayContext.SkipElements(True).Contains(mParentElement) Then
			ToDisplayHeader = MyBase.ToDisplayHeader(cView, iDisplayContext)
		End If

	End Function

#End Region

End Class
