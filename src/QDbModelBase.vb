#Region " QDbModelBase "
''' <summary>
''' Base class of the Domainmodel / Logic classes
''' </summary>
''' <remarks>
''' </remarks>
Partial Friend MustInherit Class QDbModelBase
    Implements IQDCollectionEntry, ICloneable, IQDDebugSupport, IQDDisplayable, IQDChangeable

#Region "Unique ID pool"

    ''' <summary>
    ''' unique id of the object instance
    ''' </summary>
    ''' <remarks></remarks>
    Protected _Instance As String = QDgGlobal.NewInstanceId()

#End Region

#Region "System properties"

    ''' <summary>
    ''' true while underlying BW info is initialized
    ''' </summary>
    ''' <remarks></remarks>
    Private mIsReloaded As Boolean = True
    Protected Property IsReloaded() As Boolean
        Get
            Return mIsReloaded
        End Get
        Set(ByVal Value As Boolean)
            mIsReloaded = Value
        End Set
    End Property

#Region "Expand"

    Private mExpandOnNextRefresh As Boolean
    ''' <summary>
    ''' Expand the root node of this view only once during next refresh.
    ''' </summary>
    ''' <remarks>After the refresh, proprty Expanded is used again.</remarks>
    Public Overridable Property ExpandOnNextRefresh() As Boolean Implements IQDDisplayable.ExpandOnNextRefresh
        Get
            Return mExpandOnNextRefresh
        End Get
        Set(ByVal Value As Boolean)
            mExpandOnNextRefresh = Value
            If Value Then
                ' Only True subscribes. The flag is cleared by RedisplayFinishedHandler after
                ' the next redisplay.
                AddHandler RedisplayFinished, AddressOf RedisplayFinishedHandler
            End If
        End Set
    End Property

    Private mFocusOnNextRefresh As QDeAreaType
    ''' <summary>
    ''' Set focus on root node of this view only once during next refresh.
    ''' </summary>
    ''' <remarks>After the refresh, Focus() is used again.</remarks>
    Public Property FocusOnNextRefresh() As QDeAreaType Implements IQDDisplayable.FocusOnNextRefresh
        Get
            Return mFocusOnNextRefresh
        End Get
        Set(ByVal Value As QDeAreaType)
            mFocusOnNextRefresh = Value
            If Value <> QDeAreaType.Nil Then
                AddHandler RedisplayFinished, AddressOf RedisplayFinishedHandler
            End If
        End Set
    End Property

    Private mEditOnNextRefresh As QDeAreaType
    ''' <summary>
    ''' Go into edit mode of this view only once during next refresh.
    ''' </summary>
    ''' <remarks>Even after the refresh, Focus() will be also used again.</remarks>
    Public Property EditOnNextRefresh() As QDeAreaType Implements IQDDisplayable.EditOnNextRefresh
        Get
            Return mEditOnNextRefresh
        End Get
        Set(ByVal Value As QDeAreaType)
            mEditOnNextRefresh = Value
            If Value <> QDeAreaType.Nil Then
                ' Edit implies focus for the same area. Going through the FocusOnNextRefresh
                ' setter subscribes the reset handler, which is how this edit flag also gets
                ' cleared after the next redisplay.
                FocusOnNextRefresh = Value
            End If
        End Set
    End Property

    Private mExpanded As Boolean
    Private mExpandedWhereUsed As Boolean
    ''' <summary>
    ''' The node will be expanded during next refresh. If not set, it will be collapsed.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Property Expanded(ByVal iAreaType As QDeAreaType) As Boolean Implements IQDDisplayable.Expanded
        Get
            ' Where-used views keep their own expand state. All other area types share
            ' mExpanded.
            If iAreaType = QDeAreaType.WhereUsedInfo Then
                Return mExpandedWhereUsed
            End If
            Return mExpanded
        End Get
        Set(ByVal value As Boolean)
            If iAreaType = QDeAreaType.WhereUsedInfo Then
                mExpandedWhereUsed = value
                Exit Property
            End If
            mExpanded = value
        End Set
    End Property

#End Region

    Public Overridable Function Clone() As Object Implements ICloneable.Clone
        ' MemberwiseClone is shallow. The copy shares Key, the message list, the error bag and
        ' the Deps reference with the original, and starts with the original's event
        ' subscribers.
        Clone = MemberwiseClone()
        ' A fresh instance id gives the clone its own ViewPoolId, so its views are not pooled
        ' together with the original's.
        CType(Clone, QDbModelBase)._Instance = QDgGlobal.NewInstanceId()
        ' Drop the copied subscribers so events raised by the clone do not reach listeners of
        ' the original.
        CType(Clone, QDbModelBase).RemoveEventHandlers()
        ' A pending one-shot flag copied into the clone needs the clone's own reset
        ' subscription, otherwise the flag would never be cleared.
        Dim vClone As QDbModelBase = CType(Clone, QDbModelBase)
        If vClone.mExpandOnNextRefresh OrElse vClone.mFocusOnNextRefresh <> QDeAreaType.Nil OrElse vClone.mEditOnNextRefresh <> QDeAreaType.Nil Then
            AddHandler RedisplayFinished, AddressOf vClone.RedisplayFinishedHandler
        End If
    End Function

    Protected Overridable Sub RemoveEventHandlers()
        'following has to be done AFTER calling OnDispose!
        IsDisposingEvent = Nothing
        KeyChangedEvent = Nothing
        ' Clears the same four events that Clone and Dispose rely on; the shared
        ' RedisplayFinished subscription is not touched here.
        RedisplayNecessaryEvent = Nothing
        ViewsGetEvent = Nothing
    End Sub

    Protected pIsDisposing As Boolean = False
    Protected pIsDisposed As Boolean = False
#End Region

#Region "Disposing"

    Public Event IsDisposing As IQDDisposable.IsDisposingEventHandler Implements IQDDisposable.IsDisposing

    Protected Overridable Sub OnIsDisposing(ByVal iEventArgs As QDaDisposeEventArgs)
        RaiseEvent IsDisposing(Me, iEventArgs)
    End Sub

    ''' <summary>
    ''' cleanup to avoid memory leaks
    ''' </summary>
    ''' <remarks>maybe base objects get disposed before derived are - depends on call sequence</remarks>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' disposes itself and performs clean up in deps
    ''' </summary>
    ''' <param name="disposing">Dispose managed resources</param>
    ''' <remarks></remarks>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' pIsDisposing is set before the event, so handlers run while the object is already
        ' marked as disposing.
        pIsDisposing = True
        If disposing Then
            ' Raise IsDisposing before clearing handlers, otherwise no listener would receive
            ' it. With disposing False no event is raised and handlers stay attached.
            RaiseEvent IsDisposing(Me, QDaDisposeEventArgs.Empty)
            RemoveEventHandlers()
        End If

        pIsDisposed = True
    End Sub

#End Region

#Region "Overridables"

#Region "Key is unique"

    Public Event KeyChanged As IQDCollectionEntry.KeyChangedEventHandler Implements IQDCollectionEntry.KeyChanged

    Protected Overridable Sub OnKeyChanged(ByVal iEventArgs As QDaKeyChangedEventArgs)
        RaiseEvent KeyChanged(Me, iEventArgs)
    End Sub

    Protected pKey As String = QDgGlobal.NewVirtualKey
    ''' <summary>
    ''' The key must be unique within one collection.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overridable Property Key() As String Implements IQDCollectionEntry.Key, IQDDisplayable.Key
        Get
            Return pKey
        End Get
        Set(ByVal Value As String)
            ' No KeyChanged when the value is equal. VB string comparison treats Nothing and
            ' "" as equal, so switching between them raises nothing.
            If Value = pKey Then Exit Property
            Dim vOldKey As String = pKey
            ' The key is stored before the event, so handlers already see the new Key; the
            ' args carry the old one for re-indexing.
            pKey = Value

            OnKeyChanged(New QDaKeyChangedEventArgs(vOldKey, Value))
        End Set
    End Property

#End Region

#Region "Events"

    ''' <summary>
    ''' Shared event, so one raise after a redisplay reaches every instance that has a pending
    ''' one-shot flag. Each subscribed instance stays referenced by the shared event until that
    ''' raise.
    ''' </summary>
    Private Shared Event RedisplayFinished()
    Public Shared Sub OnRedisplayFinished()
        RaiseEvent RedisplayFinished()
    End Sub
    ''' <summary>
    ''' One-shot reset. It unsubscribes first; the resets below then set Nil or False, and those
    ''' setters never subscribe again, so the handler does not re-register itself.
    ''' </summary>
    Private Sub RedisplayFinishedHandler()
        RemoveHandler RedisplayFinished, AddressOf RedisplayFinishedHandler
        ' reset view explicit to ExpandOnNextRefresh - Flags
        FocusOnNextRefresh = QDeAreaType.Nil
        ExpandOnNextRefresh = False
        ' Clearing the edit flag leaves the focus flag alone. FocusOnNextRefresh is cleared
        ' directly above.
        EditOnNextRefresh = QDeAreaType.Nil
    End Sub

#End Region

#End Region

#Region "ViewList - Pooling"

    Public Overridable ReadOnly Property ViewPoolId(ByVal iDisplayContext As QDbDisplayContext) As String Implements IQDDisplayable.ViewPoolId
        Get
            Dim ExtensionKey As String = ""
            If Not iDisplayContext Is Nothing AndAlso iDisplayContext.ViewKeyExtension <> "" Then
                ExtensionKey = "(" & iDisplayContext.ViewKeyExtension & ")"
            End If
            ' Example: instance id "I1" and ViewKeyExtension "Tab" give "I1(Tab)". A Nothing
            ' context or an empty extension gives the bare instance id.
            Return CStr(_Instance & ExtensionKey)
        End Get
    End Property

#End Region

#Region "Display (Overrides)"

    ''' <summary>
    ''' The dependent objects that are displayed and debugged below this one; none by default.
    ''' </summary>
    Protected Overridable ReadOnly Property Deps() As QDcCollectionBase
        Get
            Return Nothing
        End Get
    End Property

    Public Overridable ReadOnly Property IconId() As Integer Implements IQDDisplayable.IconId
        Get
            Return pIconId
        End Get
    End Property
    Protected pIconId As Integer = -1

    Private ReadOnly Property Text() As String Implements IQDDisplayable.Text
        Get
            Return _Text
        End Get
    End Property

    ''' <summary>The displayed text; the key unless a subclass has a text of its own.</summary>
    Protected Overridable ReadOnly Property _Text() As String
        Get
            Return Key
        End Get
    End Property
    ''' <summary>
    ''' false for sub-items of displayables
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ActionSource() As IQDDisplayable Implements IQDDisplayable.ActionSource
        Get
            Return Me
        End Get
    End Property

    ''' <summary>
    ''' a refresh is necessary
    ''' </summary>
    ''' <remarks>in derived classes in the domain model is always an object touched so it could be used</remarks>
    Public Event RedisplayNecessary As IQDDisplayable.RedisplayNecessaryEventHandler Implements IQDDisplayable.RedisplayNecessary
    ''' <summary>
    ''' overload the event e
    ''' </summary>
    ''' <param name="iEventArgs"></param>
    ''' <remarks></remarks>
    Public Overridable Sub OnRedisplayNecessary(ByVal iEventArgs As QDaChangeDetailEventArgs)
        RaiseEvent RedisplayNecessary(Me, iEventArgs)
    End Sub
    ''' <summary>
    ''' View list
    ''' </summary>
    ''' <remarks>Overrides should create new views, treat it like a as ref parameter if not Nothing</remarks>
    Public Event ViewsGet As IQDDisplayable.ViewsGetEventHandler Implements IQDDisplayable.ViewsGet
    Protected Overridable Sub OnViewsGet(ByRef cViewlist As QDcView) Implements IQDDisplayable.OnViewsGet
        If cViewlist Is Nothing Then
            cViewlist = New QDcView(QDgGlobal.DisplayClassAndMethod & "- ViewList")
        End If
        RaiseEvent ViewsGet(Me, cViewlist)
    End Sub

    ''' <summary>
    ''' Display the object into the widget and create the views
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Overridable Function ToDisplay(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult Implements IQDDisplayable.ToDisplay
        Dim eResult As QDeToDisplayResult

        eResult = ToDisplayHeader(cView, iDisplayContext)

        ' Details are shown only when the header allows display and the context reports a
        ' changed usage. iDisplayContext must not be Nothing.
        If eResult = QDeToDisplayResult.Display AndAlso iDisplayContext.RedisplayDetails.UsingChanged Then
            eResult = ToDisplayDetail(cView, iDisplayContext)
        End If
        Return eResult

    End Function
#End Region

#Region "Views"

    Public Overridable Function ToDisplayViewGet(ByVal iDisplayContext As QDbDisplayContext, Optional ByVal iKeyExtension As String = "") As IQDView Implements IQDDisplayable.ToDisplayViewGet
        Dim cView As IQDView
        ' iDisplayContext must not be Nothing here, because AreaType is read right after. The
        ' extra key extension is appended after any "(…)" part.
        Dim sViewKey As String = ViewPoolId(iDisplayContext) & iKeyExtension
        If iDisplayContext.AreaType = QDeAreaType.FormulaEdit Then
            cView = QDbViewToken.Create(iDisplayContext, sViewKey)
        ElseIf iDisplayContext.AreaType = QDeAreaType.CellExternal Then
            cView = QDbViewCellRoot.Create(iDisplayContext, sViewKey)
        ElseIf iDisplayContext.AreaType = QDeAreaType.CellNormal Then
            cView = QDbViewCell.Create(iDisplayContext, sViewKey)
        Else
            ' Every area type not named above gets a tree node view.
            cView = QDbViewNode.Create(iDisplayContext, sViewKey)
        End If
        cView.ModelObject = Me
        Return cView
    End Function

    ''' <summary>
    ''' Display the visible part of the domain object into the view. Don't touch child collections!
    ''' </summary>
    ''' <param name="cView"></param>
    ''' <param name="iDisplayContext"></param>
    ''' <returns></returns>
    ''' <remarks>default called from ToDisplay, usefull for derived classes, if not called no redisplay-event-implementation necessary</remarks>
    Public Overridable Function ToDisplayHeader(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) _
                    As QDeToDisplayResult Implements IQDDisplayable.ToDisplayHeader
        Dim cMessage As QDbMessage = Nothing
        Dim eAreaType As QDeAreaType = iDisplayContext.AreaType
        cView.ModelObject = Me
        cView.DisplayContext = iDisplayContext
        cView.IconId = IconId
        ' Cleared first so a message from an earlier refresh does not stay on a reused view.
        cView.Message = Nothing
        '>only if needed
        If QDbMessageManager.ErrorExist AndAlso eAreaType <> QDeAreaType.Message AndAlso Not (eAreaType = QDeAreaType.PropertySelector OrElse eAreaType = QDeAreaType.DebugView OrElse eAreaType = QDeAreaType.WhereUsedInfo) Then
            If QDbMessageManager.MessageList.CheckForMessage(Me, eAreaType, 0, cMessage) Then
                cView.Message = cMessage
            End If
        End If
        'debug aid
        If QDgConstants.InstanceDebug Then
            cView.Text = _Debug & "-" & cView.Key
        End If
        If cView.ModelObject Is Me Then
            '> first order expand
            If ExpandOnNextRefresh Then
                cView.ExpandOnNextRefresh = True
            Else
                cView.Expanded = Expanded(iDisplayContext.AreaType)
            End If
        End If

        ' Only the view in the requested area gets focus or edit mode; views of the same
        ' object in other areas do not.
        If FocusOnNextRefresh = iDisplayContext.AreaType Then
            cView.FocusOnNextRefresh = True
        End If
        If EditOnNextRefresh = iDisplayContext.AreaType Then
            cView.EditOnNextRefresh = True
        End If

        Return QDeToDisplayResult.Display
    End Function

    ''' <summary>
    ''' Display the dependents of this domain object.
    ''' </summary>
    ''' <param name="cView"></param>
    ''' <param name="iDisplayContext"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable Function ToDisplayDetail(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) _
                    As QDeToDisplayResult Implements IQDDisplayable.ToDisplayDetail
        ToDisplayDetail = QDeToDisplayResult.Display
        'QDcModelBase.ToDisplay called only by activate expand
        If Not Deps Is Nothing Then
            ToDisplayDetail = Deps.ToDisplay(cView, iDisplayContext)
        End If
    End Function

#End Region

#Region "Context Menu"

#Region "Enabling/Disabling"
    ''' <summary>
    ''' Set iCommandAllowed to True or False, depending on the Condition.
    ''' </summary>
    ''' <param name="iCondition">Value to be converted.</param>
    ''' <param name="cResult">Result Value for Command</param>
    ''' <remarks>Helper for CommandAllowed</remarks>
    Protected Sub ToCommandAllowed(ByVal iCondition As Boolean, ByRef cResult As QDeCommandAllowed)
        QDgGlobal.ToCommandAllowed(iCondition, cResult)
    End Sub


    ''' <summary>
    ''' Set iCommandAllowed to iWantedResult, unless iCommandAllowed is set to "Disabled".
    ''' </summary>
    ''' <param name="iWantedResult">Wanted result</param>
    ''' <param name="cResult">Actual result</param>
    ''' <remarks>Helper for CommandAllowed. To reset an already disabled command to "Enabled" (or set it first) the value Nothing is also possible.</remarks>
    Protected Sub ToCommandAllowed(ByVal iWantedResult As QDeCommandAllowed, ByRef cResult As QDeCommandAllowed)
        QDgGlobal.ToCommandAllowed(iWantedResult, cResult)
    End Sub
#End Region


    ''' <summary>
    ''' Check if a Command is accessible
    ''' </summary>
    ''' <param name="iCommand">Recall Info Constant</param>
    ''' <returns>True - allowed, False - may be displayed but not selectable</returns>
    ''' <remarks>QDcModelBase.CommandAllowed called only for enabled commands, change result only to disabled commands</remarks>
    Public Overridable Sub CommandAllowed(ByVal iCommand As QDbCommandBase, ByVal iCommandContext As QDbCommandContext, ByRef cResult As QDeCommandAllowed) Implements IQDDisplayable.CommandAllowed
        ' The base disables EditText for every model object; all other commands keep the
        ' incoming result.
        If iCommand.Name = "EditText" Then
            ToCommandAllowed(False, cResult)
        End If
    End Sub

    ''' <summary>
    ''' Some entries are only for recursive use.
    ''' </summary>
    ''' <param name="iCommandContext"></param>
    ''' <param name="cPopupMenu"></param>
    ''' <remarks>QDcModelBase.CommandAllowed called only for enabled commands, change result only to disabled commands</remarks>
    Public Overridable Sub ContextMenu(ByVal iCommandContext As QDbCommandContext, _
            ByRef cPopupMenu As QDePopupMenu) Implements IQDDisplayable.ContextMenu
        If iCommandContext.AreaType = QDeAreaType.FilterState Or iCommandContext.AreaType = QDeAreaType.FilterSpace Then
            ' Or adds the Filter entry and keeps any bits already set in cPopupMenu.
            cPopupMenu = cPopupMenu Or QDePopupMenu.Filter
        End If
    End Sub

#End Region

#Region "Description"

    Public Overridable ReadOnly Property Description(ByVal iDescriptionType As QDeDescriptionType) As String Implements IQDDisplayable.Description
        Get
            ' TaskBar texts are built from the ObjectName description. In this base ObjectName
            ' falls through to Case Else, which ends the recursion. An override must not build
            ' ObjectName from the two TaskBar types.
            Select Case iDescriptionType
                Case QDeDescriptionType.TaskBarDescription
                    Return QDgGlobal.TextPool("084", "&1 tasks", Description(QDeDescriptionType.ObjectName))
                Case QDeDescriptionType.TaskBarDetails
                    Return QDgGlobal.DetailsEntry("130", "Selected", Description(QDeDescriptionType.ObjectName))
                Case Else
                    ' Default for every other description type: the debug class name of the
                    ' runtime type.
                    Return QDgDebug.DebugClassName(Me.GetType)
            End Select
        End Get
    End Property

#End Region

#Region "MultiSelect"
    ''' <summary>
    ''' check if selected objects are suitable for a multiselect
    ''' </summary>
    ''' <param name="iIQDDisplayable">check against this object</param>
    ''' <returns></returns>
    ''' <remarks>override for more detailed multi select checks; additional parameters added as needed</remarks>
    Public Overridable Function IsMultiSelectAllowed(ByVal iIQDDisplayable As IQDDisplayable, Optional ByVal iAreaType As QDeAreaType = QDeAreaType.Nil) As Boolean Implements IQDDisplayable.IsMultiSelectAllowed
        Dim [cType] As Type
        ' The check is made against the runtime type of the other selected object.
        [cType] = iIQDDisplayable.GetType
        Return QDgGlobal.TypeChecks.IsType(Me, [cType], True)
    End Function

#End Region

#Region "Operations (Undo, Redo, Cut, Copy, Paste)"

    Protected pUndoExpanded As Boolean
    Public Overridable Sub PrepareUndo(ByVal iView As IQDView) Implements IQDChangeable.PrepareUndo
        pUndoExpanded = iView.Expanded
    End Sub
    ''' <summary>
    ''' The implementation of this method will undo the changes previously made after Classchanged was raised.
    ''' </summary>
    ''' <param name="cUndoBuffer"></param>
    ''' <param name="cRedoBuffer"></param>
    ''' <returns></returns>
    ''' <remarks>cRedoBuffer only used if Me leads to changes in the Ancestors and not the ancestors leads to changes in Me
    '''          for most undo calls, undoing Me leads to changes in the ancestors, so an Ancestor is called with .Undo(, cRedoBuffer)
    '''            EditorWrittable.Classchanged(cRedoBuffer) raises Ancestor.Undo(cRedoBuffer, cRedoBuffer)</remarks>
    Public Overridable Function Undo(ByVal cUndoBuffer As QDbUndoRedoBuffer, ByRef cRedoBuffer As QDbUndoRedoBuffer) As Boolean Implements IQDChangeable.Undo
        Return False
    End Function
    Public Overridable Function Redo(ByVal cRedoBuffer As QDbUndoRedoBuffer) As Boolean Implements IQDChangeable.Redo
        ' Redo runs Undo with the same buffer as both undo and redo buffer. With the base Undo
        ' it returns False.
        Return Undo(cRedoBuffer, cRedoBuffer)
    End Function

    ''' <summary>
    ''' Detects, if either the current clipboard contents or the current selection can be pasted.
    ''' </summary>
    ''' <param name="cPasteInfo">Contains either "Current clipboard contents" or "Selected objects"</param>
    ''' <returns>Possible relative positions that can be paste, if any.</returns>
    ''' <remarks></remarks>
    Public Overridable Function PasteAllowed(ByVal cPasteInfo As QDbPasteInfo) As QDeRelativePositions Implements IQDChangeable.PasteAllowed
        ' Base objects accept no paste position; Paste below reports False.
        Return QDeRelativePositions.Nil
    End Function

    ''' <summary>
    ''' The implementation of this method will paste the contents of the clipboard together with the currently selected Object(Ref).
    ''' </summary>
    ''' <param name="iPasteInfo">Contains either "Current clipboard contents" or "Selected objects"</param>
    ''' <param name="iRelativePosition">Relative position of the paste</param>
    ''' <param name="eUndoBuffer">Contains the information to undo (Revert) the changes induced by the paste.</param>
    ''' <returns>True, if successful.</returns>
    ''' <remarks></remarks>
    Public Overridable Function Paste(ByVal iPasteInfo As QDbPasteInfo, ByVal iRelativePosition As QDeRelativePositions, ByRef eUndoBuffer As QDbUndoRedoBuffer) As Boolean Implements IQDChangeable.Paste
        Return False
    End Function

#End Region

#Region "Debug"
    Public Overridable Sub DebugViews()
        Dim cViewlist As QDcView = Nothing
        ' OnViewsGet creates the list when it is Nothing, so cViewlist is set for DebugOutput.
        OnViewsGet(cViewlist)
        cViewlist.DebugOutput()
    End Sub

    Public Overridable ReadOnly Property _Debug() As String Implements IQDDebugSupport._Debug
        Get
            Return (String.Format("{0,-10}", QDgDebug.DebugClassName(Me.GetType)))
        End Get
    End Property
    Public Sub DebugOutput() Implements IQDDebugSupport.DebugOutput
        QDgDebug.DebugOutput(Me)
    End Sub
    Public Sub DebugOutputToFile() Implements IQDDebugSupport.DebugOutputToFile
        QDgDebug.DebugOutput(Me, "")
    End Sub
    Public Overridable Sub DebugProtocol(ByVal cProtocol As IQDProtocolOutput) _
        Implements IQDDebugSupport.DebugProtocol
        cProtocol.WriteLine(_Debug)
        If Not Deps Is Nothing Then
            cProtocol.Indent()
            Dim iDeps As Object
            ' Every entry of Deps must implement IQDDebugSupport, otherwise DirectCast throws
            ' InvalidCastException.
            For Each iDeps In Deps
                DirectCast(iDeps, IQDDebugSupport).DebugProtocol(cProtocol)
            Next
            cProtocol.Unindent()
        End If
    End Sub
    Public Sub DebugTree() Implements IQDDebugSupport.DebugTree
        QDgDebug.DebugTree(Me)
    End Sub
    Protected Overridable Sub DebugTreeNode(ByVal iParent As QDbProtocolNode) _
        Implements IQDDebugSupport.DebugTreeNode
        iParent.Text = _Debug
        iParent.ModelObject = Me
        Dim cDebugNode As QDbProtocolNode
        If Not Deps Is Nothing Then
            ' The typed loop variable casts each entry; an entry without IQDDebugSupport
            ' throws.
            For Each [cObj] As IQDDebugSupport In Deps
                cDebugNode = New QDbProtocolNode
                [cObj].DebugTreeNode(cDebugNode)
                iParent.Nodes.Add(cDebugNode)
            Next
        End If
    End Sub
#End Region

#Region "ERRORS NOTIFY"

    ''' <summary>
    ''' Returns True if message exists.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property HasMessages() As Boolean
        Get
            ' Reads the field directly so the check does not create an empty list the way
            ' MessageList does.
            Return (Not mMessageList Is Nothing AndAlso mMessageList.Count > 0)
        End Get
    End Property

    Private mMessageList As QDcMessage = Nothing

    Public ReadOnly Property MessageList() As QDcMessage
        Get
            ' Created on first access, so MessageList never returns Nothing.
            If mMessageList Is Nothing Then
                mMessageList = New QDcMessage(QDgGlobal.DisplayClassAndMethod)
            End If
            Return mMessageList
        End Get
    End Property
    Private mErrorBag As Hashtable
    Public ReadOnly Property ErrorBag() As Hashtable
        Get
            If mErrorBag Is Nothing Then
                mErrorBag = New Hashtable()
            End If
            Return mErrorBag
        End Get
    End Property
    Public ReadOnly Property IsRepaired() As Boolean
        Get
            ' Same pattern: checking does not allocate the bag, unlike ErrorBag.
            Return ((Not mErrorBag Is Nothing) AndAlso mErrorBag.Count > 0)
        End Get
    End Property
    Public Overridable Sub RepairFinish()

    End Sub
    Public Sub RepairReset()
        ' Both are dropped; the next access to ErrorBag or MessageList creates empty ones, and
        ' HasMessages and IsRepaired become False.
        mErrorBag = Nothing
        mMessageList = Nothing
    End Sub
    Public Overridable ReadOnly Property ReDisplayOnError() As Boolean
        Get
            Return True
        End Get
    End Property
#End Region

End Class

#End Region
