' A tree control that adds right-button selection, selects the root when the click misses every
' node, and opens short timed windows that block a double click, an opposite expand or collapse,
' or an in-place edit right after an earlier action. Mouse presses go through the base handler
' first; then the node under the pointer may be selected, and ItemClick is raised when a node's
' text is hit. Expand and collapse both pass through OnBeforeExpandCollapse, which focuses the
' tree and selects the node unless a drag or an update is in progress. On focus, a tree with
' ShowSelectionInView calls QDbViewManager.OnUpdateHideSelection and then shows its own selection,
' while its UpdateHideSelection handler hides it again; the constructor subscribes that handler
' and Dispose removes it.
Option Explicit On
Option Strict On

Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Drawing
Imports Syncfusion.Windows.Forms
Imports Syncfusion.Windows.Forms.Tools
Imports System.Collections

#Region " Class QDiTree "

Partial Friend Class QDiTree
  Inherits BExTreeAdv

#Region "Constructor"

  Public Sub New()
    MyBase.New()
    Me.Text = ""
    Me.AutoScrolling = System.Windows.Forms.ScrollBars.Vertical
    Me.EnsureVisibleSelectedNode = False
    ' Dispose removes this subscription; without that, the event would go on calling into a
    ' disposed tree.
    AddHandler QDbViewManager.UpdateHideSelection, AddressOf UpdateHideSelectionHandler
  End Sub

#End Region

#Region "Show selection in view timer"

  Private mShowSelectionInView As Boolean = False

  ''' <summary>
  ''' Each of the three timers runs for twice the system double-click time. The rest of the class
  ''' reads only the Started flags, and each Tick handler stops its timer and clears its flag, so
  ''' every window fires once.
  ''' </summary>
  Private WithEvents mDeferDoubleClickTimer As New Timer
  Private mDeferDoubleClickTimerStarted As Boolean = False
  Private WithEvents mDeferExpandingTimer As New Timer
  Private mDeferExpandingTimerStarted As Boolean = False
  Private WithEvents mDeferCollapsingTimer As New Timer
  Private mDeferCollapsingTimerStarted As Boolean = False

  <DefaultValue(False)> _
  <Category("Behaviour")> _
  <Description("For all trees having this property set, the selection is shown in the last one tree which had the focus")> _
  Public Property ShowSelectionInView() As Boolean
    Get
      Return mShowSelectionInView
    End Get
    Set(ByVal Value As Boolean)
      mShowSelectionInView = Value
    End Set
  End Property

  ''' <summary>
  ''' The first node in the list becomes the selection base, and later entries whose parent differs
  ''' from its parent are removed from the passed ArrayList itself, so the caller's list changes.
  ''' Example: [A1, A2, B1], where only A1 and A2 share a parent, becomes [A1, A2]. An empty list
  ''' goes straight to SetSelectedNode.
  ''' </summary>
  Public Overloads Property SelectedNodes() As ArrayList
    Get
      Return MyBase.SelectedNodes
    End Get
    Set(ByVal Value As ArrayList)
      If Value.Count > 0 Then
        Dim zSelectionBaseNode As TreeNodeAdv = CType(Value(0), TreeNodeAdv)
        MyBase.SetSelectionBaseNode(zSelectionBaseNode)
        Dim zIndex As Integer = 1
        ' zIndex advances only when an entry is kept, because RemoveAt moves the next entry into
        ' the same index.
        While (Value.Count > zIndex)
          If CType(Value(zIndex), TreeNodeAdv).Parent Is zSelectionBaseNode.Parent Then
            zIndex += 1
          Else
            Value.RemoveAt(zIndex)
          End If
        End While
      End If
      MyBase.SetSelectedNode(Value, MyBase.SelectedNodes, TreeViewAdvAction.None, True, True)
    End Set
  End Property

  Public Overloads Overrides Property SelectedNode() As TreeNodeAdv
    Get
      Return MyBase.SelectedNode
    End Get
    Set(ByVal Value As TreeNodeAdv)
      ' The root is selected by passing a one-node list to SetSelectedNode; every other node goes
      ' through the base SelectedNode setter.
      If Value Is Root Then
        Dim zSelectedNodes As New ArrayList
        zSelectedNodes.Add(Value)
        MyBase.SetSelectedNode(zSelectedNodes, MyBase.SelectedNodes, TreeViewAdvAction.None, True, True)
      Else
        MyBase.SelectedNode = Value
      End If
    End Set
  End Property

  ''' <summary>
  ''' Lets other code send a mouse event through the same selection and ItemClick handling as a real
  ''' press.
  ''' </summary>
  Public Sub DispatchMouseClick(ByVal e As MouseEventArgs)
    Me.OnMouseDown(e)
  End Sub

  ''' <summary>
  ''' A press with either button outside every node targets the root and selects it. A right press
  ''' on a node selects that node. Example: a right press on an unselected node N makes N the
  ''' selection, but a right press on a node already in a multi-selection leaves that selection as
  ''' it is.
  ''' </summary>
  Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
    ' Multiple selection with right mouse
    Dim zDoRightSelect As Boolean
    Dim zIsRightMouseDown As Boolean = ((e.Button And System.Windows.Forms.MouseButtons.Right) > 0)
    Dim zIsLeftMouseDown As Boolean = ((e.Button And System.Windows.Forms.MouseButtons.Left) > 0)
    zDoRightSelect = zIsRightMouseDown
    Dim zNode As TreeNodeAdv = Me.PointToNode(New System.Drawing.Point(e.X, e.Y))

    If zIsRightMouseDown OrElse zIsLeftMouseDown Then
      If zNode Is Nothing Then
        zNode = Root
        zDoRightSelect = zIsRightMouseDown OrElse zIsLeftMouseDown

        ' also first handle other mouse down functionality (deferred double click)
      End If
    End If
    ' The base handler runs before the selection below, which applies only if the target is not
    ' already among the selected nodes after the base handling.
    MyBase.OnMouseDown(e)

    ' Multiple selection with right mouse
    If zDoRightSelect Then
      If Not Me.SelectedNodes.Contains(zNode) Then
        ' Only if node is not already selected
        Me.SelectedNode = zNode
      End If
    End If
    ' ItemClick fires only when a left press lands inside a node's text bounds, not in its
    ' indentation or in the empty part of the row.
    If zIsLeftMouseDown Then
      If Me.IsNodeHit(e) Then
        Me.OnItemClick(e)
      End If
    End If
  End Sub

  Private Sub StartDeferDoubleClickTimer()
    ' Example: with a double-click time of 500 ms, the window is 1000 ms.
    Me.mDeferDoubleClickTimer.Interval = (System.Windows.Forms.SystemInformation.DoubleClickTime * 2)
    Me.mDeferDoubleClickTimerStarted = True
    Me.mDeferDoubleClickTimer.Start()
  End Sub

  Private Sub StartDeferExpandingTimer()
    Me.mDeferExpandingTimer.Interval = (System.Windows.Forms.SystemInformation.DoubleClickTime * 2)
    Me.mDeferExpandingTimerStarted = True
    Me.mDeferExpandingTimer.Start()
  End Sub

  Private Sub StartDeferCollapsingTimer()
    Me.mDeferCollapsingTimer.Interval = (System.Windows.Forms.SystemInformation.DoubleClickTime * 2)
    Me.mDeferCollapsingTimerStarted = True
    Me.mDeferCollapsingTimer.Start()
  End Sub

  Private Sub DeferDoubleClickTimerHandler(ByVal sender As Object, ByVal e As EventArgs) Handles mDeferDoubleClickTimer.Tick
    Me.mDeferDoubleClickTimer.Stop()
    Me.mDeferDoubleClickTimerStarted = False
  End Sub

  Private Sub DeferExpandingTimerHandler(ByVal sender As Object, ByVal e As EventArgs) Handles mDeferExpandingTimer.Tick
    Me.mDeferExpandingTimer.Stop()
    Me.mDeferExpandingTimerStarted = False
  End Sub

  Private Sub DeferCollapsingTimerHandler(ByVal sender As Object, ByVal e As EventArgs) Handles mDeferCollapsingTimer.Tick
    Me.mDeferCollapsingTimer.Stop()
    Me.mDeferCollapsingTimerStarted = False
  End Sub

  ''' <summary>
  ''' A double click is swallowed while the window after an expand or collapse is open, so the same
  ''' clicks that toggled a node do not also reach the base double-click handling.
  ''' </summary>
  Protected Overrides Sub OnDoubleClick(ByVal e As System.EventArgs)
    If Not Me.mDeferDoubleClickTimerStarted Then
      MyBase.OnDoubleClick(e)
    End If
  End Sub

  Protected Overrides Sub OnBeforeExpand(ByVal e As TreeViewAdvCancelableNodeEventArgs)
    ' An expand is cancelled while the collapse window is open, and OnBeforeCollapse does the
    ' reverse, so a double click cannot collapse a node and then expand it again at once.
    If Me.mDeferCollapsingTimerStarted Then
      e.Cancel = True
    Else
      Me.StartDeferExpandingTimer()
      Me.OnBeforeExpandCollapse(e.Node)
      MyBase.OnBeforeExpand(e)
    End If
  End Sub


  Protected Overrides Sub OnAfterExpand(ByVal e As TreeViewAdvNodeEventArgs)
    MyBase.OnAfterExpand(e)
    Me.StartDeferDoubleClickTimer()
  End Sub

  Protected Overrides Sub OnBeforeCollapse(ByVal e As TreeViewAdvCancelableNodeEventArgs)

    If Me.mDeferExpandingTimerStarted Then
      e.Cancel = True
    Else
      ' A collapse while the tree is updated (Clear on a reload) is no click and starts no timer.
      If Not MyBase.Updating Then Me.StartDeferCollapsingTimer()
      Me.OnBeforeExpandCollapse(e.Node)
      MyBase.OnBeforeCollapse(e)
    End If
  End Sub


  Protected Overrides Sub OnAfterCollapse(ByVal e As TreeViewAdvNodeEventArgs)
    MyBase.OnAfterCollapse(e)
    Me.StartDeferDoubleClickTimer()
  End Sub

  ''' <summary>
  ''' Focus and selection stay unchanged during a drag or an update. Otherwise the tree takes focus
  ''' and the toggled node replaces the selection, unless it is already selected, in which case any
  ''' multi-selection is kept.
  ''' </summary>
  Private Sub OnBeforeExpandCollapse(ByVal iNode As TreeNodeAdv)
    Dim zIsDragging As Boolean = QDiTree.IsDragging ' to avoid side-effects because of change of selection
    If zIsDragging Then
      Exit Sub
    End If

    If MyBase.Updating Then
      Exit Sub
    End If

    Me.Focus()
    If Not iNode.IsSelected Then
      Me.SelectedNode = iNode
    End If
  End Sub

#Region "Drag&Drop"

  ''' <summary>
  ''' The field is Shared, so one flag covers all instances, and a drag begun in one tree also
  ''' blocks selection changes from expand or collapse in every other tree.
  ''' </summary>
  Private Shared mIsDragging As Boolean = False

  Public Shared ReadOnly Property IsDragging() As Boolean
    Get
      Return mIsDragging
    End Get
  End Property

  Protected Overrides Sub OnItemDrag(ByVal e As System.Windows.Forms.ItemDragEventArgs)
    mIsDragging = True
    Try
      MyBase.OnItemDrag(e)
    Finally
      ' DoDragDrop runs synchronously within the ItemDrag handlers, so the drag is over here,
      ' whether it was dropped, dropped elsewhere or cancelled.
      mIsDragging = False
    End Try
  End Sub

  Protected Overrides Sub OnDragDrop(ByVal drgevent As System.Windows.Forms.DragEventArgs)
    MyBase.OnDragDrop(drgevent)
    ' Also clears the shared flag when the drop lands on this tree.
    mIsDragging = False
  End Sub

#End Region

  Private Function IsNodeHit(ByVal iE As System.Windows.Forms.MouseEventArgs) As Boolean
    Dim zNode As TreeNodeAdv = MyBase.GetNodeAtPoint(iE.X, iE.Y)
    Dim zIsHit As Boolean = False
    If Not zNode Is Nothing Then
      zIsHit = zNode.TextBounds.Contains(iE.X, iE.Y)
    End If
    Return zIsHit
  End Function

  Public Event ItemClick(ByVal iSender As Object, ByVal iE As System.EventArgs)

  Protected Overridable Sub OnItemClick(ByVal iE As System.EventArgs)
    RaiseEvent ItemClick(Me, iE)
  End Sub

  Protected Overrides Sub OnGotFocus(ByVal e As System.EventArgs)
    Dim zIsFocusValid As Boolean = False
    ' When DockHost is on the call stack, focus is accepted only in these cases: QDbCommandManager
    ' or TabControlAdv is also on the stack, the root is a QDbViewNode whose ModelObject is a
    ' QDbInfoProvider, or the parent control is named "oExceptions" or "oConditions". Otherwise
    ' the base handler and the selection display update are skipped. Without DockHost on the
    ' stack, focus is always accepted.
    If QDgGlobal.TypeChecks.IsCallerInStackTrace(GetType(DockHost)) Then
      ' The called was called by the DockHost
      If QDgGlobal.TypeChecks.IsCallerInStackTrace(GetType(QDbCommandManager)) OrElse QDgGlobal.TypeChecks.IsCallerInStackTrace(GetType(TabControlAdv)) Then
        zIsFocusValid = True
      ElseIf TypeOf Me.Root Is QDbViewNode Then
        If TypeOf CType(Me.Root, QDbViewNode).ModelObject Is QDbInfoProvider Then
          zIsFocusValid = True
        End If
        If (Me.Parent IsNot Nothing AndAlso Me.Parent.Name = "oExceptions") OrElse (Me.Parent IsNot Nothing AndAlso Me.Parent.Name = "oConditions") Then
          zIsFocusValid = True
        End If
      End If
    Else
      zIsFocusValid = True
    End If
    If zIsFocusValid Then
      MyBase.OnGotFocus(e)
      If Me.ShowSelectionInView Then
        ' The broadcast comes first: if this tree's own handler runs during it and hides the
        ' selection, the next line shows it again for this tree only.
        QDbViewManager.OnUpdateHideSelection()
        Me.HideSelection = False
        Me.KeepDottedSelection = False
      End If
    End If
  End Sub

  Private Sub UpdateHideSelectionHandler()
    If Me.ShowSelectionInView Then
      Me.HideSelection = True
      Me.KeepDottedSelection = False
    End If
  End Sub

  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    If disposing Then
      RemoveHandler QDbViewManager.UpdateHideSelection, AddressOf UpdateHideSelectionHandler
    End If
    MyBase.Dispose(disposing)
  End Sub

#End Region

#Region "Node Edit"

  ''' <summary>
  ''' OnBeforeEdit refuses an edit while this timer runs or when the selected node is the one last
  ''' edited. The timer lasts four double-click times and restarts after each finished edit and each
  ''' selection change.
  ''' </summary>
  Private WithEvents mNodeEditTimer As New Timer
  Private mNodeEditCalled As Boolean
  Private mNodeEditTimerStarted As Boolean
  Private mLastEditedNode As TreeNodeAdv

  Protected Overrides Sub OnBeforeEdit(ByVal e As TreeNodeAdvBeforeEditEventArgs)
    ' A cancel set earlier by other handlers is kept, and mNodeEditCalled records whether this
    ' edit is allowed to proceed.
    e.Cancel = e.Cancel OrElse mLastEditedNode Is SelectedNode OrElse mNodeEditTimerStarted
    mNodeEditCalled = Not e.Cancel
    MyBase.OnBeforeEdit(e)
  End Sub

  ''' <summary>
  ''' Follow-up happens only for edits that OnBeforeEdit let through. A cancelled edit still raises
  ''' OnNodeEditorValidated with the node's current text, and the edited node is kept until the
  ''' timer tick clears it.
  ''' </summary>
  Public Overrides Sub EndEdit(ByVal iCancel As Boolean)
    MyBase.EndEdit(iCancel)
    If mNodeEditCalled Then
      If iCancel AndAlso Not SelectedNode Is Nothing Then
        Dim zE As New TreeNodeAdvCancelableEditEventArgs(SelectedNode, SelectedNode.Text)
        MyBase.OnNodeEditorValidated(zE)
      End If
      mLastEditedNode = SelectedNode
      StartNodeEditTimer()
    End If

    mNodeEditCalled = False
  End Sub

  Private Sub StartNodeEditTimer()
    ' Example: with a double-click time of 500 ms, the timer runs for 2000 ms.
    mNodeEditTimer.Interval = SystemInformation.DoubleClickTime * 4
    mNodeEditTimerStarted = True
    mNodeEditTimer.Start()
  End Sub

  Private Sub NodeEditTimerTickHandler(ByVal sender As Object, ByVal e As EventArgs) Handles mNodeEditTimer.Tick
    mNodeEditTimer.Stop()
    mNodeEditTimerStarted = False
    mLastEditedNode = Nothing
  End Sub

#End Region

#Region "Other Overridables"


  ' Returns list of all tree nodes in a flat list
  Public Function GetAllNodesFlatList() As QDcView
    Return GetAllNodesFlatList(Me.Root)
  End Function

  ''' <summary>
  ''' Builds a depth-first list in which each child comes before its own descendants. Example: a
  ''' root with children A(A1, A2) and B yields A, A1, A2, B, and the starting node itself is left
  ''' out. Every node below the start must be a QDbViewNode for the For Each cast to succeed. The
  ''' Contains check covers entries already in this level's view, while each recursive result is
  ''' added as a whole.
  ''' </summary>
  Private Function GetAllNodesFlatList(ByVal iNode As TreeNodeAdv) As QDcView
    Dim zView As New QDcView("debug_test")
    Dim zNode As QDbViewNode

    For Each zNode In iNode.Nodes
      If Not zView.Contains(zNode) Then
        ' remove duplicates, use batch mode and don not invoke event
        zView.Add(zNode, False)
      End If
      If zNode.Nodes.Count > 0 Then
        ' drill down recursively
        zView.AddRange(GetAllNodesFlatList(zNode), False)
      End If
    Next
    Return zView
  End Function


  Protected Overrides Sub OnScrollbarsVisibleChanged(ByVal e As System.EventArgs)
    MyBase.OnScrollbarsVisibleChanged(e)
  End Sub

  Public Overrides Property RMouseDownNode() As TreeNodeAdv
    Get
      Return MyBase.RMouseDownNode
    End Get
    Set(ByVal Value As TreeNodeAdv)
      MyBase.RMouseDownNode = Value
    End Set
  End Property

  Protected Overrides Sub OnBeforeSelect(ByVal e As TreeViewAdvCancelableSelectionEventArgs)
    MyBase.OnBeforeSelect(e)
  End Sub

  ''' <summary>
  ''' The first selected node is the reference. Each other selected node stays only if it has a
  ''' ModelObject that allows multi-selection with the reference's ModelObject. The loop runs over a
  ''' ToArray copy so that nodes can be removed from SelectedNodes during it. If the first node is
  ''' not a QDbViewNode, the method returns early, and the base handler and the edit timer are both
  ''' skipped.
  ''' </summary>
  Protected Overrides Sub OnAfterSelect(ByVal e As EventArgs)
    Dim zMainNode As QDbViewNode = Nothing
    Dim zSelectedNode As QDbViewNode = Nothing

    If SelectedNodes.Count > 0 Then
      If Not TypeOf SelectedNodes(0) Is QDbViewNode Then Exit Sub
      zMainNode = CType(Me.SelectedNodes(0), QDbViewNode)
      For Each zSelectedNode In Me.SelectedNodes.ToArray
        If Not (zSelectedNode Is zMainNode) Then
          If zSelectedNode.ModelObject IsNot Nothing Then
            If Not zSelectedNode.ModelObject.IsMultiSelectAllowed(zMainNode.ModelObject, QDeAreaType.Nil) Then
              Me.SelectedNodes.Remove(zSelectedNode)
            End If
          Else
            ' selection is not allowed if node has no modelobject
            Me.SelectedNodes.Remove(zSelectedNode)
          End If
        End If
      Next
    End If

    MyBase.OnAfterSelect(e)
    ' Restarts the edit window, so a click that only changes the selection does not start an edit.
    StartNodeEditTimer()
  End Sub

  ''' <summary>
  ''' The getter reports MultiSelectAll whatever value was set; the setter still hands the value to
  ''' the base.
  ''' </summary>
  Public Overrides Property SelectionMode() As TreeSelectionMode
    Get
      Return TreeSelectionMode.MultiSelectAll
    End Get
    Set(ByVal Value As TreeSelectionMode)
      MyBase.SelectionMode = Value
    End Set
  End Property


#End Region

#Region " Init"

  ''' <summary>
  ''' Recalculates the root's dimensions and expands it; when there is no root, nothing happens.
  ''' </summary>
  Public Sub EndInit()
    If MyBase.Root IsNot Nothing Then
      MyBase.Root.RecalculateAllDimensions()
      MyBase.Root.Expand()

    End If
  End Sub

#End Region

End Class

#End Region
