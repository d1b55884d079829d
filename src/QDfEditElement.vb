' Hosts a detail editor inside an element-editing form and keeps the editor, the property page
' (oProperties), the shared toolbar commands and the event dispatcher in step with the current
' command context. Initialize creates the command manager, assigns the detail editor and builds
' its context menu, in that order. Assigning the editor through _DetailEditor wires its events and
' those of MenuManager into the dispatcher, unless a BeginInit/EndInit pair is open, in which case
' wiring waits until EndInit. Context changes from the command manager refresh the property page,
' the OK button state and the window title.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms

Friend Class QDfEditElement
    Inherits QDfEditBase
    Implements ISupportInitialize

    ''' <summary>
    ''' While True, assigning _DetailEditor only stores the editor; EndInit then does the deferred
    ''' registration.
    ''' </summary>
    Private mInitializing As Boolean
    Private mDetailEditor As IQDControl


    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        '
        InitializeComponent()

    End Sub

#Region " Initialize Component "

    ''' <summary>
    ''' Must be called before the form is used; calling it again reuses the existing command manager
    ''' but runs Init again.
    ''' </summary>
    Public Sub Initialize(ByVal iDetailEditor As IQDControl, ByVal iApplicationData As QDbApplicationData)
        If pCommandManager Is Nothing Then
            pCommandManager = New QDbCommandManager(iApplicationData, Me)
        End If
        pCommandManager.Init()
        _DetailEditor = iDetailEditor
        _DetailEditor.TechnicalNamePresentation = QDgGlobal.TechnicalNamePresentation
        oToolbar.Bar = iApplicationData.MainWindow.tBarEditElement
        oProperties.AutoScroll = False
        ' InitContextMenu dereferences mDetailEditor, so it has to come after the editor is
        ' assigned above; a Nothing editor already fails at the TechnicalNamePresentation
        ' assignment.
        InitContextMenu()
    End Sub

    ''' <summary>
    ''' The setter keeps the dispatcher wiring in step with the stored editor; assigning Nothing
    ''' outside initialization unhooks the current editor.
    ''' </summary>
    Private Property _DetailEditor() As IQDControl
        Get
            Return mDetailEditor
        End Get
        Set(ByVal value As IQDControl)
            If mInitializing Then
                mDetailEditor = value
            Else
                RegisterDetailEditor(value)
                mDetailEditor = value
            End If
        End Set
    End Property

    Public ReadOnly Property DetailEditor() As IQDControl
        Get
            Return mDetailEditor
        End Get
    End Property

    ''' <summary>
    ''' Compares the editor now shown by oProperties with the new one and does nothing when they are
    ''' the same object. Otherwise it switches dispatching off for the old editor, hands the new one
    ''' to oProperties, and switches dispatching on for the new one. MenuManager is switched off and
    ''' on alongside the editor. Replacing editor A with Nothing leaves both A and MenuManager
    ''' switched off.
    ''' </summary>
    Private Sub RegisterDetailEditor(ByVal iDetailEditor As IQDControl)
        Dim lDetailEditor As Control
        Dim lDetailEditorForm As Control

        lDetailEditor = oProperties.DetailEditor
        ' The widening assignment lets the same reference be used both for the identity check and
        ' as a Control for the dispatcher.
        lDetailEditorForm = iDetailEditor
        If lDetailEditor IsNot lDetailEditorForm Then
            If lDetailEditor IsNot Nothing Then
                Me.EventDispatcher.SetDispatchEvents(lDetailEditor, False)
                ' wird benötigt damit Edit Preview z.B. die Shortcuts rausfiltert
                Me.EventDispatcher.SetDispatchEvents(MenuManager, False)
            End If
            oProperties.DetailEditor = iDetailEditor
            If iDetailEditor IsNot Nothing Then
                Me.EventDispatcher.SetDispatchEvents(lDetailEditorForm, True)
                Me.EventDispatcher.SetDispatchEvents(MenuManager, True)
            End If
        End If
    End Sub

    Public Overrides Property CommandContext() As QDbCommandContext
        Get
            Return MyBase.CommandContext
        End Get
        Set(ByVal iCommandContext As QDbCommandContext)
            Dim lToolbarChangeEditDisplay As QDbCommandChangeEditDisplay
            Dim lToolbarSaveElement As QDbCommandSaveElement
            Dim lObject As IQDDisplayable
            Dim lElement As QDbElement

            ' Order matters: the base and the property page receive the context before the shared
            ' commands are pointed at it.
            MyBase.CommandContext = iCommandContext
            oProperties.CommandContext = iCommandContext
            ' Each new context starts on the first tab of the property page.
            oProperties.TabControl.SelectedIndex = 0

            ' These commands come from the shared QDbApplicationData.Commands collection, so
            ' setting their context here affects every user of those commands.
            lToolbarChangeEditDisplay = QDbApplicationData.Commands("ChangeEditDisplay")
            lToolbarChangeEditDisplay.SetCommandContext(iCommandContext)
            lToolbarSaveElement = QDbApplicationData.Commands("SaveElement")
            lToolbarSaveElement.SetCommandContext(iCommandContext)

            ' oOK is only updated when the first view shows a QDbElement; for any other object or
            ' a Nothing context it keeps its previous state.
            If iCommandContext IsNot Nothing AndAlso iCommandContext.FirstView IsNot Nothing AndAlso iCommandContext.FirstView.ModelObject IsNot Nothing Then
                lObject = iCommandContext.FirstView.ModelObject
                If TypeOf lObject Is QDbElement Then
                    lElement = lObject
                    oOK.Enabled = lElement.AccessAchieved >= QDeAccess.Change
                End If
            End If
        End Set
    End Property

    Private Sub InitContextMenu()
        mDetailEditor.InitContextMenu(Me.PopupMenusManager, Me.PopupMenu)
    End Sub

    Public Overrides ReadOnly Property EventDispatcher() As QDdEventDispatcher
        Get
            Return oEventDispatcher
        End Get
    End Property
#End Region

#Region " iSupportInitialize Implementation "

    ''' <summary>
    ''' Clearing the editor before raising the flag makes the setter still unregister the old
    ''' editor; if the order were reversed, the old editor would stay hooked into the dispatcher.
    ''' </summary>
    Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        If _DetailEditor IsNot Nothing Then
            _DetailEditor = Nothing
        End If
        mInitializing = True
    End Sub

    ''' <summary>
    ''' Registers whichever editor was stored while initializing, including Nothing. A call without
    ''' a matching BeginInit does nothing.
    ''' </summary>
    Public Sub EndInit() Implements ISupportInitialize.EndInit
        If mInitializing Then
            RegisterDetailEditor(mDetailEditor)
            mInitializing = False
        End If
    End Sub
#End Region

    Private Sub OnDispose(ByVal iDisposing As Boolean)
        If iDisposing Then
            ' The flag is cleared first so that assigning Nothing below really unregisters the
            ' editor instead of only storing it.
            mInitializing = False
            _DetailEditor = Nothing
            If pCommandManager IsNot Nothing Then
                pCommandManager = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Contexts from formula editing and selection areas do not replace the property page context,
    ''' so the page stays bound to the form's own element while those areas are active.
    ''' </summary>
    Private Sub ContextChangedHandler(ByVal iSender As Object, ByVal iCommandContext As QDbCommandContext) Handles pCommandManager.ContextChanged
        Dim lObject As IQDDisplayable
        Dim lElement As QDbElement

        ' Nur ein Kontext verarbeitet werden, der am 1. View hängt.
        ' Deshalb das Control MenuCatchUpdate() zum aktiven Control verschieben
        ' Außerdem muss das aktive Control für View Switch immer geupdated werden
        If iCommandContext.AreaType <> QDeAreaType.FormulaEdit AndAlso _
           iCommandContext.AreaType <> QDeAreaType.FormulaGroup AndAlso _
           iCommandContext.AreaType <> QDeAreaType.SelectionDetail AndAlso _
           iCommandContext.AreaType <> QDeAreaType.SelectionInfoProvider Then
            ' If the incoming context compares equal to the form's context, it is passed through;
            ' otherwise the page is reset to the form's own context.
            If iCommandContext.CompareTo(CommandContext) = 0 Then
                ' will improve performance, context got not got changed
                ' e.g. by switching into and out of formula edit
                oProperties.CommandContext = iCommandContext
            Else
                oProperties.CommandContext = CommandContext
            End If
        End If
        ' The title and OK button follow the access level. With at least Change access, OK is
        ' enabled and the editor title is used; below that, OK is disabled and the display-only
        ' title is used.
        If oProperties.CommandContext IsNot Nothing AndAlso oProperties.CommandContext.FirstView IsNot Nothing AndAlso oProperties.CommandContext.FirstView.ModelObject IsNot Nothing Then
            lObject = oProperties.CommandContext.FirstView.ModelObject
            If TypeOf lObject Is QDbElement Then
                lElement = lObject
                If lElement.AccessAchieved >= QDeAccess.Change Then
                    oOK.Enabled = True
                    Text = lElement.Description(QDeDescriptionType.EditorTitle)
                Else
                    oOK.Enabled = False
                    Text = lElement.Description(QDeDescriptionType.EditorDisplayTitle)
                End If
            End If

        End If

        ' A formula editor re-evaluates its read-only state after each context change.
        If TypeOf DetailEditor Is QDuFormula Then
            CType(DetailEditor, QDuFormula).UpdateReadonly()
        End If

    End Sub

    Protected Overrides Sub TechnicalNamePresentationHandler(ByVal iValue As QDeTechnicalNamePresentation)
        MyBase.TechnicalNamePresentationHandler(iValue)
        If DetailEditor IsNot Nothing Then
            ' Keeps the hosted editor's technical-name display the same as the form's.
            DetailEditor.TechnicalNamePresentation = iValue
        End If
    End Sub

    Private Sub oPropertiesPropertyItemChangedHandler(ByVal iSource As Object, ByVal iE As QDaPropertyItemChangedEventArgs) Handles oProperties.PropertyItemChanged
        PropertyItemChangedHandler(iSource, iE)
    End Sub

    Public Overrides Property Cursor() As Cursor
        Get
            Return MyBase.Cursor
        End Get
        Set(ByVal Value As Cursor)
            ' The hosted editor gets the same cursor as the form, for example a wait cursor during
            ' long operations.
            MyBase.Cursor = Value
            If DetailEditor IsNot Nothing Then
                DetailEditor.Cursor = Value
            End If
        End Set
    End Property

#Region " QDfEditBase Implementation "

    Protected Overrides Function PropPageGet() As QDuPropPageBase
        Return oProperties
    End Function

    Protected Overrides ReadOnly Property Toolbar() As Syncfusion.Windows.Forms.Tools.XPMenus.XPToolBar
        Get
            Return oToolbar
        End Get
    End Property

#End Region

 End Class
