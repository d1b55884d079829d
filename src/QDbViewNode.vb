' Shows a model object as a node in a header tree and also serves as a pooled view that the view
' manager can find again by key. Create returns an existing node from QDbViewManager.ViewPool or
' registers a new one, and Add obtains child views through the model object's ToDisplayViewGet and
' inserts them. Assigning a model object copies its icon, text, key and UID into the node and
' subscribes to its redisplay, view-list and disposing events. UpdateNode rebuilds the shown text,
' row height and colours whenever text, name, UID or clipboard state change. Expander nodes keep a
' "Loading..." child so the tree shows an expand mark until real children arrive.
Option Strict Off
Option Explicit On 

Imports com.sap.bi.et.common.appl
Imports com.sap.bi.et.gen.qd.bics
Imports Syncfusion.Windows.Forms.Tools

''' <summary>
''' Modelclass for datamodel tree
''' </summary>
''' <remarks></remarks>
Friend Class QDbViewNode
	Inherits TreeNodeAdv
	Implements IQDView
	''' <summary>
	''' Set only at the end of Dispose; mIsDisposing is set at its start and never reset, so
	''' NodesChangedHandler stops adding placeholders while the children are being cleared.
	''' </summary>
	Private mIsDisposed As Boolean
	Private mIsDisposing As Boolean

	Private mUndoSource As IQDChangeable
	Private mModelObject As IQDDisplayable
	''' <summary>
	''' Used by Redisplay; when it is Nothing, the tree's own display context is used instead.
	''' </summary>
	Private mDisplayContext As QDbDisplayContext
	Private mInfoObjectType As QDeInfoObjectType

       Private mKey As String
       Private mBold As Boolean
	Private mIconId As Integer
	Private mReadOnly As Boolean
	Private mTree As QDuHeaderTree
	Private mExpanded As Boolean
	''' <summary>
	''' Raw expander flag; the Expander property reports it only until the node has been expanded
	''' once.
	''' </summary>
	Private mExpander As Boolean
	Private mExpandOnNextRefresh As Boolean
	Private mFocusOnNextRefresh As Boolean
	Private mEditOnNextRefresh As Boolean
	''' <summary>
	''' Set by UpdateNode when the display text contains a line feed and a tree is attached; read
	''' through RenderMultiline.
	''' </summary>
	Private mRenderMultiline As Boolean
       Private mName As String
       Private mText, mUID As String
	''' <summary>
	''' Set by the parent's Add; while True, Redisplay does nothing for this node.
	''' </summary>
	Private mSuppressRefresh As Boolean
       ''' <summary>
       ''' Holds the same collection as Nodes, declared WithEvents so that NodesChangedHandler
       ''' receives CollectionChanged.
       ''' </summary>
       Private WithEvents mNodes As TreeNodeAdvCollection

       Public AllowedDropPositions As QDeRelativePositions
	Protected pIsInClipboard As Boolean

	Protected pMessage As QDbMessage
	Protected pMessageType As QDeMessageType

#Region "Helpers"
	'Remove eventhandler to avoid pending warnings
       Protected Sub RemoveEventHandlers()
           ' Clearing the backing event fields drops every subscriber at once; Dispose calls this
           ' only after raising IsDisposing, so listeners still receive that last event.
           KeyChangedEvent = Nothing
           IsDisposingEvent = Nothing
           RedisplayNecessaryEvent = Nothing
       End Sub
#End Region
#Region "Change key"
       Public Event KeyChanged(ByVal iSender As IQDCollectionEntry, ByVal iE As QDaKeyChangedEventArgs) Implements IQDCollectionEntry.KeyChanged
       Protected Sub OnKeyChanged(ByVal iEventArgs As QDaKeyChangedEventArgs)
           RaiseEvent KeyChanged(Me, iEventArgs)
       End Sub
#End Region
#Region "Dispose"
       Public Event IsDisposing(ByVal iSender As IQDCollectionEntry, ByVal iE As QDaDisposeEventArgs) Implements IQDDisposable.IsDisposing
       Protected Sub OnIsDisposing(ByVal iEventArgs As QDaDisposeEventArgs)
           RaiseEvent IsDisposing(Me, iEventArgs)
       End Sub
#End Region

#Region "Redisplay"
	Public Event RedisplayNecessary(ByVal iSender As IQDView, ByVal iChangeDetail As QDaChangeDetailEventArgs) Implements IQDView.RedisplayNecessary
	''' <summary>
	''' Public because IQDView exposes it; RedisplayNecessaryHandler calls it to pass model changes
	''' on to the node's listeners.
	''' </summary>
	Public Sub OnRedisplayNecessary(ByVal iChangeDetail As QDaChangeDetailEventArgs) Implements IQDView.OnRedisplayNecessary
		RaiseEvent RedisplayNecessary(Me, iChangeDetail)
	End Sub
#End Region

#Region "Constructor and persistency"
	''' <summary>
	''' -1 selects folder images, with the closed folder also used for the no-children state; any
	''' other value applies one image to all three states, so IconId = Wait shows the wait icon
	''' whether the node is open, closed or empty.
	''' </summary>
	Private Sub InitIconId(Optional ByVal iIconId As Integer = -1)
		If iIconId = -1 Then
               NodeStyle.OpenImgIndex = QDgConstants.IconId.OpenFolder
               NodeStyle.ClosedImgIndex = QDgConstants.IconId.ClosedFolder
               NodeStyle.NoChildrenImgIndex = QDgConstants.IconId.ClosedFolder
		Else
			NodeStyle.OpenImgIndex = iIconId
			NodeStyle.ClosedImgIndex = iIconId
			NodeStyle.NoChildrenImgIndex = iIconId
		End If
	End Sub

       ''' <summary>
       ''' Capturing Nodes in mNodes attaches the collection-change handler; the node is registered
       ''' with the view manager and gets folder icons, and Tag holds the key.
       ''' </summary>
       Private Sub Init(ByVal iKey As String)
           mKey = iKey
           mIsDisposed = False
           mNodes = Nodes
           QDbViewManager.AddViewHandler(Me)
           InitIconId()
           Tag = mKey
       End Sub


       ''' <summary>
       ''' Protected, so other code obtains nodes through Create or CreateLoadInfo.
       ''' </summary>
       Protected Sub New(ByVal iKey As String)
           Init(iKey)
       End Sub

       ''' <summary>
       ''' Debug views always get a fresh virtual key and are never reused from the pool. Other
       ''' views are keyed by area type plus instance id, with the extension in brackets: instance
       ''' "A" and extension "E" give ViewPoolKey(area, "A(E)"). A pooled hit is returned unchanged;
       ''' the passed context is applied only to newly created nodes.
       ''' </summary>
       Public Shared Function Create(ByVal iDisplayContext As QDbDisplayContext, ByVal iInstanceId As String) As QDbViewNode
           Dim lKey As String
           If iDisplayContext.AreaType = QDeAreaType.DebugView Then
               lKey = QDgGlobal.NewVirtualKey()
           ElseIf iDisplayContext.ViewKeyExtension = "" Then
               lKey = QDbViewManager.ViewPoolKey(iDisplayContext.AreaType, iInstanceId)
           Else
               lKey = QDbViewManager.ViewPoolKey(iDisplayContext.AreaType, iInstanceId & "(" & iDisplayContext.ViewKeyExtension & ")")
           End If
           Dim cView As IQDView = QDbViewManager.ViewPool.Item(lKey)
           If cView Is Nothing Then
               cView = New QDbViewNode(lKey)
               cView.DisplayContext = iDisplayContext
               QDbViewManager.ViewPool.Add(cView, False)
           End If

           Return CType(cView, QDbViewNode)
       End Function

       ''' <summary>
       ''' Builds a disabled stand-alone "Loading..." node with the wait icon under a fresh virtual
       ''' key; it is not added to the view pool.
       ''' </summary>
       Public Shared Function CreateLoadInfo() As QDbViewNode
           Dim mViewNode As New QDbViewNode(QDgGlobal.NewVirtualKey())

           mViewNode.Text = QDgGlobal.TextPool("224", "Loading...")
           mViewNode.IconId = QDgConstants.IconId.Wait
           mViewNode.Enabled = False

           Return mViewNode
       End Function

#End Region

       ''' <summary>
       ''' True only when the node is attached to a tree whose Root is this node; UpdateNode then
       ''' leaves the base text alone.
       ''' </summary>
       Public ReadOnly Property IsRoot() As Boolean
           Get
               IsRoot = Not TreeView Is Nothing AndAlso TreeView.Root Is Me
           End Get
       End Property

       Public Property IsInClipboard() As Boolean Implements IQDView.IsInClipboard
           Get
               Return pIsInClipboard
           End Get
           Set(ByVal Value As Boolean)
               ' UpdateNode runs only on an actual change, so that the node is redrawn in its
               ' clipboard state.
               If Not pIsInClipboard = Value Then
                   pIsInClipboard = Value
                   UpdateNode()
               End If
           End Set
       End Property

       ''' <summary>
       ''' The getter walks up the parents recursively, so only the top node's mTree counts; a tree
       ''' assigned to a child is ignored while it has a parent.
       ''' </summary>
       Public Property Tree() As QDuHeaderTree
           Get
               If Parent Is Nothing Then
                   Tree = mTree
               Else
                   Tree = CType(Parent, QDbViewNode).Tree
               End If
           End Get
           Set(ByVal Value As QDuHeaderTree)
               If Not mTree Is Value Then
                   mTree = Value
               End If
           End Set
       End Property

       ''' <summary>
       ''' Starts from Text. With a Name and an attached tree, QDgGlobal.GetDisplayText combines
       ''' name and text according to the tree's TechnicalNamePresentation, and passes the UID as
       ''' well when that capability is on. Without a Name, only the UID capability can change the
       ''' text. With no tree, Text is returned as it is.
       ''' </summary>
       Public Function GetDisplayText() As String
           Dim iDisplayText As String = Text
           If Not Name = "" Then
               If Not Tree Is Nothing Then
                   If QDgCapabilities.IsTechnicalNamePresentationUID Then
                       iDisplayText = QDgGlobal.GetDisplayText(Name, Text, UID, Tree.TechnicalNamePresentation)
                   Else
                       iDisplayText = QDgGlobal.GetDisplayText(Name, Text, Tree.TechnicalNamePresentation)
                   End If
               End If
           ElseIf QDgCapabilities.IsTechnicalNamePresentationUID AndAlso Not Tree Is Nothing Then
               iDisplayText = QDgGlobal.GetDisplayText(Name, Text, UID, Tree.TechnicalNamePresentation)
           End If
           Return iDisplayText
       End Function

       ''' <summary>
       ''' Multi-line text is measured with the tree's font on a Graphics object made from the tree
       ''' handle, and the row height is set to fit it; single-line text gets the standard
       ''' ItemHeight. Height is left unchanged while the node is detached.
       ''' </summary>
       Public Sub UpdateNode()
           Dim iDisplayText As String = GetDisplayText()
           mRenderMultiline = False
           If Not TreeView Is Nothing Then
               ' For example, "Sales" & vbLf & "Europe" contains a line feed, so the height is
               ' measured for two lines and mRenderMultiline becomes True.
               If Not iDisplayText Is Nothing AndAlso iDisplayText.IndexOf(vbLf) > -1 Then
                   Using iO As System.Drawing.Graphics = System.Drawing.Graphics.FromHwnd(TreeView.Handle)
                       Dim iSize As Size = iO.MeasureString(iDisplayText, TreeView.Font).ToSize()
                       Height = iSize.Height
                   End Using
                   mRenderMultiline = True
               Else
                   Height = TreeView.ItemHeight
               End If
           End If
           If Not IsRoot Then
               BaseText = iDisplayText
           End If

           If [ReadOnly] Then
               NodeStyle.TextColor = Color.Gray
           Else
               NodeStyle.ResetTextColor()
           End If

           ' Checked after the read-only colour, so an inactive node shows slate grey even when it
           ' is also read-only.
           If IsInactive Then
               NodeStyle.TextColor = Color.SlateGray
           End If
       End Sub

       Public Function RenderMultiline() As Boolean
           Return mRenderMultiline
       End Function

       '-------------------------
       ' Event receiver
       '-------------------------

       Private Sub RedisplayNecessaryHandler(ByVal iSender As Object, ByVal iChangeDetails As QDaChangeDetailEventArgs)
           Dim iIsRedisplayNecessary As Boolean = True
           ' In the formula operands area, a node showing a structure ignores changes raised by
           ' structure member formulas; every other change is passed on.
           If Me.DisplayContext.AreaType = QDeAreaType.FormulaOperands AndAlso TypeOf iSender Is QDbStructureMemberFormula AndAlso TypeOf Me.ModelObject Is QDbStructure Then
               'Do not redisplay
               iIsRedisplayNecessary = False
           End If

           If iIsRedisplayNecessary Then
               Me.OnRedisplayNecessary(iChangeDetails)
           End If
       End Sub

       Private Sub IsDisposingHandler(ByVal iSender As IQDCollectionEntry, ByVal iE As QDaDisposeEventArgs)

           Dim iIsDisposingNecessary As Boolean = True
           ' The node disposes itself along with its model object. The exception is a dispose that
           ' only removes query elements while the node sits in an info provider area; then the
           ' node stays.
           If iE.RemoveQueryElementsOnly AndAlso QDgGlobal.AreaChecks.AreaIsInfoProvider(Me.DisplayContext) Then
               'Do not dispose
               iIsDisposingNecessary = False
           End If

           If iIsDisposingNecessary Then
               Me.Dispose()
           End If
       End Sub
       Private Sub ViewsGetHandler(ByVal iSender As Object, ByVal cViewList As QDcView)
           ' Answers the model object's request for its views by adding this node to the list.
           cViewList.Add(Me, True)
       End Sub


       Public Sub RegisterModelObjectEvents(ByVal iDisplayable As IQDDisplayable, Optional ByVal iWithDisposing As Boolean = True)
           ' Unregistering first keeps a repeated registration from attaching the handlers twice;
           ' RemoveHandler on a handler that is not attached does nothing.
           UnregisterModelObjectEvents(iDisplayable, iWithDisposing)
           If Not iDisplayable Is Nothing Then
               AddHandler iDisplayable.RedisplayNecessary, AddressOf RedisplayNecessaryHandler
               AddHandler iDisplayable.ViewsGet, AddressOf ViewsGetHandler
               If iWithDisposing Then
                   AddHandler iDisplayable.IsDisposing, AddressOf IsDisposingHandler
               End If
           End If
       End Sub

       Public Sub UnregisterModelObjectEvents(ByVal iDisplayable As IQDDisplayable, Optional ByVal iWithDisposing As Boolean = True)
           If Not iDisplayable Is Nothing Then
               RemoveHandler iDisplayable.RedisplayNecessary, AddressOf RedisplayNecessaryHandler
               RemoveHandler iDisplayable.ViewsGet, AddressOf ViewsGetHandler
               If iWithDisposing Then
                   RemoveHandler iDisplayable.IsDisposing, AddressOf IsDisposingHandler
               End If
           End If
       End Sub

       Private Sub IQDView_RedisplayClearEvents(ByVal iDisplayable As IQDDisplayable) Implements IQDView.RedisplayClearEvents
           ' Passes False, so only the redisplay and view-list subscriptions are touched and the
           ' IsDisposing subscription stays as it is.
           UnregisterModelObjectEvents(iDisplayable, False)
       End Sub

       Private Sub IQDView_RedisplayForwardEvents(ByVal iDisplayable As IQDDisplayable) Implements IQDView.RedisplayForwardEvents
           RegisterModelObjectEvents(iDisplayable, False)
       End Sub

#Region "Command handling"
	''' <summary>
	''' The model object fills lCommandAllowed by reference; only Yes counts. Without a model object
	''' the function returns False by default.
	''' </summary>
	Public Function CommandAllowed(ByVal iCommand As QDbCommandBase, ByVal iCommandContext As QDbCommandContext) As Boolean Implements IQDView.CommandAllowed
		If Not ModelObject Is Nothing Then
			Dim lCommandAllowed As QDeCommandAllowed
			ModelObject.CommandAllowed(iCommand, iCommandContext, lCommandAllowed)
			Return lCommandAllowed = QDeCommandAllowed.Yes
		End If
	End Function

	''' <summary>
	''' Asks the model object for the menu by reference; without a model object the result is the
	''' enum's default value.
	''' </summary>
	Public Overridable Function PopupMenu(ByVal iCommandContext As QDbCommandContext) As QDePopupMenu Implements IQDView.PopupMenu
           If Not ModelObject Is Nothing Then
               Dim lPopupMenu As QDePopupMenu
               ModelObject.ContextMenu(iCommandContext, lPopupMenu)
               PopupMenu = lPopupMenu
           End If
       End Function
#End Region

       ''' <summary>
       ''' The model object prepares first, if it is changeable, and then each child recursively;
       ''' the loop expects every child to implement IQDView.
       ''' </summary>
       Public Sub PrepareUndo() Implements IQDView.PrepareUndo
           If TypeOf ModelObject Is IQDChangeable Then
               CType(ModelObject, IQDChangeable).PrepareUndo(Me)
           End If

           Dim lView As IQDView
           For Each lView In Nodes
               lView.PrepareUndo()
           Next
       End Sub

#Region "User Interface"
       ''' <summary>
       ''' The text the tree actually draws, kept apart from mText, which the overridden Text
       ''' returns. UpdateNode writes the composed display text here, and the edit methods swap the
       ''' raw text in and out.
       ''' </summary>
       Private Property BaseText() As String
           Get
               Return MyBase.Text
           End Get
           Set(ByVal Value As String)
               MyBase.Text = Value
           End Set
       End Property

	Public Overridable Property Text() As String Implements IQDView.Text
		Get
			Text = mText
		End Get
		Set(ByVal Value As String)
			' VB's = treats Nothing and "" as equal, so the second clause makes sure that
			' assigning "" to a node with no text still stores it and runs UpdateNode. AndAlso
			' binds tighter than OrElse.
			If Not Text = Value OrElse mText Is Nothing AndAlso Value = "" Then
				mText = Value
				UpdateNode()
			End If
		End Set
	End Property

       Public Overridable Property Name() As String Implements IQDView.Name
           Get
               Return mName
           End Get
           Set(ByVal Value As String)
               If Not Me.mName = Value Then
                   Me.mName = Value
                   UpdateNode()
               End If
           End Set
       End Property

	Public Overridable Property UID() As String
		Get
			Return mUID
		End Get
		Set(ByVal Value As String)
			If Not Me.mUID = Value Then
				mUID = Value
				UpdateNode()
			End If
		End Set
	End Property

       Private ReadOnly Property IQDView_Parent() As IQDView Implements IQDView.Parent
           Get
               IQDView_Parent = CType(MyBase.Parent, QDbViewNode)
           End Get
       End Property

	Public ReadOnly Property Previous() As IQDView Implements IQDView.Previous
		Get
               Previous = CType(MyBase.PrevNode, IQDView)
           End Get
       End Property

	Public Property ModelObject() As IQDDisplayable Implements IQDView.ModelObject
		Get
			ModelObject = mModelObject
		End Get
		Set(ByVal Value As IQDDisplayable)
               ChangeModelObject(Value, True)
		End Set
	End Property

       ''' <summary>
       ''' Does nothing when the object is unchanged. Otherwise it detaches all three handlers from
       ''' the old object. With iInheritSettings it copies icon, text, key as Name and, for
       ''' elements, Uid; each of these setters may call UpdateNode. The handlers are attached
       ''' whether or not settings are inherited.
       ''' </summary>
       Public Sub ChangeModelObject(ByVal iModelObject As IQDDisplayable, ByVal iInheritSettings As Boolean) Implements IQDView.ChangeModelObject
           If Not mModelObject Is iModelObject Then
               If Not mModelObject Is Nothing Then
                   RemoveHandler mModelObject.RedisplayNecessary, AddressOf RedisplayNecessaryHandler
                   RemoveHandler mModelObject.ViewsGet, AddressOf ViewsGetHandler
                   RemoveHandler mModelObject.IsDisposing, AddressOf IsDisposingHandler
               End If

               mModelObject = iModelObject

               If Not mModelObject Is Nothing Then
                   If iInheritSettings Then
                       IconId = iModelObject.IconId
                       Text = iModelObject.Text
                       Name = iModelObject.Key

                       If TypeOf iModelObject Is QDbElement Then
                           UID = CType(iModelObject, QDbElement).Uid
                       End If
                   End If
                   AddHandler mModelObject.RedisplayNecessary, AddressOf RedisplayNecessaryHandler
                   AddHandler mModelObject.ViewsGet, AddressOf ViewsGetHandler
                   AddHandler mModelObject.IsDisposing, AddressOf IsDisposingHandler
               End If
           End If
	End Sub

	Public Overridable Property IconId() As Integer Implements IQDView.IconId
		Get
			IconId = mIconId
		End Get
		Set(ByVal Value As Integer)
			' mIconId starts at 0, and the images are reapplied only when the value changes.
			If IconId <> Value Then
				mIconId = Value
				InitIconId(Value)
			End If
		End Set
	End Property

       Public Overridable Property Message() As QDbMessage Implements IQDView.Message
           Get
               Message = pMessage
           End Get
           Set(ByVal Value As QDbMessage)
               ' The message text becomes the node's help text, which is emptied when the message
               ' is cleared.
               pMessage = Value
               If pMessage Is Nothing Then
                   HelpText = ""
               Else
                   HelpText = pMessage.Text
               End If
           End Set
       End Property

	''' <summary>
	''' Get or set the displaycontext for this view
	''' </summary>
	Public Property DisplayContext() As QDbDisplayContext Implements IQDView.DisplayContext
		Get
			Return mDisplayContext
		End Get
		Set(ByVal iValue As QDbDisplayContext)
			mDisplayContext = iValue
           End Set
       End Property

       Public Overloads Property Expanded() As Boolean Implements IQDView.Expanded
           Get
               Expanded = MyBase.Expanded
           End Get
           Set(ByVal Value As Boolean)
               ' The base property is touched only on a change; any exception from it is ignored
               ' and the earlier state is kept.
               If Not Expanded = Value Then
                   Try
                       MyBase.Expanded = Value
                   Catch e As Exception
                   End Try
               End If
           End Set
       End Property

       Public Property Expander() As Boolean
           Get
               ' Reports False once the node has been expanded, so NodesChangedHandler stops
               ' adding placeholders after real children have loaded.
               Expander = mExpander And Not ExpandedOnce
           End Get
           Set(ByVal Value As Boolean)
               mExpander = Value
               If Value Then
                   ExpandedOnce = False 'Force nachladen
                   ' Resetting ExpandedOnce and adding a wait child makes the tree offer expansion
                   ' again. The instance id Key & "_Loading" (key "N1" gives "N1_Loading") gives
                   ' each expander its own placeholder view.
                   Add(QDgGlobal.TextPool("224", "Loading..."), QDgConstants.IconId.Wait, False, False, False, DisplayContext, ModelObject, True, Key & "_Loading")
               End If
           End Set
       End Property

       Public Property ExpandOnNextRefresh() As Boolean Implements IQDView.ExpandOnNextRefresh
           Get
               Return mExpandOnNextRefresh
           End Get
           Set(ByVal Value As Boolean)
               mExpandOnNextRefresh = Value
           End Set
       End Property

	Public Property FocusOnNextRefresh() As Boolean Implements IQDView.FocusOnNextRefresh
		Get
			Return mFocusOnNextRefresh
		End Get
		Set(ByVal Value As Boolean)
			mFocusOnNextRefresh = Value
		End Set
	End Property

	Public Property EditOnNextRefresh() As Boolean Implements IQDView.EditOnNextRefresh
		Get
			Return mEditOnNextRefresh
		End Get
		Set(ByVal Value As Boolean)
			mEditOnNextRefresh = Value
		End Set
	End Property

	Public Property [ReadOnly]() As Boolean Implements IQDView.[ReadOnly]
		Get
			Return mReadOnly
		End Get
		Set(ByVal Value As Boolean)
			mReadOnly = Value
		End Set
	End Property

	Public Property Bold() As Boolean Implements IQDView.Bold
		Get
			Return mBold
		End Get
		Set(ByVal Value As Boolean)
			mBold = Value
		End Set
	End Property

       ''' <summary>
       ''' Like ReadOnly, it takes effect on the next UpdateNode; setting it does not refresh the
       ''' node.
       ''' </summary>
       Private mIsInactive As Boolean = False
       Public Property IsInactive() As Boolean Implements IQDView.IsInactive
           Get
               Return mIsInactive
           End Get
           Set(ByVal Value As Boolean)
               mIsInactive = Value
           End Set
       End Property

#End Region

       Public ReadOnly Property IsDisposed() As Boolean Implements IQDView.IsDisposed
           Get
               Return mIsDisposed
           End Get
       End Property

       Public ReadOnly Property RedisplayControl() As IQDViewControl Implements IQDView.RedisplayControl
           Get
               Return Tree
           End Get
       End Property

       Public Sub Redisplay() Implements IQDView.Redisplay
           ' The model object fills this view using the node's own context or the tree's, and then
           ' the tree rebuilds the nodes and repaints.
           If Not mSuppressRefresh Then
               If DisplayContext Is Nothing Then
                   ModelObject.ToDisplay(Me, Me.Tree.DisplayContext)
               Else
                   ModelObject.ToDisplay(Me, Me.DisplayContext)
               End If
               InitNodes()

               If Not Me.Tree Is Nothing Then
                   Me.Tree.Invalidate()
               End If
           End If
       End Sub

       Public Sub BeginInit() Implements IQDView.BeginInit
           ' Forwarded to the tree and skipped while the node is detached; pair each call with
           ' EndInit.
           Dim iTree As QDuHeaderTree = Me.Tree
           If Not iTree Is Nothing Then
               iTree.BeginInit()
           End If
       End Sub

       Public Sub EndInit() Implements IQDView.EndInit
           Dim iTree As QDuHeaderTree = Me.Tree
           If Not iTree Is Nothing Then
               iTree.EndInit()
           End If
       End Sub

#Region "View Hierarchie"
#Region "Insert"
	Public Sub Add(ByVal iView As IQDView, Optional ByVal iPosition As Integer = -1) Implements IQDView.Add
		Dim lView As QDbViewNode = CType(iView, QDbViewNode)

		' Existing children are not inserted twice. Event dispatching is suppressed around the
		' insertion and re-enabled afterwards; a negative position appends.
		If Not Nodes.Contains(lView) Then
			QDdEventDispatcher.SuppressDispath()

			If iPosition < 0 Then
				Nodes.Add(lView)
			Else
				Nodes.Insert(iPosition, lView)
			End If

			QDdEventDispatcher.EnableDispatch()
		End If
	End Sub

	Public Function Add(ByVal iText As String, ByVal iIconId As Integer, ByVal iBold As Boolean, ByVal iExpanded As Boolean, ByVal iExpander As Boolean, ByVal iDisplayContext As QDbDisplayContext, ByVal iModelObject As IQDDisplayable, ByVal iSuppressRefresh As Boolean, Optional ByVal iAlternateInstanceId As String = "", Optional ByVal iPosition As Integer = -1) As IQDView Implements IQDView.Add
		' The child view comes from the model object and may be a pooled node that was shown
		' before.
		Dim lView As QDbViewNode = CType(iModelObject.ToDisplayViewGet(iDisplayContext, iAlternateInstanceId), QDbViewNode)
		lView.mSuppressRefresh = iSuppressRefresh

		' A reused pooled view may still hold children from an earlier display, so they are
		' removed before it is reattached.
		lView.Nodes.Clear()
		Log.Debug.Assert(Not lView.Key = Key, QDgGlobal.DisplayClassAndMethod & "- Parent cannot be child", "")

		If Not Nodes.Contains(lView) Then
			If iPosition < 0 Then
				Nodes.Add(lView)
			Else
				Nodes.Insert(iPosition, lView)
			End If
		End If

           ' Set before the explicit text and icon, so that non-empty iText and iIconId >= 0
           ' override the values inherited from the model object.
           lView.ModelObject = iModelObject

		If iText <> "" Then
			lView.Text = iText
		End If

		If iIconId >= 0 Then
			lView.IconId = iIconId
		End If

		lView.Bold = iBold
		' Sets the field directly rather than the Expander property, so ExpandedOnce is not reset;
		' the placeholder is added explicitly below.
		lView.mExpander = iExpander

		If iExpander Then
			lView.Add(QDgGlobal.TextPool("224", "Loading..."), QDgConstants.IconId.Wait, False, False, False, lView.DisplayContext, iModelObject, True, "_Loading")
		End If

		' Expanded last, so that any placeholder already exists when the node opens.
		If iExpanded Then
			lView.Expanded = True
		End If

		Add = lView
	End Function

	Public Function Deps() As IList Implements IQDView.Deps
		' Returns the child node collection as the view's dependents.
		Return Nodes
	End Function
#End Region


#Region "Edit"
       Public Overridable Sub TextEditStart() Implements IQDView.TextEditStart
           ' Puts the raw Text into the drawn text, so that the editor shows it without the
           ' technical-name decoration.
           BaseText = Text
       End Sub

       Public Overridable Sub TextEditEnd() Implements IQDView.TextEditEnd
           ' Copies the edited text back into Text, which updates only on a change; UpdateNode
           ' then composes the display text again in every case.
           If Not BaseText Is Nothing Then
               Text = BaseText
           End If
           UpdateNode()
       End Sub
#End Region
#End Region

       Public Sub InitNodes()
           If Not Tree Is Nothing Then
               Tree.InitNodes(Me)
           End If
       End Sub


#Region "Dispose"
       Public Sub DisposeWithChildren()
           DisposeWithChildren(Me)
       End Sub

	Public Shared Sub DisposeWithChildren(ByVal iViewNode As QDbViewNode)
		' Works on a clone, because disposing a child changes the live collection during the loop;
		' children are disposed depth-first before their parent.
		Dim iNodes As ArrayList = CType(iViewNode.Nodes, ArrayList).Clone
		Dim lViewNode As QDbViewNode
		For Each lViewNode In iNodes
			DisposeWithChildren(lViewNode)
		Next

           iViewNode.Dispose()
       End Sub

       Public Sub Dispose() Implements IQDDisposable.Dispose
           Dispose(True)
           GC.SuppressFinalize(Me)
       End Sub

       Protected Overridable Sub Dispose(ByVal disposing As Boolean)
           ' The flag is set first so that clearing the children adds no placeholder. IsDisposing
           ' is raised before the subscribers are dropped. ModelObject = Nothing detaches the
           ' model handlers. Exceptions while clearing children are ignored. With disposing False,
           ' only the flags change.
           mIsDisposing = True
           If disposing Then
               OnIsDisposing(QDaDisposeEventArgs.Empty)
               QDbViewManager.RemoveViewHandler(Me)
               RemoveEventHandlers()
               ModelObject = Nothing
               If Not TreeView Is Nothing Then
                   TreeView.SelectedNodes.Clear()
               End If
               Try
                   Nodes.Clear()
               Catch e As Exception
               End Try
           End If
           mIsDisposed = True
       End Sub
#End Region

#Region "Keying properties (IQDCollectionEntry)"
	''' <summary>
	''' Fixed at construction; assigned values are ignored.
	''' </summary>
	Public Overridable Property Key() As String Implements IQDCollectionEntry.Key
		Get
			Return mKey
		End Get
		Set(ByVal Value As String)
		End Set
	End Property
#End Region

#Region "Debug support (IQDDebugSupport)"
	Public ReadOnly Property _Debug() As String Implements IQDDebugSupport._Debug
		Get
			Dim iModelObject As String

			If ModelObject Is Nothing Then
				iModelObject = "No Sourceobject set"
			ElseIf TypeOf ModelObject Is QDbModelBase Then
				iModelObject = CType(ModelObject, QDbModelBase)._Debug
			Else
				iModelObject = ModelObject.GetType.Name
			End If

			Dim iDisplayContext As String
			If DisplayContext Is Nothing Then
				iDisplayContext = "No context"
			Else
				iDisplayContext = DisplayContext._Debug
			End If

			' Yields text, key, context and model description, for example "DO: Sales[K1](ctx) /
			' model".
			iModelObject = String.Format("DO: {0}[{1}]({3}) / {2}", Text, Key, iModelObject, iDisplayContext)

			_Debug = iModelObject
		End Get
	End Property
	Public Sub DebugOutput() Implements IQDDebugSupport.DebugOutput
		QDgDebug.DebugOutput(Me)
	End Sub
       Public Sub DebugOutputToFile() Implements IQDDebugSupport.DebugOutputToFile
           QDgDebug.DebugOutput(Me, "")
       End Sub


	Public Sub DebugProtocol(ByVal cProtocol As IQDProtocolOutput) Implements IQDDebugSupport.DebugProtocol
		' Writes its own line, then each child one indent level deeper, recursively, so the
		' protocol mirrors the tree.
		cProtocol.IsHierarchy = True
		cProtocol.WriteLine(_Debug)

		If Not Nodes Is Nothing Then
			For Each lNode As QDbViewNode In Nodes
				cProtocol.Indent()
				lNode.DebugProtocol(cProtocol)
				cProtocol.Unindent()
			Next
		End If
	End Sub

	Public Sub DebugTree() Implements IQDDebugSupport.DebugTree
		Log.Debug.Fail(QDgGlobal.DisplayClassAndMethod & "- not implemented yet", "")
	End Sub
	Public Sub DebugTreeNode(ByVal iParent As QDbProtocolNode) Implements IQDDebugSupport.DebugTreeNode
		Log.Debug.Fail(QDgGlobal.DisplayClassAndMethod & "- not implemented yet", "")
	End Sub
#End Region

       ''' <summary>
       ''' En/Disable Expander if nodes collectionhas reached an end
       ''' </summary>
       Private Sub NodesChangedHandler(ByVal sender As Object, ByVal e As System.ComponentModel.CollectionChangeEventArgs) Handles mNodes.CollectionChanged
           ' When the children of an expander that has not been expanded yet drop to none, the
           ' wait placeholder is added back so the expand mark stays. This is skipped during
           ' disposal.
           If Not Me.mIsDisposing Then
               If Me.Expander Then
                   If Nodes.Count = 0 Then
                       Me.Add(QDgGlobal.TextPool("224", "Loading..."), QDgConstants.IconId.Wait, False, False, False, Me.DisplayContext, Me.ModelObject, True, "_Loading")
                   End If
               End If
           End If
       End Sub

End Class
