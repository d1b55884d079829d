' Stands in for the outside library's XP-style menus and toolbars (bar manager, bars, bar items,
' popup menus), built on MenuStrip, ToolStrip and ContextMenuStrip. A bar item is one command that
' can stand in several menus and bars; each place gets its own strip item, kept in step with it.
Imports System.ComponentModel
Imports System.Collections.Specialized

Namespace Syncfusion.Windows.Forms.Tools.XPMenus

    ''' <summary>Bar style bits; only the main menu's designer value (58) carries MainMenu.</summary>
    <Flags()> Public Enum BarStyle
        None = 0
        MainMenu = 32
    End Enum

    Public Enum PaintStyle
        [Default] = 0
        Office = 1
    End Enum

    Public Enum ParentBarItemStyle
        [Default] = 0
        ImageSideBar = 1
    End Enum

    Public Class BarItemClickedEventArgs
        Inherits EventArgs
        Private mItem As BarItem
        Public Sub New(ByVal iItem As BarItem)
            mItem = iItem
        End Sub
        Public ReadOnly Property ClickedBarItem() As BarItem
            Get
                Return mItem
            End Get
        End Property
    End Class
    Public Delegate Sub BarItemClickedEventHandler(ByVal sender As Object, ByVal args As BarItemClickedEventArgs)

    Public Class ListBarItemClickedEventArgs
        Inherits EventArgs
        Private mIndex As Integer
        Public Sub New(ByVal iIndex As Integer)
            mIndex = iIndex
        End Sub
        Public ReadOnly Property IndexClicked() As Integer
            Get
                Return mIndex
            End Get
        End Property
    End Class

    Public Class ProvideFontInfoEventArgs
        Inherits EventArgs
        Public Font As Font
        Public Sub New(ByVal iFont As Font)
            Font = iFont
        End Sub
    End Class

    ''' <summary>A list of bar items; every change is told to the owner so that its strips follow.</summary>
    Public Class BarItems
        Inherits ArrayList
        Private mOwner As Object
        Friend Sub New(ByVal iOwner As Object)
            mOwner = iOwner
        End Sub
        Private Sub Changed()
            If TypeOf mOwner Is Bar Then
                CType(mOwner, Bar).Refresh()
            ElseIf TypeOf mOwner Is ParentBarItem Then
                CType(mOwner, ParentBarItem).RefreshViews()
            End If
        End Sub
        Public Overrides Function Add(ByVal value As Object) As Integer
            Add = MyBase.Add(value)
            Changed()
        End Function
        Public Overrides Sub AddRange(ByVal c As ICollection)
            MyBase.AddRange(c)
            Changed()
        End Sub
        Public Overrides Sub Insert(ByVal index As Integer, ByVal value As Object)
            MyBase.Insert(index, value)
            Changed()
        End Sub
        Public Overrides Sub Remove(ByVal obj As Object)
            MyBase.Remove(obj)
            Changed()
        End Sub
        Public Overrides Sub RemoveAt(ByVal index As Integer)
            MyBase.RemoveAt(index)
            Changed()
        End Sub
        Public Overrides Sub Clear()
            MyBase.Clear()
            If TypeOf mOwner Is ParentBarItem Then CType(mOwner, ParentBarItem).mMergedSeparators.Clear()
            Changed()
        End Sub
        ''' <summary>The item with this ID, or Nothing.</summary>
        Public Function FindItem(ByVal iID As String) As BarItem
            For Each lItem As BarItem In Me
                If lItem.ID = iID Then Return lItem
            Next
            Return Nothing
        End Function
    End Class

    ''' <summary>A command of the menus and toolbars.</summary>
    <DesignTimeVisible(False), ToolboxItem(False)> _
    Public Class BarItem
        Inherits Component

        Protected mViews As New List(Of ToolStripItem)
        Private mText As String = ""
        Private mVisible As Boolean = True
        Private mEnabled As Boolean = True
        Private mChecked As Boolean
        Private mShortcut As Shortcut = Shortcut.None
        Private mTag As Object
        Private mImageIndex As Integer = -1
        Private mImageList As ImageList
        Private mTooltip As String = ""

        Public Event Click As EventHandler

        Public ID As String = ""
        Public CategoryIndex As Integer
        Public CustomTextFont As Font
        Public MergeOrder As Integer
        Public PaintStyle As PaintStyle
        Public Style As Syncfusion.Windows.Forms.VisualStyle
        Public Manager As BarManager

        Public Property Text() As String
            Get
                Return mText
            End Get
            Set(ByVal Value As String)
                mText = If(Value, "")
                For Each lView As ToolStripItem In mViews
                    If TypeOf lView Is ToolStripMenuItem Then
                        lView.Text = mText
                    Else
                        lView.ToolTipText = ToolTipOf()
                        If lView.DisplayStyle = ToolStripItemDisplayStyle.Text Then lView.Text = mText.Replace("&", "")
                    End If
                Next
            End Set
        End Property

        Public Overridable Property Visible() As Boolean
            Get
                Return mVisible
            End Get
            Set(ByVal Value As Boolean)
                mVisible = Value
                For Each lView As ToolStripItem In mViews
                    lView.Visible = Value
                Next
            End Set
        End Property

        Public Overridable Property Enabled() As Boolean
            Get
                Return mEnabled
            End Get
            Set(ByVal Value As Boolean)
                mEnabled = Value
                For Each lView As ToolStripItem In mViews
                    lView.Enabled = Value
                Next
            End Set
        End Property

        Public Property Checked() As Boolean
            Get
                Return mChecked
            End Get
            Set(ByVal Value As Boolean)
                mChecked = Value
                For Each lView As ToolStripItem In mViews
                    If TypeOf lView Is ToolStripMenuItem Then CType(lView, ToolStripMenuItem).Checked = Value
                    If TypeOf lView Is ToolStripButton Then CType(lView, ToolStripButton).Checked = Value
                Next
            End Set
        End Property

        ''' <summary>The key that clicks the item; it works through the main menu.</summary>
        Public Overridable Property Shortcut() As Shortcut
            Get
                Return mShortcut
            End Get
            Set(ByVal Value As Shortcut)
                mShortcut = Value
                For Each lView As ToolStripItem In mViews
                    If TypeOf lView Is ToolStripMenuItem Then ApplyShortcut(CType(lView, ToolStripMenuItem))
                Next
            End Set
        End Property

        Public ReadOnly Property ShortcutText() As String
            Get
                If mShortcut = Shortcut.None Then Return ""
                Return TypeDescriptor.GetConverter(GetType(Keys)).ConvertToString(CType(mShortcut, Keys))
            End Get
        End Property

        Public Overridable Property Tag() As Object
            Get
                Return mTag
            End Get
            Set(ByVal Value As Object)
                mTag = Value
            End Set
        End Property

        Public Property ImageIndex() As Integer
            Get
                Return mImageIndex
            End Get
            Set(ByVal Value As Integer)
                mImageIndex = Value
                For Each lView As ToolStripItem In mViews
                    ApplyImage(lView)
                Next
            End Set
        End Property

        Public Property ImageList() As ImageList
            Get
                Return mImageList
            End Get
            Set(ByVal Value As ImageList)
                mImageList = Value
                ImageIndex = mImageIndex
            End Set
        End Property

        Public Property Tooltip() As String
            Get
                Return mTooltip
            End Get
            Set(ByVal Value As String)
                mTooltip = If(Value, "")
                For Each lView As ToolStripItem In mViews
                    lView.ToolTipText = ToolTipOf()
                Next
            End Set
        End Property

        Private Function ToolTipOf() As String
            If mTooltip.Trim() <> "" Then Return mTooltip
            Return mText.Replace("&", "")
        End Function

        Private Function ImageOf() As Image
            Dim lList As ImageList = mImageList
            If lList Is Nothing AndAlso Manager IsNot Nothing Then lList = Manager.ImageList
            If lList IsNot Nothing AndAlso mImageIndex >= 0 AndAlso mImageIndex < lList.Images.Count Then
                Return lList.Images(mImageIndex)
            End If
            Return Nothing
        End Function

        Private Sub ApplyShortcut(ByVal iItem As ToolStripMenuItem)
            Dim lKeys As Keys = CType(mShortcut, Keys)
            If iItem.Owner Is Nothing OrElse TypeOf iItem.Owner Is MenuStrip OrElse TypeOf iItem.OwnerItem Is ToolStripMenuItem Then
                Try
                    iItem.ShortcutKeys = lKeys
                Catch ex As ArgumentException
                    iItem.ShortcutKeyDisplayString = ShortcutText
                End Try
            End If
        End Sub

        ''' <summary>Clicks the item as the user would.</summary>
        Public Sub PerformClick()
            OnItemClicked(EventArgs.Empty)
        End Sub

        ''' <summary>Raises Click and tells the manager.</summary>
        Protected Overridable Sub OnItemClicked(ByVal args As EventArgs)
            RaiseEvent Click(Me, args)
            If Manager IsNot Nothing Then Manager.RaiseItemClicked(Me)
        End Sub

        Protected Overridable Sub OnProvideFontInfo(ByVal args As ProvideFontInfoEventArgs)
        End Sub

        ''' <summary>Makes the strip item that shows this item in a menu (iInMenu) or a toolbar.</summary>
        Friend Overridable Function CreateView(ByVal iInMenu As Boolean, ByVal iManager As BarManager) As ToolStripItem
            If Manager Is Nothing Then Manager = iManager
            Dim lView As ToolStripItem
            If iInMenu Then
                Dim lMenu As New ToolStripMenuItem(mText)
                lMenu.Checked = mChecked
                If CustomTextFont IsNot Nothing Then lMenu.Font = CustomTextFont
                lView = lMenu
            Else
                Dim lButton As New ToolStripButton()
                lButton.DisplayStyle = ToolStripItemDisplayStyle.Image
                lButton.Checked = mChecked
                lView = lButton
            End If
            InitView(lView)
            If iInMenu Then
                Dim lArgs As New ProvideFontInfoEventArgs(lView.Font)
                OnProvideFontInfo(lArgs)
                If lArgs.Font IsNot Nothing Then lView.Font = lArgs.Font
            End If
            AddHandler lView.Click, AddressOf ViewClickHandler
            Return lView
        End Function

        ''' <summary>Shows the item's image; a toolbar button without one shows the text instead.</summary>
        Private Sub ApplyImage(ByVal iView As ToolStripItem)
            iView.Image = ImageOf()
            If TypeOf iView Is ToolStripMenuItem Then Return
            If iView.Image Is Nothing Then
                iView.DisplayStyle = ToolStripItemDisplayStyle.Text
                iView.Text = mText.Replace("&", "")
            Else
                iView.DisplayStyle = ToolStripItemDisplayStyle.Image
            End If
        End Sub

        Protected Sub InitView(ByVal iView As ToolStripItem)
            ApplyImage(iView)
            iView.Visible = mVisible
            iView.Enabled = mEnabled
            iView.ToolTipText = ToolTipOf()
            iView.Tag = Me
            mViews.Add(iView)
            AddHandler iView.Disposed, AddressOf ViewDisposedHandler
            If TypeOf iView Is ToolStripMenuItem Then ApplyShortcut(CType(iView, ToolStripMenuItem))
        End Sub

        Private Sub ViewDisposedHandler(ByVal sender As Object, ByVal e As EventArgs)
            mViews.Remove(CType(sender, ToolStripItem))
        End Sub

        ''' <summary>Empties a strip, its submenus included, so that no item keeps updating its old views.</summary>
        Friend Shared Sub ForgetViews(ByVal iItems As ToolStripItemCollection)
            For Each lOld As ToolStripItem In New ArrayList(iItems)
                If TypeOf lOld Is ToolStripDropDownItem Then ForgetViews(CType(lOld, ToolStripDropDownItem).DropDownItems)
                If TypeOf lOld.Tag Is BarItem Then CType(lOld.Tag, BarItem).mViews.Remove(lOld)
            Next
            iItems.Clear()
        End Sub

        Private Sub ViewClickHandler(ByVal sender As Object, ByVal e As EventArgs)
            If mVisible AndAlso mEnabled Then OnItemClicked(e)
        End Sub
    End Class

    ''' <summary>A bar item that opens a submenu of further items.</summary>
    Public Class ParentBarItem
        Inherits BarItem

        Private mItems As BarItems
        Public ReadOnly SeparatorIndices As New List(Of Integer)
        Public ParentStyle As ParentBarItemStyle

        Public Event BeforePopup As CancelEventHandler
        Public Event PopupClosed As EventHandler

        Public Sub New()
            mItems = New BarItems(Me)
        End Sub

        Public ReadOnly Property Items() As BarItems
            Get
                Return mItems
            End Get
        End Property

        ''' <summary>Merges in the items of another parent that are not here yet, ordered by their MergeOrder
        ''' (equal orders keep the order of merging), with a separator before the first of them where both have
        ''' items, before those the source separates and before an item they are put in front of; a separator
        ''' stays with the item it stands before. Items.Clear forgets them again.</summary>
        Public Sub MergeItems(ByVal iSource As ParentBarItem)
            If iSource Is Nothing Then Return
            Dim lFirst As Boolean = True
            For lIndex As Integer = 0 To iSource.Items.Count - 1
                Dim lItem As BarItem = CType(iSource.Items(lIndex), BarItem)
                If mItems.Contains(lItem) Then Continue For
                If (lFirst AndAlso mItems.Count > 0) OrElse (Not lFirst AndAlso iSource.SeparatorIndices.Contains(lIndex)) Then mMergedSeparators.Add(lItem)
                Dim lAt As Integer = mItems.Count
                While lAt > 0 AndAlso CType(mItems(lAt - 1), BarItem).MergeOrder > lItem.MergeOrder
                    lAt -= 1
                End While
                If lAt < mItems.Count AndAlso Not mMergedSeparators.Contains(CType(mItems(lAt), BarItem)) Then mMergedSeparators.Add(CType(mItems(lAt), BarItem))
                mItems.Insert(lAt, lItem)
                lFirst = False
            Next
        End Sub

        Friend ReadOnly mMergedSeparators As New List(Of BarItem)

        Public Overridable Sub OnPopupClosed(ByVal args As EventArgs)
            RaiseEvent PopupClosed(Me, args)
        End Sub

        ''' <summary>Raises BeforePopup; True when the popup may open.</summary>
        Friend Function DoBeforePopup() As Boolean
            Dim lArgs As New CancelEventArgs()
            RaiseEvent BeforePopup(Me, lArgs)
            Return Not lArgs.Cancel
        End Function

        Friend Overrides Function CreateView(ByVal iInMenu As Boolean, ByVal iManager As BarManager) As ToolStripItem
            If Manager Is Nothing Then Manager = iManager
            Dim lView As ToolStripDropDownItem
            If iInMenu Then
                lView = New ParentMenuItem(Text)
                If CustomTextFont IsNot Nothing Then lView.Font = CustomTextFont
            Else
                lView = New ToolStripSplitButton()
                lView.DisplayStyle = ToolStripItemDisplayStyle.Image
                AddHandler CType(lView, ToolStripSplitButton).ButtonClick, AddressOf SplitClickHandler
            End If
            InitView(lView)
            FillDropDown(lView.DropDownItems, Manager)
            AddHandler lView.DropDownOpening, AddressOf DropDownOpeningHandler
            AddHandler lView.DropDownClosed, AddressOf DropDownClosedHandler
            Return lView
        End Function

        ''' <summary>Fills a strip with views of the items, separators between them.</summary>
        Friend Sub FillDropDown(ByVal iTarget As ToolStripItemCollection, ByVal iManager As BarManager)
            BarItem.ForgetViews(iTarget)
            For lIndex As Integer = 0 To mItems.Count - 1
                Dim lItem As BarItem = CType(mItems(lIndex), BarItem)
                If lIndex > 0 AndAlso (SeparatorIndices.Contains(lIndex) OrElse mMergedSeparators.Contains(lItem)) Then iTarget.Add(New ToolStripSeparator())
                If TypeOf lItem Is ListBarItem Then
                    For Each lView As ToolStripItem In CType(lItem, ListBarItem).CreateViews(iManager)
                        iTarget.Add(lView)
                    Next
                Else
                    iTarget.Add(lItem.CreateView(True, iManager))
                End If
            Next
        End Sub

        Friend Sub RefreshViews()
            For Each lView As ToolStripItem In mViews.ToArray()
                If TypeOf lView Is ToolStripDropDownItem Then FillDropDown(CType(lView, ToolStripDropDownItem).DropDownItems, Manager)
            Next
        End Sub

        Private Sub DropDownOpeningHandler(ByVal sender As Object, ByVal e As EventArgs)
            Dim lView As ToolStripDropDownItem = CType(sender, ToolStripDropDownItem)
            If DoBeforePopup() Then
                FillDropDown(lView.DropDownItems, Manager)
            Else
                lView.DropDownItems.Clear()
            End If
        End Sub

        Private Sub DropDownClosedHandler(ByVal sender As Object, ByVal e As EventArgs)
            OnPopupClosed(EventArgs.Empty)
        End Sub

        Private Sub SplitClickHandler(ByVal sender As Object, ByVal e As EventArgs)
            If Visible AndAlso Enabled Then OnItemClicked(e)
        End Sub
    End Class

    ''' <summary>The menu entry of a parent item: its shortcut runs the item's click as other shortcuts do
    ''' (WinForms only opens the submenu of an entry that has one), on the keys of the entry's own window.</summary>
    Friend Class ParentMenuItem
        Inherits ToolStripMenuItem

        Public Sub New(ByVal iText As String)
            MyBase.New(iText)
        End Sub

        Protected Overrides Function ProcessCmdKey(ByRef m As Message, ByVal keyData As Keys) As Boolean
            Dim lTop As ToolStripItem = Me
            While lTop.OwnerItem IsNot Nothing
                lTop = lTop.OwnerItem
            End While
            Dim lSource As Control = Control.FromHandle(m.HWnd)
            If Enabled AndAlso keyData <> Keys.None AndAlso keyData = ShortcutKeys AndAlso lSource IsNot Nothing AndAlso lTop.Owner IsNot Nothing _
                AndAlso lSource.TopLevelControl Is lTop.Owner.TopLevelControl Then
                If CType(Tag, BarItem).Visible Then CType(Tag, BarItem).PerformClick()
                Return True
            End If
            Return MyBase.ProcessCmdKey(m, keyData)
        End Function
    End Class

    ''' <summary>A bar item that shows one menu entry per caption; a click tells the index.</summary>
    Public Class ListBarItem
        Inherits BarItem

        Public ReadOnly ChildCaptions As New StringCollection()
        Public UseNumberedList As Boolean = True

        Friend Overridable Function CreateViews(ByVal iManager As BarManager) As List(Of ToolStripItem)
            If Manager Is Nothing Then Manager = iManager
            Dim lViews As New List(Of ToolStripItem)
            For lIndex As Integer = 0 To ChildCaptions.Count - 1
                Dim lText As String = ChildCaptions(lIndex)
                If UseNumberedList Then lText = String.Format("&{0} {1}", lIndex + 1, lText)
                Dim lView As New ToolStripMenuItem(lText)
                lView.Tag = lIndex
                lView.Visible = Visible
                lView.Enabled = Enabled
                AddHandler lView.Click, AddressOf EntryClickHandler
                lViews.Add(lView)
            Next
            Return lViews
        End Function

        Private Sub EntryClickHandler(ByVal sender As Object, ByVal e As EventArgs)
            OnItemClicked(New ListBarItemClickedEventArgs(CInt(CType(sender, ToolStripItem).Tag)))
        End Sub
    End Class

    ''' <summary>A list of the manager's toolbars; a click shows or hides one.</summary>
    Public Class ToolbarListBarItem
        Inherits ListBarItem

        Friend Overrides Function CreateViews(ByVal iManager As BarManager) As List(Of ToolStripItem)
            If Manager Is Nothing Then Manager = iManager
            Dim lViews As New List(Of ToolStripItem)
            If Manager Is Nothing Then Return lViews
            For Each lBar As Bar In Manager.Bars
                If lBar Is Manager.MainMenuBar Then Continue For
                Dim lControl As CommandBar = Manager.GetBarControl(lBar)
                Dim lView As New ToolStripMenuItem(If(lBar.Caption <> "", lBar.Caption, lBar.BarName))
                lView.Checked = lControl IsNot Nothing AndAlso lControl.Visible
                lView.Tag = lBar
                AddHandler lView.Click, AddressOf BarClickHandler
                lViews.Add(lView)
            Next
            Return lViews
        End Function

        Private Sub BarClickHandler(ByVal sender As Object, ByVal e As EventArgs)
            Dim lControl As CommandBar = Manager.GetBarControl(CType(CType(sender, ToolStripItem).Tag, Bar))
            If lControl IsNot Nothing Then lControl.Visible = Not lControl.Visible
        End Sub
    End Class

    ''' <summary>A menu bar or toolbar: its items in order.</summary>
    Public Class Bar
        Private mItems As BarItems
        Private mManager As BarManager
        Public BarName As String = ""
        Public Caption As String = ""
        Public BarStyle As BarStyle
        Public AllowCustomizing As Boolean
        Public AllowHiding As Boolean = True
        Public AllowItemsReorderOnShrunk As Boolean
        Public ReadOnly SeparatorIndices As New List(Of Integer)

        Public Sub New(ByVal iManager As BarManager, ByVal iBarName As String)
            mItems = New BarItems(Me)
            mManager = iManager
            BarName = iBarName
        End Sub

        Public ReadOnly Property Items() As BarItems
            Get
                Return mItems
            End Get
        End Property

        Public Property Manager() As BarManager
            Get
                Return mManager
            End Get
            Set(ByVal Value As BarManager)
                mManager = Value
            End Set
        End Property

        Friend Sub Refresh()
            If mManager IsNot Nothing Then mManager.RefreshBar(Me)
        End Sub
    End Class

    ''' <summary>The strip that shows a bar on the form.</summary>
    Public Class CommandBarExt
        Inherits Syncfusion.Windows.Forms.Tools.CommandBar
        Private mBar As Bar
        Friend Sub New(ByVal iBar As Bar)
            mBar = iBar
        End Sub
        Public ReadOnly Property Bar() As Bar
            Get
                Return mBar
            End Get
        End Property
    End Class

    ''' <summary>The bars of a form, their items and the click event of all of them.</summary>
    Public Class BarManager
        Inherits Component
        Implements ISupportInitialize

        Private mItems As New BarItems(Nothing)
        Private mBars As New BarCollection(Me)
        Private mForm As Form
        Private mControls As New Dictionary(Of Bar, CommandBar)
        Private mInitCount As Integer
        Private mImageList As ImageList
        Private mToolbarRow As FlowLayoutPanel

        Public Event ItemClicked As BarItemClickedEventHandler

        Public ReadOnly Categories As New StringCollection()
        Public ReadOnly CategoriesToIgnoreInCustDialog As New List(Of Integer)
        ''' <summary>
        ''' These customization and partial-menu fields are only stored and never read in this stub.
        ''' It offers no customization dialog, keeps nothing between runs and always shows full
        ''' menus, whereas Syncfusion's bar manager acts on these settings.
        ''' </summary>
        Public AllowUserRenaming As Boolean
        Public AutoLoadToolBarPositions As Boolean
        Public AutoPersistCustomization As Boolean
        Public CurrentBaseFormType As String
        Public EnableCustomizing As Boolean
        Public ExpandPartialMenusAfterDelay As Boolean
        Public Font As Font
        Public LargeImageList As ImageList
        Public PartialMenusResetDelay As Integer
        Public ResetCustomization As Boolean
        Public ShowItemsInCustomizationDialog As Boolean
        ''' <summary>
        ''' Style is stored but never read here, so the strips keep the plain ToolStrip look. In
        ''' Syncfusion, this setting changes how the bars and menus are drawn.
        ''' </summary>
        Public Style As Syncfusion.Windows.Forms.VisualStyle
        ''' <summary>Saved bar positions; kept, not applied (bars take the rows that the program sets).</summary>
        Public BarPositionInfo As System.IO.MemoryStream

        Public Sub New()
        End Sub

        Public Sub New(ByVal iForm As Form)
            Form = iForm
        End Sub

        Public ReadOnly Property Items() As BarItems
            Get
                Return mItems
            End Get
        End Property

        Public ReadOnly Property Bars() As BarCollection
            Get
                Return mBars
            End Get
        End Property

        Public Property Form() As Form
            Get
                Return mForm
            End Get
            Set(ByVal Value As Form)
                mForm = Value
                If mInitCount = 0 Then RefreshAll()
            End Set
        End Property

        Public Property ImageList() As ImageList
            Get
                Return mImageList
            End Get
            Set(ByVal Value As ImageList)
                mImageList = Value
                For Each lItem As BarItem In mItems
                    lItem.ImageIndex = lItem.ImageIndex
                Next
            End Set
        End Property

        ''' <summary>The bar whose style marks it as the main menu, else the first bar.</summary>
        Public ReadOnly Property MainMenuBar() As Bar
            Get
                For Each lBar As Bar In mBars
                    If (lBar.BarStyle And BarStyle.MainMenu) = BarStyle.MainMenu Then Return lBar
                Next
                If mBars.Count > 0 Then Return CType(mBars(0), Bar)
                Return Nothing
            End Get
        End Property

        ''' <summary>The strip of a bar, made when first asked for.</summary>
        Public Function GetBarControl(ByVal iBar As Bar) As CommandBar
            If iBar Is Nothing OrElse Not mBars.Contains(iBar) Then Return Nothing
            Dim lControl As CommandBar = Nothing
            If Not mControls.TryGetValue(iBar, lControl) Then
                lControl = New CommandBarExt(iBar)
                lControl.Manager = Me
                lControl.Text = iBar.BarName
                If iBar Is MainMenuBar Then
                    lControl.Dock = DockStyle.Top
                Else
                    lControl.Dock = DockStyle.None
                    lControl.GripStyle = ToolStripGripStyle.Visible
                    lControl.AutoSize = True
                End If
                If Font IsNot Nothing Then lControl.Font = Font
                mControls(iBar) = lControl
                FillBar(iBar, lControl)
                HostControl(lControl)
            End If
            Return lControl
        End Function

        ''' <summary>Puts a strip on the form: the main menu at the top, toolbars in a row under it.</summary>
        Friend Sub HostControl(ByVal iControl As CommandBar)
            If mForm Is Nothing Then Return
            If TypeOf iControl Is CommandBarExt AndAlso CType(iControl, CommandBarExt).Bar Is MainMenuBar Then
                If iControl.Parent IsNot mForm Then mForm.Controls.Add(iControl)
                If mForm.MainMenuStrip Is Nothing Then mForm.MainMenuStrip = iControl
                If mToolbarRow IsNot Nothing Then mToolbarRow.SendToBack()
                iControl.SendToBack()
            Else
                If mToolbarRow Is Nothing Then
                    mToolbarRow = New FlowLayoutPanel()
                    mToolbarRow.Dock = DockStyle.Top
                    mToolbarRow.AutoSize = True
                    mToolbarRow.WrapContents = True
                    mToolbarRow.Margin = New Padding(0)
                    mForm.Controls.Add(mToolbarRow)
                    mToolbarRow.SendToBack()
                    Dim lMain As Bar = MainMenuBar
                    If lMain IsNot Nothing AndAlso mControls.ContainsKey(lMain) Then mControls(lMain).SendToBack()
                End If
                If iControl.Parent IsNot mToolbarRow Then mToolbarRow.Controls.Add(iControl)
            End If
        End Sub

        Private Sub FillBar(ByVal iBar As Bar, ByVal iControl As CommandBar)
            Dim lInMenu As Boolean = iBar Is MainMenuBar
            BarItem.ForgetViews(iControl.Items)
            For lIndex As Integer = 0 To iBar.Items.Count - 1
                If lIndex > 0 AndAlso iBar.SeparatorIndices.Contains(lIndex) Then iControl.Items.Add(New ToolStripSeparator())
                Dim lItem As BarItem = CType(iBar.Items(lIndex), BarItem)
                If lItem.Manager Is Nothing Then lItem.Manager = Me
                iControl.Items.Add(lItem.CreateView(lInMenu, Me))
            Next
            If Not lInMenu Then iControl.CalcCommandBarMaxLength(0)
        End Sub

        Friend Sub RefreshBar(ByVal iBar As Bar)
            If mInitCount > 0 Then Return
            Dim lControl As CommandBar = Nothing
            If mControls.TryGetValue(iBar, lControl) Then
                FillBar(iBar, lControl)
            ElseIf mForm IsNot Nothing AndAlso mBars.Contains(iBar) Then
                GetBarControl(iBar)
            End If
        End Sub

        Friend Sub RemoveBar(ByVal iBar As Bar)
            Dim lControl As CommandBar = Nothing
            If mControls.TryGetValue(iBar, lControl) Then
                mControls.Remove(iBar)
                If lControl.Parent IsNot Nothing Then lControl.Parent.Controls.Remove(lControl)
                lControl.Dispose()
            End If
        End Sub

        Private Sub RefreshAll()
            If mForm Is Nothing Then Return
            For Each lItem As BarItem In mItems
                If lItem.Manager Is Nothing Then lItem.Manager = Me
            Next
            For Each lBar As Bar In mBars
                RefreshBar(lBar)
            Next
        End Sub

        Friend Sub RaiseItemClicked(ByVal iItem As BarItem)
            RaiseEvent ItemClicked(Me, New BarItemClickedEventArgs(iItem))
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            mInitCount += 1
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            mInitCount = Math.Max(0, mInitCount - 1)
            If mInitCount = 0 Then RefreshAll()
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                For Each lBar As Bar In New List(Of Bar)(mControls.Keys)
                    RemoveBar(lBar)
                Next
                If mToolbarRow IsNot Nothing Then mToolbarRow.Dispose()
                mToolbarRow = Nothing
            End If
            MyBase.Dispose(disposing)
        End Sub
    End Class

    ''' <summary>The bars of a manager; a bar taken out leaves the form.</summary>
    Public Class BarCollection
        Inherits ArrayList
        Private mManager As BarManager
        Friend Sub New(ByVal iManager As BarManager)
            mManager = iManager
        End Sub
        Public Overrides Function Add(ByVal value As Object) As Integer
            Add = MyBase.Add(value)
            CType(value, Bar).Manager = mManager
            mManager.RefreshBar(CType(value, Bar))
        End Function
        Public Overrides Sub Remove(ByVal obj As Object)
            MyBase.Remove(obj)
            mManager.RemoveBar(CType(obj, Bar))
        End Sub
    End Class

    ''' <summary>The bar manager of a main window.</summary>
    Public Class MainFrameBarManager
        Inherits BarManager
        Public Sub New(ByVal iForm As Form)
            MyBase.New(iForm)
        End Sub
        Public Sub New(ByVal iContainer As IContainer, ByVal iForm As Form)
            MyBase.New(iForm)
            If iContainer IsNot Nothing Then iContainer.Add(Me)
        End Sub
    End Class

    ''' <summary>A context menu showing the items of a parent bar item.</summary>
    Public Class PopupMenu
        Inherits Component

        Friend ReadOnly Strip As New ContextMenuStrip()
        Private mPrepared As Boolean
        Public ParentBarItem As ParentBarItem
        ''' <summary>
        ''' SynchronousPopup is never read in this stub. Show always returns at once, because
        ''' ContextMenuStrip.Show does not wait for the menu to close. In Syncfusion, this flag
        ''' makes the popup show synchronously.
        ''' </summary>
        Public SynchronousPopup As Boolean

        Public Event BeforePopup As CancelEventHandler

        Public Sub New()
            AddHandler Strip.Opening, AddressOf OpeningHandler
            AddHandler Strip.Closed, AddressOf ClosedHandler
        End Sub

        Public Sub New(ByVal iContainer As IContainer)
            Me.New()
            If iContainer IsNot Nothing Then iContainer.Add(Me)
        End Sub

        Public ReadOnly Property IsShowing() As Boolean
            Get
                Return Strip.Visible
            End Get
        End Property

        ''' <summary>Raises BeforePopup (of the menu, then of its parent item) and fills the strip; False when cancelled or empty.</summary>
        Private Function Prepare() As Boolean
            Dim lArgs As New CancelEventArgs()
            RaiseEvent BeforePopup(Me, lArgs)
            If lArgs.Cancel OrElse ParentBarItem Is Nothing Then Return False
            If Not ParentBarItem.DoBeforePopup() Then Return False
            ParentBarItem.FillDropDown(Strip.Items, ParentBarItem.Manager)
            Return Strip.Items.Count > 0
        End Function

        ''' <summary>Shows the menu at a point of a control, unless BeforePopup cancels it; the menu takes the mouse, so the release is no click on the control.</summary>
        Public Sub Show(ByVal iControl As Control, ByVal iLocation As Point)
            If Not Prepare() Then Return
            mPrepared = True
            iControl.Capture = False
            Strip.Show(iControl, iLocation)
        End Sub

        Public Sub Hide()
            Strip.Close()
        End Sub

        ''' <summary>A right click on a control that has this menu opens it here.</summary>
        Private Sub OpeningHandler(ByVal sender As Object, ByVal e As CancelEventArgs)
            If mPrepared Then
                mPrepared = False
                e.Cancel = False
            Else
                e.Cancel = Not Prepare()
            End If
        End Sub

        Private Sub ClosedHandler(ByVal sender As Object, ByVal e As ToolStripDropDownClosedEventArgs)
            If ParentBarItem IsNot Nothing Then ParentBarItem.OnPopupClosed(EventArgs.Empty)
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then Strip.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

    ''' <summary>Gives controls a popup menu, opened by a right click or the context-menu key.</summary>
    Public Class PopupMenusManager
        Inherits Component

        Public Sub New()
        End Sub

        Public Sub New(ByVal iContainer As IContainer)
            If iContainer IsNot Nothing Then iContainer.Add(Me)
        End Sub

        ''' <summary>Sets (or with Nothing removes) the popup menu of a control.</summary>
        Public Sub SetXPContextMenu(ByVal iControl As Control, ByVal iMenu As PopupMenu)
            If iControl Is Nothing Then Return
            If iMenu Is Nothing Then iControl.ContextMenuStrip = Nothing Else iControl.ContextMenuStrip = iMenu.Strip
        End Sub
    End Class

    ''' <summary>A toolbar placed in a form or control, showing the items of a bar.</summary>
    Public Class XPToolBar
        Inherits ToolStrip

        Private mBar As Bar
        Public BackgroundColor As Syncfusion.Drawing.BrushInfo
        Public Style As Syncfusion.Windows.Forms.VisualStyle

        Public Sub New()
            MyBase.New()
        End Sub

        Public Property Bar() As Bar
            Get
                Return mBar
            End Get
            Set(ByVal Value As Bar)
                mBar = Value
                BarItem.ForgetViews(Items)
                If mBar Is Nothing Then Return
                For lIndex As Integer = 0 To mBar.Items.Count - 1
                    If lIndex > 0 AndAlso mBar.SeparatorIndices.Contains(lIndex) Then Items.Add(New ToolStripSeparator())
                    Items.Add(CType(mBar.Items(lIndex), BarItem).CreateView(False, mBar.Manager))
                Next
            End Set
        End Property
    End Class

End Namespace
