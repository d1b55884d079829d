' A base named model object that carries a name, a text and an icon id, raises key-change,
' disposal and redisplay events, and fills view nodes for display. ToDisplay runs ToDisplayHeader
' and then, only if the header returns Display, ToDisplayDetail; both steps and the command and
' menu hooks are Overridable. The header step consumes one-shot flags: IsReloaded collapses the
' object once, and ExpandOnNextRefresh is handed to the view and then cleared. The name value
' serves as the collection key, the IQDDisplayable key and the displayable text, and renaming
' through _Name raises KeyChanged with the old and new names.
Imports com.sap.bi.et.Communication
Imports com.sap.bi.et.Common
Imports com.sap.bi.et.GeneratedAll

Friend Class QDbNamedObject
  Implements IQDNamedObject, IQDDebugSupport, IQDDisplayable, IQDProperties

  Protected WithEvents pName As QDpName

  Public Event KeyChanged(ByVal iSender As IQDCollectionEntry, ByVal iEventArgs As QDaKeyChangedEventArgs) Implements IQDCollectionEntry.KeyChanged

  Public Event IsDisposing(ByVal sender As IQDCollectionEntry, ByVal e As QDaDisposeEventArgs) Implements IQDDisposable.IsDisposing

  Public Event ViewsGet(ByVal iSender As IQDDisplayable, ByVal cViewList As QDcView) Implements IQDDisplayable.ViewsGet

  Public Event RedisplayNecessary(ByVal sender As Object, ByVal e As QDaChangeDetailEventArgs) Implements IQDDisplayable.RedisplayNecessary

  ''' <summary>
  ''' Private event behind IQDNamedObject.RedisplayNecessary, so subscribers through that interface
  ''' are notified separately from those of the public IQDDisplayable event.
  ''' </summary>
  Private Event RedisplayNecessary2(ByVal sender As Object, ByVal e As QDaChangeDetailEventArgs) Implements IQDNamedObject.RedisplayNecessary

  ''' <summary>
  ''' Id from QDgGlobal.NewInstanceId, set once at construction and used as the prefix of
  ''' ViewPoolId.
  ''' </summary>
  Protected _Instance As String
  Protected pText As QDpText
  ''' <summary>
  ''' Starts at -1 in the constructor; derived classes may assign their own icon.
  ''' </summary>
  Protected pIconId As Integer
  Private mExpandOnNextRefresh As Boolean
  Private mFocusOnNextRefresh As QDeAreaType
  Private mEditOnNextRefresh As QDeAreaType
  ''' <summary>
  ''' Starts True so the first ToDisplayHeader forces the object collapsed before its Expanded state
  ''' is handed to a view.
  ''' </summary>
  Private mIsReloaded As Boolean
  Private mExpanded As Boolean

  ''' <summary>
  ''' Clears the backing delegates of all five events, dropping every subscriber without needing
  ''' their handler references; raising an event afterwards does nothing.
  ''' </summary>
  Protected Sub RemoveEventHandlers()
    KeyChangedEvent = Nothing
    IsDisposingEvent = Nothing
    RedisplayNecessaryEvent = Nothing
    RedisplayNecessary2Event = Nothing
    ViewsGetEvent = Nothing
  End Sub

  Protected Sub OnKeyChanged(ByVal iEventArgs As QDaKeyChangedEventArgs)
    RaiseEvent KeyChanged(Me, iEventArgs)
  End Sub

  Protected Sub OnIsDisposing(ByVal iEventArgs As QDaDisposeEventArgs)
    RaiseEvent IsDisposing(Me, iEventArgs)
  End Sub

  ''' <summary>
  ''' ByRef so a caller passing Nothing gets back the newly created list, which DebugViews relies
  ''' on; ViewsGet handlers add their views to that list.
  ''' </summary>
  Protected Overridable Sub OnViewsGet(ByRef cViewlist As QDcView) Implements IQDDisplayable.OnViewsGet
    If cViewlist Is Nothing Then
      cViewlist = New QDcView(QDgGlobal.DisplayClassAndMethod & "- ViewList")
    End If

    RaiseEvent ViewsGet(Me, cViewlist)
  End Sub

  ''' <summary>
  ''' Raises both redisplay events with the same arguments, so listeners attached through either
  ''' interface are told.
  ''' </summary>
  Public Overridable Sub OnRedisplayNecessary(ByVal iEventArgs As QDaChangeDetailEventArgs)
    RaiseEvent RedisplayNecessary(Me, iEventArgs)
    RaiseEvent RedisplayNecessary2(Me, iEventArgs)
  End Sub

  ''' <summary>
  ''' Name and text properties are created with this object as owner; the icon id of -1 and the
  ''' reloaded flag are the starting state ToDisplayHeader reads.
  ''' </summary>
  Public Sub New()
    pName = New QDpName(CType(Me, IQDNamedObject))
    pText = New QDpText(CType(Me, IQDNamedObject), "Text")
    pIconId = -1
    mIsReloaded = True
    _Instance = QDgGlobal.NewInstanceId()
  End Sub

  ''' <summary>
  ''' The name is written straight into pName rather than through _Name, so no KeyChanged is raised
  ''' during construction; an empty text leaves pText as QDpText created it.
  ''' </summary>
  Public Sub New(ByVal iName As String, ByVal iText As String)
    Me.New()
    pName.Value = iName
    If iText <> "" Then
      pText.Value = iText
    End If
  End Sub

  ''' <summary>
  ''' The area type argument is ignored: one expanded flag serves every area.
  ''' </summary>
  Public Overridable Property Expanded(ByVal iAreaType As QDeAreaType) As Boolean Implements IQDDisplayable.Expanded
    Get
      Return mExpanded
    End Get
    Set(ByVal value As Boolean)
      mExpanded = value
    End Set
  End Property

  Protected Property IsReloaded() As Boolean
    Get
      Return mIsReloaded
    End Get
    Set(ByVal Value As Boolean)
      mIsReloaded = Value
    End Set
  End Property

  Public Overridable Property ExpandOnNextRefresh() As Boolean Implements IQDDisplayable.ExpandOnNextRefresh
    Get
      Return mExpandOnNextRefresh
    End Get
    Set(ByVal Value As Boolean)
      mExpandOnNextRefresh = Value
    End Set
  End Property

  Public Property FocusOnNextRefresh() As QDeAreaType Implements IQDDisplayable.FocusOnNextRefresh
    Get
      Return mFocusOnNextRefresh
    End Get
    Set(ByVal Value As QDeAreaType)
      mFocusOnNextRefresh = Value
    End Set
  End Property

  Public Property EditOnNextRefresh() As QDeAreaType Implements IQDDisplayable.EditOnNextRefresh
    Get
      Return mEditOnNextRefresh
    End Get
    Set(ByVal Value As QDeAreaType)
      mEditOnNextRefresh = Value
    End Set
  End Property

  Public Overridable ReadOnly Property LowHighFlag() As QDeLowHighFlag Implements IQDNamedObject.LowHighFlag
    Get
      Return QDeLowHighFlag.InfoObject
    End Get
  End Property

  ''' <summary>
  ''' Stores and raises KeyChanged only when the value differs, e.g. renaming "A" to "B" raises (old
  ''' "A", new "B") while setting "B" again raises nothing; writing Name.Value directly skips the
  ''' event.
  ''' </summary>
  Public Overridable Property _Name() As String Implements IQDCollectionEntry.Key, IQDNamedObject.Name, IQDProperties.Name
    Get
      Return pName.Value
    End Get
    Set(ByVal Value As String)
      If Value <> pName.Value Then
        Dim dOldName As String = pName.Value
        pName.Value = Value
        OnKeyChanged(New QDaKeyChangedEventArgs(dOldName, Value))
      End If
    End Set
  End Property

  Public Overridable ReadOnly Property Name() As QDpName
    Get
      Return pName
    End Get
  End Property

  Private ReadOnly Property IQDDisplayable_Key() As String Implements IQDDisplayable.Key
    Get
      Return Name.Value
    End Get
  End Property

  Public Overridable ReadOnly Property Text() As QDpText Implements IQDNamedObject.Text
    Get
      Return pText
    End Get
  End Property

  ''' <summary>
  ''' Returns the name, not pText; ToDisplayHeader uses Text for the view's visible text instead.
  ''' </summary>
  Private ReadOnly Property IQDDisplayable_Text() As String Implements IQDDisplayable.Text
    Get
      Return Name.Value
    End Get
  End Property

  ''' <summary>
  ''' Only notifies IsDisposing subscribers; the handlers stay attached unless RemoveEventHandlers
  ''' is called.
  ''' </summary>
  Public Sub Dispose() Implements IQDDisposable.Dispose
    OnIsDisposing(QDaDisposeEventArgs.Empty)
  End Sub

  ''' <summary>
  ''' Pool id is the instance id plus the context's key extension in parentheses, e.g. "X" and
  ''' extension "E" give "X(E)"; without a context it is just "X".
  ''' </summary>
  Public Overridable ReadOnly Property ViewPoolId(ByVal iDisplayContext As QDbDisplayContext) As String Implements IQDDisplayable.ViewPoolId
    Get
      Dim dExtension As String = ""
      If iDisplayContext IsNot Nothing Then
        dExtension = "(" & iDisplayContext.ViewKeyExtension & ")"
      End If
      Return _Instance & dExtension
    End Get
  End Property

  Public ReadOnly Property IconId() As Integer Implements IQDDisplayable.IconId
    Get
      Return pIconId
    End Get
  End Property

  Public ReadOnly Property ActionSource() As IQDDisplayable Implements IQDDisplayable.ActionSource
    Get
      Return Me
    End Get
  End Property

  Public Overridable Function ToDisplay(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult Implements IQDDisplayable.ToDisplay
    Dim dResult As QDeToDisplayResult = ToDisplayHeader(cView, iDisplayContext)
    If dResult = QDeToDisplayResult.Display Then
      dResult = ToDisplayDetail(cView, iDisplayContext)
    End If
    Return dResult
  End Function

  ''' <summary>
  ''' The optional extension is appended after the pool id, so one object can have several distinct
  ''' pooled views; the model is set at once so the view points back to this object.
  ''' </summary>
  Public Overridable Function ToDisplayViewGet(ByVal iDisplayContext As QDbDisplayContext, Optional ByVal iKeyExtension As String = "") As IQDView Implements IQDDisplayable.ToDisplayViewGet
    Dim dView As QDbViewNode = QDbViewNode.Create(iDisplayContext, ViewPoolId(iDisplayContext) & iKeyExtension)
    CType(dView, IQDView).ModelObject = Me
    Return dView
  End Function

  Public Overridable Function ToDisplayHeader(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult Implements IQDDisplayable.ToDisplayHeader
    cView.ModelObject = Me
    cView.DisplayContext = iDisplayContext
    ' In instance debug mode the view key is appended to the text so individual view instances can
    ' be told apart.
    If QDgConstants.InstanceDebug Then
      cView.Text = Text.ValueResolved() & "-" & cView.Key
    Else
      cView.Text = Text.ValueResolved()
    End If
    ' One-shot collapse after a reload: Expanded is reset and the flag cleared, so later refreshes
    ' keep the user's expansion state.
    If IsReloaded Then
      Expanded(QDeAreaType.Nil) = False
      IsReloaded = False
    End If
    ' A pending ExpandOnNextRefresh takes precedence over Expanded and is cleared here, so it is
    ' handed to the view once only.
    If cView.ModelObject Is Me Then
      If ExpandOnNextRefresh Then
        cView.ExpandOnNextRefresh = True
        ExpandOnNextRefresh = False
      Else
        cView.Expanded = Expanded(QDeAreaType.Nil)
      End If
    End If
    cView.Name = Name.Value
    cView.IconId = IconId
    cView.Bold = False
    Return QDeToDisplayResult.Display
  End Function

  Public Overridable Function ToDisplayDetail(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult Implements IQDDisplayable.ToDisplayDetail
    Return QDeToDisplayResult.Display
  End Function

  Public Overridable Sub CommandAllowed(ByVal iCommand As QDbCommandBase, ByVal iCommandContext As QDbCommandContext, ByRef cResult As QDeCommandAllowed) Implements IQDDisplayable.CommandAllowed
  End Sub

  Public Overridable Sub ContextMenu(ByVal iCommandContext As QDbCommandContext, ByRef cPopupMenu As QDePopupMenu) Implements IQDDisplayable.ContextMenu
  End Sub

  Public Overridable ReadOnly Property Description(ByVal iDescriptionType As QDeDescriptionType) As String Implements IQDDisplayable.Description
    Get
      Dim dResult As String
      ' ObjectName has no case of its own and falls to Case Else, the debug class name, which the
      ' task bar texts embed.
      Select Case iDescriptionType
        Case QDeDescriptionType.TaskBarDescription
          ' Text pool entry "084" with the object name substituted for &1.
          dResult = QDgGlobal.TextPool("084", "&1 tasks", New String() {Me.Description(QDeDescriptionType.ObjectName)})
        Case QDeDescriptionType.TaskBarDetails
          ' The Selected entry followed by the name and text entries built by the
          ' TaskBarNameAndText case.
          dResult = QDgGlobal.DetailsEntry("130", "Selected", Me.Description(QDeDescriptionType.ObjectName)) & Me.Description(QDeDescriptionType.TaskBarNameAndText)
        Case QDeDescriptionType.TaskBarNameAndText
          dResult = QDgGlobal.DetailsEntry("131", "Name", Name.Value) & QDgGlobal.DetailsEntry("132", "Text", Text.ValueResolved())
        Case Else
          dResult = QDgDebug.DebugClassName(Me.GetType())
      End Select
      Return dResult
    End Get
  End Property

  ''' <summary>
  ''' The answer comes from QDgGlobal.TypeChecks.IsType with this object, the other object's runtime
  ''' type and True, and is returned unchanged.
  ''' </summary>
  Public Overridable Function IsMultiSelectAllowed(ByVal iIQDDisplayable As IQDDisplayable, Optional ByVal iAreaType As QDeAreaType = QDeAreaType.Nil) As Boolean Implements IQDDisplayable.IsMultiSelectAllowed
    Dim dType As Type = iIQDDisplayable.GetType()
    Return QDgGlobal.TypeChecks.IsType(Me, dType, True)
  End Function

  Public Overridable Sub DebugViews()
    ' Starts as Nothing so OnViewsGet creates the list that is then printed.
    Dim dViewList As QDcView = Nothing
    OnViewsGet(dViewList)
    dViewList.DebugOutput()
  End Sub

  Public Overridable ReadOnly Property _Debug() As String Implements IQDDebugSupport._Debug
    Get
      ' For text "Sales" and name "S1" this gives "NO: Sales (S1)".
      Return String.Format("NO: {0} ({1})", Text.Value, Name.Value)
    End Get
  End Property

  Public Overridable Sub DebugOutput() Implements IQDDebugSupport.DebugOutput
    QDgDebug.DebugOutput(CType(Me, IQDDebugSupport))
  End Sub

  Public Sub DebugOutputToFile() Implements IQDDebugSupport.DebugOutputToFile
    QDgDebug.DebugOutput(CType(Me, IQDDebugSupport), "")
  End Sub

  Public Overridable Sub DebugProtocol(ByVal cProtocol As IQDProtocolOutput) Implements IQDDebugSupport.DebugProtocol
    cProtocol.WriteLine(_Debug)
  End Sub

  Public Overridable Sub DebugTree() Implements IQDDebugSupport.DebugTree
    QDgDebug.DebugTree(Me)
  End Sub

  Public Overridable Sub DebugTreeNode(ByVal iParent As QDbProtocolNode) Implements IQDDebugSupport.DebugTreeNode
    iParent.Nodes.Add(New QDbProtocolNode(_Debug))
  End Sub

End Class
