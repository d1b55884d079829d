' Stands in for the outside library's advanced tree view (TreeViewAdv, TreeNodeAdv and their
' event arguments), built on TreeView: an invisible root node whose children are the tree's top
' nodes, a multiple selection, in-place editing through a text box, drag of the selected nodes.
Imports System.ComponentModel

Namespace Syncfusion.Windows.Forms.Tools

    ''' <summary>
    ''' Wraps the WinForms TreeView so that its nodes and selection look like the library's. Each
    ''' TreeNodeAdv keeps a TreeNodeAdvCollection whose list operations go to ChildStore, and for
    ''' the tree's root that is the base tree's own Nodes, so the root never shows as a row. The
    ''' selection lives in SelectedNodesCollection. SetSelectedNode replaces that selection, hands
    ''' the leading node to the base SelectedNode under the mInSelect flag, and paints the other
    ''' selected nodes with highlight colours. The base tree's AfterSelect turns clicks and keys
    ''' with Ctrl or Shift into new selections, and its expand and collapse events are raised again
    ''' with TreeNodeAdv arguments. A timer started by a click on the lone selected node, or F2,
    ''' opens the text-box editor, and TreeViewAdvDragHighlightTracker colours the node under a
    ''' drag.
    ''' </summary>
    Public Enum TreeSelectionMode
        [Single] = 0
        MultiSelectSameLevel = 1
        MultiSameParent = 2
        MultiSelectAll = 3
    End Enum

    Public Enum TreeNodeAdvSortType
        Text = 0
        Tag = 1
    End Enum

    Public Enum TreeViewAdvAction
        None = 0
        Mouse = 1
    End Enum

    <Flags()> Public Enum TreeViewDropPositions
        None = 0
        AboveNode = 1
        BelowNode = 2
        OnNode = 4
    End Enum

    Public Class TreeViewAdvNodeEventArgs
        Inherits EventArgs
        Private mNode As TreeNodeAdv
        Public Sub New(ByVal iNode As TreeNodeAdv)
            mNode = iNode
        End Sub
        Public ReadOnly Property Node() As TreeNodeAdv
            Get
                Return mNode
            End Get
        End Property
    End Class
    Public Delegate Sub TreeViewAdvNodeEventHandler(ByVal sender As Object, ByVal e As TreeViewAdvNodeEventArgs)

    Public Class TreeViewAdvCancelableNodeEventArgs
        Inherits CancelEventArgs
        Private mNode As TreeNodeAdv
        Public Sub New(ByVal iNode As TreeNodeAdv)
            mNode = iNode
        End Sub
        Public ReadOnly Property Node() As TreeNodeAdv
            Get
                Return mNode
            End Get
        End Property
    End Class
    Public Delegate Sub TreeViewAdvCancelableNodeEventHandler(ByVal sender As Object, ByVal e As TreeViewAdvCancelableNodeEventArgs)

    Public Class TreeViewAdvCancelableSelectionEventArgs
        Inherits CancelEventArgs
        Public ReadOnly SelectedNodes As ArrayList
        Public Sub New(ByVal iNodes As ArrayList)
            SelectedNodes = iNodes
        End Sub
    End Class

    Public Class TreeNodeAdvBeforeEditEventArgs
        Inherits CancelEventArgs
        Private mNode As TreeNodeAdv
        Private mTextBox As TextBox
        Public Sub New(ByVal iNode As TreeNodeAdv, ByVal iTextBox As TextBox)
            mNode = iNode
            mTextBox = iTextBox
        End Sub
        Public ReadOnly Property Node() As TreeNodeAdv
            Get
                Return mNode
            End Get
        End Property
        ''' <summary>The editor; its text is what the user starts from.</summary>
        Public ReadOnly Property TextBox() As TextBox
            Get
                Return mTextBox
            End Get
        End Property
    End Class
    Public Delegate Sub TreeNodeAdvBeforeEditEventHandler(ByVal sender As Object, ByVal e As TreeNodeAdvBeforeEditEventArgs)

    Public Class TreeNodeAdvEditEventArgs
        Inherits EventArgs
        Private mNode As TreeNodeAdv
        Public Label As String
        Public Sub New(ByVal iNode As TreeNodeAdv, ByVal iLabel As String)
            mNode = iNode
            Label = iLabel
        End Sub
        Public ReadOnly Property Node() As TreeNodeAdv
            Get
                Return mNode
            End Get
        End Property
    End Class
    Public Delegate Sub TreeNodeAdvEditEventHandler(ByVal sender As Object, ByVal e As TreeNodeAdvEditEventArgs)

    Public Class TreeNodeAdvCancelableEditEventArgs
        Inherits TreeNodeAdvEditEventArgs
        Public Cancel As Boolean
        Public ContinueEditing As Boolean
        Public Sub New(ByVal iNode As TreeNodeAdv, ByVal iLabel As String)
            MyBase.New(iNode, iLabel)
        End Sub
    End Class
    Public Delegate Sub TreeNodeAdvCancelableEditEventHandler(ByVal sender As Object, ByVal e As TreeNodeAdvCancelableEditEventArgs)

    Public Class TreeNodeAdvPaintEventArgs
        Inherits EventArgs
        Public ReadOnly Node As TreeNodeAdv
        Public ReadOnly Graphics As Graphics
        Public ReadOnly Bounds As Rectangle
        Public ReadOnly Selected As Boolean
        Public Handled As Boolean
        Public HandledText As Boolean
        Public HandledStateImageList As Boolean
        Public Sub New(ByVal iNode As TreeNodeAdv, ByVal iGraphics As Graphics, ByVal iBounds As Rectangle, ByVal iSelected As Boolean)
            Node = iNode
            Graphics = iGraphics
            Bounds = iBounds
            Selected = iSelected
        End Sub
    End Class
    Public Delegate Sub TreeNodeAdvPaintEventHandler(ByVal sender As Object, ByVal e As TreeNodeAdvPaintEventArgs)

    ''' <summary>The look of a node: colours, font and the images for open, closed and leaf.</summary>
    Public Class TreeNodeAdvStyleInfo
        Private mNode As TreeNodeAdv
        Private mTextColor As Color = Color.Empty
        Private mFont As Font
        Private mOpen As Integer = -1
        Private mClosed As Integer = -1
        Private mLeaf As Integer = -1
        Public EnsureDefaultOptionedChild As Boolean
        Public ThemesEnabled As Boolean

        Public Sub New()
        End Sub

        Friend Sub New(ByVal iNode As TreeNodeAdv)
            mNode = iNode
        End Sub

        Public Property TextColor() As Color
            Get
                Return mTextColor
            End Get
            Set(ByVal Value As Color)
                mTextColor = Value
                If mNode IsNot Nothing Then mNode.ForeColor = Value
            End Set
        End Property

        Public Sub ResetTextColor()
            TextColor = Color.Empty
        End Sub

        Public Property Font() As Font
            Get
                Return mFont
            End Get
            Set(ByVal Value As Font)
                mFont = Value
                If mNode IsNot Nothing Then mNode.NodeFont = Value
            End Set
        End Property

        Public Property OpenImgIndex() As Integer
            Get
                Return mOpen
            End Get
            Set(ByVal Value As Integer)
                mOpen = Value
                ApplyImage()
            End Set
        End Property

        Public Property ClosedImgIndex() As Integer
            Get
                Return mClosed
            End Get
            Set(ByVal Value As Integer)
                mClosed = Value
                ApplyImage()
            End Set
        End Property

        Public Property NoChildrenImgIndex() As Integer
            Get
                Return mLeaf
            End Get
            Set(ByVal Value As Integer)
                mLeaf = Value
                ApplyImage()
            End Set
        End Property

        ''' <summary>Shows the image that fits the node's state.</summary>
        Friend Sub ApplyImage()
            If mNode Is Nothing Then Return
            Dim lIndex As Integer
            If mNode.BaseNodes.Count = 0 Then
                lIndex = mLeaf
            ElseIf mNode.IsExpanded Then
                lIndex = mOpen
            Else
                lIndex = mClosed
            End If
            If lIndex < 0 Then lIndex = mClosed
            If lIndex >= 0 AndAlso mNode.ImageIndex <> lIndex Then
                mNode.ImageIndex = lIndex
                mNode.SelectedImageIndex = lIndex
            End If
        End Sub
    End Class

    Public Class StyleNamePair
        Public ReadOnly Name As String
        Public ReadOnly Style As TreeNodeAdvStyleInfo
        Public Sub New(ByVal iName As String, ByVal iStyle As TreeNodeAdvStyleInfo)
            Name = iName
            Style = iStyle
        End Sub
    End Class

    ''' <summary>The child nodes of a node (of the root: the tree's top nodes), kept in the
    ''' base tree's own collection; as an ArrayList it reads and changes that collection.</summary>
    Public Class TreeNodeAdvList
        Inherits ArrayList

        Friend mOwner As TreeNodeAdv

        Public Event CollectionChanged As CollectionChangeEventHandler

        Private ReadOnly Property Physical() As TreeNodeCollection
            Get
                Return mOwner.ChildStore
            End Get
        End Property

        Protected Sub Changed(ByVal iAction As CollectionChangeAction, ByVal iElement As Object)
            mOwner.Style.ApplyImage()
            RaiseEvent CollectionChanged(Me, New CollectionChangeEventArgs(iAction, iElement))
        End Sub

        Public Overrides ReadOnly Property Count() As Integer
            Get
                Return Physical.Count
            End Get
        End Property

        Default Public Overrides Property Item(ByVal index As Integer) As Object
            Get
                Return Physical(index)
            End Get
            Set(ByVal value As Object)
                Physical(index) = CType(value, TreeNode)
                Changed(CollectionChangeAction.Refresh, value)
            End Set
        End Property

        Public Overrides Function Add(ByVal value As Object) As Integer
            ' A node that sits under another parent moves here (the base tree would keep it in both).
            CType(value, TreeNode).Remove()
            Add = Physical.Add(CType(value, TreeNode))
            Changed(CollectionChangeAction.Add, value)
        End Function

        Public Overrides Sub AddRange(ByVal c As ICollection)
            For Each lNode As TreeNode In c
                Physical.Add(lNode)
            Next
            Changed(CollectionChangeAction.Refresh, Nothing)
        End Sub

        Public Overrides Sub Insert(ByVal index As Integer, ByVal value As Object)
            CType(value, TreeNode).Remove()
            Physical.Insert(index, CType(value, TreeNode))
            Changed(CollectionChangeAction.Add, value)
        End Sub

        Public Overrides Sub Remove(ByVal obj As Object)
            If TypeOf obj Is TreeNode Then Physical.Remove(CType(obj, TreeNode))
            Changed(CollectionChangeAction.Remove, obj)
        End Sub

        Public Overrides Sub RemoveAt(ByVal index As Integer)
            Dim lNode As TreeNode = Physical(index)
            Physical.RemoveAt(index)
            Changed(CollectionChangeAction.Remove, lNode)
        End Sub

        Public Overrides Sub Clear()
            Physical.Clear()
            Changed(CollectionChangeAction.Refresh, Nothing)
        End Sub

        Public Overrides Function Contains(ByVal item As Object) As Boolean
            Return TypeOf item Is TreeNode AndAlso Physical.Contains(CType(item, TreeNode))
        End Function

        Public Overrides Function IndexOf(ByVal value As Object) As Integer
            If Not TypeOf value Is TreeNode Then Return -1
            Return Physical.IndexOf(CType(value, TreeNode))
        End Function

        Public Overrides Function ToArray() As Object()
            Dim lNodes(Physical.Count - 1) As Object
            Physical.CopyTo(lNodes, 0)
            Return lNodes
        End Function

        Public Overrides Function Clone() As Object
            Return New ArrayList(ToArray())
        End Function

        Public Overrides Sub CopyTo(ByVal array As Array, ByVal arrayIndex As Integer)
            Physical.CopyTo(array, arrayIndex)
        End Sub

        Public Overrides Function GetEnumerator() As IEnumerator
            Return ToArray().GetEnumerator()
        End Function
    End Class

    ''' <summary>The child nodes of a node, typed as nodes.</summary>
    Public Class TreeNodeAdvCollection
        Inherits TreeNodeAdvList

        Friend Sub New(ByVal iOwner As TreeNodeAdv)
            mOwner = iOwner
        End Sub

        Default Public Shadows ReadOnly Property Item(ByVal iIndex As Integer) As TreeNodeAdv
            Get
                Return CType(MyBase.Item(iIndex), TreeNodeAdv)
            End Get
        End Property

        Public Overloads Sub AddRange(ByVal iNodes() As TreeNodeAdv)
            MyBase.AddRange(iNodes)
        End Sub

        Public Overloads Function ToArray() As TreeNodeAdv()
            Dim lNodes(Count - 1) As TreeNodeAdv
            CopyTo(lNodes, 0)
            Return lNodes
        End Function
    End Class

    ''' <summary>A node of a TreeViewAdv.</summary>
    Public Class TreeNodeAdv
        Inherits TreeNode

        Private mNodes As TreeNodeAdvCollection
        Private mStyle As TreeNodeAdvStyleInfo
        Friend mRootOf As TreeViewAdv
        Private mTextBounds As Rectangle
        Private mHeight As Integer
        Public HelpText As String = ""
        Public ExpandedOnce As Boolean
        Public Enabled As Boolean = True
        Public AllowedDropPositions As TreeViewDropPositions = TreeViewDropPositions.AboveNode Or TreeViewDropPositions.BelowNode Or TreeViewDropPositions.OnNode
        Public SortOrder As SortOrder = SortOrder.Ascending

        Public Sub New()
            MyBase.New()
            mNodes = New TreeNodeAdvCollection(Me)
            mStyle = New TreeNodeAdvStyleInfo(Me)
        End Sub

        Public Sub New(ByVal iText As String)
            Me.New()
            MyBase.Text = iText
        End Sub

        Friend ReadOnly Property Style() As TreeNodeAdvStyleInfo
            Get
                Return mStyle
            End Get
        End Property

        Public ReadOnly Property NodeStyle() As TreeNodeAdvStyleInfo
            Get
                Return mStyle
            End Get
        End Property

        ''' <summary>Where the children live: the tree's own nodes when this is the tree's root.</summary>
        Friend ReadOnly Property ChildStore() As TreeNodeCollection
            Get
                If mRootOf IsNot Nothing Then Return mRootOf.BaseNodes
                Return MyBase.Nodes
            End Get
        End Property

        Friend ReadOnly Property BaseNodes() As TreeNodeCollection
            Get
                Return ChildStore
            End Get
        End Property

        Public Shadows ReadOnly Property Nodes() As TreeNodeAdvCollection
            Get
                Return mNodes
            End Get
        End Property

        Public ReadOnly Property HasChildren() As Boolean
            Get
                Return ChildStore.Count > 0
            End Get
        End Property

        ''' <summary>The tree this node shows in (the root knows its tree too). Setting a tree makes
        ''' this node its root; setting Nothing on a root gives its tree a new empty root.</summary>
        Public Shadows Property TreeView() As TreeViewAdv
            Get
                If mRootOf IsNot Nothing Then Return mRootOf
                Return TryCast(MyBase.TreeView, TreeViewAdv)
            End Get
            Set(ByVal Value As TreeViewAdv)
                If Value IsNot Nothing Then
                    Value.Root = Me
                ElseIf mRootOf IsNot Nothing Then
                    mRootOf.Root = Nothing
                End If
            End Set
        End Property

        ''' <summary>The parent node; the top nodes of a tree have its root as parent.</summary>
        Public Shadows ReadOnly Property Parent() As TreeNodeAdv
            Get
                If mRootOf IsNot Nothing Then Return Nothing
                If MyBase.Parent IsNot Nothing Then Return CType(MyBase.Parent, TreeNodeAdv)
                Dim lTree As TreeViewAdv = TryCast(MyBase.TreeView, TreeViewAdv)
                If lTree IsNot Nothing Then Return lTree.Root
                Return Nothing
            End Get
        End Property

        Public Shadows ReadOnly Property FirstNode() As TreeNodeAdv
            Get
                If ChildStore.Count = 0 Then Return Nothing
                Return CType(ChildStore(0), TreeNodeAdv)
            End Get
        End Property

        Public Shadows ReadOnly Property LastNode() As TreeNodeAdv
            Get
                If ChildStore.Count = 0 Then Return Nothing
                Return CType(ChildStore(ChildStore.Count - 1), TreeNodeAdv)
            End Get
        End Property

        Public Shadows ReadOnly Property NextNode() As TreeNodeAdv
            Get
                Return TryCast(MyBase.NextNode, TreeNodeAdv)
            End Get
        End Property

        Public Shadows ReadOnly Property PrevNode() As TreeNodeAdv
            Get
                Return TryCast(MyBase.PrevNode, TreeNodeAdv)
            End Get
        End Property

        Public Property Expanded() As Boolean
            Get
                If mRootOf IsNot Nothing Then Return True
                Return MyBase.IsExpanded
            End Get
            Set(ByVal Value As Boolean)
                If mRootOf IsNot Nothing Then Return
                If Value Then MyBase.Expand() Else MyBase.Collapse()
            End Set
        End Property

        Public Shadows Sub Expand()
            Expanded = True
        End Sub

        Public Shadows Sub Collapse()
            Expanded = False
        End Sub

        Public Shadows Sub CollapseAll()
            For Each lNode As TreeNodeAdv In mNodes
                lNode.CollapseAll()
            Next
            Expanded = False
        End Sub

        ''' <summary>True when the node is among its tree's selected nodes.</summary>
        Public Shadows ReadOnly Property IsSelected() As Boolean
            Get
                Dim lTree As TreeViewAdv = TreeView
                Return lTree IsNot Nothing AndAlso lTree.SelectedNodes.Contains(Me)
            End Get
        End Property

        Public Property TextColor() As Color
            Get
                If mStyle.TextColor.IsEmpty Then
                    If TreeView IsNot Nothing Then Return TreeView.ForeColor
                    Return SystemColors.WindowText
                End If
                Return mStyle.TextColor
            End Get
            Set(ByVal Value As Color)
                mStyle.TextColor = Value
            End Set
        End Property

        Public Property Font() As Font
            Get
                If MyBase.NodeFont IsNot Nothing Then Return MyBase.NodeFont
                If TreeView IsNot Nothing Then Return TreeView.Font
                Return Control.DefaultFont
            End Get
            Set(ByVal Value As Font)
                mStyle.Font = Value
            End Set
        End Property

        ''' <summary>The rectangle of the node's text.</summary>
        Public ReadOnly Property TextBounds() As Rectangle
            Get
                If MyBase.TreeView IsNot Nothing Then Return MyBase.Bounds
                Return mTextBounds
            End Get
        End Property

        Public Shadows ReadOnly Property Bounds() As Rectangle
            Get
                If MyBase.TreeView Is Nothing Then Return Rectangle.Empty
                Dim lText As Rectangle = MyBase.Bounds
                Return New Rectangle(0, lText.Y, MyBase.TreeView.ClientSize.Width, lText.Height)
            End Get
        End Property

        ''' <summary>The node's height; set it for a text of several lines (the base tree draws every row alike).</summary>
        Public Property Height() As Integer
            Get
                If mHeight > 0 Then Return mHeight
                If MyBase.TreeView Is Nothing Then Return 0
                Return MyBase.TreeView.ItemHeight
            End Get
            Set(ByVal Value As Integer)
                mHeight = Value
            End Set
        End Property

        ''' <summary>The left edge of the node's image.</summary>
        Public ReadOnly Property StateImageX() As Integer
            Get
                Dim lImages As Integer = 0
                If MyBase.TreeView IsNot Nothing AndAlso MyBase.TreeView.ImageList IsNot Nothing Then lImages = MyBase.TreeView.ImageList.ImageSize.Width + 3
                Return Math.Max(0, TextBounds.X - lImages)
            End Get
        End Property

        Public Shadows Sub EnsureVisible()
            If MyBase.TreeView IsNot Nothing Then MyBase.EnsureVisible()
        End Sub

        Public Sub BringIntoView()
            EnsureVisible()
        End Sub

        ''' <summary>Sizes follow the text by themselves here; only the images are brought up to date.</summary>
        Public Sub RecalculateAllDimensions()
            mStyle.ApplyImage()
            For Each lNode As TreeNodeAdv In mNodes
                lNode.RecalculateAllDimensions()
            Next
        End Sub

        ''' <summary>Sorts the children by text (or by tag) in SortOrder.</summary>
        Public Sub Sort(ByVal iType As TreeNodeAdvSortType)
            Dim lNodes As New List(Of TreeNodeAdv)(mNodes.ToArray())
            Dim lDescending As Boolean = SortOrder = SortOrder.Descending
            lNodes.Sort(Function(a As TreeNodeAdv, b As TreeNodeAdv)
                            Dim lResult As Integer
                            If iType = TreeNodeAdvSortType.Tag Then
                                lResult = String.Compare(Convert.ToString(a.Tag), Convert.ToString(b.Tag), StringComparison.CurrentCulture)
                            Else
                                lResult = String.Compare(a.Text, b.Text, StringComparison.CurrentCulture)
                            End If
                            If lDescending Then lResult = -lResult
                            Return lResult
                        End Function)
            Dim lStore As TreeNodeCollection = ChildStore
            lStore.Clear()
            lStore.AddRange(lNodes.ToArray())
        End Sub

        Public Shadows Sub Remove()
            If mRootOf Is Nothing Then MyBase.Remove()
        End Sub
    End Class

    ''' <summary>A tree view with a root node, multiple selection and in-place editing.</summary>
    Public Class TreeViewAdv
        Inherits TreeView
        Implements ISupportInitialize

        Private mRoot As TreeNodeAdv
        Private mSelected As New SelectedNodesCollection() With {.mTree = Me}
        Private mSelectionBase As TreeNodeAdv
        Private mSelectionMode As TreeSelectionMode = TreeSelectionMode.Single
        Private mUpdateCount As Integer
        Private mEditor As TextBox
        Private mEditNode As TreeNodeAdv
        Private mRMouseDownNode As TreeNodeAdv
        Private mPressedNode As TreeNodeAdv
        Private mBackground As Syncfusion.Drawing.BrushInfo
        Private mStateImageList As ImageList
        Private mLabelEdit As Boolean
        Private mHelpText As New Syncfusion.Windows.Forms.ToolTipAdv()
        Private mToolTip As New Syncfusion.Windows.Forms.ToolTipAdv()
        Private mInSelect As Boolean
        Private mInKeyDown As Boolean
        Private mInGotFocus As Boolean
        Private WithEvents mEditTimer As New Timer()

        Public BackgroundText As String
        Public DisplayBackgroundText As Boolean
        Public EnsureVisibleSelectedNode As Boolean = True
        Public AutoExpandOnDoubleClick As Boolean = True
        Public DragOnText As Boolean
        Public IgnoreThemeBackground As Boolean
        Public ThemesEnabled As Boolean
        Public OwnerDrawNodes As Boolean
        Public ScrollTipFormat As String
        Public KeepDottedSelection As Boolean
        Public AutoScrolling As ScrollBars = ScrollBars.Both
        Public TransparentControls As Boolean
        Public ReadOnly BaseStylePairs As New List(Of StyleNamePair)
        ''' <summary>
        ''' These two brushes are only stored here, unlike the library, which fills selected nodes
        ''' with SelectedNodeBackground, or with InactiveSelectedNodeBackground when the tree lacks
        ''' focus. In this stub the base tree marks the leading node, and ShowSelected marks the
        ''' other selected nodes with SystemColors.Highlight.
        ''' </summary>
        Public SelectedNodeBackground As New Syncfusion.Drawing.BrushInfo(SystemColors.Highlight)
        Public InactiveSelectedNodeBackground As New Syncfusion.Drawing.BrushInfo(SystemColors.Control)

        Public Shadows Event BeforeExpand As TreeViewAdvCancelableNodeEventHandler
        Public Shadows Event AfterExpand As TreeViewAdvNodeEventHandler
        Public Shadows Event BeforeCollapse As TreeViewAdvCancelableNodeEventHandler
        Public Shadows Event AfterCollapse As TreeViewAdvNodeEventHandler
        Public Shadows Event AfterSelect As EventHandler
        Public Shadows Event BeforeSelect As EventHandler(Of TreeViewAdvCancelableSelectionEventArgs)
        Public Event BeforeEdit As TreeNodeAdvBeforeEditEventHandler
        Public Event NodeEditorValidateString As TreeNodeAdvCancelableEditEventHandler
        Public Event NodeEditorValidating As TreeNodeAdvCancelableEditEventHandler
        Public Event NodeEditorValidated As TreeNodeAdvEditEventHandler
        ''' <summary>
        ''' Nothing in this stub raises BeforeNodePaint or AfterNodePaint, and OwnerDrawNodes
        ''' changes no drawing. In the library, with OwnerDrawNodes set, BeforeNodePaint comes for
        ''' each node painted so that a handler can draw it.
        ''' </summary>
        Public Event BeforeNodePaint As TreeNodeAdvPaintEventHandler
        Public Event AfterNodePaint As TreeNodeAdvPaintEventHandler
        Public Event HorizontalScroll As ScrollEventHandler
        Public Event VerticalScroll As ScrollEventHandler
        Public Event ScrollbarsVisibleChanged As EventHandler

        Public Sub New()
            MyBase.New()
            MyBase.HideSelection = False
            Root = New TreeNodeAdv()
            Controls.Add(mHelpText)
        End Sub

        Friend ReadOnly Property BaseNodes() As TreeNodeCollection
            Get
                Return MyBase.Nodes
            End Get
        End Property

        ''' <summary>The invisible node whose children are the tree's top nodes.</summary>
        Public Property Root() As TreeNodeAdv
            Get
                Return mRoot
            End Get
            Set(ByVal Value As TreeNodeAdv)
                If Value Is mRoot Then Return
                If Value Is Nothing Then Value = New TreeNodeAdv()
                ClearSelection()
                Dim lTop(MyBase.Nodes.Count - 1) As TreeNode
                MyBase.Nodes.CopyTo(lTop, 0)
                MyBase.Nodes.Clear()
                If mRoot IsNot Nothing Then
                    mRoot.mRootOf = Nothing
                    mRoot.BaseNodes.AddRange(lTop)
                End If
                Dim lChildren(Value.BaseNodes.Count - 1) As TreeNode
                Value.BaseNodes.CopyTo(lChildren, 0)
                Value.BaseNodes.Clear()
                mRoot = Value
                mRoot.mRootOf = Me
                MyBase.Nodes.AddRange(lChildren)
                ApplyImagesBelow(mRoot)
            End Set
        End Property

        Private Sub ApplyImagesBelow(ByVal iNode As TreeNodeAdv)
            For Each lNode As TreeNodeAdv In iNode.Nodes
                lNode.Style.ApplyImage()
                ApplyImagesBelow(lNode)
            Next
        End Sub

        Public Shadows ReadOnly Property Nodes() As TreeNodeAdvCollection
            Get
                Return mRoot.Nodes
            End Get
        End Property

        Public Shadows Property LabelEdit() As Boolean
            Get
                Return mLabelEdit
            End Get
            Set(ByVal Value As Boolean)
                mLabelEdit = Value
            End Set
        End Property

        ''' <summary>The images of the nodes (by the image indices of their styles).</summary>
        Public Shadows Property StateImageList() As ImageList
            Get
                Return mStateImageList
            End Get
            Set(ByVal Value As ImageList)
                mStateImageList = Value
                MyBase.ImageList = Value
            End Set
        End Property

        Public Property BackgroundColor() As Syncfusion.Drawing.BrushInfo
            Get
                Return mBackground
            End Get
            Set(ByVal Value As Syncfusion.Drawing.BrushInfo)
                mBackground = Value
                If Value IsNot Nothing AndAlso Not Value.BackColor.IsEmpty Then BackColor = Value.BackColor
            End Set
        End Property

        Public ReadOnly Property HelpTextControl() As Syncfusion.Windows.Forms.ToolTipAdv
            Get
                Return mHelpText
            End Get
        End Property

        Public ReadOnly Property ToolTipControl() As Syncfusion.Windows.Forms.ToolTipAdv
            Get
                Return mToolTip
            End Get
        End Property

        Public Overridable Property SelectionMode() As TreeSelectionMode
            Get
                Return mSelectionMode
            End Get
            Set(ByVal Value As TreeSelectionMode)
                mSelectionMode = Value
            End Set
        End Property

        Public Overridable Property RMouseDownNode() As TreeNodeAdv
            Get
                Return mRMouseDownNode
            End Get
            Set(ByVal Value As TreeNodeAdv)
                mRMouseDownNode = Value
            End Set
        End Property

#Region "Update"
        Public ReadOnly Property Updating() As Boolean
            Get
                Return mUpdateCount > 0
            End Get
        End Property

        Public Shadows Sub BeginUpdate()
            mUpdateCount += 1
            MyBase.BeginUpdate()
        End Sub

        Public Shadows Sub EndUpdate()
            If mUpdateCount > 0 Then mUpdateCount -= 1
            MyBase.EndUpdate()
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
#End Region

#Region "Selection"
        Public ReadOnly Property SelectedNodes() As SelectedNodesCollection
            Get
                Return mSelected
            End Get
        End Property

        Public Overridable Shadows Property SelectedNode() As TreeNodeAdv
            Get
                If mSelected.Count > 0 Then Return CType(mSelected(0), TreeNodeAdv)
                Return Nothing
            End Get
            Set(ByVal Value As TreeNodeAdv)
                Dim lNodes As New ArrayList()
                If Value IsNot Nothing Then lNodes.Add(Value)
                SetSelectedNode(lNodes, mSelected, TreeViewAdvAction.None, True, True)
            End Set
        End Property

        Public Sub SetSelectionBaseNode(ByVal iNode As TreeNodeAdv)
            mSelectionBase = iNode
        End Sub

        ''' <summary>Replaces the selection with iNodes (the first one leading), raising BeforeSelect and AfterSelect.</summary>
        Public Sub SetSelectedNode(ByVal iNodes As ArrayList, ByVal iCurrent As ArrayList, ByVal iAction As TreeViewAdvAction, ByVal iRaiseEvents As Boolean, ByVal iEnsureVisible As Boolean)
            Dim lNew As New ArrayList(iNodes)
            If iRaiseEvents Then
                Dim lArgs As New TreeViewAdvCancelableSelectionEventArgs(lNew)
                OnBeforeSelect(lArgs)
                If lArgs.Cancel Then Return
            End If
            ClearSelection()
            mSelected.SetAll(lNew)
            Dim lFirst As TreeNodeAdv = SelectedNode
            If lFirst IsNot Nothing AndAlso lFirst.mRootOf Is Nothing Then
                mInSelect = True
                Try
                    MyBase.SelectedNode = lFirst
                Finally
                    mInSelect = False
                End Try
                If iEnsureVisible AndAlso EnsureVisibleSelectedNode Then lFirst.EnsureVisible()
            ElseIf lFirst Is Nothing OrElse lFirst.mRootOf IsNot Nothing Then
                mInSelect = True
                MyBase.SelectedNode = Nothing
                mInSelect = False
            End If
            If iRaiseEvents Then OnAfterSelect(EventArgs.Empty)
            ' Painted after AfterSelect, which may drop nodes from SelectedNodes.
            For Each lNode As TreeNodeAdv In lNew
                ShowSelected(lNode, mSelected.Contains(lNode))
            Next
        End Sub

        Private Sub ClearSelection()
            For Each lOld As TreeNodeAdv In mSelected.ToArray(GetType(TreeNodeAdv))
                ShowSelected(lOld, False)
            Next
            mSelected.SetAll(New ArrayList())
        End Sub

        ''' <summary>Marks the further selected nodes; the leading one is marked by the tree itself.</summary>
        Private Sub ShowSelected(ByVal iNode As TreeNodeAdv, ByVal iSelected As Boolean)
            If iNode.mRootOf IsNot Nothing Then Return
            If iSelected AndAlso mSelected.Count > 1 AndAlso iNode IsNot mSelected(0) Then
                iNode.BackColor = SystemColors.Highlight
                iNode.ForeColor = SystemColors.HighlightText
            Else
                iNode.BackColor = Color.Empty
                iNode.ForeColor = iNode.NodeStyle.TextColor
            End If
        End Sub

        Private Function MayJoin(ByVal iNode As TreeNodeAdv) As Boolean
            If mSelected.Count = 0 Then Return True
            Dim lFirst As TreeNodeAdv = CType(mSelected(0), TreeNodeAdv)
            Select Case SelectionMode
                Case TreeSelectionMode.Single
                    Return False
                Case TreeSelectionMode.MultiSameParent
                    Return iNode.Parent Is lFirst.Parent
                Case TreeSelectionMode.MultiSelectSameLevel
                    Return iNode.Level = lFirst.Level
            End Select
            Return True
        End Function

        Protected Overridable Overloads Sub OnBeforeSelect(ByVal e As TreeViewAdvCancelableSelectionEventArgs)
            RaiseEvent BeforeSelect(Me, e)
        End Sub

        Protected Overridable Overloads Sub OnAfterSelect(ByVal e As EventArgs)
            RaiseEvent AfterSelect(Me, e)
        End Sub

        ''' <summary>Mono selects its top node when the tree gets the focus with nothing selected; the tree selects nothing then.</summary>
        Protected Overrides Sub OnGotFocus(ByVal e As EventArgs)
            mInGotFocus = True
            MyBase.OnGotFocus(e)
            mInGotFocus = False
        End Sub

        Protected Overrides Sub OnBeforeSelect(ByVal e As TreeViewCancelEventArgs)
            MyBase.OnBeforeSelect(e)
            If mInGotFocus AndAlso Not mInSelect Then e.Cancel = True
        End Sub

        ''' <summary>A selection made in the base tree: plain, or by the user's mouse or keys with Ctrl (toggle) or Shift (range);
        ''' one the base tree moves by itself (Mono: Unknown, e.g. off a removed node) is plain.</summary>
        Protected Overrides Sub OnAfterSelect(ByVal e As TreeViewEventArgs)
            MyBase.OnAfterSelect(e)
            If mInSelect Then Return
            Dim lNode As TreeNodeAdv = TryCast(e.Node, TreeNodeAdv)
            If lNode Is Nothing Then Return
            Dim lNodes As New ArrayList()
            Dim lModifiers As Keys = If(e.Action = TreeViewAction.ByMouse OrElse mInKeyDown, ModifierKeys, Keys.None)
            If (lModifiers And Keys.Control) = Keys.Control AndAlso MayJoin(lNode) Then
                lNodes.AddRange(mSelected)
                If lNodes.Contains(lNode) Then lNodes.Remove(lNode) Else lNodes.Insert(0, lNode)
                If lNodes.Count = 0 Then lNodes.Add(lNode)
            ElseIf (lModifiers And Keys.Shift) = Keys.Shift AndAlso mSelectionBase IsNot Nothing AndAlso MayJoin(lNode) _
                AndAlso mSelectionBase.Parent Is lNode.Parent AndAlso SelectionMode <> TreeSelectionMode.Single Then
                Dim lFrom As Integer = Math.Min(mSelectionBase.Index, lNode.Index)
                Dim lTo As Integer = Math.Max(mSelectionBase.Index, lNode.Index)
                lNodes.Add(lNode)
                For lIndex As Integer = lFrom To lTo
                    Dim lSibling As TreeNodeAdv = lNode.Parent.Nodes(lIndex)
                    If lSibling IsNot lNode Then lNodes.Add(lSibling)
                Next
            Else
                lNodes.Add(lNode)
                mSelectionBase = lNode
            End If
            SetSelectedNode(lNodes, mSelected, TreeViewAdvAction.Mouse, True, False)
        End Sub
#End Region

#Region "Expand and collapse"
        Protected Overridable Overloads Sub OnBeforeExpand(ByVal e As TreeViewAdvCancelableNodeEventArgs)
            RaiseEvent BeforeExpand(Me, e)
        End Sub

        Protected Overridable Overloads Sub OnAfterExpand(ByVal e As TreeViewAdvNodeEventArgs)
            RaiseEvent AfterExpand(Me, e)
        End Sub

        Protected Overridable Overloads Sub OnBeforeCollapse(ByVal e As TreeViewAdvCancelableNodeEventArgs)
            RaiseEvent BeforeCollapse(Me, e)
        End Sub

        Protected Overridable Overloads Sub OnAfterCollapse(ByVal e As TreeViewAdvNodeEventArgs)
            RaiseEvent AfterCollapse(Me, e)
        End Sub

        Protected Overrides Sub OnBeforeExpand(ByVal e As TreeViewCancelEventArgs)
            MyBase.OnBeforeExpand(e)
            Dim lArgs As New TreeViewAdvCancelableNodeEventArgs(CType(e.Node, TreeNodeAdv))
            OnBeforeExpand(lArgs)
            e.Cancel = lArgs.Cancel
        End Sub

        Protected Overrides Sub OnAfterExpand(ByVal e As TreeViewEventArgs)
            MyBase.OnAfterExpand(e)
            Dim lNode As TreeNodeAdv = CType(e.Node, TreeNodeAdv)
            lNode.ExpandedOnce = True
            lNode.Style.ApplyImage()
            OnAfterExpand(New TreeViewAdvNodeEventArgs(lNode))
        End Sub

        Protected Overrides Sub OnBeforeCollapse(ByVal e As TreeViewCancelEventArgs)
            MyBase.OnBeforeCollapse(e)
            Dim lArgs As New TreeViewAdvCancelableNodeEventArgs(CType(e.Node, TreeNodeAdv))
            OnBeforeCollapse(lArgs)
            e.Cancel = lArgs.Cancel
        End Sub

        Protected Overrides Sub OnAfterCollapse(ByVal e As TreeViewEventArgs)
            MyBase.OnAfterCollapse(e)
            Dim lNode As TreeNodeAdv = CType(e.Node, TreeNodeAdv)
            lNode.Style.ApplyImage()
            OnAfterCollapse(New TreeViewAdvNodeEventArgs(lNode))
        End Sub

        Protected Overridable Sub OnScrollbarsVisibleChanged(ByVal e As EventArgs)
            RaiseEvent ScrollbarsVisibleChanged(Me, e)
        End Sub
#End Region

#Region "Points and nodes"
        Public Function GetNodeAtPoint(ByVal iX As Integer, ByVal iY As Integer) As TreeNodeAdv
            Return TryCast(MyBase.GetNodeAt(iX, iY), TreeNodeAdv)
        End Function

        Public Function GetNodeAtPoint(ByVal iPoint As Point) As TreeNodeAdv
            Return GetNodeAtPoint(iPoint.X, iPoint.Y)
        End Function

        Public Function PointToNode(ByVal iPoint As Point) As TreeNodeAdv
            Return GetNodeAtPoint(iPoint.X, iPoint.Y)
        End Function

        Public Function NodeToPoint(ByVal iNode As TreeNodeAdv) As Point
            If iNode Is Nothing OrElse iNode.mRootOf IsNot Nothing Then Return Point.Empty
            Return iNode.TextBounds.Location
        End Function

        ''' <summary>The row of a node among the shown rows, or -1.</summary>
        Public Function NodeToRowIndex(ByVal iNode As TreeNodeAdv) As Integer
            Dim lRow As Integer = 0
            Dim lNode As TreeNode = If(MyBase.Nodes.Count > 0, MyBase.Nodes(0), Nothing)
            While lNode IsNot Nothing
                If lNode Is iNode Then Return lRow
                lRow += 1
                lNode = lNode.NextVisibleNode
            End While
            Return -1
        End Function
#End Region

#Region "Mouse, keys and drag"
        ''' <summary>A click on the text of the only selected node edits it, unless a second click follows.</summary>
        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            Dim lNode As TreeNodeAdv = GetNodeAtPoint(e.X, e.Y)
            mEditTimer.Stop()
            mPressedNode = lNode
            If e.Button = MouseButtons.Right Then mRMouseDownNode = lNode
            If e.Button = MouseButtons.Left AndAlso mLabelEdit AndAlso lNode IsNot Nothing AndAlso e.Clicks = 1 AndAlso _
                lNode Is SelectedNode AndAlso mSelected.Count = 1 AndAlso lNode.TextBounds.Contains(e.X, e.Y) Then
                mEditTimer.Interval = SystemInformation.DoubleClickTime
                mEditTimer.Tag = lNode
                mEditTimer.Start()
            End If
            MyBase.OnMouseDown(e)
        End Sub

        Private Sub EditTimerTickHandler(ByVal sender As Object, ByVal e As EventArgs) Handles mEditTimer.Tick
            mEditTimer.Stop()
            If mEditTimer.Tag Is SelectedNode Then BeginEdit(SelectedNode)
        End Sub

        ''' <summary>Shows the help text of the node under the mouse, if it has one.</summary>
        Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
            MyBase.OnMouseMove(e)
            Dim lNode As TreeNodeAdv = GetNodeAtPoint(e.X, e.Y)
            If lNode Is Nothing OrElse String.IsNullOrEmpty(lNode.HelpText) Then
                mHelpText.HidePopup()
            ElseIf Not mHelpText.Visible OrElse mHelpText.Text <> lNode.HelpText Then
                mHelpText.Text = lNode.HelpText
                mHelpText.ShowPopup(New Point(lNode.TextBounds.Left, lNode.TextBounds.Bottom + 2))
            End If
        End Sub

        Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
            MyBase.OnMouseLeave(e)
            mHelpText.HidePopup()
        End Sub

        ''' <summary>Mono selects nothing on a click on its own SelectedNode (the leading node); a click on its row there
        ''' decides the multi-selection as on any other node. The release that ends a drag is no click.</summary>
        Protected Overrides Sub OnNodeMouseClick(ByVal e As TreeNodeMouseClickEventArgs)
            MyBase.OnNodeMouseClick(e)
            If e.Button = MouseButtons.Left AndAlso e.Node Is MyBase.SelectedNode AndAlso e.Node Is mPressedNode AndAlso mSelected.Count > 1 AndAlso e.X <= e.Node.Bounds.Right _
                AndAlso e.X >= e.Node.Bounds.Left - If(ImageList Is Nothing, 0, ImageList.ImageSize.Width) Then
                OnAfterSelect(New TreeViewEventArgs(e.Node, TreeViewAction.ByMouse))
            End If
        End Sub

        Protected Overrides Sub OnNodeMouseDoubleClick(ByVal e As TreeNodeMouseClickEventArgs)
            If Not AutoExpandOnDoubleClick Then
                ' the base tree toggles the node after this; undo that by toggling once more first
                Dim lNode As TreeNode = e.Node
                If lNode IsNot Nothing AndAlso lNode.Nodes.Count > 0 Then
                    If lNode.IsExpanded Then lNode.Collapse() Else lNode.Expand()
                End If
            End If
            MyBase.OnNodeMouseDoubleClick(e)
        End Sub

        Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
            If e.KeyCode = Keys.F2 AndAlso mLabelEdit AndAlso SelectedNode IsNot Nothing Then
                BeginEdit(SelectedNode)
                e.Handled = True
            End If
            mInKeyDown = True
            MyBase.OnKeyDown(e)
            mInKeyDown = False
        End Sub

        ''' <summary>Over a node the drag carries the real key state (Mono gives 0): left button 1, Shift 4, Ctrl 8, Alt 32.
        ''' Scroll alone (the answer where a drop removes the dragged items) travels with the drag's allowed
        ''' effects: Mono completes only a drop whose effect the drag allowed.</summary>
        Protected Overrides Sub OnDragOver(ByVal e As DragEventArgs)
            Dim lState As Integer = If((MouseButtons And MouseButtons.Left) <> 0, 1, 0) Or If((ModifierKeys And Keys.Shift) <> 0, 4, 0) Or _
                If((ModifierKeys And Keys.Control) <> 0, 8, 0) Or If((ModifierKeys And Keys.Alt) <> 0, 32, 0)
            Dim lArgs As New DragEventArgs(e.Data, lState, e.X, e.Y, e.AllowedEffect, e.Effect)
            MyBase.OnDragOver(lArgs)
            e.Effect = lArgs.Effect
            If e.Effect = DragDropEffects.Scroll Then e.Effect = DragDropEffects.Scroll Or e.AllowedEffect
        End Sub

        Protected Overrides Sub OnDragDrop(ByVal e As DragEventArgs)
            If (e.Effect And DragDropEffects.Scroll) <> 0 Then e.Effect = DragDropEffects.Scroll
            MyBase.OnDragDrop(e)
        End Sub

        ''' <summary>Drags the selected nodes (or the pressed one) as an array of nodes. The drag starts from the
        ''' node pressed, not from the one the pointer has reached by then (which Mono names).</summary>
        Protected Overrides Sub OnItemDrag(ByVal e As ItemDragEventArgs)
            If TypeOf e.Item Is TreeNodeAdv() Then
                MyBase.OnItemDrag(e)
                Return
            End If
            Dim lNode As TreeNodeAdv = If(mPressedNode, TryCast(e.Item, TreeNodeAdv))
            mPressedNode = Nothing
            Dim lNodes() As TreeNodeAdv
            If lNode IsNot Nothing AndAlso Not mSelected.Contains(lNode) Then
                lNodes = New TreeNodeAdv() {lNode}
            Else
                lNodes = CType(mSelected.ToArray(GetType(TreeNodeAdv)), TreeNodeAdv())
            End If
            If lNodes.Length = 0 Then Return
            MyBase.OnItemDrag(New ItemDragEventArgs(e.Button, lNodes))
        End Sub
#End Region

#Region "Editing"
        Public ReadOnly Property IsEditing() As Boolean
            Get
                Return mEditNode IsNot Nothing
            End Get
        End Property

        ''' <summary>Opens a text box over the node's text, after BeforeEdit lets it.</summary>
        Public Sub BeginEdit(ByVal iNode As TreeNodeAdv)
            If iNode Is Nothing OrElse iNode.mRootOf IsNot Nothing OrElse IsEditing Then Return
            If mEditor Is Nothing Then
                mEditor = New TextBox()
                mEditor.BorderStyle = BorderStyle.FixedSingle
                mEditor.Visible = False
                Controls.Add(mEditor)
                AddHandler mEditor.KeyDown, AddressOf EditorKeyDownHandler
                AddHandler mEditor.LostFocus, AddressOf EditorLostFocusHandler
            End If
            mEditor.Text = iNode.Text
            Dim lArgs As New TreeNodeAdvBeforeEditEventArgs(iNode, mEditor)
            OnBeforeEdit(lArgs)
            If lArgs.Cancel Then Return
            mEditNode = iNode
            iNode.EnsureVisible()
            Dim lBounds As Rectangle = iNode.TextBounds
            mEditor.Font = iNode.Font
            mEditor.SetBounds(lBounds.X, lBounds.Y, Math.Max(lBounds.Width + 40, 100), lBounds.Height + 2)
            mEditor.Visible = True
            mEditor.Focus()
            mEditor.SelectAll()
        End Sub

        Protected Overridable Sub OnBeforeEdit(ByVal e As TreeNodeAdvBeforeEditEventArgs)
            RaiseEvent BeforeEdit(Me, e)
        End Sub

        Public Overloads Sub EndEdit()
            EndEdit(False)
        End Sub

        ''' <summary>Closes the editor; unless cancelled the text is validated and taken.</summary>
        Public Overridable Overloads Sub EndEdit(ByVal iCancel As Boolean)
            If mEditNode Is Nothing Then Return
            Dim lNode As TreeNodeAdv = mEditNode
            If Not iCancel Then
                Dim lArgs As New TreeNodeAdvCancelableEditEventArgs(lNode, mEditor.Text)
                RaiseEvent NodeEditorValidateString(Me, lArgs)
                If Not lArgs.Cancel Then RaiseEvent NodeEditorValidating(Me, lArgs)
                If lArgs.Cancel AndAlso lArgs.ContinueEditing Then Return
                If Not lArgs.Cancel Then
                    mEditNode = Nothing
                    mEditor.Visible = False
                    lNode.Text = mEditor.Text
                    OnNodeEditorValidated(New TreeNodeAdvEditEventArgs(lNode, mEditor.Text))
                    Focus()
                    Return
                End If
            End If
            mEditNode = Nothing
            mEditor.Visible = False
            Focus()
        End Sub

        Protected Overridable Sub OnNodeEditorValidated(ByVal e As TreeNodeAdvEditEventArgs)
            RaiseEvent NodeEditorValidated(Me, e)
        End Sub

        Private Sub EditorKeyDownHandler(ByVal sender As Object, ByVal e As KeyEventArgs)
            If e.KeyCode = Keys.Enter Then
                e.Handled = True
                EndEdit(False)
            ElseIf e.KeyCode = Keys.Escape Then
                e.Handled = True
                EndEdit(True)
            End If
        End Sub

        Private Sub EditorLostFocusHandler(ByVal sender As Object, ByVal e As EventArgs)
            If IsEditing Then EndEdit(False)
        End Sub
#End Region

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            If DisplayBackgroundText AndAlso Not String.IsNullOrEmpty(BackgroundText) AndAlso MyBase.Nodes.Count = 0 Then
                TextRenderer.DrawText(e.Graphics, BackgroundText, Font, ClientRectangle, SystemColors.GrayText, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.WordBreak)
            End If
        End Sub
    End Class

    ''' <summary>The selected nodes of a tree, the leading one first. Nodes taken out (Remove comes through RemoveAt) go
    ''' through the tree, which paints them as not selected and moves its own selection to the new leading node.</summary>
    Public Class SelectedNodesCollection
        Inherits ArrayList
        Friend mTree As TreeViewAdv

        Public Overrides Sub RemoveAt(ByVal iIndex As Integer)
            Dim lNodes As New ArrayList(Me)
            lNodes.RemoveAt(iIndex)
            If mTree Is Nothing Then SetAll(lNodes) Else mTree.SetSelectedNode(lNodes, Me, TreeViewAdvAction.None, False, False)
        End Sub

        Public Overrides Sub Clear()
            If mTree Is Nothing Then MyBase.Clear() Else mTree.SetSelectedNode(New ArrayList(), Me, TreeViewAdvAction.None, False, False)
        End Sub

        Friend Sub SetAll(ByVal iNodes As ArrayList)
            MyBase.Clear()
            MyBase.AddRange(iNodes)
        End Sub
    End Class

    Public Class QueryAllowedPositionsEventArgs
        Inherits EventArgs
        Public ReadOnly HighlightNode As TreeNodeAdv
        Public ReadOnly NewDropPosition As TreeViewDropPositions
        Public AllowedPositions As TreeViewDropPositions
        Public ShowSelectionHighlight As Boolean
        Public Sub New(ByVal iNode As TreeNodeAdv, ByVal iPosition As TreeViewDropPositions)
            HighlightNode = iNode
            NewDropPosition = iPosition
            AllowedPositions = TreeViewDropPositions.AboveNode Or TreeViewDropPositions.BelowNode Or TreeViewDropPositions.OnNode
            ShowSelectionHighlight = iPosition = TreeViewDropPositions.OnNode
        End Sub
    End Class
    Public Delegate Sub QueryAllowedPositionsEventHandler(ByVal sender As Object, ByVal e As QueryAllowedPositionsEventArgs)

    ''' <summary>Marks the node under a drag, tells the drop position (above, on or below) and opens a node held over.</summary>
    Public Class TreeViewAdvDragHighlightTracker
        Private mTree As TreeViewAdv
        Private mNode As TreeNodeAdv
        Private mPosition As TreeViewDropPositions = TreeViewDropPositions.None
        Private mBackColor As Color
        Private WithEvents mTimer As New Timer()
        Public WaitTimeBeforeExpand As Integer = 1000
        Public EdgeSensitivityOnTop As Integer
        Public EdgeSensitivityAtBottom As Integer

        Public Event QueryAllowedPositionsForNode As QueryAllowedPositionsEventHandler

        Public Sub New(ByVal iTree As TreeViewAdv)
            mTree = iTree
        End Sub

        Public ReadOnly Property HighlightNode() As TreeNodeAdv
            Get
                Return mNode
            End Get
        End Property

        Public ReadOnly Property DropPosition() As TreeViewDropPositions
            Get
                Return mPosition
            End Get
        End Property

        ''' <summary>Highlights iNode for a drop at iPoint (client coordinates of the tree).</summary>
        Public Sub SetHighlightNode(ByVal iNode As TreeNodeAdv, ByVal iPoint As Point)
            If iNode Is Nothing Then
                ClearHighlightNode()
                Return
            End If
            Dim lPosition As TreeViewDropPositions = TreeViewDropPositions.OnNode
            Dim lBounds As Rectangle = iNode.Bounds
            Dim lArgs As New QueryAllowedPositionsEventArgs(iNode, lPosition)
            RaiseEvent QueryAllowedPositionsForNode(Me, lArgs)
            If EdgeSensitivityOnTop > 0 AndAlso iPoint.Y < lBounds.Y + EdgeSensitivityOnTop Then
                lPosition = TreeViewDropPositions.AboveNode
            ElseIf EdgeSensitivityAtBottom > 0 AndAlso iPoint.Y >= lBounds.Bottom - EdgeSensitivityAtBottom Then
                lPosition = TreeViewDropPositions.BelowNode
            End If
            If (lArgs.AllowedPositions And lPosition) = 0 Then
                For Each lTry As TreeViewDropPositions In New TreeViewDropPositions() {TreeViewDropPositions.OnNode, TreeViewDropPositions.BelowNode, TreeViewDropPositions.AboveNode}
                    If (lArgs.AllowedPositions And lTry) <> 0 Then
                        lPosition = lTry
                        Exit For
                    End If
                Next
            End If
            If iNode IsNot mNode Then
                ClearHighlightNode()
                mNode = iNode
                mBackColor = iNode.BackColor
                mTimer.Stop()
                If WaitTimeBeforeExpand > 0 Then
                    mTimer.Interval = WaitTimeBeforeExpand
                    mTimer.Start()
                End If
            End If
            mPosition = lPosition
            iNode.BackColor = If(lPosition = TreeViewDropPositions.OnNode, SystemColors.Highlight, SystemColors.ControlLight)
        End Sub

        Public Sub ClearHighlightNode()
            mTimer.Stop()
            If mNode IsNot Nothing Then mNode.BackColor = mBackColor
            mNode = Nothing
            mPosition = TreeViewDropPositions.None
        End Sub

        Private Sub TimerTickHandler(ByVal sender As Object, ByVal e As EventArgs) Handles mTimer.Tick
            mTimer.Stop()
            If mNode IsNot Nothing AndAlso mPosition = TreeViewDropPositions.OnNode AndAlso mNode.Nodes.Count > 0 Then mNode.Expanded = True
        End Sub
    End Class

End Namespace
