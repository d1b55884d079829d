' Menu item with a submenu, bound to one command, whose icon, text, visibility and enabled state
' follow that command's CommandChanged events. It never reports itself as highlighted or
' double-click, and its click path matches QDiBarItem: the shared ToolbarClicked event may cancel
' the click before the base click runs, and EvaluateClick reads True once during it. For a
' QDbCommandMessageCorrect command, the AddBar event rebuilds the submenu from the command's
' correction IDs. Closing its popup clears QDiBarItem.IsContextMenuPaint.
Imports com.sap.bi.et.common.appl


Friend Class QDiParentBarItem
    Inherits Syncfusion.Windows.Forms.Tools.XPMenus.ParentBarItem
    Implements IQDBarItem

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
            Log.Trace.Assert(Me.mCommand Is Value = (Value Is Nothing), _
                QDgGlobal.DisplayClassAndMethod() & "- Changing of commands is not suppported")
            Me.mCommand = Value
            If Not Me.mCommand Is Nothing Then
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

    ''' <summary>
    ''' Private, so reachable only through IQDBarItem; it always reads False and the setter ignores
    ''' the value.
    ''' </summary>
    Private Property IsDoubleclick() As Boolean Implements IQDBarItem.IsDoubleclick
        Get
            Return False
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property

    ' 9 Aug 06 IsHighLighted is not used for menus
    <ComponentModel.Browsable(False), _
     ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Property IsHighlighted() As Boolean Implements IQDBarItem.IsHighlighted
        Get
            Return False
        End Get
        Set(ByVal Value As Boolean)
        End Set
    End Property

    ''' <summary>
    ''' Always False, in line with IsHighlighted and IsDoubleclick above.
    ''' </summary>
    Public Function ShouldBeHighlighted() As Boolean Implements IQDBarItem.ShouldBeHighlighted
        Return False
    End Function

    ' in case of RadioMulti menu item is nothing else happens, e.g.
    ' because of menu title
    Private mEvaluateClick As Boolean
    <ComponentModel.Browsable(False), _
     ComponentModel.DesignerSerializationVisibility(ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public ReadOnly Property EvaluateClick() As Boolean Implements IQDBarItem.EvaluateClick
        Get
            ' Read-once: returns the flag and clears it.
            Dim msg As Boolean = Me.mEvaluateClick
            Me.mEvaluateClick = False
            Return msg
        End Get
    End Property


    Private Sub CommandChangedHandler(ByVal iSender As QDbCommandBase, ByVal iE As QDaEventArgs) Handles mCommand.CommandChanged
        If Not Me.mCommand Is Nothing Then
            With Me.mCommand
                Me.ImageIndex = .IconId
                Me.Text = .Description(QDeDescriptionType.MenuBar)
                Me.Visible = .Visible
                Me.Enabled = .Enabled
            End With
        End If
    End Sub

    Private Sub AddBarHandler(ByVal iSender As QDbCommandBase, ByVal ie As QDaEventArgs) Handles mCommand.AddBar
        Dim bm As Syncfusion.Windows.Forms.Tools.XPMenus.BarManager = Manager
        ' Other command types leave the submenu untouched.
        If TypeOf mCommand Is QDbCommandMessageCorrect Then
            Dim messageCommand As QDbCommandMessageCorrect = CType(mCommand, QDbCommandMessageCorrect)
            ' Clearing first makes each AddBar rebuild the list instead of appending duplicates.
            MyBase.Items.Clear()
            ' Order follows CorrectionCommands; an ID with no matching item in the manager is
            ' skipped, and if several manager items share an ID only the first is added.
            For Each commandId As String In messageCommand.CorrectionCommands
                For Each item As Syncfusion.Windows.Forms.Tools.XPMenus.BarItem In bm.Items
                    If item.ID = commandId Then
                        MyBase.Items.Add(item)
                        Exit For
                    End If
                Next
            Next
        End If
    End Sub

    Public Overrides Property Enabled() As Boolean
        Get
            Return MyBase.Enabled
        End Get
        Set(ByVal Value As Boolean)
            MyBase.Enabled = Value
        End Set
    End Property

    Public Overrides Sub OnPopupClosed(ByVal args As EventArgs)
        MyBase.OnPopupClosed(args)
        ' Runs after the base handling, so QDiBarItem.OnProvideFontInfo stops giving bold fonts on
        ' later painting.
        QDiBarItem.IsContextMenuPaint = False ' 7 Aug 06 reset for all context menus in cube and dimension and document designer
    End Sub

    Protected Overrides Sub OnItemClicked(ByVal args As EventArgs)
        mEvaluateClick = True
        Dim cancel As Boolean
        If Visible _
        AndAlso Enabled Then
            If QDiBarItem.IsToolbarClick() Then
                ' Uses QDiBarItem's shared event, so the same ToolbarClicked handlers can cancel
                ' clicks on either item type.
                QDiBarItem.OnToolbarClicked(cancel)
            End If
            If Not cancel Then
                MyBase.OnItemClicked(args)
            End If
        End If
        mEvaluateClick = False
    End Sub

End Class
