' Hosts a single condition detail editor inside the edit form and ties it to the base form's
' property page, toolbar, popup menu and event dispatcher. Initialize must run first, and setting
' the editor moves event dispatching from the old control to the new one, except between BeginInit
' and EndInit, when registration waits for EndInit. Context changes flow down to the property page
' and two shared commands.
Option Explicit On 
Option Strict On
Imports System.ComponentModel

Friend Class QDfEditCondition
    Inherits QDfEditBase
    Implements ISupportInitialize

#Region "Fields"

    ''' <summary>
    ''' True between BeginInit and EndInit; while set, assigning the editor only stores it and skips
    ''' event registration.
    ''' </summary>
    Private mInitializing As Boolean

#End Region

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

#Region "Public Methods"

    ''' <summary>
    ''' The command manager is created only on the first call. The editor is stored before
    ''' InitContextMenu, which dereferences mDetailEditor, so iDetailEditor must not be Nothing.
    ''' </summary>
    Public Overloads Sub Initialize _
    (ByVal iDetailEditor As IQDControl, ByVal iApplicationData As QDbApplicationData)

        If pCommandManager Is Nothing Then
            pCommandManager = New QDbCommandManager(iApplicationData, Me)
        End If

        _DetailEditor = iDetailEditor

        oToolbar.Bar = iApplicationData.MainWindow.tBarEditElement

        oProperties.AutoScroll = False
        InitContextMenu()

        DetailEditor.InitCommands()

    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Outside initialization the editor is registered before the field changes; registration
    ''' compares against the editor held by oProperties, not this field.
    ''' </summary>
    Private Property _DetailEditor() As IQDControl
        Get
            Return mDetailEditor
        End Get
        Set(ByVal Value As IQDControl)
            If mInitializing Then
                mDetailEditor = Value
                Return
            End If
            RegisterDetailEditor(Value)
            mDetailEditor = Value
        End Set
    End Property

    ''' <summary>
    ''' Does nothing when the new editor is the same object the property page already holds.
    ''' Otherwise dispatching is turned off for the old control and menu manager, and turned back on
    ''' only for a new editor that is not Nothing. The editor must derive from Control, or the
    ''' DirectCast throws.
    ''' </summary>
    Private Sub RegisterDetailEditor(ByVal iDetailEditor As IQDControl)
        Dim aControl As System.Windows.Forms.Control = DirectCast(oProperties.DetailEditor, Control)
        Dim aNewControl As System.Windows.Forms.Control = DirectCast(iDetailEditor, Control)

        If Not aControl Is aNewControl Then
            If Not aControl Is Nothing Then
                EventDispatcher.SetDispatchEvents(aControl, False)
                EventDispatcher.SetDispatchEvents(MenuManager, False)
            End If

            oProperties.DetailEditor = iDetailEditor

            If Not iDetailEditor Is Nothing Then
                EventDispatcher.SetDispatchEvents(aNewControl, True)
                EventDispatcher.SetDispatchEvents(MenuManager, True)
            End If
        End If
    End Sub

    Private mDetailEditor As IQDControl
    Public ReadOnly Property DetailEditor() As IQDControl
        Get
            Return mDetailEditor
        End Get
    End Property

    Public Overrides Property CommandContext() As QDbCommandContext
        Get
            Return MyBase.CommandContext
        End Get
        Set(ByVal Value As QDbCommandContext)
            MyBase.CommandContext = Value

            oProperties.CommandContext = Value

            oProperties.TabControl.SelectedIndex = 0

            ' Both shared commands are looked up by key and cast, so an entry of another type
            ' throws.
            DirectCast(QDbApplicationData.Commands()("ChangeEditDisplay"), QDbCommandChangeEditDisplay).SetCommandContext(Value)
            DirectCast(QDbApplicationData.Commands()("SaveElement"), QDbCommandSaveElement).SetCommandContext(Value)
        End Set
    End Property

    Private Sub InitContextMenu()
        mDetailEditor.InitContextMenu(PopupMenusManager, PopupMenu)
    End Sub

    Public Overrides ReadOnly Property EventDispatcher() As QDdEventDispatcher
        Get
            Return Me.oEventDispatcher
        End Get
    End Property

#End Region

#Region "Interface ISupportInitialize"

    ''' <summary>
    ''' Clearing runs while mInitializing is still False, so the old editor is unregistered before
    ''' deferred mode starts.
    ''' </summary>
    Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        If Not (_DetailEditor Is Nothing) Then
            _DetailEditor = Nothing
        End If

        mInitializing = True
    End Sub

    ''' <summary>
    ''' Registers the editor stored during initialization once; without a prior BeginInit this does
    ''' nothing.
    ''' </summary>
    Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        If mInitializing Then
            RegisterDetailEditor(Me.mDetailEditor)
            mInitializing = False
        End If
    End Sub

#End Region

    Private Sub OnDispose(ByVal iDisposing As Boolean)
        If iDisposing Then
            ' The flag is cleared first so the next assignment detaches dispatching instead of
            ' only clearing the field.
            mInitializing = False

            _DetailEditor = Nothing

            If Not (pCommandManager Is Nothing) Then
                pCommandManager = Nothing
            End If

        End If
    End Sub

    Private Sub ContextChangedHandler(ByVal iSender As Object, _
    ByVal iCommandContext As QDbCommandContext) _
    Handles pCommandManager.ContextChanged

        Dim aDetail As QDuCondition = DirectCast(Me.DetailEditor, QDuCondition)

        ' While pPreventPropertyChange is True, the dialogs are refilled: the form's own context
        ' refreshes the page and dialog, the editor's context also refreshes its condition lines,
        ' and any other context is ignored.
        pPreventPropertyChange = True
        If iCommandContext.CompareTo(CommandContext) = 0 Then
            oProperties.CommandContext = iCommandContext
            aDetail.ToDialog()

        ElseIf iCommandContext.CompareTo(aDetail.CommandContext) = 0 Then
            aDetail.ToDialog()
            aDetail.ToConditionLines()

        End If
        pPreventPropertyChange = False
    End Sub

    Protected Overrides Sub TechnicalNamePresentationHandler(ByVal iValue As QDeTechnicalNamePresentation)
        MyBase.TechnicalNamePresentationHandler(iValue)
        If Not (DetailEditor Is Nothing) Then
            DetailEditor.TechnicalNamePresentation = iValue
        End If
    End Sub

    Private Sub oPropertiesPropertyItemChangedHandler _
        (ByVal iSource As Object, ByVal iE As QDaPropertyItemChangedEventArgs) _
        Handles oProperties.PropertyItemChanged
        PropertyItemChangedHandler(iSource, iE)
    End Sub

    Protected Overrides Function PropPageGet() As QDuPropPageBase
        Return oProperties
    End Function

    Protected Overrides ReadOnly Property Toolbar() As Syncfusion.Windows.Forms.Tools.XPMenus.XPToolBar
        Get
            Return oToolbar
        End Get
    End Property

End Class
