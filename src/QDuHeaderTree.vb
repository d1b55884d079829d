' Shows a Syncfusion TreeViewAdv (trvTree) under a header panel that holds the root node's icon
' and text, and exposes it through the IQDControl and IQDViewControl interfaces. Callers assign a
' QDbViewNode as Root. InitRoot and InitNodes then walk the tree and apply the one-shot expand,
' focus and rename flags that nodes set before a refresh. Tree events for selection, expansion,
' label editing and drag and drop are turned into the control's own Item* events, and the argument
' objects carry the listeners' decisions back into the tree. A shared UpdateFocus event lets at
' most one instance keep its header highlighted, and the header's sort label re-sorts the expanded
' branches.
#Region " Imports "
Imports System.ComponentModel
Imports System.Windows.Forms
Imports Syncfusion.Drawing
Imports Syncfusion.Windows.Forms.Tools
Imports com.sap.bi.et.common
#End Region
	
''' <summary>
''' Implements ISupportInitialize so bulk node changes can be bracketed by BeginInit/EndInit. That
''' pair suspends tree painting and layout, and the expand and collapse handlers ignore events while
''' it is open.
''' </summary>
Friend Class QDuHeaderTree
    Inherits System.Windows.Forms.UserControl
    Implements IQDControl
    Implements System.ComponentModel.ISupportInitialize
	Implements IQDViewControl

	'---------------------------------------------------------------------------------------------------------------
	'Declarations
	'---------------------------------------------------------------------------------------------------------------
#Region "Declarations"
#Region "Consts"
	'---------------------------------------------------------------------------------------------------------------
	'Consts
	'---------------------------------------------------------------------------------------------------------------
#End Region

#Region "Events"
	'---------------------------------------------------------------------------------------------------------------
	'Events
	'---------------------------------------------------------------------------------------------------------------
	Private Shared Event UpdateFocus()
	''' <summary>
	''' UpdateFocus is Shared, so raising it reaches every instance that subscribed in OnNew, not
	''' only this one. AfterSelectHandler uses it to clear the header highlight of all trees before
	''' lighting its own.
	''' </summary>
	Private Shared Sub OnUpdateFocus()
		RaiseEvent UpdateFocus()
	End Sub
	Public Event ItemDoubleClick(ByVal iSender As Object, ByVal iE As System.EventArgs) Implements IQDViewControl.ItemDoubleClick
	''' <summary>
	''' Each OnXxx method is Overridable, so a derived control can intercept an event before or
	''' instead of raising it. All of them pass Me as sender, so listeners see this control rather
	''' than the inner tree.
	''' </summary>
	Protected Overridable Sub OnItemDoubleClick(ByVal iE As System.EventArgs)
		RaiseEvent ItemDoubleClick(Me, iE)
	End Sub
	Public Event ItemSelectionChanged(ByVal iSender As Object, ByVal iE As System.EventArgs) Implements IQDViewControl.ItemSelectionChanged
	''' <summary>
	''' Raised with whatever EventArgs the caller supplied, both on real selection changes and when
	''' the tree or a header label gains focus.
	''' </summary>
	Protected Overridable Sub OnItemSelectionChanged(ByVal iE As System.EventArgs)
		RaiseEvent ItemSelectionChanged(Me, iE)
	End Sub
	Public Event ItemDrag(ByVal iSender As Object, ByVal iE As QDaDragDropEventArgs) Implements IQDViewControl.ItemDrag
	''' <summary>
	''' Handlers set AllowedDragDropEffects on the argument. ItemDragHanlder starts a drag only when
	''' the value left there is not None.
	''' </summary>
	Protected Overridable Sub OnItemDrag(ByVal iE As QDaDragDropEventArgs)
		RaiseEvent ItemDrag(Me, iE)
	End Sub
	Public Event ItemDragOver(ByVal iSender As Object, ByVal iE As QDaDragDropEventArgs) Implements IQDViewControl.ItemDragOver
	''' <summary>
	''' Handlers report the effect through DragDropEffect and may set AllowedDropPositions and
	''' AlternateTarget. DragOverHandler turns these into the highlight and the drag cursor.
	''' </summary>
	Protected Overridable Sub OnItemDragOver(ByVal iE As QDaDragDropEventArgs)
		RaiseEvent ItemDragOver(Me, iE)
	End Sub
	Public Event ItemDragDrop(ByVal iSender As Object, ByVal iE As QDaDragDropEventArgs) Implements IQDViewControl.ItemDragDrop
	Protected Overridable Sub OnItemDragDrop(ByVal iE As QDaDragDropEventArgs)
		RaiseEvent ItemDragDrop(Me, iE)
	End Sub
	Public Event ItemBeforeEdit(ByVal iSender As Object, ByVal iE As QDaItemEditEventArgs) Implements IQDViewControl.ItemBeforeEdit
	''' <summary>
	''' Handlers can cancel a label edit through Cancel. When the edit goes ahead, the editor text
	''' box is filled from the argument's View.Text.
	''' </summary>
	Protected Overridable Sub OnItemBeforeEdit(ByVal iE As QDaItemEditEventArgs)
		RaiseEvent ItemBeforeEdit(Me, iE)
	End Sub
	Public Event ItemTextChanged(ByVal iSender As Object, ByVal iE As QDaItemEditEventArgs) Implements IQDViewControl.ItemTextChanged
	''' <summary>
	''' Raised from NodeEditorValidateString; the Cancel and ContinueEditing values that handlers
	''' leave are copied back to the tree's editor.
	''' </summary>
	Protected Overridable Sub OnItemTextChanged(ByVal iE As QDaItemEditEventArgs)
		RaiseEvent ItemTextChanged(Me, iE)
	End Sub
	Public Event ItemTextValidate(ByVal iSender As Object, ByVal iE As QDaItemEditEventArgs) Implements IQDViewControl.ItemTextValidate
	''' <summary>
	''' Raised from NodeEditorValidating with the same Cancel and ContinueEditing round trip as
	''' ItemTextChanged.
	''' </summary>
	Protected Overridable Sub OnItemTextValidate(ByVal iE As QDaItemEditEventArgs)
		RaiseEvent ItemTextValidate(Me, iE)
	End Sub
	Public Event ItemAfterEdit(ByVal iSender As Object, ByVal iE As QDaItemEditEventArgs) Implements IQDViewControl.ItemAfterEdit
	''' <summary>
	''' Raised after the editor was validated; nothing is read back from the argument afterwards.
	''' </summary>
	Protected Overridable Sub OnItemAfterEdit(ByVal iE As QDaItemEditEventArgs)
		RaiseEvent ItemAfterEdit(Me, iE)
	End Sub
	Public Event AfterExpand(ByVal iSender As Object, ByVal iE As TreeViewAdvNodeEventArgs)
	''' <summary>
	''' Raised only for expansions of non-root nodes outside BeginInit/EndInit, and not again while
	''' one is still being handled (see AfterExpandHandler).
	''' </summary>
	Protected Overridable Sub OnAfterExpand(ByVal iE As TreeViewAdvNodeEventArgs)
		RaiseEvent AfterExpand(Me, iE)
	End Sub
	Public Event AfterCollapse(ByVal iSender As Object, ByVal iE As TreeViewAdvNodeEventArgs)
	Protected Overridable Sub OnAfterCollapse(ByVal iE As TreeViewAdvNodeEventArgs)
		RaiseEvent AfterCollapse(Me, iE)
	End Sub
	Public Event NodesUpdated(ByVal iSender As Object, ByVal iE As EventArgs)
	''' <summary>
	''' Raised at the end of every EndInit, so it follows InitNodes, Clear and any other
	''' BeginInit/EndInit pair.
	''' </summary>
	Protected Overridable Sub OnNodesUpdated(ByVal iE As EventArgs)
		RaiseEvent NodesUpdated(Me, iE)
	End Sub
#End Region

#Region "Variables"
	'---------------------------------------------------------------------------------------------------------------
	'Variables
	'---------------------------------------------------------------------------------------------------------------
	Private mHeaderVisible As Boolean
    Private mExpandedImageIndex As Integer = -1
    Private mCollapsedImageIndex As Integer = -1
    ''' <summary>
    ''' True between BeginInit and EndInit; the expand and collapse handlers ignore tree events
    ''' while it is set.
    ''' </summary>
    Private mInitializing As Boolean
	''' <summary>
	''' Changing this value refreshes every node through UpdateNodes; the initial Text value matches
	''' the property's DefaultValue.
	''' </summary>
	Private mTechnicalNamePresentation As QDeTechnicalNamePresentation = QDeTechnicalNamePresentation.Text
#End Region

#Region "Objects"
	'---------------------------------------------------------------------------------------------------------------
	'Objects
	'---------------------------------------------------------------------------------------------------------------
    Private WithEvents mDragHighlight As TreeViewAdvDragHighlightTracker
    ''' <summary>
    ''' Shared by all instances and built once, from the Font of whichever instance first meets a
    ''' bold node. Later font changes on any instance do not rebuild it.
    ''' </summary>
    Private Shared sBoldFont As System.Drawing.Font
	''' <summary>
	''' Kept so Cleanup can detach the context menu that InitContextMenu registered on the tree.
	''' </summary>
	Private mPopupMenuViewer As XPMenus.PopupMenusManager
#End Region

#Region "Cursors"
	'---------------------------------------------------------------------------------------------------------------
	'Cursors
	'---------------------------------------------------------------------------------------------------------------
	Private Shared msDeleteCursor As New System.windows.forms.Cursor(QDgGlobal.GetStreamFromResources("MouseDelete.cur"))
#End Region

#Region "Objects"
	'---------------------------------------------------------------------------------------------------------------
	'Objects
	'---------------------------------------------------------------------------------------------------------------
#Region "private"
    ''' <summary>
    ''' Owns the displayed node tree: the Root setter disposes the previous root together with its
    ''' children when a different root is assigned.
    ''' </summary>
    Private WithEvents mRootNode As QDbViewNode
    ''' <summary>
    ''' Node queued for renaming by InitNodes and consumed by EditTimerTick, which clears it after
    ''' starting the edit.
    ''' </summary>
    Private mEditNode As QDbViewNode
    ''' <summary>
    ''' True only during the BeginEdit call in EditTimerTick; it tells trvTree_BeforeEdit to undo a
    ''' cancellation that the tree itself set.
    ''' </summary>
    Private mEditNodeForce As Boolean
    ''' <summary>
    ''' One-shot timer that delays the queued rename; EditTimerTick stops it on its first tick.
    ''' </summary>
    Private WithEvents mEditTimer As New Timer
    ''' <summary>
    ''' A single argument object is reused for every edit event. Each handler calls an Init overload
    ''' first, so listeners must not keep it beyond the event.
    ''' </summary>
    Private mNodeEditEventArgs As New QDaItemEditEventArgs
	''' <summary>
	''' Sort state starts at Nil, with text sort and no node order. The first click on the sort
	''' label moves it to Ascending (see ChangeSortOrderState).
	''' </summary>
	Private mSortDirection As QDeSortDirection = QDeSortDirection.Nil
    Private mSortType As TreeNodeAdvSortType = TreeNodeAdvSortType.Text
    Private mSortAllowed As Boolean = False
    Private mNodeSortOrder As System.Windows.Forms.SortOrder = SortOrder.None
#End Region
#End Region

#End Region

	'---------------------------------------------------------------------------------------------------------------
	'Cycle
	'---------------------------------------------------------------------------------------------------------------
#Region "Cycle"
	'---------------------------------------------------------------------------------------------------------------
	'Function		:	Public Constructor ()
	'Description	:	
	'Arguments	:	
	'Returns		:	
	'---------------------------------------------------------------------------------------------------------------
	Public Sub New()
		MyBase.New()

		'This call is required by the Windows Form Designer.
		InitializeComponent()

		''Add any initialization after the InitializeComponent() call

		OnNew()
	End Sub

	'---------------------------------------------------------------------------------------------------------------
	'Function		:	Private Sub OnNew()
	'Description	:	
	'Arguments	:	
	'Returns		:	
	'---------------------------------------------------------------------------------------------------------------
	Private Sub OnNew()
		'Style
		InitTexts()
		' InitTexts and InitImageLists are Overridable, so a derived control's versions run here.
		' They run after InitializeComponent has built the labels and tree they touch.
		InitImageLists()
        trvTree.FullRowSelect = True
        ' Several nodes may be selected only among siblings on one level. SelectedViewNodes and
        ' ItemDragHanlder pass such a selection on as a group.
        trvTree.SelectionMode = TreeSelectionMode.MultiSelectSameLevel
        ' The indent also feeds the multiline connector drawing in AfterNodePaintHandler: 25 \ 2 +
        ' 4 gives 16 pixels there.
        trvTree.Indent = 25
        trvTree.KeepDottedSelection = False
        trvTree.ToolTipControl.RestrictWidth = 400
        'Drag& Drop
        mDragHighlight = New TreeViewAdvDragHighlightTracker(trvTree)
        ' Initial expand-on-hover delay. TreeDragDrop_QueryAllowedPositionsForNode overwrites it
        ' during a drag, with 1000 when the pointer is over a node and -1 otherwise.
        mDragHighlight.WaitTimeBeforeExpand = 700

		' Subscribes to the shared UpdateFocus event. Cleanup must remove this handler, because
		' the shared event otherwise keeps a reference to this instance.
		AddHandler UpdateFocus, AddressOf UpdateFocusHandler

        ' Set through the property rather than the field, so the panel and both labels follow the
        ' flag from the start.
        HeaderVisible = True
    End Sub

	'---------------------------------------------------------------------------------------------------------------
	'Function		:	Private Sub Cleanup()
	'Description	:	
	'Arguments	:	
	'Returns		:	
	'---------------------------------------------------------------------------------------------------------------
	Private Sub Cleanup()
		' Detaches from the shared focus event first, then drops the drag tracker and the menu
		' registration.
		RemoveHandler UpdateFocus, AddressOf UpdateFocusHandler
        mDragHighlight = Nothing

		If (mPopupMenuViewer IsNot Nothing) Then
			' Errors while removing the context menu are swallowed, so the manager reference is
			' still cleared afterwards.
			Try
                mPopupMenuViewer.SetXPContextMenu(trvTree, Nothing)
            Catch ex As Exception
			End Try
			mPopupMenuViewer = Nothing
		End If
    End Sub

#End Region

	''' <summary>
	''' Walks the whole subtree of iNode and applies the one-shot flags that nodes carry:
	''' ExpandOnNextRefresh, FocusOnNextRefresh and EditOnNextRefresh. Selection is applied inside
	''' BeginInit/EndInit, expansion after EndInit, and a pending rename is started later by
	''' mEditTimer. iNode must already sit in a QDiTree, because its TreeView is cast to that type
	''' and used for selection.
	''' </summary>
	Public Sub InitNodes(ByVal iNode As QDbViewNode)
		' Static lists persist across calls on this instance but are cleared at the start of each
		' call, so they carry nothing from one refresh to the next.
		Static lSelectedNodes As New ArrayList
		Static lExpandedNodes As New ArrayList
		Static lVisibleSelectedNodes As New ArrayList
		Dim lTreeView As QDiTree = CType(iNode.TreeView, QDiTree)
		Dim lNode As QDbViewNode
        Dim lSelectedNode As QDbViewNode
        Dim lRecalculateDimensions As Boolean = False
        Dim lEditNode As QDbViewNode = Nothing

		BeginInit()
		lSelectedNodes.Clear()
		lExpandedNodes.Clear()
		lVisibleSelectedNodes.Clear()
        InitNodes(iNode, lSelectedNodes, lExpandedNodes, lEditNode, lRecalculateDimensions)
        ' The tree gets focus and the first collected node becomes SelectedNode. With several
        ' collected nodes, only those the tree maps to a row index of 0 or more are assigned as
        ' the multi-selection. Example: three flagged nodes, one of which maps to -1, give a
        ' two-node selection.
        If lSelectedNodes.Count > 0 Then
			QDdEventDispatcher.EnableDispatchForceBegin()
			lTreeView.SelectedNodes.Clear()
			lTreeView.Focus()
			lTreeView.SelectedNode = CType(lSelectedNodes(0), TreeNodeAdv)
			If lSelectedNodes.Count > 1 Then
				For Each lSelectedNode In lSelectedNodes
					If lTreeView.NodeToRowIndex(lSelectedNode) >= 0 Then
						lVisibleSelectedNodes.Add(lSelectedNode)
					End If
				Next
				lTreeView.SelectedNodes = lVisibleSelectedNodes
            End If
			QDdEventDispatcher.EnableDispatchForceEnd()
		End If
        EndInit()

        ' Collected nodes are expanded only once EndInit has ended the tree's update state.
        If lExpandedNodes.Count > 0 Then
			QDdEventDispatcher.EnableDispatchForceBegin()
			For Each lNode In lExpandedNodes
				lNode.Expanded = True
			Next
			QDdEventDispatcher.EnableDispatchForceEnd()
		End If

        If (lEditNode IsNot Nothing) Then
            ' EditTimerTick reads this field later; a second InitNodes before the tick replaces
            ' the queued node.
            mEditNode = lEditNode
            ' Selected now, as the rename may be refused; after the expansion, because selecting a
            ' node below a collapsed one expands it before EndInit, when its expand loads nothing.
            QDdEventDispatcher.EnableDispatchForceBegin()
            lTreeView.SelectedNode = lEditNode
            QDdEventDispatcher.EnableDispatchForceEnd()
            ' The rename waits twice the system double-click time, for example 1000 ms when that
            ' setting is 500 ms. The timer then runs EditTimerTick once.
            mEditTimer.Interval = SystemInformation.DoubleClickTime * 2
            mEditTimer.Start()
        End If
    End Sub

	''' <summary>
	''' Starts the queued rename with mEditNodeForce set, so trvTree_BeforeEdit lifts a cancellation
	''' raised by the tree itself. The context-menu check and ItemBeforeEdit listeners can still
	''' refuse the edit. Both fields are reset afterwards, so later user edits are not forced.
	''' </summary>
	Private Sub EditTimerTick(ByVal sender As Object, ByVal e As System.EventArgs) Handles mEditTimer.Tick
        mEditTimer.Stop()
        mEditNodeForce = True
        Me.trvTree.BeginEdit(mEditNode)
        mEditNodeForce = False
        mEditNode = Nothing
    End Sub

    ''' <summary>
    ''' Depth-first pass that refreshes each node through UpdateNode and collects flagged nodes into
    ''' the caller's lists. An edit request wins over focus: it empties eSelectedNodes, and once
    ''' eEditNode is set, focus flags on nodes visited later are left set rather than consumed. When
    ''' several nodes request editing, the last one visited is kept.
    ''' </summary>
    Private Sub InitNodes(ByVal iNode As QDbViewNode, ByVal eSelectedNodes As ArrayList, ByVal eExpandedNodes As ArrayList, ByRef eEditNode As QDbViewNode, ByRef eRecalculateDimensions As Boolean)
        Dim lNode As QDbViewNode

        ' Bold nodes share one bold font, created on first use.
        If iNode.Bold Then
            If sBoldFont Is Nothing Then sBoldFont = New Font(Font, FontStyle.Bold)
            iNode.NodeStyle.Font = sBoldFont
        End If
		iNode.UpdateNode()

		' Each flag is reset as soon as it is consumed, so one request expands, selects or renames
		' a node only once.
		If iNode.ExpandOnNextRefresh Then
			eExpandedNodes.Add(iNode)
			iNode.ExpandOnNextRefresh = False
		End If
        If iNode.EditOnNextRefresh Then
            eSelectedNodes.Clear()
            eEditNode = iNode
            iNode.EditOnNextRefresh = False
            iNode.FocusOnNextRefresh = False
        End If
		If (iNode.FocusOnNextRefresh AndAlso eEditNode Is Nothing) Then
			eSelectedNodes.Add(iNode)
			iNode.FocusOnNextRefresh = False
		End If
		If iNode.RenderMultiline() Then
			eRecalculateDimensions = True
		End If
		For Each lNode In iNode.Nodes
			InitNodes(lNode, eSelectedNodes, eExpandedNodes, eEditNode, eRecalculateDimensions)
		Next
    End Sub

	''' <summary>
	''' Collapses the old root before dropping it, all inside one BeginInit/EndInit so NodesUpdated
	''' fires once. Setting Root to Nothing disposes the old root and its children through the Root
	''' setter.
	''' </summary>
	Public Sub Clear()
		BeginInit()
		If Me.Root IsNot Nothing Then
			Me.Root.CollapseAll()
		End If
		Root = Nothing
		EndInit()
	End Sub

	''' <summary>
	''' Repaints the tree on the thread that owns it; commands call it from their worker thread.
	''' Without a window handle there is nothing to paint.
	''' </summary>
	Public Sub InvokeRefresh()
		If Me.IsHandleCreated Then
			' Invoke blocks the calling thread until Refresh has run on the thread that owns the
			' control.
			Me.Invoke(New MethodInvoker(AddressOf Me.Refresh))
		End If
	End Sub

	''' <summary>
	''' Adds the node built by QDbViewNode.CreateLoadInfo at the top level of the tree. It is not
	''' made Root, so the header and the root state stay unchanged.
	''' </summary>
	Public Sub LoadInfo()
		Dim lInfoNode As QDbViewNode = QDbViewNode.CreateLoadInfo

        Me.Nodes.Add(lInfoNode)
    End Sub

#Region "Update"
	'---------------------------------------------------------------------------------------------------------------
	'Function		:	Private Sub InitRoot()
	'Description	:	
	'Arguments	:	
	'Returns		:	
	'---------------------------------------------------------------------------------------------------------------
	Private Sub InitRoot()
		' Copies the root's text and icon into the header and hides the icon label when IconId is
		' below 0. It then links the root back to this control and runs the flag pass over the
		' whole tree. The header takes Root.Text here, while UpdateNodes uses GetDisplayText.
		If Root IsNot Nothing Then
			LabelText.Text = Root.Text
			LabelImage.Text = ""
			LabelImage.ImageIndex = Root.IconId
			LabelImage.Visible = (Root.IconId > -1)
			If mTooltip IsNot Nothing Then
				mTooltip.SetToolTip(LabelText, LabelText.Text)
			End If
			Root.Tree = Me
            InitNodes(Root)
        End If
	End Sub

	'---------------------------------------------------------------------------------------------------------------
	'Function		:	Private Sub UpdateNodes()
	'Description	:	
	'Arguments	:	
	'Returns		:	
	'---------------------------------------------------------------------------------------------------------------
	Private Sub UpdateNodes()
		' Refreshes every node's display, for example after TechnicalNamePresentation changes,
		' with layout suspended. Unlike InitNodes, it neither consumes the refresh flags nor wraps
		' the tree in BeginUpdate.
		Me.SuspendLayout()
		If (Root IsNot Nothing) Then
			UpdateNodes(Root)
			LabelText.Text = Root.GetDisplayText
		End If
		Me.ResumeLayout()
	End Sub

	'---------------------------------------------------------------------------------------------------------------
	'Function		:	Private Sub UpdateNodes(ByVal iNode As QDViewNode)
	'Description	:	
	'Arguments	:	
	'Returns		:	
	'---------------------------------------------------------------------------------------------------------------
	Private Sub UpdateNodes(ByVal iNode As QDbViewNode)
		Dim lNode As QDbViewNode

		iNode.UpdateNode()
		For Each lNode In iNode.Nodes
			UpdateNodes(lNode)
		Next
    End Sub
#End Region

#Region "ContextMenu"
	'---------------------------------------------------------------------------------------------------------------
	'Function     : InitContextMenu
	'Description  : Sets the XPContextMenu for controls which do not propagate the context-
	'               menu of its parent automatically (e.g. TreeView, Grid).
	'               Also sets the popup menu manager for the sub-menu to be supported.
	'Arguments    : iPopupMenuManager - the control owning the menu
	'               iPopupMenu - the context menu of this window
	'Returns      :
	Public Overridable Sub InitContextMenu(ByVal iPopupMenuManager as XPMenus.PopupMenusManager, ByVal iPopupMenu as XPMenus.PopupMenu) Implements IQDControl.InitContextMenu
		' Only trvTree and LabelText are registered, not LabelImage. The manager is remembered so
		' Cleanup can unregister trvTree.
		iPopupMenuManager.SetXPContextMenu(trvTree, iPopupMenu)
		iPopupMenuManager.SetXPContextMenu(labeltext, iPopupMenu)
		mPopupMenuViewer = iPopupMenuManager
	end sub
#End Region

#Region "ImageLists"
	'---------------------------------------------------------------------------------------------------------------
	'Function		:	Protected Overridable Sub InitImageLists()
	'Description	:	
	'Arguments	:	
	'Returns		:	
	'---------------------------------------------------------------------------------------------------------------
	Protected Overridable Sub InitImageLists()
		' All three image users share the global list, so icon ids in nodes, in the header and on
		' the sort label all index the same images.
		Dim lImageList As ImageList = QDgGlobal.ImageList
		trvTree.StateImageList = lImageList
		LabelImage.ImageList = lImageList
		LabelSort.ImageList = lImageList
	End Sub
	Private Sub IQDControl_InitImageLists() Implements IQDControl.InitImageLists
		Me.InitImageLists()
    End Sub
#End Region

#Region "Texts"
	'---------------------------------------------------------------------------------------------------------------
	'Function		:	Public Overridable Sub InitTexts()
	'Description	:	
	'Arguments	:	
	'Returns		:	
	'---------------------------------------------------------------------------------------------------------------
	Public Overridable Sub InitTexts() Implements IQDControl.InitTexts

	End Sub
#End Region

#Region "Commands"
	'---------------------------------------------------------------------------------------------------------------
	'Function		:	Public Sub InitCommands()
	'Description	:	
	'Arguments	:	
	'Returns		:	
	'---------------------------------------------------------------------------------------------------------------
	Public Sub InitCommands() Implements IQDControl.InitCommands
    End Sub
#End Region

	Public Overrides Property ContextMenu() As System.Windows.Forms.ContextMenu
		Get
			Return MyBase.ContextMenu
		End Get
		Set(ByVal Value As System.Windows.Forms.ContextMenu)
			' Setting the classic ContextMenu also pushes it to the tree and both header labels,
			' so right-clicks on any of them show the same menu.
			MyBase.ContextMenu = Value
			trvTree.ContextMenu = Value
			labelImage.contextMenu = Value
			labeltext.contextMenu = Value
		End Set
	End Property

	Public Overrides ReadOnly Property Focused As Boolean
		Get
			' True if either this UserControl or the inner tree reports focus. The
			' IQDViewControl.Focused implementation further down checks only the UserControl.
			Return MyBase.focused OrElse trvTree.Focused
		End Get
    End Property

#Region "Properties"

    <Category("Behaviour")> _
    <Description("Displays a selected node automatically in tree")> _
    <DefaultValue(True)> _
    Public Property EnsureVisibleSelectedNode() As Boolean
        Get
            Return trvTree.EnsureVisibleSelectedNode
        End Get
        Set(ByVal Value As Boolean)
            trvTree.EnsureVisibleSelectedNode = Value
        End Set
    End Property

    <Category("Behaviour")> _
    <Description("Displays given BackgroundText as tree background")> _
    <DefaultValue(GetType(Boolean), "False")> _
    Public Property DisplayBackgroundText() As Boolean
        Get
            Return trvTree.DisplayBackgroundText
        End Get
        Set(ByVal Value As Boolean)
            trvTree.DisplayBackgroundText = Value
        End Set
    End Property

    <Category("Appeareance")> _
    <Description("Sets or gets BackgroundText to display")> _
    Public Property BackgroundText() As String
        Get
            Return trvTree.BackgroundText
        End Get
        Set(ByVal Value As String)
            trvTree.BackgroundText = Value
        End Set
    End Property

    <Category("Behaviour")> _
    <Description("For all trees having this property set, the selection is shown in the last one tree which had the focus")> _
    <DefaultValue(GetType(Boolean), "False")> _
    Public Property ShowSelectionInView() As Boolean
        Get
            Return trvTree.ShowSelectionInView
        End Get
        Set(ByVal Value As Boolean)
            trvTree.ShowSelectionInView = Value
        End Set
    End Property

	''' <summary>
	''' Hidden from designer serialization because the value lives in trvTree, where OnNew sets it
	''' to MultiSelectSameLevel.
	''' </summary>
	<DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
	Public Shadows Property SelectionMode As TreeSelectionMode
		Get
			Return trvTree.SelectionMode
		End Get
		Set(Value As TreeSelectionMode)
			trvTree.SelectionMode = Value
		End Set
	End Property

    <Category("Appearance")> _
    <Description("Indicates if the TreeViewAdv will hide it's selected nodes when not focused.")> _
	<DefaultValue(True)> _
    Public Overloads Property HideSelection() As Boolean
        Get
            Return trvTree.HideSelection
        End Get
        Set(ByVal value As Boolean)
            trvTree.HideSelection = value
        End Set
    End Property

	Public Overrides Property Cursor() As System.Windows.Forms.Cursor Implements IQDControl.Cursor
		Get
			Return MyBase.Cursor
		End Get
		Set(ByVal Value As System.Windows.Forms.Cursor)
			' Also passed to the tree's tooltip and help-text windows, so the cursor does not
			' change while hovering over them.
			MyBase.Cursor = Value
			trvTree.Cursor = Value
			trvTree.ToolTipControl.Cursor = Value
			trvTree.HelpTextControl.Cursor = Value
			labelImage.cursor = Value
			labeltext.cursor = Value
		End Set
	End Property

	<Browsable(False)> _
	<DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
	Public Overridable Property Root As QDbViewNode
		Get
			Return mRootNode
		End Get
		Set(ByVal Value As QDbViewNode)
			' Compared by reference. A new instance disposes the old root, then is installed as
			' the tree root, expanded and initialised. Assigning Nothing disposes the old root and
			' clears the field without calling InitRoot, so the header labels keep their last
			' values.
			If Not (Value Is mRootNode) Then
				If (mRootNode IsNot Nothing) Then
					' Replacing the root disposes the old root and all its children.
					mRootNode.DisposeWithChildren
				End If
				mRootNode = Value
                If (mRootNode IsNot Nothing) Then
                    trvTree.Root = Value
                    Value.Expanded = True
                    appl.Log.Trace.Assert(Value.Parent Is Nothing, QDgGlobal.DisplayClassAndMethod() & "- Root node is not allowed to have a parent set!")
                    ' Runs after trvTree.Root is set, because InitNodes casts the root's TreeView
                    ' to QDiTree.
                    InitRoot()
                End If
            ElseIf Value IsNot Nothing Then
                ' The same root displayed anew (Refresh) has its nodes brought up to date as a new
                ' root has: a node's text set while it was out of the tree lacks the technical name.
                InitRoot()
            End If
		End Set
	End Property

	<DefaultValue("")> _
	Public Property HeaderText As String
		Get
			' With a root, the text lives on the root node; without one, only the label holds it.
			' A value set before any root exists is replaced by Root.Text once a root is assigned.
			If Root Is Nothing Then
				Return LabelText.Text
			Else
                Return root.text
            End If
		End Get
		Set(ByVal value As String)
			If Root Is Nothing Then
				LabelText.Text = value
			Else
				Root.text = value
            End If
		End Set
    End Property

	<DefaultValue(-1)>
	Public Property HeaderIconId As Integer
        Get
            Return LabelImage.ImageIndex
        End Get
        Set(ByVal value As Integer)
            ' Any label text is cleared so only the image shows; an index of -1 or any other
            ' negative value hides the label.
            LabelImage.Text = ""
			LabelImage.ImageIndex = value
			LabelImage.Visible = (value >= 0)
        End Set
    End Property

	<DefaultValue(True)> _
	Public Property HeaderVisible As Boolean
		Get
			Return mHeaderVisible
		End Get
		Set(ByVal Value As Boolean)
			' The image label shows only when the header is visible and an icon index of 0 or more
			' is set.
			mHeaderVisible = Value
			PanelHeader.Visible = Value
			LabelText.Visible = Value
			LabelImage.Visible = (Value AndAlso LabelImage.ImageIndex >= 0)
		End Set
	End Property

	<DefaultValue(GetType(Boolean), "True")> _
	Public Property ShowLines As Boolean
        Get
            Return trvTree.ShowLines
        End Get
        Set(ByVal Value As Boolean)
            trvTree.ShowLines = Value
        End Set
    End Property

	<DefaultValue(GetType(Boolean), "True")> _
    Public Property ShowRootLines As Boolean
        Get
            Return trvTree.ShowRootLines
        End Get
        Set(ByVal Value As Boolean)
            trvTree.ShowRootLines = Value
        End Set
    End Property

	<DefaultValue(GetType(Boolean), "True")> _
	Public Property ShowPlusMinus As Boolean
		Get
			Return trvTree.ShowPlusMinus
		End Get
		Set(ByVal value As Boolean)
			trvTree.ShowPlusMinus = value
		End Set
	End Property

	Public ReadOnly Property Nodes() As TreeNodeAdvCollection
		Get
			Return trvTree.Nodes
		End Get
	End Property

	<Description("Indicates the selected node of the TreeViewAdv.")> _
	<Category("Behavior")> _
	<Browsable(False)> _
	<DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
	Public Property SelectedNode As QDbViewNode
		Get
			Return CType(trvTree.SelectedNode, QDbViewNode)
		End Get
		Set(ByVal value As QDbViewNode)
			trvTree.SelectedNode = value
		End Set
	End Property

	<DefaultValue(GetType(QDeTechnicalNamePresentation), "Text")> _
	Public Overridable Property TechnicalNamePresentation As QDeTechnicalNamePresentation Implements IQDControl.TechnicalNamePresentation
		Get
			Return mTechnicalNamePresentation
		End Get
		Set(ByVal value As QDeTechnicalNamePresentation)
			' Only an actual change triggers UpdateNodes, which re-renders the text of every node.
			If (mTechnicalNamePresentation <> value) Then
				mTechnicalNamePresentation = value
				UpdateNodes()
			End If
		End Set
    End Property

    Public Property BackgroundColor() As Syncfusion.Drawing.BrushInfo
        Get
            Return trvTree.BackgroundColor
        End Get
        Set(ByVal value As Syncfusion.Drawing.BrushInfo)
            ' Assigned only when a different BrushInfo instance is given; passing the current
            ' instance again does nothing.
            If Not (trvTree.BackgroundColor Is value) Then
                trvTree.BackgroundColor = value
            End If
        End Set
    End Property

#End Region

#Region "System.ComponentModel.ISupportInitialize"
	'---------------------------------------------------------------------------------------------------------------
	'Function		:	Public Sub BeginInit() implements system.componentmodel.isupportinitialize.begininit
	'Description	:	
	'Arguments	:	
	'Returns		:	
	'---------------------------------------------------------------------------------------------------------------
	Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
		' EndInit undoes these steps in reverse order: layout resumes before the tree update ends.
		' mInitializing is cleared before NodesUpdated fires, so listeners see the control out of
		' initialisation.
		mInitializing = True
		trvTree.BeginUpdate()
		SuspendLayout()
    End Sub

	'---------------------------------------------------------------------------------------------------------------
	'Function		:	Public Sub EndInit() implements system.componentmodel.isupportinitialize.EndInit
	'Description	:	
	'Arguments	:	
	'Returns		:	
	'---------------------------------------------------------------------------------------------------------------
	Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        Me.ResumeLayout()
        trvTree.EndUpdate()
        ' Invalidate forces a repaint of everything that changed while updates were suspended.
        trvTree.Invalidate()
        mInitializing = False
        OnNodesUpdated(EventArgs.Empty)
    End Sub
#End Region

#Region "trvTree Event Handler"
	Private Sub BeforeExpandCollapseHandler(ByVal sender As Object, ByVal e As TreeViewAdvCancelableNodeEventArgs) Handles trvTree.BeforeCollapse, trvTree.BeforeExpand
		' Commits an open label edit before a node expands or collapses, so the editor is closed
		' before the rows move.
		If (trvTree.IsEditing) Then
			trvTree.EndEdit()
		End If
    End Sub

	Private Sub NodeDoubleClickHandler(ByVal sender As Object, ByVal e As System.EventArgs) Handles trvTree.DoubleClick
		If (Not trvTree.SelectedNode Is Nothing) Then
			' Double-clicks with no selected node raise nothing. The argument is a
			' TreeViewAdvNodeEventArgs carrying the selected node, passed as plain EventArgs.
			OnItemDoubleClick(New TreeViewAdvNodeEventArgs(trvTree.SelectedNode))
        End If
	End Sub

	''' <summary>
	''' Gaining focus is handled like a selection change, so listeners learn which control is active
	''' and the header lights up.
	''' </summary>
	Private Sub GotFocusHandler(ByVal sender As Object, ByVal e As System.EventArgs) Handles trvTree.GotFocus, LabelImage.Enter, LabelText.Enter
		AfterSelectHandler(sender, e)
	End Sub

	''' <summary>
	''' Order matters: OnUpdateFocus first clears the header highlight in every subscribed instance,
	''' this one included. Only then does this instance set its own, so at most one header stays
	''' highlighted.
	''' </summary>
	Private Sub AfterSelectHandler(ByVal sender As Object, ByVal e As System.EventArgs) Handles trvTree.AfterSelect
		OnItemSelectionChanged(e)
		OnUpdateFocus()
        DisplayFocus = True
    End Sub

	Private Sub AfterExpandHandler(ByVal sender As Object, ByVal e As TreeViewAdvNodeEventArgs) Handles trvTree.AfterExpand
		' Static guard: any AfterExpand event raised while the selection and refresh below run is
		' ignored. Events during BeginInit/EndInit and for the tree root are skipped too, so the
		' root expansion in the Root setter raises nothing.
		Static mProcessingExpand As Boolean
		If (Not mInitializing And Not mProcessingExpand And e.Node IsNot trvTree.Root) Then
			mProcessingExpand = True
            ' The expanded node becomes the selection, which raises AfterSelect, and with it
            ' ItemSelectionChanged, when the selection actually changes.
            trvTree.SelectedNode = e.Node
            trvTree.Refresh()
            OnAfterExpand(e)
            mProcessingExpand = False
        End If
    End Sub

	Private Sub AfterCollapseHandler(ByVal sender As Object, ByVal e As TreeViewAdvNodeEventArgs) Handles trvTree.AfterCollapse
		' Same pattern as AfterExpandHandler, with its own static guard and the same skips for
		' initialisation and the root.
		Static mProcessingCollapse As Boolean
		If (Not mInitializing And Not mProcessingCollapse And e.Node IsNot trvTree.Root) Then
			mProcessingCollapse = True
            trvTree.SelectedNode = e.Node
            trvTree.Refresh()
            OnAfterCollapse(e)
            mProcessingCollapse = False
        End If
	End Sub

	Private Sub ScrollHandler(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles trvTree.HorizontalScroll, trvTree.VerticalScroll
	End Sub

	''' <summary>
	''' Paints the header in LightSteelBlue while this tree is the active one, and in the system
	''' control colour otherwise.
	''' </summary>
	Private WriteOnly Property DisplayFocus As Boolean
		Set(ByVal Value As Boolean)
			Dim lColor As Color

			If (Value) Then
				lColor = Color.LightSteelBlue
			Else
				lColor = SystemColors.Control
			End If
			LabelImage.BackColor = lColor
			LabelText.BackColor = lColor
			PanelHeader.BackColor = lColor
		End Set
	End Property

	Private Sub LostFocusHandler(ByVal sender As Object, ByVal e As System.EventArgs) Handles trvTree.LostFocus
		DisplayFocus = False
    End Sub

	Private Sub HeaderGotFocusHandler(ByVal sender As Object, ByVal e As System.EventArgs) Handles LabelImage.GotFocus, LabelText.GotFocus, PanelHeader.GotFocus
		' Focusing any header part selects the root node, which runs AfterSelectHandler through
		' the tree when the root was not already selected.
		If (Root IsNot Nothing) Then
			SelectedNode = Root
		End If
	End Sub

	''' <summary>
	''' Called on every subscribed instance whenever any instance raises UpdateFocus.
	''' </summary>
	Private Sub UpdateFocusHandler()
        DisplayFocus = False
    End Sub

    '---------------------------------------------------------------------------------------------------------------
    'Drag&Drop
    '---------------------------------------------------------------------------------------------------------------
	Private Sub ItemDragHanlder(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemDragEventArgs) Handles trvTree.ItemDrag
		' e.Item holds the dragged TreeNodeAdv array, and its first element decides the selection.
		' If that node is not selected yet, it becomes the selected node, so
		' SelectedViewNodes(True) reflects what is being dragged.
		Dim lSelectedNodes() As TreeNodeAdv = CType(e.Item, TreeNodeAdv())
		Dim lNode As QDbViewNode = CType(lSelectedNodes(0), QDbViewNode)
		Dim lEventArgs As QDaDragDropEventArgs

		If (Not SelectedViews.Contains(lSelectedNodes(0))) Then
			trvTree.SelectedNode = lSelectedNodes(0)
		End If
		lEventArgs = New QDaDragDropEventArgs(SelectedViewNodes(true), e.Button)
		OnItemDrag(lEventArgs)
		If Not lEventArgs.AllowedDragDropEffects = DragDropEffects.None Then
			' The node array itself is the drag data. DragOverHandler and DragDropHandler read it
			' back by the TreeNodeAdv() type, so data of any other kind gets no drop effect over
			' this tree.
			trvTree.DoDragDrop(lSelectedNodes, lEventArgs.AllowedDragDropEffects)
		End If
	End Sub

	Private Sub QueryContinueDragHandler(ByVal sender As Object, ByVal e As System.Windows.Forms.QueryContinueDragEventArgs) Handles trvTree.QueryContinueDrag
		' Escape cancels the drag; other keys and button releases keep the default handling.
		If (e.EscapePressed) Then
			e.Action = DragAction.Cancel
		End If
	End Sub

    ''' <summary>
    ''' Returns the root's last child, or the root itself when it has no children or is Nothing. It
    ''' serves as the fallback target for a drag started with nothing selected.
    ''' </summary>
    Private Function GetDropNode() As QDbViewNode
        If Root IsNot Nothing AndAlso Root.LastNode IsNot Nothing Then
            Return CType(trvTree.Root.LastNode, QDbViewNode)
        Else
            Return Root
        End If
    End Function

    ''' <summary>
    ''' Works out, on each drag move, the target node, the highlight and the effect. Points with a
    ''' negative Y in tree coordinates, and data of another kind, get no effect, and over empty
    ''' space the root is the target. SameObject is highlighted as OnItem but shown with no effect.
    ''' Delete clears the highlight and reports Scroll, which GiveFeedbackHandler turns into the
    ''' delete cursor.
    ''' </summary>
    Private Sub DragOverHandler(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles trvTree.DragOver
        Dim lTreeView As QDiTree = trvTree
        Dim lDdEventArgs As QDaDragDropEventArgs = Nothing
        Dim lNode As QDbViewNode = Nothing
        Dim lHighlight As QDbViewNode = Nothing
        Dim lDropPosition As Point = lTreeView.PointToClient(New System.Drawing.Point(e.X, e.Y))
        Dim lMouseEffect As DragDropEffects = DragDropEffects.None
        Dim lAllowedPositions As QDeRelativePositions

        If (lDropPosition.Y >= 0) Then
			If (e.Data.GetDataPresent(GetType(TreeNodeAdv()))) Then
				lNode = CType(CType(e.Data.GetData(GetType(TreeNodeAdv())), TreeNodeAdv())(0), QDbViewNode)
				lHighlight = CType(lTreeView.GetNodeAtPoint(lDropPosition), QDbViewNode)
                If lHighlight Is Nothing Then lHighlight = Root
                If lHighlight IsNot Nothing Then
                    lDdEventArgs = New QDaDragDropEventArgs(lHighlight)
                    lDdEventArgs.KeyState = e.KeyState
                    OnItemDragOver(lDdEventArgs)
                    lMouseEffect = lDdEventArgs.DragDropEffect
                End If
            End If
        End If

        ' OrElse matters: when the effect is None, lDdEventArgs may be Nothing, and its
        ' AllowedDropPositions is then not read.
        If lMouseEffect = DragDropEffects.None OrElse lDdEventArgs.AllowedDropPositions = QDeRelativePositions.Delete Then
            mDragHighlight.ClearHighlightNode()
        Else
            If lDdEventArgs.AllowedDropPositions = QDeRelativePositions.SameObject Then
                lAllowedPositions = QDeRelativePositions.OnItem
            Else
                lAllowedPositions = lDdEventArgs.AllowedDropPositions
            End If
            ' An alternate target moves the highlight to another node and puts the drop point on
            ' that node's row. Example: a node at Y = 40 with Height 20 gives Y = 50 (40 + 20 \ 2)
            ' when OnItem is allowed, or Y = 59 (40 + 19) when only Below is; otherwise the point
            ' from NodeToPoint is kept.
            If lDdEventArgs.AlternateTarget IsNot Nothing Then
				lHighlight = CType(lDdEventArgs.AlternateTarget, QDbViewNode)
				lDropPosition = lTreeView.NodeToPoint(lHighlight)
				If (lAllowedPositions And QDeRelativePositions.OnItem) = QDeRelativePositions.OnItem Then
					lDropPosition.Y = lDropPosition.Y + lHighlight.Height \ 2
				ElseIf (lAllowedPositions And QDeRelativePositions.Below) = QDeRelativePositions.Below Then
					lDropPosition.Y = CInt(lDropPosition.Y + (lHighlight.Height - 1))
				End If
			End If
			' The allowed positions are stored on the node, so
			' TreeDragDrop_QueryAllowedPositionsForNode can read them when the tracker asks about
			' it.
			lHighlight.AllowedDropPositions = lAllowedPositions
			mDragHighlight.SetHighlightNode(lHighlight, lDropPosition)
		End If
		' The final effect overrides the listener's: SameObject never allows a drop, and Delete
		' reports Scroll as the marker for deletion.
		If lDdEventArgs IsNot Nothing Then
			If (lDdEventArgs.AllowedDropPositions = QDeRelativePositions.SameObject) Then
				lMouseEffect = DragDropEffects.None
			ElseIf (lDdEventArgs.AllowedDropPositions = QDeRelativePositions.Delete) Then
				lMouseEffect = DragDropEffects.Scroll
			End If
		End If
		e.Effect = lMouseEffect
	End Sub
	Private Sub DragLeaveHandler(ByVal sender As Object, ByVal e As System.EventArgs) Handles trvTree.DragLeave
		mDragHighlight.ClearHighlightNode()
	End Sub
	Private Sub GiveFeedbackHandler(ByVal sender As Object, ByVal e As System.Windows.Forms.GiveFeedbackEventArgs) Handles trvTree.GiveFeedback
		' Scroll is used only as the delete marker set by DragOverHandler, so it swaps in the
		' delete cursor; every other effect keeps the system cursors.
		If (e.Effect = DragDropEffects.Scroll) Then
			e.UseDefaultCursors = False
			System.Windows.Forms.Cursor.Current = msDeleteCursor
		Else
			e.UseDefaultCursors = True
		End If
	End Sub
	''' <summary>
	''' Takes the target and position from the highlight tracker rather than the mouse point, so the
	''' drop lands where the last DragOver highlighted, and clears the highlight first. A drop on a
	''' collapsed node expands it before ItemDragDrop is raised. Without a highlight, a drop is
	''' reported only when the effect was the Scroll delete marker, and then as a Delete with no
	''' target.
	''' </summary>
	Private Sub DragDropHandler(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles trvTree.DragDrop
		Dim lTreeView As QDiTree = trvTree
		Dim lNode As QDbViewNode = CType(CType(e.Data.GetData(GetType(TreeNodeAdv())), TreeNodeAdv())(0), QDbViewNode)
		Dim lHighlight As QDbViewNode = CType(mDragHighlight.HighlightNode, QDbViewNode)
		Dim lPosition As TreeViewDropPositions = mDragHighlight.DropPosition
		Dim lDdEventArgs As QDaDragDropEventArgs

		mDragHighlight.ClearHighlightNode()
		If Not lHighlight Is Nothing Then
			If lPosition = TreeViewDropPositions.OnNode AndAlso Not lHighlight.Expanded Then
				lHighlight.Expanded = True
			End If
			lDdEventArgs = New QDaDragDropEventArgs(lHighlight, lPosition)
			OnItemDragDrop(lDdEventArgs)
		Else
			If e.Effect = DragDropEffects.Scroll Then
				lDdEventArgs = New QDaDragDropEventArgs(Nothing, QDeRelativePositions.Delete)
				OnItemDragDrop(lDdEventArgs)
			End If
		End If
	End Sub

	''' <summary>
	''' Called by the tracker for the node under the mouse. It returns the positions that
	''' DragOverHandler stored on the node and sizes the sensitive edges to match. Expand-on-hover
	''' waits 1000 ms when the pointer is on the node itself and is set to -1 otherwise.
	''' </summary>
	Private Sub TreeDragDrop_QueryAllowedPositionsForNode(ByVal sender As Object, ByVal e As QueryAllowedPositionsEventArgs) Handles mDragHighlight.QueryAllowedPositionsForNode
		Dim lNode As QDbViewNode = CType(e.HighlightNode, QDbViewNode)
        Dim lAllowedPositions As QDeRelativePositions = lNode.AllowedDropPositions

		e.AllowedPositions = lAllowedPositions
		e.ShowSelectionHighlight = (e.NewDropPosition = TreeViewDropPositions.OnNode)

		If e.ShowSelectionHighlight Then
			mDragHighlight.WaitTimeBeforeExpand = 1000
		Else
			mDragHighlight.WaitTimeBeforeExpand = -1
		End If

		' Edge sensitivity decides how much of the row counts as above or below. Example: a row 18
		' pixels high gives 6 for the thirds and 9 for each half. Above and Below make the whole
		' row one edge, and OnItem makes neither edge sensitive. Any other combination keeps the
		' previous sensitivities.
		Dim itemHeight As Integer = e.HighlightNode.Bounds.Height
		Dim oneThirdHeight As Integer = itemHeight \ 3

		Select Case (lAllowedPositions)
			Case QDeRelativePositions.OnItem
				mDragHighlight.EdgeSensitivityOnTop = 0
				mDragHighlight.EdgeSensitivityAtBottom = 0
			Case QDeRelativePositions.Above
				mDragHighlight.EdgeSensitivityOnTop = itemHeight
				mDragHighlight.EdgeSensitivityAtBottom = 0
			Case QDeRelativePositions.TopThird
				mDragHighlight.EdgeSensitivityOnTop = oneThirdHeight
				mDragHighlight.EdgeSensitivityAtBottom = 0
			Case QDeRelativePositions.Below
				mDragHighlight.EdgeSensitivityOnTop = 0
				mDragHighlight.EdgeSensitivityAtBottom = itemHeight
			Case QDeRelativePositions.BottomThird
				mDragHighlight.EdgeSensitivityOnTop = 0
				mDragHighlight.EdgeSensitivityAtBottom = oneThirdHeight
			Case QDeRelativePositions.UpperLowerHalf
				mDragHighlight.EdgeSensitivityOnTop = itemHeight \ 2
				mDragHighlight.EdgeSensitivityAtBottom = itemHeight \ 2
			Case QDeRelativePositions.UpperLowerThird
				mDragHighlight.EdgeSensitivityOnTop = oneThirdHeight
				mDragHighlight.EdgeSensitivityAtBottom = oneThirdHeight
		End Select
	End Sub

	''' <summary>
	''' Adds two things after the tree's own painting. For multiline nodes it reworks the connector
	''' line on the left. For nodes whose message type is above zero, it draws the message line over
	''' the text and marks the paint handled; a node without a message counts as Success.
	''' </summary>
	Private Sub AfterNodePaintHandler(ByVal sender As Object, ByVal e As Syncfusion.Windows.Forms.Tools.TreeNodeAdvPaintEventArgs) Handles trvTree.AfterNodePaint
		Dim lNode As QDbViewNode = CType(e.Node, QDbViewNode)
		Dim lTreeView As TreeViewAdv = lNode.TreeView
        Dim lMessageType As QDeMessageType

        If (lNode.RenderMultiline) Then
            ' Example with the Indent of 25 set in OnNew: lIndentSpace = 25 \ 2 + 4 = 16. With
            ' ItemHeight 20 and the node at Y = 100, lCenterY is 110, the centre of the node's
            ' first row.
            Dim lIndentSpace As Integer = lTreeView.Indent \ 2 + 4
            Dim lCenterY As Integer = lNode.Bounds.Y + lTreeView.ItemHeight \ 2
            Dim lLineColor As Color
            Dim lBackBrush As BrushInfo
            Dim lLineRect As Rectangle

            If e.Selected Then
                If lTreeView.Focused Then
                    lBackBrush = lTreeView.SelectedNodeBackground
                Else
                    lBackBrush = lTreeView.InactiveSelectedNodeBackground
                End If
            Else
                lBackBrush = lTreeView.BackgroundColor
            End If

            '-- Clear the additional indent space
            lLineRect = New Rectangle(lNode.StateImageX - lIndentSpace - 1, lNode.Bounds.Y + lNode.Bounds.Height \ 2, lIndentSpace, 1)
            BrushPaint.FillRectangle(e.Graphics, lLineRect, lBackBrush)
            ' For the last sibling, the vertical strip between the first row's centre and the
            ' node's middle is erased too. Example: Y = 100, Height 40 and ItemHeight 20 give a
            ' strip from y = 112 with height 120 - 110 - 2 = 8.
            If lNode.NextNode Is Nothing Then
                lLineRect = New Rectangle(lNode.StateImageX - lIndentSpace - 1, lCenterY + 2, 1, lNode.Bounds.Y + lNode.Bounds.Height \ 2 - lCenterY - 2)
                BrushPaint.FillRectangle(e.Graphics, lLineRect, lBackBrush)
            End If

            ' Redraws the horizontal connector at the first row's centre, in a 50 percent pattern
            ' of the tree's line colour over the current background.
            lLineRect = New Rectangle(lNode.StateImageX - lIndentSpace, lCenterY, lIndentSpace - 1, 1)
            BrushPaint.FillRectangle(e.Graphics, lLineRect, PatternStyle.Percent50, lTreeView.LineColor, lBackBrush.BackColor)
        End If

		If lNode.Message Is Nothing Then
			lMessageType = QDeMessageType.Success
		Else
			lMessageType = lNode.Message.MessageType
		End If
		If lMessageType > 0 Then
			QDgGraphics.DrawMessageLine(e.Graphics, lMessageType, e.Node.TextBounds, e.Node.Text, e.Node.Font, QDeVerticalAlignment.Top)
            e.Handled = True
        End If
    End Sub

	''' <summary>
	''' Takes over drawing for multiline nodes and for nodes marked IsInClipboard. Multiline text is
	''' drawn in the tree's font into a rectangle spanning the node's full height, so every line
	''' shows. HandledText stops the tree from drawing the text again.
	''' </summary>
	Private Sub BeforeNodePaintHandler(ByVal sender As Object, ByVal e As Syncfusion.Windows.Forms.Tools.TreeNodeAdvPaintEventArgs) Handles trvTree.BeforeNodePaint
		Dim lNode As QDbViewNode = CType(e.Node, QDbViewNode)
		Dim lTreeView As TreeViewAdv = lNode.TreeView
        Dim lTextRect As RectangleF
		Dim lFont As Font
		Dim lOverLapBrush As SolidBrush
		Dim lColor As System.Drawing.Color

		If (lNode.RenderMultiline) Then
            lTextRect = New RectangleF
            lFont = Nothing
			lOverLapBrush = Nothing
			lColor = lNode.TextColor

            ' For a selected node, the text colour is passed to DrawingUtils together with the
            ' focused or inactive selection background, at factor 0.75. An unselected node keeps
            ' TextColor.
            If e.Selected Then
				If lTreeView.Focused Then
					DrawingUtils.AdjustForeColorBrightnessForBackColor(lColor, lNode.TreeView.SelectedNodeBackground.BackColor, 0.75F)
				Else
					DrawingUtils.AdjustForeColorBrightnessForBackColor(lColor, lNode.TreeView.InactiveSelectedNodeBackground.backcolor, 0.75F)
                End If
            Else
				lColor = lNode.TextColor
            End If

			' The brush is created for each paint and disposed right after DrawString.
			lOverLapBrush = New Drawing.SolidBrush(lColor)

            lTextRect = New RectangleF(lNode.TextBounds.X, e.Bounds.Y, e.Bounds.Width - lNode.TextBounds.X, e.Bounds.Height)
            lFont = lTreeView.Font

            e.Graphics.DrawString(e.Node.Text, lFont, lOverLapBrush, lTextRect)
            e.HandledText = True

			lOverLapBrush.Dispose()
		End If

		' The state image is drawn here, at the row's top and at its own size. Clipboard nodes get
		' it semi-transparent, multiline nodes unmodified, and HandledStateImageList stops the
		' tree from drawing it a second time.
		If lNode.IsInClipboard OrElse lNode.RenderMultiline Then
            If Not lTreeView.StateImageList Is Nothing Then
                If lNode.IconId >= 0 AndAlso lNode.IconId < lTreeView.StateImageList.Images.Count Then

                    Dim lImage As System.Drawing.Image
                    ' IconId is checked against the state image list, so nodes without an icon
                    ' are skipped.
                    lImage = lTreeView.StateImageList.Images(lNode.IconId)

                    If Not lImage Is Nothing Then
                        Dim lImageType As QDeImageModifier
                        Dim lDestinationRectangle As Rectangle

                        If (lNode.IsInClipboard) Then
                            lImageType = QDeImageModifier.SemitransparentLight
                        Else
                            lImageType = QDeImageModifier.Unmodified
                        End If
                        lDestinationRectangle.X = e.Node.StateImageX
                        lDestinationRectangle.Y = e.Bounds.Y
                        lDestinationRectangle.Width = lImage.Width
                        lDestinationRectangle.Height = lImage.Height

                        QDgGraphics.DrawImageModified(e.Graphics, lImageType, lImage, lDestinationRectangle)
                        e.HandledStateImageList = True
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Decides whether a label edit may start, in three steps. A forced edit from EditTimerTick
    ''' first undoes the tree's own cancellation. Editing is then refused while a ContextMenu is set
    ''' and QDiBarItem reports a context-menu paint. Finally, ItemBeforeEdit listeners may cancel,
    ''' and if they don't, the editor text box is filled from the argument's View.Text.
    ''' </summary>
    Private Sub trvTree_BeforeEdit(ByVal sender As Object, ByVal e As Syncfusion.Windows.Forms.Tools.TreeNodeAdvBeforeEditEventArgs) Handles trvTree.BeforeEdit
        Dim lNode As QDbViewNode = CType(e.Node, QDbViewNode)

        If e.Cancel AndAlso mEditNodeForce Then e.Cancel = False

        If Not e.Cancel AndAlso ContextMenu IsNot Nothing AndAlso QDiBarItem.IsContextMenuPaint Then
            e.Cancel = True
        End If

		If (Not e.Cancel) Then
			mNodeEditEventArgs.Init(True, lNode)
            OnItemBeforeEdit(mNodeEditEventArgs)
            e.Cancel = mNodeEditEventArgs.Cancel
        End If
        If (Not e.Cancel) Then
            e.TextBox.Text = mNodeEditEventArgs.View.Text
        End If
    End Sub

	Private Sub trvTree_NodeEditorValidated(ByVal sender As Object, ByVal e As Syncfusion.Windows.Forms.Tools.TreeNodeAdvEditEventArgs) Handles trvTree.NodeEditorValidated
		Dim lNode As QDbViewNode = CType(e.Node, QDbViewNode)

		' The shared argument is set up for this node before ItemAfterEdit listeners see it.
		mNodeEditEventArgs.Init(lNode)
		OnItemAfterEdit(mNodeEditEventArgs)
	End Sub

	Private Sub trvTree_NodeEditorValidateString(ByVal sender As Object, ByVal e As Syncfusion.Windows.Forms.Tools.TreeNodeAdvCancelableEditEventArgs) Handles trvTree.NodeEditorValidateString
        Dim lNode As QDbViewNode = CType(e.Node, QDbViewNode)

        ' Passes the tree's Cancel and ContinueEditing in and copies both back, so a listener can
        ' reject the text and keep the editor open.
        mNodeEditEventArgs.Init(e.Cancel, e.ContinueEditing, lNode)
        OnItemTextChanged(mNodeEditEventArgs)
        e.Cancel = mNodeEditEventArgs.Cancel
        e.ContinueEditing = mNodeEditEventArgs.ContinueEditing
    End Sub

    Private Sub trvTree_NodeEditorValidating(ByVal sender As Object, ByVal e As Syncfusion.Windows.Forms.Tools.TreeNodeAdvCancelableEditEventArgs) Handles trvTree.NodeEditorValidating
        Dim lNode As QDbViewNode = CType(e.Node, QDbViewNode)

        ' Same round trip as NodeEditorValidateString, but raises ItemTextValidate during the
        ' tree's Validating step.
        mNodeEditEventArgs.Init(e.Cancel, e.ContinueEditing, lNode)
        OnItemTextValidate(mNodeEditEventArgs)
        e.Cancel = mNodeEditEventArgs.Cancel
        e.ContinueEditing = mNodeEditEventArgs.ContinueEditing
    End Sub

	''' <summary>
	''' Reports only the UserControl's own focus, unlike the Focused property, which also counts the
	''' inner tree.
	''' </summary>
	Private Function IQDViewControl_Focused() As Boolean Implements IQDViewControl.Focused
		Return MyBase.Focused
	End Function

	<Description("Indicates the selected nodes of the TreeViewAdv.")> _
	<Category("Behavior")> _
	<Browsable(False)> _
	<DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
	Public Property SelectedViews() As System.Collections.ArrayList Implements IQDViewControl.SelectedViews
        Get
            ' Reads and writes the tree's SelectedNodes directly, with no filtering by node type.
            Return trvTree.SelectedNodes
        End Get
        Set(ByVal Value As System.Collections.ArrayList)
            trvTree.SelectedNodes = Value
        End Set
    End Property

    Private ReadOnly Property IQDViewControl_Root() As IQDView Implements IQDViewControl.Root
        Get
            ' Hands the root out as an IQDView, so QDbViewNode has to implement that interface.
            Return Root
        End Get
    End Property

	<Browsable(False)> _
	Public ReadOnly Property DisplayContext() As QDbDisplayContext Implements IQDViewControl.DisplayContext
		Get
			' Without a root, QDbDisplayContext.Empty is returned instead of Nothing.
			If Root Is Nothing Then
                Return QDbDisplayContext.Empty
            Else
				Return Root.DisplayContext
			End IF
		End Get
	End Property

	''' <summary>
	''' Builds the selection as a QDcView and keeps only QDbViewNode entries. An empty selection
	''' falls back to GetDropNode for drag and drop and to the root otherwise; with no root, the
	''' result is empty. The same static collection is cleared and refilled on each call, so a
	''' result held from an earlier call changes with the next one.
	''' </summary>
	Public Function SelectedViewNodes(ByVal iIsDragDrop As Boolean) As QDcView Implements IQDViewControl.SelectedViewNodes
        Static lSelectedViews As QDcView
        Dim lSelectedNode As TreeNodeAdv

        If (lSelectedViews is nothing) Then
            lSelectedViews = New QDcView("QDuHeaderTree-SelectedViewNodes")
        End If
		lSelectedViews.clear()
        If Root IsNot Nothing Then
            For Each lSelectedNode In trvTree.SelectedNodes
                If TypeOf lSelectedNode Is QDbViewNode Then
                    lSelectedViews.Add(CType(lSelectedNode, QDbViewNode), False)
                End If
            Next
            If lSelectedViews.Count = 0 Then
                If iIsDragDrop Then
                    lSelectedViews.Add(GetDropNode, False)
                Else
                    lSelectedViews.Add(Root, False)
                End If
            End If
        End If
        Return lSelectedViews
    End Function

    ''' <summary>
    ''' Selects the first view, scrolls it into view and focuses the tree, then applies the whole
    ''' set of views as the selection. Returns True on success. When the first view is not a
    ''' QDbViewNode, or a NullReferenceException is caught, the function falls through and returns
    ''' False, the default for Boolean.
    ''' </summary>
    Public Function EnsureVisible(ByVal iViews As QDcView) As Boolean Implements IQDViewControl.EnsureVisible
        If TypeOf iViews(0) Is QDbViewNode Then
            Dim lSelectedNodes As New SelectedNodesCollection
            Dim lFirstView As QDbViewNode = CType(iViews(0), QDbViewNode)

            lSelectedNodes.AddRange(iViews)
            Try
                trvTree.SelectedNode = lFirstView
                lFirstView.BringIntoView()
                trvTree.Select()
                trvTree.SelectedNodes = lSelectedNodes
                Return True
            Catch lEx As NullReferenceException
                'this shall be catched as trvTree may loose its selection due to refresh
            End Try
        End If
    End Function


	Private Sub MouseDownHandler(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles LabelImage.MouseDown, LabelText.MouseDown
        ' A right-click on a header label first marks this tree as active. It then forwards a
        ' click with the same button and click count to the tree at x = 1, y = tree height + 10, a
        ' point below the tree's bottom edge.
        If (e.Button And MouseButtons.Right) > 0 Then
            'This leads to asynchronous behaviour, if the context menu 
            'opens directly after clicking (e.g. in the design-desktop)
            AfterSelectHandler(sender, e)
            e = New System.Windows.Forms.MouseEventArgs(e.Button, e.Clicks, 1, trvTree.Height + 10, 0)
            trvTree.DispatchMouseClick(e)
        End If
    End Sub


#Region "Sort"
    ''' <summary>
    ''' Enabling shows the sort label with the undefined icon. Disabling only hides the label and
    ''' keeps the current sort state.
    ''' </summary>
    Public Property SortAllowed() As Boolean
        Get
            Return mSortAllowed
        End Get
        Set(ByVal Value As Boolean)
            mSortAllowed = Value
            If mSortAllowed Then
                LabelSort.Visible = True
                LabelSort.ImageIndex = QDgConstants.IconId.SortUndefined
            Else
                LabelSort.Visible = False
            End If
        End Set
    End Property

	Private Sub LabelImage_ClickHandler(ByVal sender As Object, ByVal e As System.EventArgs) Handles LabelSort.Click
		' Each click on the sort label advances the sort state and re-sorts from the root. Clicks
		' are ignored while sorting is off or no root is set.
		If mSortAllowed AndAlso mRootNode IsNot Nothing Then
			ChangeSortOrderState()
			Sort(mRootNode)
		End If
	End Sub

    ''' <summary>
    ''' Cycles Nil, Ascending, Descending and back to Nil, updating the label's icon at each step.
    ''' Ascending and Descending sort by text; the step back to Nil sets sort type 1 with ascending
    ''' order.
    ''' </summary>
    Private Sub ChangeSortOrderState()
        Select Case mSortDirection
            Case QDeSortDirection.Nil
                mSortDirection = QDeSortDirection.Ascending
                mSortType = TreeNodeAdvSortType.Text
                mNodeSortOrder = System.Windows.Forms.SortOrder.Ascending
                LabelSort.ImageIndex = QDgConstants.IconId.SortAscending
            Case QDeSortDirection.Ascending
                mSortDirection = QDeSortDirection.Descending
                mSortType = TreeNodeAdvSortType.Text
                mNodeSortOrder = System.Windows.Forms.SortOrder.Descending
                LabelSort.ImageIndex = QDgConstants.IconId.SortDescending
            Case QDeSortDirection.Descending
                mSortDirection = QDeSortDirection.Nil
                mSortType = CType(1, TreeNodeAdvSortType)
                mNodeSortOrder = System.Windows.Forms.SortOrder.Ascending
                LabelSort.ImageIndex = QDgConstants.IconId.SortUndefined
        End Select
    End Sub

    ''' <summary>
    ''' Sorts a node's children and recurses, but only into expanded nodes that have children. A
    ''' collapsed branch keeps its order until it is expanded and sorted by a later click.
    ''' </summary>
    Private Sub Sort(ByVal iNode As QDbViewNode)
        Dim lNode As QDbViewNode = Nothing

        If iNode.Expanded AndAlso iNode.Nodes.Count > 0 Then
            iNode.SortOrder = mNodeSortOrder
            iNode.Sort(mSortType)
            For Each lNode In iNode.Nodes
                Sort(lNode)
            Next
        End If
    End Sub
#End Region
#End Region
End Class
