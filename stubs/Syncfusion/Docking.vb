' Stands in for the outside library's docking manager: it docks the panes of a form at its
' sides, each group of panes a panel with a splitter and a tab control (one tab a pane), panes
' docked "Tabbed" onto another share its tabs, panes docked at a side of another split its group.
Imports System.ComponentModel

Namespace Syncfusion.Windows.Forms.Tools

    Public Enum DockingStyle
        Top = 1
        Bottom = 2
        Left = 3
        Right = 4
        Tabbed = 5
    End Enum

    ''' <summary>A group of docked panes: a panel holding the tabs of the panes.</summary>
    Public Class DockHost
        Inherits Panel
        Friend ReadOnly Tabs As New TabControlAdv()
        Friend Splitter As Splitter
        Public Sub New()
            Tabs.Dock = DockStyle.Fill
            Controls.Add(Tabs)
        End Sub
    End Class

    ''' <summary>The tabs of a group of docked panes.</summary>
    Public Class TabControlAdv
        Inherits TabControl
    End Class

    Public Class DockingManager
        Inherits Component
        Implements ISupportInitialize

        ''' <summary>What the manager knows of one pane.</summary>
        Private Class PaneInfo
            Public Control As Control
            Public Page As TabPage
            Public Host As DockHost
            Public Visible As Boolean = True
            Public CloseButton As Boolean = True
            Public Index As Integer
        End Class

        Private mPanes As New Dictionary(Of Control, PaneInfo)
        Private mHostForm As Form
        Private mImageList As ImageList
        Private mTabHeight As Integer
        Private mFillHost As DockHost
        Private mLockCount As Integer

        Public DockToFill As Boolean
        Public ShowToolTips As Boolean
        Public ThemesEnabled As Boolean
        Public AutoHideEnabled As Boolean
        Public PersistState As Boolean
        Public ShowCaptionImages As Boolean
        Public MenuButtonEnabled As Boolean
        Public VisualStyle As Syncfusion.Windows.Forms.VisualStyle

        Public Sub New()
        End Sub

        Public Sub New(ByVal iContainer As IContainer)
            If iContainer IsNot Nothing Then iContainer.Add(Me)
        End Sub

        Public Property HostForm() As Form
            Get
                Return mHostForm
            End Get
            Set(ByVal Value As Form)
                mHostForm = Value
            End Set
        End Property

        Public Property ImageList() As ImageList
            Get
                Return mImageList
            End Get
            Set(ByVal Value As ImageList)
                mImageList = Value
                For Each lInfo As PaneInfo In mPanes.Values
                    If lInfo.Host IsNot Nothing Then lInfo.Host.Tabs.ImageList = Value
                Next
            End Set
        End Property

        Public Property DockTabHeight() As Integer
            Get
                Return mTabHeight
            End Get
            Set(ByVal Value As Integer)
                mTabHeight = Value
            End Set
        End Property

        Private Function InfoOf(ByVal iControl As Control) As PaneInfo
            Dim lInfo As PaneInfo = Nothing
            If iControl Is Nothing Then Return Nothing
            If Not mPanes.TryGetValue(iControl, lInfo) Then
                lInfo = New PaneInfo()
                lInfo.Control = iControl
                lInfo.Page = New TabPage(iControl.Text)
                lInfo.Page.Tag = iControl
                mPanes(iControl) = lInfo
            End If
            Return lInfo
        End Function

        Private Function NewHost() As DockHost
            Dim lHost As New DockHost()
            lHost.Tabs.ImageList = mImageList
            lHost.Tabs.ShowToolTips = ShowToolTips
            If mTabHeight > 0 Then lHost.Tabs.ItemSize = New Size(0, mTabHeight)
            Return lHost
        End Function

        ''' <summary>Docks iControl at a side of iTarget (the host form or a docked pane), or as another tab of iTarget's group.</summary>
        Public Function DockControl(ByVal iControl As Control, ByVal iTarget As Control, ByVal iStyle As DockingStyle, ByVal iSize As Integer) As Boolean
            If iControl Is Nothing OrElse iTarget Is Nothing Then Return False
            If mHostForm Is Nothing Then mHostForm = iControl.FindForm()
            Dim lInfo As PaneInfo = InfoOf(iControl)
            Undock(lInfo)
            Dim lTarget As PaneInfo = Nothing
            If Not iTarget Is mHostForm Then mPanes.TryGetValue(iTarget, lTarget)
            If lTarget IsNot Nothing AndAlso lTarget.Host Is Nothing Then lTarget = Nothing

            iControl.Dock = DockStyle.Fill
            lInfo.Page.Controls.Add(iControl)
            iControl.Visible = True

            If iStyle = DockingStyle.Tabbed AndAlso lTarget IsNot Nothing Then
                lInfo.Host = lTarget.Host
                lInfo.Index = lTarget.Index + 1
                For Each lOther As PaneInfo In mPanes.Values
                    If lOther.Host Is lInfo.Host AndAlso lOther IsNot lInfo AndAlso lOther.Index >= lInfo.Index Then lOther.Index += 1
                Next
                ShowPages(lInfo.Host)
                lInfo.Host.Tabs.SelectedTab = lInfo.Page
                Return True
            End If

            Dim lHost As DockHost = NewHost()
            lInfo.Host = lHost
            lInfo.Index = 0
            Dim lParent As Control
            If lTarget Is Nothing Then lParent = mHostForm Else lParent = lTarget.Host
            If lParent Is Nothing Then Return False
            Dim lSide As DockStyle = ToDockStyle(iStyle)
            If lTarget Is Nothing AndAlso DockToFill AndAlso mFillHost Is Nothing Then
                lHost.Dock = DockStyle.Fill
                mFillHost = lHost
                lParent.Controls.Add(lHost)
                lHost.BringToFront()
            Else
                lHost.Dock = lSide
                If lSide = DockStyle.Left OrElse lSide = DockStyle.Right Then lHost.Width = iSize Else lHost.Height = iSize
                lHost.Splitter = New Splitter()
                lHost.Splitter.Dock = lSide
                lParent.Controls.Add(lHost)
                lParent.Controls.Add(lHost.Splitter)
                ' a newer group lies inside the older ones (and inside menus and status bar), its
                ' splitter on its inner edge; the fill group (or the target's tabs) stays innermost
                lHost.BringToFront()
                lHost.Splitter.BringToFront()
            End If
            If lTarget IsNot Nothing Then
                lTarget.Host.Tabs.BringToFront()
            ElseIf mFillHost IsNot Nothing Then
                mFillHost.BringToFront()
            End If
            ShowPages(lHost)
            Return True
        End Function

        Private Shared Function ToDockStyle(ByVal iStyle As DockingStyle) As DockStyle
            Select Case iStyle
                Case DockingStyle.Left
                    Return DockStyle.Left
                Case DockingStyle.Right
                    Return DockStyle.Right
                Case DockingStyle.Top
                    Return DockStyle.Top
                Case DockingStyle.Bottom
                    Return DockStyle.Bottom
            End Select
            Return DockStyle.Fill
        End Function

        ''' <summary>Puts the visible panes of a group on its tabs, in order; a group with none hides.</summary>
        Private Sub ShowPages(ByVal iHost As DockHost)
            If iHost Is Nothing Then Return
            Dim lPanes As New List(Of PaneInfo)
            For Each lInfo As PaneInfo In mPanes.Values
                If lInfo.Host Is iHost Then lPanes.Add(lInfo)
            Next
            lPanes.Sort(Function(a As PaneInfo, b As PaneInfo) a.Index.CompareTo(b.Index))
            Dim lSelected As TabPage = iHost.Tabs.SelectedTab
            iHost.Tabs.TabPages.Clear()
            Dim lAny As Boolean = False
            For Each lInfo As PaneInfo In lPanes
                If lInfo.Visible Then
                    iHost.Tabs.TabPages.Add(lInfo.Page)
                    lAny = True
                End If
            Next
            If lSelected IsNot Nothing AndAlso iHost.Tabs.TabPages.Contains(lSelected) Then iHost.Tabs.SelectedTab = lSelected
            Dim lShown As Boolean = lAny OrElse HasVisibleInner(iHost)
            iHost.Tabs.Visible = lAny
            iHost.Visible = lShown
            If iHost.Splitter IsNot Nothing Then iHost.Splitter.Visible = lShown
        End Sub

        Private Function HasVisibleInner(ByVal iHost As DockHost) As Boolean
            For Each lChild As Control In iHost.Controls
                If TypeOf lChild Is DockHost AndAlso CType(lChild, DockHost).Visible Then Return True
            Next
            Return False
        End Function

        ''' <summary>Takes a pane out of its group (the pane itself stays with its page).</summary>
        Private Sub Undock(ByVal iInfo As PaneInfo)
            Dim lHost As DockHost = iInfo.Host
            If lHost Is Nothing Then Return
            iInfo.Host = Nothing
            If lHost.Tabs.TabPages.Contains(iInfo.Page) Then lHost.Tabs.TabPages.Remove(iInfo.Page)
            Dim lUsed As Boolean = False
            For Each lOther As PaneInfo In mPanes.Values
                If lOther.Host Is lHost Then lUsed = True
            Next
            If Not lUsed AndAlso Not HasVisibleInner(lHost) Then
                Dim lParent As Control = lHost.Parent
                If lParent IsNot Nothing Then
                    lParent.Controls.Remove(lHost)
                    If lHost.Splitter IsNot Nothing Then lParent.Controls.Remove(lHost.Splitter)
                End If
                If lHost Is mFillHost Then mFillHost = Nothing
            Else
                ShowPages(lHost)
            End If
        End Sub

        Public Sub SetDockVisibility(ByVal iControl As Control, ByVal iVisible As Boolean)
            Dim lInfo As PaneInfo = InfoOf(iControl)
            lInfo.Visible = iVisible
            If lInfo.Host Is Nothing Then
                iControl.Visible = iVisible
                Return
            End If
            ShowPages(lInfo.Host)
            Dim lParent As Control = lInfo.Host.Parent
            While TypeOf lParent Is DockHost
                ShowPages(CType(lParent, DockHost))
                lParent = lParent.Parent
            End While
            If iVisible Then lInfo.Host.Tabs.SelectedTab = lInfo.Page
        End Sub

        Public Function GetDockVisibility(ByVal iControl As Control) As Boolean
            Dim lInfo As PaneInfo = Nothing
            If mPanes.TryGetValue(iControl, lInfo) Then Return lInfo.Visible AndAlso lInfo.Host IsNot Nothing
            Return False
        End Function

        ''' <summary>Remembered only: the tabs here have no close button.</summary>
        Public Sub SetCloseButtonVisibility(ByVal iControl As Control, ByVal iVisible As Boolean)
            InfoOf(iControl).CloseButton = iVisible
        End Sub

        ''' <summary>Brings a pane's tab to the front and focuses the pane.</summary>
        Public Sub ActivateControl(ByVal iControl As Control)
            Dim lInfo As PaneInfo = InfoOf(iControl)
            If lInfo.Host Is Nothing OrElse Not lInfo.Visible Then Return
            lInfo.Host.Tabs.SelectedTab = lInfo.Page
            iControl.Focus()
        End Sub

        Public Sub SetDockLabel(ByVal iControl As Control, ByVal iLabel As String)
            InfoOf(iControl).Page.Text = iLabel
        End Sub

        Public Function GetDockLabel(ByVal iControl As Control) As String
            Return InfoOf(iControl).Page.Text
        End Function

        Public Sub SetDockIcon(ByVal iControl As Control, ByVal iImageIndex As Integer)
            InfoOf(iControl).Page.ImageIndex = iImageIndex
        End Sub

        ''' <summary>False takes the pane out of the docking; it is docked again by DockControl.</summary>
        Public Sub SetEnableDocking(ByVal iControl As Control, ByVal iEnable As Boolean)
            If iEnable Then Return
            Dim lInfo As PaneInfo = Nothing
            If Not mPanes.TryGetValue(iControl, lInfo) Then Return
            Undock(lInfo)
            lInfo.Page.Controls.Remove(iControl)
            iControl.Visible = False
            If mHostForm IsNot Nothing Then mHostForm.Controls.Add(iControl)
        End Sub

        Public Sub SetControlMinimumSize(ByVal iControl As Control, ByVal iSize As Size)
            Dim lInfo As PaneInfo = InfoOf(iControl)
            iControl.MinimumSize = iSize
            If lInfo.Host IsNot Nothing AndAlso lInfo.Host.Splitter IsNot Nothing Then
                If lInfo.Host.Dock = DockStyle.Left OrElse lInfo.Host.Dock = DockStyle.Right Then
                    lInfo.Host.Splitter.MinSize = iSize.Width
                Else
                    lInfo.Host.Splitter.MinSize = iSize.Height
                End If
            End If
        End Sub

        Public Sub LockHostFormUpdate()
            mLockCount += 1
            If mHostForm IsNot Nothing Then mHostForm.SuspendLayout()
        End Sub

        Public Sub UnlockHostFormUpdate()
            If mLockCount = 0 Then Return
            mLockCount -= 1
            If mHostForm IsNot Nothing Then mHostForm.ResumeLayout(True)
        End Sub

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
            If mHostForm IsNot Nothing Then mHostForm.SuspendLayout()
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
            If mHostForm IsNot Nothing Then mHostForm.ResumeLayout(True)
        End Sub
    End Class

End Namespace
