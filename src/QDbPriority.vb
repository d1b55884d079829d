' Keeps thirteen integer priorities, indices 0 to 12, for one query element and copies them to and
' from two table row structures: RSZ_X_ELTPRIO holds indices 0 to 9 and RSZ_X_ELTPRIO_2 holds 10
' to 12, both starting at structure item 2. Shared maximum and minimum arrays record the extremes
' loaded or assigned across all instances, so PropChange can give a changed property a value above
' all others; ResetCounters clears them. The collection key is the element's Uid, and KeyChanged
' is forwarded when that element's key changes or the element is exchanged.
Imports com.sap.bi.et.Common
Imports com.sap.bi.et.Communication

' *************<<<<<<<<<<<<<< --- Prio --- >>>>>>>>>>>>>>>>>***********************
Partial Friend Class QDbPriority
  Implements IQDCollectionEntry, IComparable

  Public Event KeyChanged As IQDCollectionEntry.KeyChangedEventHandler Implements IQDCollectionEntry.KeyChanged

  Public Event IsDisposing As IQDDisposable.IsDisposingEventHandler Implements IQDDisposable.IsDisposing

  ''' <summary>
  ''' Declared with upper bound 12, so each array has 13 slots, indices 0 to 12; mPropOld holds the
  ''' current priority values.
  ''' </summary>
  Private mPropOld(12) As Integer
  Private mPropNew(12) As DateTime
  Private mChanged(12) As Boolean
  ''' <summary>
  ''' Shared by all instances, so each load or change here affects the values later handed out by
  ''' PropChange on any instance.
  ''' </summary>
  Private Shared mPropMax(12) As Integer
  Private Shared mPropMin(12) As Integer

  Protected Sub RemoveEventHandlers()
    KeyChangedEvent = Nothing
    IsDisposingEvent = Nothing
  End Sub

  Protected Overridable Sub OnKeyChanged(ByVal iEventArgs As QDaKeyChangedEventArgs)
    RaiseEvent KeyChanged(Me, iEventArgs)
  End Sub

  Protected Overridable Sub OnIsDisposing(ByVal iEventArgs As QDaDisposeEventArgs)
    RaiseEvent IsDisposing(Me, iEventArgs)
  End Sub

  Private mQuery As QDbQuery
  Private WithEvents mElement As QDbElement

  Public Sub New(ByVal iQuery As QDbQuery, ByVal iElement As QDbElement)
    mQuery = iQuery
    mElement = iElement
  End Sub

  Public Sub New(ByVal iQuery As QDbQuery, ByVal iProperty As IQDPropertyPrio)
    mQuery = iQuery
    mElement = iProperty.Element
  End Sub

  ''' <summary>
  ''' Default indexed property; an index outside 0 to 12 throws IndexOutOfRangeException.
  ''' </summary>
  Default Public ReadOnly Property PropChanged(ByVal iProperty As Integer) As Boolean
    Get
      Return mChanged(iProperty)
    End Get
  End Property

  ''' <summary>
  ''' Gives this element a new top priority for the index, e.g. a shared maximum of 7 at index 3
  ''' becomes 8, this element gets 8 and is marked changed.
  ''' </summary>
  Public Sub PropChange(ByVal iPrio As Integer)
    mPropMax(iPrio) += 1
    mPropOld(iPrio) = mPropMax(iPrio)
    mChanged(iPrio) = True
  End Sub

  Public Sub PropChange(ByVal iProperty As IQDPropertyPrio)
    ' A property still at its default value gets priority 0 when the capability check allows it,
    ' and the shared maximum is left untouched.
    If TypeOf iProperty Is QDpPropertyBase AndAlso TryCast(iProperty, QDpPropertyBase).IsDefault AndAlso QDgCapabilities.IsNewPropertyDefaultValue() Then
      mPropOld(iProperty.PrioIndex) = 0
    Else
      mPropMax(iProperty.PrioIndex) += 1
      mPropOld(iProperty.PrioIndex) = mPropMax(iProperty.PrioIndex)
    End If
    mChanged(iProperty.PrioIndex) = True
  End Sub

  Private Property IQDCollectionEntry_Key() As String Implements IQDCollectionEntry.Key
    Get
      Return mElement.Uid
    End Get
    Set(ByVal Value As String)
      '### unverändliches Objekt
    End Set
  End Property

  Public ReadOnly Property Value(ByVal iProperty As IQDPropertyPrio) As Integer
    Get
      Return mPropOld(iProperty.PrioIndex)
    End Get
  End Property

  Public Sub Dispose() Implements IQDDisposable.Dispose
    OnIsDisposing(QDaDisposeEventArgs.Empty)
  End Sub

  Private Sub mElement_KeyChanged(ByVal iSender As IQDCollectionEntry, ByVal iEventArgs As QDaKeyChangedEventArgs) Handles mElement.KeyChanged
    OnKeyChanged(iEventArgs)
  End Sub

  ''' <summary>
  ''' Structure items 2 to 11 map to indices 0 to 9. A stored minimum of 0 counts as unset and is
  ''' replaced by the next value, e.g. loads of 5 then 3 leave the minimum at 3.
  ''' </summary>
  Friend Sub FromTable(ByVal isEltPrio As RZX0.RSZ_X_ELTPRIO, ByVal iElements As QDcElement)
    Dim dIndex As Integer
    For dIndex = 0 To 9
      Dim dValue As Integer = QDgEnum.ToInteger(BExTableServices.SapStructureItem(isEltPrio, dIndex + 2))
      mPropOld(dIndex) = dValue
      If dValue > mPropMax(dIndex) Then
        mPropMax(dIndex) = dValue
      End If
      If dValue < mPropMin(dIndex) OrElse mPropMin(dIndex) = 0 Then
        mPropMin(dIndex) = dValue
      End If
    Next
  End Sub

  ''' <summary>
  ''' Structure items 2, 3 and 4 map to indices 10, 11 and 12; dItem counts the structure position
  ''' separately from the array index.
  ''' </summary>
  Friend Sub FromTable(ByVal isEltPrio2 As RZX0.RSZ_X_ELTPRIO_2, ByVal iElements As QDcElement)
    Dim dIndex, dValue As Integer
    Dim dItem As Integer = 0
    For dIndex = 10 To 12
      dValue = QDgEnum.ToInteger(BExTableServices.SapStructureItem(isEltPrio2, dItem + 2))
      mPropOld(dIndex) = dValue
      If dValue > mPropMax(dIndex) Then
        mPropMax(dIndex) = dValue
      End If
      If dValue < mPropMin(dIndex) OrElse mPropMin(dIndex) = 0 Then
        mPropMin(dIndex) = dValue
      End If
      dItem += 1
    Next
  End Sub

  ''' <summary>
  ''' Writes indices 0 to 9 back to items 2 to 11, with the element uid obtained from UidGet for the
  ''' copy info; the result is True in every case.
  ''' </summary>
  Friend Function ToTable(ByVal isEltPrio As RZX0.RSZ_X_ELTPRIO, ByVal iToTableInfo As QDbCopyInfo) As Boolean
    isEltPrio.ELTUID = mElement.UidGet(iToTableInfo)
    Dim dIndex As Integer
    For dIndex = 0 To 9
      BExTableServices.SapStructureItem(isEltPrio, dIndex + 2) = QDgEnum.ToAbap(mPropOld(dIndex))
    Next
    Return True
  End Function

  Friend Function ToTable(ByVal isEltPrio2 As RZX0.RSZ_X_ELTPRIO_2, ByVal iToTableInfo As QDbCopyInfo) As Boolean
    Dim dIndex As Integer
    Dim dItem As Integer = 0
    isEltPrio2.ELTUID = mElement.UidGet(iToTableInfo)
    For dIndex = 10 To 12
      BExTableServices.SapStructureItem(isEltPrio2, dItem + 2) = QDgEnum.ToAbap(mPropOld(dIndex))
      dItem += 1
    Next
    Return True
  End Function

  Public ReadOnly Property Query() As QDbQuery
    Get
      Return mQuery
    End Get
  End Property

  Public ReadOnly Property Element() As QDbElement
    Get
      Return mElement
    End Get
  End Property

  ''' <summary>
  ''' Tests equality only: 0 when the uids match, otherwise 1, never negative, so it cannot order a
  ''' sort; any other object type leaves dUid Nothing.
  ''' </summary>
  Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
    Dim dResult As Integer = 1
    Dim dUid As String = Nothing
    If TypeOf obj Is QDbPriority Then
      dUid = CType(obj, QDbPriority).mElement.Uid
    ElseIf TypeOf obj Is RZX0.RSZ_X_ELTPRIO Then
      dUid = CType(obj, RZX0.RSZ_X_ELTPRIO).ELTUID
    ElseIf TypeOf obj Is RZX0.RSZ_X_ELTPRIO_2 Then
      dUid = CType(obj, RZX0.RSZ_X_ELTPRIO_2).ELTUID
    End If
    If mElement.Uid = dUid Then
      dResult = 0
    End If
    Return dResult
  End Function

  ''' <summary>
  ''' KeyChanged is raised before the swap so listeners get the old key, then the new one; Nothing
  ''' is ignored. As mElement is WithEvents, reassigning moves the key handler to the new element.
  ''' </summary>
  Public Sub ExchangeElement(ByVal iTargetElement As QDbElement)
    If iTargetElement IsNot Nothing Then
      OnKeyChanged(New QDaKeyChangedEventArgs(Element.Key, iTargetElement.Key))
      mElement = iTargetElement
    End If
  End Sub

  ''' <summary>
  ''' Clears the shared extremes, which otherwise carry over between loads and between instances.
  ''' </summary>
  Public Shared Sub ResetCounters()
    Array.Clear(mPropMax, 0, mPropMax.Length)
    Array.Clear(mPropMin, 0, mPropMin.Length)
  End Sub

End Class
