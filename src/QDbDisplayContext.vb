' Holds the settings for one display pass: an area type, two optional lists of elements to skip,
' the column structure, the parent characteristic, redisplay details, a view-key extension and a
' nesting counter for hierarchical structures. The private indexed property mSkipElements stores
' each skip list as Nothing while it is unused and returns QDcElement.Empty in its place, so
' SkipElements never returns Nothing. The two add methods swap Empty for a new list before adding
' to it. The debug members report only the area type.
Imports com.sap.bi.et.common.appl

Partial Friend Class QDbDisplayContext
  Implements IQDDebugSupport

  'properties
  '----------
  Private mAreaType As QDeAreaType

  ''' <summary>
  ''' Nothing while unused. An iNodeOnly of True selects this list and False selects
  ''' gSkipWithChildren.
  ''' </summary>
  Private gSkipNodeOnly As QDcElement
  Private gSkipWithChildren As QDcElement

  Private mColumnStructure As QDbStructure
  Private mParentCharacteristic As QDbCharacteristic
  Private mRedisplayDetails As QDaChangeDetailEventArgs
  Private mViewKeyExtension As String
  Private mHierarchicalStructureCount As Integer

  ''' <summary>
  ''' One instance shared by all users, so a change made through it is seen everywhere. Only the
  ''' AreaType setter asserts against such a change; the other setters and the add methods do not
  ''' check.
  ''' </summary>
  Public Shared ReadOnly Empty As QDbDisplayContext = _
    New QDbDisplayContext(QDeAreaType.Nil)

  'functions
  '---------
  Public Sub New(ByVal iAreaType As QDeAreaType)
    ' This is the default for a new context. Setting RedisplayDetails to Nothing later gives
    ' AllChanged, not this value.
    mRedisplayDetails = QDaChangeDetailEventArgs.TextAndUsing
    mAreaType = iAreaType
  End Sub

  Public Property AreaType() As QDeAreaType
    Get
      Return mAreaType
    End Get
    Set(ByVal value As QDeAreaType)
      Log.Debug.Assert(Not (Me Is Empty), QDgGlobal.DisplayClassAndMethod & "- Empty cannot be changed!", "")
      mAreaType = value
    End Set
  End Property

  ''' <summary>
  ''' Translates in both directions between the stored Nothing and QDcElement.Empty, so the fields
  ''' hold Nothing and readers get Empty.
  ''' </summary>
  Private Property mSkipElements(ByVal iNodeOnly As Boolean) As QDcElement
    Get

      Dim lSkipElements As QDcElement
      If iNodeOnly Then
        lSkipElements = gSkipNodeOnly
      Else
        lSkipElements = gSkipWithChildren
      End If

      If lSkipElements Is Nothing Then
        lSkipElements = QDcElement.Empty
      End If

      Return lSkipElements

    End Get
    Set(ByVal value As QDcElement)

      Dim lSkipElements As QDcElement
      lSkipElements = value

      ' Is compares references, so only the shared Empty instance is turned back into Nothing. A
      ' separate list with no items is stored as it is.
      If lSkipElements Is QDcElement.Empty Then
        lSkipElements = Nothing
      End If

      If iNodeOnly Then
        gSkipNodeOnly = lSkipElements
      Else
        gSkipWithChildren = lSkipElements
      End If

    End Set
  End Property

  Public ReadOnly Property SkipElements(ByVal iNodeOnly As Boolean) As QDcElement
    Get
      Return mSkipElements(iNodeOnly)
    End Get
  End Property

  Public Sub SkipElementAdd(ByVal iElement As QDbElement, _
                            Optional ByVal iNodeOnly As Boolean = True)

    Dim lSkipElements As QDcElement

    lSkipElements = mSkipElements(iNodeOnly)
    ' Empty is shared, so a new list is created here instead of adding to Empty.
    If lSkipElements Is QDcElement.Empty Then lSkipElements = New QDcElement(QDgGlobal.DisplayClassAndMethod)
    lSkipElements.Add(iElement, True)
    ' The write-back matters when a new list was just created; for an existing list it stores the
    ' same reference again.
    mSkipElements(iNodeOnly) = lSkipElements

  End Sub

  ''' <summary>
  ''' Unlike SkipElementAdd, iNodeOnly has no default here and must be given.
  ''' </summary>
  Public Sub SkipElementAddRange(ByVal iElements As QDcElement, _
                                 ByVal iNodeOnly As Boolean)

    Dim lSkipElements As QDcElement

    lSkipElements = mSkipElements(iNodeOnly)
    If lSkipElements Is QDcElement.Empty Then lSkipElements = New QDcElement(QDgGlobal.DisplayClassAndMethod)
    lSkipElements.AddRange(iElements)
    mSkipElements(iNodeOnly) = lSkipElements

  End Sub

  Public Property ColumnStructure() As QDbStructure
    Get
      Return mColumnStructure
    End Get
    Set(ByVal value As QDbStructure)
      mColumnStructure = value
    End Set
  End Property

  Public Property ParentCharacteristic() As QDbCharacteristic
    Get
      Return mParentCharacteristic
    End Get
    Set(ByVal value As QDbCharacteristic)
      mParentCharacteristic = value
    End Set
  End Property

  Public Property RedisplayDetails() As QDaChangeDetailEventArgs
    Get
      Return mRedisplayDetails
    End Get
    Set(ByVal iValue As QDaChangeDetailEventArgs)
      ' Nothing is replaced by AllChanged, so the getter never returns Nothing after any set.
      If iValue Is Nothing Then
        mRedisplayDetails = QDaChangeDetailEventArgs.AllChanged
      Else
        mRedisplayDetails = iValue
      End If
    End Set
  End Property

  Public Property ViewKeyExtension() As String
    Get
      Return mViewKeyExtension
    End Get
    Set(ByVal value As String)
      mViewKeyExtension = value
    End Set
  End Property

  ''' <summary>
  ''' True while at least one HierarchicalStructure(True) call is not yet matched by a
  ''' HierarchicalStructure(False) call.
  ''' </summary>
  Public ReadOnly Property IsHierarchicalStructure() As Boolean
    Get
      Return mHierarchicalStructureCount > 0
    End Get
  End Property

  ''' <summary>
  ''' Calls nest like brackets: True, True, False leaves the count at 1, so IsHierarchicalStructure
  ''' stays True. The clamp at 0 keeps extra False calls from cancelling a later True.
  ''' </summary>
  Public Sub HierarchicalStructure(ByVal iSet As Boolean)
    mHierarchicalStructureCount += CInt(IIf(iSet, 1, -1))
    If mHierarchicalStructureCount < 0 Then mHierarchicalStructureCount = 0
  End Sub

#Region "DebugSupport"

  Public ReadOnly Property _Debug() As String Implements IQDDebugSupport._Debug
    Get
      _Debug = AreaType.ToString
    End Get
  End Property

  Public Sub DebugOutput() Implements IQDDebugSupport.DebugOutput
    QDgDebug.DebugOutput(Me)
  End Sub

  Public Sub DebugOutputToFile() Implements IQDDebugSupport.DebugOutputToFile
    QDgDebug.DebugOutput(Me, "")
  End Sub

  Public Sub DebugProtocol(ByVal cProtocol As IQDProtocolOutput) Implements IQDDebugSupport.DebugProtocol
    cProtocol.WriteLine(_Debug)
  End Sub

  Public Sub DebugTree() Implements IQDDebugSupport.DebugTree
    Log.Debug.Fail(QDgGlobal.DisplayClassAndMethod & "- not implemented yet", "")
  End Sub

  Public Sub DebugTreeNode(ByVal iParent As QDbProtocolNode) Implements IQDDebugSupport.DebugTreeNode
    Log.Debug.Fail(QDgGlobal.DisplayClassAndMethod & "- not implemented yet", "")
  End Sub

#End Region

End Class
