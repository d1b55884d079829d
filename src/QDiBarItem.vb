' Wraps a toolbar or menu item bound to one command, keeps its look in step with that command and
' coordinates clicks and shortcut keys across items. A click first raises the shared
' ToolbarClicked event, whose handlers may cancel it, and only then the normal item click; while
' that runs, EvaluateClick reads True once. A shared counter, changed by SuppressShortcuts,
' EnableShortcuts and EnableShortcutsForce, raises DisableShortcuts so every subscribed item
' blanks or restores its saved shortcut key. The shared IsContextMenuPaint flag makes highlighted,
' enabled items render in bold.
Imports com.sap.bi.et.common.appl


Friend Class QDiBarItem
    Inherits Syncfusion.Windows.Forms.Tools.XPMenus.BarItem
    Implements IQDBarItem

    '////////////////////////////////////////////////////////////////////////
    ' begin change
    ' ToolbarClicked-event is used by QDCommandBase to deselect Highlighting
    ' of the command which triggered the event.
    '   in case the command was executed by clicking the toolbar button
    '       the button must be deselected
    '   in case the command was executed by pressing the shortcut or 
    '       selecting the menu item the button must not change the state
    '///////////////////////////////////////////////////////////////////////
    'To avoid that the "ToolbarClick"-event also fires during a "MenuClick"
    'the Delegate DisableShortcuts (introdused for MS27139) is used
    Public Delegate Sub ToolbarClickedEventHandler(ByRef iCancel As Boolean)
    ''' <summary>
    ''' Shared, so one handler covers every item, and QDiParentBarItem raises it too; a handler sets
    ''' the ByRef flag to True to stop the click.
    ''' </summary>
    Public Shared Event ToolbarClicked As ToolbarClickedEventHandler
    Public Shared Sub OnToolbarClicked(ByRef iCancel As Boolean)
        RaiseEvent ToolbarClicked(iCancel)
    End Sub

    ''' <summary>
    ''' Always True here, so OnItemClicked raises ToolbarClicked before every click on a visible,
    ''' enabled item.
    ''' </summary>
    Public Shared Function IsToolbarClick() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' mEvaluateClick is True only while this method runs, so handlers of the base click see
    ''' EvaluateClick True on their first read; clicks on hidden or disabled items raise nothing.
    ''' </summary>
    Protected Overrides Sub OnItemClicked(ByVal args As EventArgs)
        mEvaluateClick = True
        Dim cancel As Boolean
        If Visible _
        AndAlso Enabled Then
            If IsToolbarClick() Then
                OnToolbarClicked(cancel)
            End If
            ' cancel starts False and turns True only if a ToolbarClicked handler sets it through
            ' the ByRef argument.
            If Not cancel Then
                MyBase.OnItemClicked(args)
            End If
        End If
        mEvaluateClick = False
    End Sub


    '  end change
    '///////////////////////////////////////////////////////////////////////
    '******************************************************************************************************
    ' ************************ Counter for shortcuts
    ' begin MS27139
    Private Delegate Sub DisableShortcutsEventHandler(ByVal iDisable As Boolean)
    Private Shared Event DisableShortcuts As DisableShortcutsEventHandler
    ''' <summary>
    ''' Shared nesting count of active suppressions; shortcut keys stay blanked while it is above
    ''' zero.
    ''' </summary>
    Private Shared msShortcutCount As Integer
    ''' <summary>
    ''' Last key assigned through the Shortcut property, kept so it can be put back when suppression
    ''' ends.
    ''' </summary>
    Private mShortcut As Shortcut

    Private Shared Sub OnDisableShortcuts()
        ' Every subscribed item receives True while the count is positive and False at zero.
        RaiseEvent DisableShortcuts(msShortcutCount > 0)
    End Sub

    ''' <summary>
    ''' Calls nest: two suppressions give a count of 2, and the first EnableShortcuts only brings it
    ''' to 1, so keys stay blanked until the second.
    ''' </summary>
    Public Shared Sub SuppressShortcuts()
        If msShortcutCount < 0 Then
            msShortcutCount = 0
        End If
        msShortcutCount += 1
        OnDisableShortcuts()
    End Sub
    Public Shared Sub EnableShortcuts()
        ' Decrementing then clamping means an unmatched EnableShortcuts at 0 leaves the count at 0
        ' instead of -1, so a later SuppressShortcuts still blanks keys.
        msShortcutCount -= 1
        If msShortcutCount < 0 Then
            msShortcutCount = 0
        End If
        OnDisableShortcuts()
    End Sub

    ' begin change 48830
    Public Shared Sub EnableShortcutsForce()
        ' Drops every outstanding suppression at once, restoring keys whatever the nesting depth.
        msShortcutCount = 0
        OnDisableShortcuts()
    End Sub
    ' end change 48830

    Private Sub DisableShortcutsHandler(ByVal iDisable As Boolean) Handles Me.DisableShortcuts
        If iDisable Then
            MyBase.Shortcut = 0
        Else
            MyBase.Shortcut = mShortcut
        End If
    End Sub
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            ' Detaches from the shared event so a disposed item is no longer referenced by it or
            ' changed by later suppressions.
            RemoveHandler DisableShortcuts, AddressOf DisableShortcutsHandler
        End If
        MyBase.Dispose(disposing)
    End Sub
    Public Overrides Property Shortcut() As Shortcut
        Get
            Return MyBase.Shortcut
        End Get
        Set(ByVal Value As Shortcut)
            MyBase.Shortcut = Value
            ' Kept apart from the base value because suppression overwrites the base with 0.
            mShortcut = Value
        End Set
    End Property

    '*********************************************************************************************
    ' ************************ Referenced command
    Private WithEvents mCommand As QDbCommandBase
    <ComponentModel.Browsable(False), _
     ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Property Command() As QDbCommandBase Implements IQDBarItem.Command
        Get
            Return Me.mCommand
        End Get
        Set(ByVal Value As QDbCommandBase)
            ' The assertion holds for any command on an unbound item, or for the same command
            ' assigned again.
            Log.Trace.Assert(Me.mCommand Is Nothing OrElse Me.mCommand Is Value, _
                QDgGlobal.DisplayClassAndMethod() & "- Changing of commands is not suppported")
            Me.mCommand = Value
            If Not Me.mCommand Is Nothing Then
                ' Only the text is taken here; icon, visibility, enabled state and tooltip follow
                ' from CommandChanged below.
                Me.Text = Me.mCommand.Description(QDeDescriptionType.MenuBar)
                Me.mCommand.UpdateVisibleState(True)
            End If
        End Set
    End Property
    Public Overrides Property Tag() As Object Implements IQDBarItem.Tag
        Get
            Return MyBase.Tag
        End Get
        Set(ByVal Value As Object)
            MyBase.Tag = Value
        End Set
    End Property

    Private mIsDoubleclick As Boolean
    <ComponentModel.DefaultValue(False)> _
    Property IsDoubleclick() As Boolean Implements IQDBarItem.IsDoubleclick
        Get
            Return Me.mIsDoubleclick
        End Get
        Set(ByVal Value As Boolean)
            Me.mIsDoubleclick = Value
        End Set
    End Property

    Private mIsHighlighted As Boolean
    <ComponentModel.Browsable(False), _
     ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Property IsHighlighted() As Boolean Implements IQDBarItem.IsHighlighted
        Get
            Return Me.mIsHighlighted
        End Get
        Set(ByVal Value As Boolean)
            Me.mIsHighlighted = Value
        End Set
    End Property

    ' in case of RadioMulti menu item is nothing else happens, e.g.
    ' because of menu title
    Private mEvaluateClick As Boolean
    <ComponentModel.Browsable(False), _
     ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property EvaluateClick() As Boolean Implements IQDBarItem.EvaluateClick
        Get
            ' Read-once: returns the flag and clears it, so a second read during the same click
            ' gives False.
            Dim msg As Boolean = Me.mEvaluateClick
            Me.mEvaluateClick = False
            Return msg
        End Get
    End Property

    Private Sub CommandChangedHandler(ByVal iSender As QDbCommandBase, ByVal iE As QDaEventArgs) _
    Handles mCommand.CommandChanged
        If Not Me.mCommand Is Nothing Then
            ' The tooltip joins the tooltip description and the shortcut text with one space, e.g.
            ' Save and Ctrl+S give "Save Ctrl+S".
            With Me.mCommand
                Me.ImageIndex = .IconId
                Me.Text = .Description(QDeDescriptionType.MenuBar)
                Me.Visible = .Visible
                Me.Enabled = .Enabled
                Me.Tooltip = String.Format("{0} {1}", .Description(QDeDescriptionType.Tooltip), Me.ShortcutText)
            End With
        End If
    End Sub

    Private Sub CheckedChangedHandler(ByVal iSender As QDbCommandBase, ByVal iE As Boolean) Handles mCommand.CheckChanged
        ' Check state comes from the event argument; the tooltip is rebuilt so it matches the
        ' current shortcut text.
        MyBase.Checked = iE
        Me.Tooltip = String.Format("{0} {1}", Me.mCommand.Description(QDeDescriptionType.Tooltip), Me.ShortcutText)
    End Sub

    Public Overrides Property Enabled() As Boolean
        Get
            Return MyBase.Enabled
        End Get
        Set(ByVal Value As Boolean)
            MyBase.Enabled = Value
        End Set
    End Property

    ''' <summary>
    ''' Shared by all items; QDiParentBarItem clears it when its popup closes.
    ''' </summary>
    Public Shared IsContextMenuPaint As Boolean
    Private ft As Font
    Private fu As Font
    Protected Overrides Sub OnProvideFontInfo(ByVal args As Syncfusion.Windows.Forms.Tools.XPMenus.ProvideFontInfoEventArgs)
        ' Caches the first font offered plus a bold copy, so later calls reuse them instead of
        ' creating a font each time.
        If ft Is Nothing Then
            ft = args.Font
            fu = New Font(ft, FontStyle.Bold)
        End If

        ' Bold only when painting a context menu and this item is both highlighted and enabled;
        ' otherwise the cached normal font.
        If IsContextMenuPaint _
        AndAlso Me.IsHighlighted _
        AndAlso Me.Enabled Then
            args.Font = fu
        Else
            args.Font = ft
        End If
    End Sub

    Public Function ShouldBeHighlighted() As Boolean Implements IQDBarItem.ShouldBeHighlighted
        ' True only for an enabled item marked IsDoubleclick; IsHighlighted plays no part.
        If Me.IsDoubleclick AndAlso Me.Enabled Then
            Return True
        End If
        Return False
    End Function

    Public Overloads Overrides Property Visible() As Boolean
        Get
            Return MyBase.Visible
        End Get
        Set(value As Boolean)
            MyBase.Visible = value
        End Set
    End Property
End Class
