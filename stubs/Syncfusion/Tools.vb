' Stands in for the outside library's smaller tool controls: gradient panel, status bar and its
' panels, task bar with boxes and link items, wizard pages and the task pane that shows them, and
' the combo box that drops down any control. Each is built on the plain WinForms control that does
' the same job.
Imports System.ComponentModel

Namespace Syncfusion.Windows.Forms.Tools

    Public Enum HorzFlowAlign
        Left = 0
        Right = 1
    End Enum

    ''' <summary>A panel with a background brush and a border.</summary>
    Public Class GradientPanel
        Inherits Panel
        Implements ISupportInitialize
        Private mBackground As Syncfusion.Drawing.BrushInfo
        Public Border3DStyle As Border3DStyle = Border3DStyle.Sunken
        Public BorderColor As Color = Color.Black

        Public Property BackgroundColor() As Syncfusion.Drawing.BrushInfo
            Get
                Return mBackground
            End Get
            Set(ByVal Value As Syncfusion.Drawing.BrushInfo)
                mBackground = Value
                If Value IsNot Nothing AndAlso Not Value.BackColor.IsEmpty Then BackColor = Value.BackColor
                Invalidate()
            End Set
        End Property

        Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
            If mBackground IsNot Nothing Then
                mBackground.Fill(e.Graphics, ClientRectangle)
            Else
                MyBase.OnPaintBackground(e)
            End If
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    ''' <summary>A status bar: its panels side by side, the right-aligned ones at the right end.</summary>
    Public Class StatusBarAdv
        Inherits GradientPanel
        Public BorderSides As Border3DSide = Border3DSide.All
        Public BorderSingle As ButtonBorderStyle
        Public CustomLayoutBounds As Rectangle
        Public Spacing As Size

        Protected Overrides Sub OnControlAdded(ByVal e As ControlEventArgs)
            MyBase.OnControlAdded(e)
            Dim lPanel As StatusBarAdvPanel = TryCast(e.Control, StatusBarAdvPanel)
            If lPanel IsNot Nothing Then lPanel.Dock = If(lPanel.HAlign = HorzFlowAlign.Right, DockStyle.Right, DockStyle.Fill)
        End Sub
    End Class

    ''' <summary>One field of a status bar: a text and an icon.</summary>
    Public Class StatusBarAdvPanel
        Inherits Label
        Implements ISupportInitialize
        Private mHAlign As HorzFlowAlign
        Private mIcon As Icon
        Private mAlignment As HorizontalAlignment
        Public BackgroundColor As Syncfusion.Drawing.BrushInfo
        Public BorderColor As Color
        Public Shadows PreferredSize As Size

        Public Sub New()
            TextAlign = ContentAlignment.MiddleLeft
            ImageAlign = ContentAlignment.MiddleLeft
        End Sub

        Public Property HAlign() As HorzFlowAlign
            Get
                Return mHAlign
            End Get
            Set(ByVal Value As HorzFlowAlign)
                mHAlign = Value
                If TypeOf Parent Is StatusBarAdv Then Dock = If(Value = HorzFlowAlign.Right, DockStyle.Right, DockStyle.Fill)
            End Set
        End Property

        Public Property Alignment() As HorizontalAlignment
            Get
                Return mAlignment
            End Get
            Set(ByVal Value As HorizontalAlignment)
                mAlignment = Value
                Select Case Value
                    Case HorizontalAlignment.Right : TextAlign = ContentAlignment.MiddleRight
                    Case HorizontalAlignment.Center : TextAlign = ContentAlignment.MiddleCenter
                    Case Else : TextAlign = ContentAlignment.MiddleLeft
                End Select
            End Set
        End Property

        Public Property Icon() As Icon
            Get
                Return mIcon
            End Get
            Set(ByVal Value As Icon)
                mIcon = Value
                If Value Is Nothing Then Image = Nothing Else Image = New Icon(Value, 16, 16).ToBitmap()
                If Image IsNot Nothing Then TextAlign = ContentAlignment.MiddleRight
            End Set
        End Property

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

#Region "Task bar"
    Public Class XPTaskBarItemClickArgs
        Inherits EventArgs
        Public ReadOnly XPTaskBarItem As XPTaskBarItem
        Public Sub New(ByVal iItem As XPTaskBarItem)
            XPTaskBarItem = iItem
        End Sub
    End Class
    Public Delegate Sub XPTaskBarItemClickHandler(ByVal sender As Object, ByVal e As XPTaskBarItemClickArgs)

    Public Delegate Sub SyncfusionPropertyChangedEventHandler(ByVal sender As Object, ByVal e As Syncfusion.ComponentModel.SyncfusionPropertyChangedEventArgs)

    ''' <summary>A task of a task bar box: a text shown as a link, with an image.</summary>
    Public Class XPTaskBarItem
        Private mText As String = ""
        Private mImageIndex As Integer = -1
        Public ForeColor As Color
        Public Tag As Object
        Public ToolTipText As String

        Friend Event PropertyChanged As SyncfusionPropertyChangedEventHandler

        Public Sub New()
        End Sub

        Public Sub New(ByVal iText As String, ByVal iForeColor As Color, ByVal iImageIndex As Integer, ByVal iTag As Object, ByVal iToolTip As String)
            mText = iText
            ForeColor = iForeColor
            mImageIndex = iImageIndex
            Tag = iTag
            ToolTipText = iToolTip
        End Sub

        Public Property Text() As String
            Get
                Return mText
            End Get
            Set(ByVal Value As String)
                Dim lOld As String = mText
                mText = Value
                OnPropertyChanged(New Syncfusion.ComponentModel.SyncfusionPropertyChangedEventArgs(Syncfusion.ComponentModel.PropertyChangeEffect.PropertyNotification, "Text", lOld, Value))
            End Set
        End Property

        Public Property ImageIndex() As Integer
            Get
                Return mImageIndex
            End Get
            Set(ByVal Value As Integer)
                Dim lOld As Integer = mImageIndex
                mImageIndex = Value
                OnPropertyChanged(New Syncfusion.ComponentModel.SyncfusionPropertyChangedEventArgs(Syncfusion.ComponentModel.PropertyChangeEffect.PropertyNotification, "ImageIndex", lOld, Value))
            End Set
        End Property

        ''' <summary>Tells the collections holding this item of a change.</summary>
        Protected Overridable Sub OnPropertyChanged(ByVal e As Syncfusion.ComponentModel.SyncfusionPropertyChangedEventArgs)
            RaiseEvent PropertyChanged(Me, e)
        End Sub
    End Class

    ''' <summary>The items of a task bar box; tells of added, removed and changed items.</summary>
    Public Class XPTaskBarItemsCollection
        Implements IEnumerable

        Private mItems As New List(Of XPTaskBarItem)

        Public Event CollectionChanged As CollectionChangeEventHandler
        Public Event ItemPropertyChanged As SyncfusionPropertyChangedEventHandler

        Public ReadOnly Property Count() As Integer
            Get
                Return mItems.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal iIndex As Integer) As XPTaskBarItem
            Get
                Return mItems(iIndex)
            End Get
        End Property

        Public Function Add(ByVal iItem As XPTaskBarItem) As Integer
            mItems.Add(iItem)
            AddHandler iItem.PropertyChanged, AddressOf ItemChangedHandler
            RaiseEvent CollectionChanged(Me, New CollectionChangeEventArgs(CollectionChangeAction.Add, iItem))
            Return mItems.Count - 1
        End Function

        Public Sub AddRange(ByVal iItems() As XPTaskBarItem)
            For Each lItem As XPTaskBarItem In iItems
                Add(lItem)
            Next
        End Sub

        Public Sub AddRange(ByVal iItems As XPTaskBarItemsCollection)
            For Each lItem As XPTaskBarItem In iItems.mItems.ToArray()
                Add(lItem)
            Next
        End Sub

        Public Sub Remove(ByVal iItem As XPTaskBarItem)
            If mItems.Remove(iItem) Then
                RemoveHandler iItem.PropertyChanged, AddressOf ItemChangedHandler
                RaiseEvent CollectionChanged(Me, New CollectionChangeEventArgs(CollectionChangeAction.Remove, iItem))
            End If
        End Sub

        Public Sub Clear()
            For Each lItem As XPTaskBarItem In mItems
                RemoveHandler lItem.PropertyChanged, AddressOf ItemChangedHandler
            Next
            mItems.Clear()
            RaiseEvent CollectionChanged(Me, New CollectionChangeEventArgs(CollectionChangeAction.Refresh, Nothing))
        End Sub

        Public Function Contains(ByVal iItem As XPTaskBarItem) As Boolean
            Return mItems.Contains(iItem)
        End Function

        Private Sub ItemChangedHandler(ByVal sender As Object, ByVal e As Syncfusion.ComponentModel.SyncfusionPropertyChangedEventArgs)
            RaiseEvent ItemPropertyChanged(sender, e)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mItems.ToArray().GetEnumerator()
        End Function
    End Class

    ''' <summary>A box of a task bar: a header with the box's text and one link per item.</summary>
    Public Class XPTaskBarBox
        Inherits Panel

        Private WithEvents mItems As New XPTaskBarItemsCollection()
        Private mHeader As New Label()
        Private mList As New FlowLayoutPanel()
        Private mCollapsed As Boolean
        Private mImageList As ImageList
        Private mItemBackColor As Color = SystemColors.Window
        ''' <summary>
        ''' AnimationDelay and AnimationPositionsCount are stored but never read in this stub, so
        ''' Collapsed hides or shows the item list at once, unlike Syncfusion's XPTaskBarBox, which
        ''' animates the collapse and expand in steps set by these two values.
        ''' </summary>
        Public AnimationDelay As Integer
        Public AnimationPositionsCount As Integer
        Public HeaderImageIndex As Integer = -1
        Public HitTaskBoxArea As Boolean
        Public ShowCollapseButton As Boolean = True

        Public Event ItemClick As XPTaskBarItemClickHandler

        Public Sub New()
            mHeader.Dock = DockStyle.Top
            mHeader.Height = 22
            mHeader.TextAlign = ContentAlignment.MiddleLeft
            mHeader.Font = New Font(Control.DefaultFont, FontStyle.Bold)
            mHeader.BackColor = SystemColors.ControlLight
            AddHandler mHeader.Click, AddressOf HeaderClickHandler
            mList.Dock = DockStyle.Fill
            mList.FlowDirection = FlowDirection.TopDown
            mList.WrapContents = False
            mList.Padding = New Padding(6, 2, 2, 2)
            mList.BackColor = mItemBackColor
            Controls.Add(mList)
            Controls.Add(mHeader)
            Margin = New Padding(0, 0, 0, 8)
            Height = mHeader.Height
        End Sub

        Public ReadOnly Property Items() As XPTaskBarItemsCollection
            Get
                Return mItems
            End Get
        End Property

        Public Overrides Property Text() As String
            Get
                Return MyBase.Text
            End Get
            Set(ByVal Value As String)
                MyBase.Text = Value
                mHeader.Text = Value
            End Set
        End Property

        Public Property HeaderFont() As Font
            Get
                Return mHeader.Font
            End Get
            Set(ByVal Value As Font)
                mHeader.Font = Value
            End Set
        End Property

        Public Property HeaderForeColor() As Color
            Get
                Return mHeader.ForeColor
            End Get
            Set(ByVal Value As Color)
                mHeader.ForeColor = Value
            End Set
        End Property

        Public Property HeaderBackColor() As Color
            Get
                Return mHeader.BackColor
            End Get
            Set(ByVal Value As Color)
                mHeader.BackColor = Value
            End Set
        End Property

        Public Property ItemBackColor() As Color
            Get
                Return mItemBackColor
            End Get
            Set(ByVal Value As Color)
                mItemBackColor = Value
                mList.BackColor = Value
            End Set
        End Property

        Public Property ImageList() As ImageList
            Get
                Return mImageList
            End Get
            Set(ByVal Value As ImageList)
                mImageList = Value
                Rebuild()
            End Set
        End Property

        ''' <summary>True when only the header shows; a click on the header toggles it.</summary>
        Public Property Collapsed() As Boolean
            Get
                Return mCollapsed
            End Get
            Set(ByVal Value As Boolean)
                mCollapsed = Value
                Rebuild()
            End Set
        End Property

        Private Sub HeaderClickHandler(ByVal sender As Object, ByVal e As EventArgs)
            If ShowCollapseButton Then Collapsed = Not mCollapsed
        End Sub

        Private Sub ItemsChangedHandler(ByVal sender As Object, ByVal e As CollectionChangeEventArgs) Handles mItems.CollectionChanged
            Rebuild()
        End Sub

        Private Sub ItemPropertyChangedHandler(ByVal sender As Object, ByVal e As Syncfusion.ComponentModel.SyncfusionPropertyChangedEventArgs) Handles mItems.ItemPropertyChanged
            Rebuild()
        End Sub

        ''' <summary>Shows one link per item and sizes the box to them.</summary>
        Private Sub Rebuild()
            mList.SuspendLayout()
            For Each lOld As Control In New ArrayList(mList.Controls)
                lOld.Dispose()
            Next
            mList.Controls.Clear()
            For Each lItem As XPTaskBarItem In mItems
                Dim lLink As New LinkLabel()
                lLink.Text = lItem.Text
                lLink.AutoSize = True
                lLink.Tag = lItem
                If Not lItem.ForeColor.IsEmpty Then lLink.LinkColor = lItem.ForeColor
                If mImageList IsNot Nothing AndAlso lItem.ImageIndex >= 0 AndAlso lItem.ImageIndex < mImageList.Images.Count Then
                    lLink.Image = mImageList.Images(lItem.ImageIndex)
                    lLink.ImageAlign = ContentAlignment.MiddleLeft
                    lLink.Padding = New Padding(mImageList.ImageSize.Width + 2, 0, 0, 0)
                End If
                AddHandler lLink.LinkClicked, AddressOf LinkClickedHandler
                mList.Controls.Add(lLink)
            Next
            mList.ResumeLayout()
            mList.Visible = Not mCollapsed
            Dim lHeight As Integer = mHeader.Height
            If Not mCollapsed Then
                lHeight += mList.Padding.Vertical
                For Each lLink As Control In mList.Controls
                    lHeight += lLink.PreferredSize.Height + lLink.Margin.Vertical
                Next
            End If
            Height = lHeight
        End Sub

        Private Sub LinkClickedHandler(ByVal sender As Object, ByVal e As LinkLabelLinkClickedEventArgs)
            OnItemClick(New XPTaskBarItemClickArgs(CType(CType(sender, Control).Tag, XPTaskBarItem)))
        End Sub

        Protected Overridable Sub OnItemClick(ByVal e As XPTaskBarItemClickArgs)
            RaiseEvent ItemClick(Me, e)
        End Sub
    End Class

    ''' <summary>A column of task bar boxes.</summary>
    Public Class XPTaskBar
        Inherits Panel
        Implements ISupportInitialize
        ''' <summary>
        ''' AutoPersistStates is never read here, so the collapsed state of each box is neither
        ''' saved nor restored in this stub, unlike Syncfusion's XPTaskBar, which keeps those states
        ''' between runs when this is true.
        ''' </summary>
        Public AutoPersistStates As Boolean
        ''' <summary>
        ''' ThemesEnabled is never read in this stub, so the task bar and its boxes always draw as
        ''' plain WinForms panels, unlike Syncfusion's XPTaskBar, which draws with the system visual
        ''' styles when this is true.
        ''' </summary>
        Public ThemesEnabled As Boolean

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            SuspendLayout()
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            ResumeLayout(True)
        End Sub

        Protected Overrides Sub OnControlAdded(ByVal e As ControlEventArgs)
            MyBase.OnControlAdded(e)
            e.Control.Dock = DockStyle.Top
        End Sub
    End Class
#End Region

#Region "Wizard and task pane"
    Public Class WizardPageSelectEventArgs
        Inherits EventArgs
        Public ReadOnly Page As WizardPage
        Public Sub New(ByVal iPage As WizardPage)
            Page = iPage
        End Sub
    End Class
    Public Delegate Sub WizardPageSelectEventHandler(ByVal sender As Object, ByVal e As WizardPageSelectEventArgs)

    ''' <summary>The panel that holds the pages; one page shows at a time.</summary>
    Public Class WizardContainer
        Inherits Panel
        Protected Overrides Sub OnControlAdded(ByVal e As ControlEventArgs)
            MyBase.OnControlAdded(e)
            If TypeOf e.Control Is WizardPage Then
                e.Control.Dock = DockStyle.Fill
                e.Control.Visible = Controls.Count = 1
            End If
        End Sub
    End Class

    Public Class WizardPage
        Inherits Panel
        Public NextPage As WizardPage
        Public PreviousPage As WizardPage
        Public LayoutName As String = ""
    End Class

    Public Class XPTaskPage
        Inherits WizardPage
        Implements ISupportInitialize
        Private mBackground As Syncfusion.Drawing.BrushInfo
        Public Title As String = ""
        Public BorderColor As Color

        Public Property BackgroundColor() As Syncfusion.Drawing.BrushInfo
            Get
                Return mBackground
            End Get
            Set(ByVal Value As Syncfusion.Drawing.BrushInfo)
                mBackground = Value
                If Value IsNot Nothing AndAlso Not Value.BackColor.IsEmpty Then BackColor = Value.BackColor
            End Set
        End Property

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            SuspendLayout()
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            ResumeLayout(True)
        End Sub
    End Class

    ''' <summary>Shows one task page at a time under a header with its title and a menu of all pages.</summary>
    Public Class XPTaskPane
        Inherits Panel
        Implements ISupportInitialize

        Private mHeader As New Panel()
        Private mHeaderLabel As New Label()
        Private mMenuButton As New Button()
        Private mHeaderMenuItem As New Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem()
        Private mUpScroll As New Control()
        Private mDownScroll As New Control()
        Private mPages As XPTaskPage() = New XPTaskPage() {}
        Private mContainer As WizardContainer
        Private mSelected As WizardPage
        Private mMenu As New ContextMenuStrip()

        Public Event AfterPageSelect As WizardPageSelectEventHandler

        Public Sub New()
            mHeader.Height = 22
            mHeader.Dock = DockStyle.Top
            mHeaderLabel.Dock = DockStyle.Fill
            mHeaderLabel.TextAlign = ContentAlignment.MiddleLeft
            mHeaderLabel.Font = New Font(Control.DefaultFont, FontStyle.Bold)
            mMenuButton.Dock = DockStyle.Right
            mMenuButton.Width = 22
            mMenuButton.Text = "v"
            mMenuButton.FlatStyle = FlatStyle.Flat
            AddHandler mMenuButton.Click, AddressOf MenuButtonClickHandler
            mHeader.Controls.Add(mHeaderLabel)
            mHeader.Controls.Add(mMenuButton)
            Controls.Add(mUpScroll)
            Controls.Add(mDownScroll)
            Controls.Add(mHeader)
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            SuspendLayout()
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            ResumeLayout(True)
        End Sub

        Public ReadOnly Property Header() As Panel
            Get
                Return mHeader
            End Get
        End Property

        Public ReadOnly Property HeaderLabel() As Label
            Get
                Return mHeaderLabel
            End Get
        End Property

        ''' <summary>The menu of the header: one item per page.</summary>
        Public ReadOnly Property HeaderMenuItem() As Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem
            Get
                Return mHeaderMenuItem
            End Get
        End Property

        Public ReadOnly Property UpScroll() As Control
            Get
                Return mUpScroll
            End Get
        End Property

        Public ReadOnly Property DownScroll() As Control
            Get
                Return mDownScroll
            End Get
        End Property

        Public Property TaskPanePageContainer() As WizardContainer
            Get
                Return mContainer
            End Get
            Set(ByVal Value As WizardContainer)
                mContainer = Value
                If mContainer IsNot Nothing Then mContainer.BringToFront()
            End Set
        End Property

        Public Property TaskPages() As XPTaskPage()
            Get
                Return mPages
            End Get
            Set(ByVal Value As XPTaskPage())
                mPages = If(Value, New XPTaskPage() {})
                mHeaderMenuItem.Items.Clear()
                For Each lPage As XPTaskPage In mPages
                    Dim lItem As New Syncfusion.Windows.Forms.Tools.XPMenus.BarItem()
                    lItem.Text = lPage.Title
                    lItem.Tag = lPage
                    AddHandler lItem.Click, AddressOf PageItemClickHandler
                    mHeaderMenuItem.Items.Add(lItem)
                Next
                If mSelected Is Nothing AndAlso mPages.Length > 0 Then
                    SelectedPage = mPages(0)
                Else
                    For Each lPage As XPTaskPage In mPages
                        lPage.Visible = lPage Is mSelected
                    Next
                End If
            End Set
        End Property

        Public ReadOnly Property WizardPages() As WizardPage()
            Get
                Return mPages
            End Get
        End Property

        ''' <summary>The page that shows; setting another raises AfterPageSelect.</summary>
        Public Property SelectedPage() As WizardPage
            Get
                Return mSelected
            End Get
            Set(ByVal Value As WizardPage)
                If Value Is mSelected Then Return
                mSelected = Value
                For Each lPage As XPTaskPage In mPages
                    lPage.Visible = lPage Is Value
                Next
                If TypeOf Value Is XPTaskPage Then mHeaderLabel.Text = CType(Value, XPTaskPage).Title
                If Value IsNot Nothing Then Value.BringToFront()
                RaiseEvent AfterPageSelect(Me, New WizardPageSelectEventArgs(Value))
            End Set
        End Property

        Private Sub MenuButtonClickHandler(ByVal sender As Object, ByVal e As EventArgs)
            mMenu.Items.Clear()
            For Each lItem As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem In mHeaderMenuItem.Items
                Dim lPage As XPTaskPage = TryCast(lItem.Tag, XPTaskPage)
                If lPage IsNot Nothing Then lItem.Text = lPage.Title
            Next
            mHeaderMenuItem.FillDropDown(mMenu.Items, mHeaderMenuItem.Manager)
            mMenu.Show(mMenuButton, New Point(0, mMenuButton.Height))
        End Sub

        Private Sub PageItemClickHandler(ByVal sender As Object, ByVal e As EventArgs)
            SelectedPage = CType(CType(sender, Syncfusion.Windows.Forms.Tools.XPMenus.BarItem).Tag, WizardPage)
        End Sub
    End Class
#End Region

#Region "Combo drop down"
    ''' <summary>The drop-down part of a ComboDropDown.</summary>
    Public Class PopupControlContainer
        Private mOwner As ComboDropDown
        Friend Sub New(ByVal iOwner As ComboDropDown)
            mOwner = iOwner
        End Sub
        Public Sub HidePopup(ByVal iCloseType As Syncfusion.Windows.Forms.PopupCloseType)
            mOwner.DroppedDown = False
        End Sub
    End Class

    ''' <summary>A combo box whose list is any control (PopupControl), shown in a drop-down.</summary>
    Public Class ComboDropDown
        Inherits UserControl
        Implements ISupportInitialize

        Private mText As New TextBox()
        Private mButton As New Button()
        Private mDropDown As ToolStripDropDown
        Private mHost As ToolStripControlHost
        Private mPopupControl As Control
        Private mContainer As PopupControlContainer
        Private mStyle As ComboBoxStyle = ComboBoxStyle.DropDown
        Public SuppressDropDownEvent As Boolean
        Public IgnoreThemeBackground As Boolean

        Public Event DropDown As EventHandler

        Public Sub New()
            mContainer = New PopupControlContainer(Me)
            mButton.Dock = DockStyle.Right
            mButton.Width = 18
            mButton.Text = "v"
            mButton.FlatStyle = FlatStyle.Flat
            mButton.TabStop = False
            AddHandler mButton.Click, AddressOf ButtonClickHandler
            mText.Dock = DockStyle.Fill
            mText.BorderStyle = BorderStyle.None
            AddHandler mText.Click, AddressOf TextClickHandler
            AddHandler mText.PreviewKeyDown, AddressOf TextPreviewKeyDownHandler
            Controls.Add(mText)
            Controls.Add(mButton)
            BorderStyle = BorderStyle.FixedSingle
            Height = 21
        End Sub

        Public Overrides Property Text() As String
            Get
                Return mText.Text
            End Get
            Set(ByVal Value As String)
                mText.Text = Value
            End Set
        End Property

        Public Property DropDownStyle() As ComboBoxStyle
            Get
                Return mStyle
            End Get
            Set(ByVal Value As ComboBoxStyle)
                mStyle = Value
                mText.ReadOnly = Value = ComboBoxStyle.DropDownList
            End Set
        End Property

        Public Property PopupControl() As Control
            Get
                Return mPopupControl
            End Get
            Set(ByVal Value As Control)
                mPopupControl = Value
            End Set
        End Property

        Public ReadOnly Property PopupContainer() As PopupControlContainer
            Get
                Return mContainer
            End Get
        End Property

        ''' <summary>Shows or hides the drop-down with the popup control, as wide as the combo.</summary>
        Public Property DroppedDown() As Boolean
            Get
                Return mDropDown IsNot Nothing AndAlso mDropDown.Visible
            End Get
            Set(ByVal Value As Boolean)
                If Value = DroppedDown Then Return
                If Not Value Then
                    mDropDown.Close()
                    Return
                End If
                If mPopupControl Is Nothing Then Return
                If Not SuppressDropDownEvent Then RaiseEvent DropDown(Me, EventArgs.Empty)
                If mDropDown Is Nothing Then
                    mDropDown = New ToolStripDropDown()
                    mDropDown.Padding = Padding.Empty
                End If
                If mHost Is Nothing OrElse mHost.Control IsNot mPopupControl Then
                    mDropDown.Items.Clear()
                    mHost = New ToolStripControlHost(mPopupControl)
                    mHost.Margin = Padding.Empty
                    mHost.Padding = Padding.Empty
                    mDropDown.Items.Add(mHost)
                End If
                mPopupControl.Visible = True
                mHost.Size = New Size(Width, Math.Max(mPopupControl.Height, 150))
                mDropDown.Show(Me, New Point(0, Height))
                mPopupControl.Focus()
            End Set
        End Property

        Private Sub ButtonClickHandler(ByVal sender As Object, ByVal e As EventArgs)
            DroppedDown = Not DroppedDown
        End Sub

        Private Sub TextClickHandler(ByVal sender As Object, ByVal e As EventArgs)
            If mStyle = ComboBoxStyle.DropDownList Then DroppedDown = Not DroppedDown
        End Sub

        Private Sub TextPreviewKeyDownHandler(ByVal sender As Object, ByVal e As PreviewKeyDownEventArgs)
            OnPreviewKeyDown(e)
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class
#End Region

End Namespace
