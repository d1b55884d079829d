' Hosts two detail editors, one for exception values and one for cell restrictions, in the same
' edit form, sharing the base form's property page, toolbar, popup menu and event dispatcher.
' Initialize must run first. Each editor has its own private setter and register method, which
' hand it to its own property-page slot and move event dispatching to it. Between BeginInit and
' EndInit both setters only store their editor, and EndInit registers both. Context changes flow
' to the property page and two shared commands, and ContextChanged notifications refresh whichever
' editor owns the incoming context.
Option Explicit On 
Option Strict On
Imports System.ComponentModel

Friend Class QDfEditException
    Inherits QDfEditBase
    Implements ISupportInitialize

#Region "Fields"
    ''' <summary>
    ''' True between BeginInit and EndInit; while set, assigning either editor only stores it.
    ''' </summary>
    Private mInitializing As Boolean

#End Region ' Fields

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

#Region "Public Methods"

    ''' <summary>
    ''' The command manager is created only on the first call. Both editors are stored before
    ''' InitContextMenu, which dereferences both fields, so neither argument may be Nothing.
    ''' </summary>
    Public Overloads Sub Initialize _
    (ByVal iDetailEditor As IQDControl, ByVal iDetailEditor2 As IQDControl, _
    ByVal iApplicationData As QDbApplicationData)

        If pCommandManager Is Nothing Then
            pCommandManager = New QDbCommandManager(iApplicationData, Me)
        End If

        _DetailEditor = iDetailEditor
        _DetailEditor2 = iDetailEditor2

        oToolbar.Bar = iApplicationData.MainWindow.tBarEditElement


        oProperties.AutoScroll = False
        InitContextMenu()

        DetailEditor.InitCommands()
        DetailEditor2.InitCommands()

    End Sub

#End Region ' Public Methods

#Region "Properties"

    ''' <summary>
    ''' Outside initialization the editor is registered before the field changes; registration
    ''' compares against oProperties.DetailEditor, not this field.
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
    End Property 'DetailEditor

    ''' <summary>
    ''' Does nothing when the property page already holds the same object. Otherwise dispatching is
    ''' turned off for the old control and the menu manager, and turned back on only if the new
    ''' editor is not Nothing. The editor must derive from Control, or the DirectCast throws.
    ''' </summary>
    Private Sub RegisterDetailEditor(ByVal iDetailEditor As IQDControl)
        Dim aWinDetailEditor As System.Windows.Forms.Control = _
        DirectCast(oProperties.DetailEditor, Control)
        Dim aWinNewDetailEditor As System.Windows.Forms.Control = _
        DirectCast(iDetailEditor, Control)

        If Not aWinDetailEditor Is aWinNewDetailEditor Then
            If Not aWinDetailEditor Is Nothing Then
                EventDispatcher.SetDispatchEvents(aWinDetailEditor, False)
                EventDispatcher.SetDispatchEvents(MenuManager, False)
            End If
            oProperties.DetailEditor = iDetailEditor
            If Not iDetailEditor Is Nothing Then
                EventDispatcher.SetDispatchEvents(aWinNewDetailEditor, True)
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

    ''' <summary>
    ''' Mirrors _DetailEditor, but for the second editor and its own property-page slot.
    ''' </summary>
    Private Property _DetailEditor2() As IQDControl
        Get
            Return mDetailEditor2
        End Get
        Set(ByVal Value As IQDControl)
            If mInitializing Then
                mDetailEditor2 = Value
                Return
            End If
            RegisterDetailEditor2(Value)
            mDetailEditor2 = Value
        End Set
    End Property 'DetailEditor2

    ''' <summary>
    ''' Like RegisterDetailEditor, but against oProperties.DetailEditor2. Both register methods
    ''' toggle MenuManager dispatching, so its state follows whichever call ran last. For example,
    ''' passing Nothing here leaves it switched off even if the first editor is still registered.
    ''' </summary>
    Private Sub RegisterDetailEditor2(ByVal iDetailEditor As IQDControl)
        Dim aWinDetailEditor As System.Windows.Forms.Control = _
                DirectCast(oProperties.DetailEditor2, Control)
        Dim aWinNewDetailEditor As System.Windows.Forms.Control = _
                DirectCast(iDetailEditor, Control)

        If Not aWinDetailEditor Is aWinNewDetailEditor Then
            If Not aWinDetailEditor Is Nothing Then
                EventDispatcher.SetDispatchEvents(aWinDetailEditor, False)
                EventDispatcher.SetDispatchEvents(MenuManager, False)
            End If

            oProperties.DetailEditor2 = iDetailEditor

            If Not iDetailEditor Is Nothing Then
                EventDispatcher.SetDispatchEvents(aWinNewDetailEditor, True)
                EventDispatcher.SetDispatchEvents(MenuManager, True)

            End If
        End If
    End Sub

    Private mDetailEditor2 As IQDControl
    Public ReadOnly Property DetailEditor2() As IQDControl
        Get
            Return mDetailEditor2
        End Get
    End Property

    Public Overrides Property CommandContext() As QDbCommandContext
        Get
            Return MyBase.CommandContext
        End Get
        Set(ByVal Value As QDbCommandContext)
            MyBase.CommandContext = Value

            oProperties.CommandContext = Value

            ' Each new context resets the property page to its first tab, index 0.
            oProperties.TabControl.SelectedIndex = 0

            ' Both shared commands are looked up by key and cast, so an entry of another type
            ' throws.
            DirectCast(QDbApplicationData.Commands()("ChangeEditDisplay"), QDbCommandChangeEditDisplay).SetCommandContext(Value)
            DirectCast(QDbApplicationData.Commands()("SaveElement"), QDbCommandSaveElement).SetCommandContext(Value)
        End Set
    End Property

    Private Sub InitContextMenu()
        mDetailEditor.InitContextMenu(PopupMenusManager, PopupMenu)
        mDetailEditor2.InitContextMenu(PopupMenusManager, PopupMenu)
    End Sub

    Public Overrides ReadOnly Property EventDispatcher() As QDdEventDispatcher
        Get
            Return Me.oEventDispatcher
        End Get
    End Property

#End Region ' Properties

#Region "Interface ISupportInitialize"

    ''' <summary>
    ''' Both editors are cleared while mInitializing is still False, so each is unregistered before
    ''' deferred mode starts.
    ''' </summary>
    Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        If Not (_DetailEditor Is Nothing) Then
            _DetailEditor = Nothing
        End If

        If Not (_DetailEditor2 Is Nothing) Then
            _DetailEditor2 = Nothing
        End If

        mInitializing = True
    End Sub

    ''' <summary>
    ''' Registers the first editor, then the second, once. Without a prior BeginInit this does
    ''' nothing.
    ''' </summary>
    Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        If mInitializing Then
            RegisterDetailEditor(Me.mDetailEditor)
            RegisterDetailEditor2(Me.mDetailEditor2)
            mInitializing = False
        End If
    End Sub

#End Region

    Private Sub OnDispose(ByVal iDisposing As Boolean)
        If iDisposing Then
            ' The flag is cleared first so both assignments below detach dispatching instead of
            ' only clearing the fields.
            mInitializing = False

            _DetailEditor = Nothing
            _DetailEditor2 = Nothing

            If Not (pCommandManager Is Nothing) Then
                pCommandManager = Nothing
            End If

        End If
    End Sub

    Private Sub ContextChangedHandler(ByVal iSender As Object, _
    ByVal iCommandContext As QDbCommandContext) _
    Handles pCommandManager.ContextChanged

        ' The editors must be a QDuExceptionValue and a QDuExceptionCellRestriction, or these
        ' casts throw.
        Dim aDetail As QDuExceptionValue = DirectCast(Me.DetailEditor, QDuExceptionValue)
        Dim aDetail2 As QDuExceptionCellRestriction = DirectCast(Me.DetailEditor2, QDuExceptionCellRestriction)

        ' The checks run in order, so the form's own context wins if it matches an editor's
        ' context too. That case refreshes the page and both dialogs. A match on one editor
        ' refreshes only that editor's dialog and its values or restrictions, and any other
        ' context is ignored.
        pPreventPropertyChange = True
        If iCommandContext.CompareTo(CommandContext) = 0 Then
            oProperties.CommandContext = iCommandContext
            aDetail.ToDialog()
            aDetail2.ToDialog()

        ElseIf iCommandContext.CompareTo(aDetail.CommandContext) = 0 Then
            aDetail.ToDialog()
            aDetail.ToExceptionValues()

        ElseIf iCommandContext.CompareTo(aDetail2.CommandContext) = 0 Then
            aDetail2.ToDialog()
            aDetail2.ToRestrictions()

        End If
        pPreventPropertyChange = False
    End Sub

    Protected Overrides Sub TechnicalNamePresentationHandler(ByVal iValue As QDeTechnicalNamePresentation)
        ' The base handler runs first, then the value reaches each editor that is set.
        MyBase.TechnicalNamePresentationHandler(iValue)
        If Not (DetailEditor Is Nothing) Then
            DetailEditor.TechnicalNamePresentation = iValue
        End If

        If Not (DetailEditor2 Is Nothing) Then
            DetailEditor2.TechnicalNamePresentation = iValue
        End If
    End Sub

    Private Sub oPropertiesPropertyItemChangedHandler _
        (ByVal iSource As Object, ByVal iE As QDaPropertyItemChangedEventArgs) _
        Handles oProperties.PropertyItemChanged
        ' Property-page edits go to the shared handler in the base form.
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
