' Collects item, tree, menu-click and command events from the components it is switched on for and
' raises them again from one object, so a form can handle them all in one place. Setting the
' DispatchEvents extender property to True calls Register, which records the component in
' mDispatchControls and attaches this object's handlers to the events its type offers; setting it
' to False calls Unregister, which detaches the same handlers. Each handler re-raises only when
' Forward allows it, which needs this instance not to be disposing, not to be in design mode, and
' the shared suppression count to be zero or less. Because that count is Shared, one
' SuppressDispath call silences every dispatcher until a matching EnableDispatch. Dispatchers can
' be registered on each other, so events can pass through a chain of them, each with its own gate
' and sender replacement.
Imports System.ComponentModel

Imports Syncfusion.Windows.Forms
Imports Syncfusion.Windows.Forms.Tools
Imports Syncfusion.Windows.Forms.Tools.XPMenus

''' <summary>
''' ProvideProperty makes the designer show a DispatchEvents property on each component that
''' CanExtend accepts, and the designer reads and writes it through GetDispatchEvents and
''' SetDispatchEvents; setting this property is how components are normally registered.
''' </summary>
<ProvideProperty("DispatchEvents", GetType(Component))> _
Friend Class QDdEventDispatcher
    Inherits Component
    Implements IExtenderProvider

#Region "Enable/Dispatch/Suppress Events"
    ''' <summary>
    ''' Nesting depth of suppression, shared by every dispatcher instance. Example: two
    ''' SuppressDispath calls raise it to 2, one EnableDispatch leaves 1 so events are still
    ''' blocked, and only the second EnableDispatch brings it to 0 and lets events through.
    ''' </summary>
    Private Shared msSuppressCount As Int32
    Shared Sub SuppressDispath()
        ' A negative count is reset first, so a single SuppressDispath always leaves the count at
        ' least 1 and therefore always blocks.
        If msSuppressCount < 0 Then
            msSuppressCount = 0
        End If
        msSuppressCount += 1
    End Sub

    Shared Sub EnableDispatch()
        ' Decrement first, then clamp: an unmatched call at 0 would give -1, and the clamp puts it
        ' back to 0 so a later single SuppressDispath still blocks.
        msSuppressCount -= 1
        If msSuppressCount < 0 Then
            msSuppressCount = 0
        End If
    End Sub

    ''' <summary>
    ''' Drops all nesting at once; outstanding SuppressDispath calls stop counting, and their later
    ''' EnableDispatch calls are absorbed by the clamp at zero.
    ''' </summary>
    Shared Sub EnableDispatchForce()
        msSuppressCount = 0
    End Sub

    ''' <summary>
    ''' Single slot for the depth saved by EnableDispatchForceBegin. A second Begin before End
    ''' overwrites it, so Begin/End pairs cannot be nested, and End restores the saved depth
    ''' regardless of any suppress or enable calls made in between.
    ''' </summary>
    Private Shared msSuppressCountStorage As Int32
    Shared Sub EnableDispatchForceBegin()
        msSuppressCountStorage = msSuppressCount
        EnableDispatchForce()
    End Sub
    Shared Sub EnableDispatchForceEnd()
        msSuppressCount = msSuppressCountStorage
    End Sub

#End Region

#Region "Constructor / Dispose"
    ''' <summary>
    ''' Container constructor: runs the parameterless constructor first, then adds itself to the
    ''' container so it is disposed together with the container's other components.
    ''' </summary>
    Public Sub New(ByVal Container As System.ComponentModel.IContainer)
        MyClass.New()
        Container.Add(Me)
    End Sub

    Sub New()
        'Dieser Aufruf ist für den Windows.Forms Komponenten-Designer erforderlich.
        InitializeComponent()

        ' Numbering must happen after InitializeComponent in both constructors, since the
        ' container constructor routes through this one.
        OnNew()
    End Sub

    ''' <summary>
    ''' mIsDisposing is set before anything is torn down, so Forward returns False from then on and
    ''' any event still arriving from a registered component is dropped instead of re-raised.
    ''' </summary>
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            mIsDisposing = True
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Komponenten-Designer erfordert diese Deklaration.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Komponenten-Designer erforderlich.
    'Das Bearbeiten ist mit dem Komponenten-Designer möglich.
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub
#End Region

#Region "Definition des Events"
    ''' <summary>
    ''' The sender listeners receive comes from EventSender; the args are the same object the source
    ''' raised, passed on by reference and not copied, so whatever a listener sets on them is seen
    ''' by the source component.
    ''' </summary>
    Public Event ItemDoubleClick(ByVal iSender As Object, ByVal iE As EventArgs)
    Public Event ItemSelectionChanged(ByVal iSender As Object, ByVal iE As EventArgs)
    Public Event ItemDrag(ByVal iSender As Object, ByVal iE As QDaDragDropEventArgs)
    Public Event ItemDragOver(ByVal iSender As Object, ByVal iE As QDaDragDropEventArgs)
    Public Event ItemDragDrop(ByVal iSender As Object, ByVal iE As QDaDragDropEventArgs)
    Public Event ItemBeforeEdit(ByVal iSender As Object, ByVal iE As QDaItemEditEventArgs)
    Public Event ItemTextChanged(ByVal iSender As Object, ByVal iE As QDaItemEditEventArgs)
    Public Event ItemTextValidate(ByVal iSender As Object, ByVal iE As QDaItemEditEventArgs)
    Public Event ItemAfterEdit(ByVal iSender As Object, ByVal ie As QDaItemEditEventArgs)
    Public Event AfterExpand(ByVal iSender As Object, ByVal iE As TreeViewAdvNodeEventArgs)
    Public Event AfterCollapse(ByVal iSender As Object, ByVal iE As TreeViewAdvNodeEventArgs)
    Public Event MenuItemClicked(ByVal iSender As Object, ByVal iE As BarItemClickedEventArgs)
    Public Event ExecuteCommand(ByVal iSender As Object, ByVal iE As QDbCommandBase)
#End Region

#Region "Handler"

    ''' <summary>
    ''' Gate used by every handler: True only when this instance is not disposing, the shared
    ''' suppression count is zero or less, and the component is not in design mode, so nothing is
    ''' re-raised while a form is open in the designer.
    ''' </summary>
    Private Function Forward() As Boolean
        Return Not mIsDisposing AndAlso _
            msSuppressCount <= 0 AndAlso _
            Not Me.DesignMode
    End Function

    ''' <summary>
    ''' Every handler below has the same shape: check Forward, then re-raise the matching public
    ''' event with EventSender's sender and the unchanged args. When the source is another
    ''' dispatcher, the event has already passed that dispatcher's own Forward.
    ''' </summary>
    Private Sub ItemDoubleClickHandler(ByVal sender As Object, ByVal e As System.EventArgs)
        If Forward() Then
            RaiseEvent ItemDoubleClick(EventSender(sender), e)
        End If
    End Sub

    Private Sub ItemSelectionChangedHandler(ByVal sender As Object, ByVal e As System.EventArgs)
        If Forward() Then
            RaiseEvent ItemSelectionChanged(EventSender(sender), e)
        End If
    End Sub

    Private Sub ItemDragHandler(ByVal iSender As Object, ByVal iE As QDaDragDropEventArgs)
        If Forward() Then
            RaiseEvent ItemDrag(EventSender(iSender), iE)
        End If
    End Sub

    Private Sub ItemDragOverHandler(ByVal iSender As Object, ByVal iE As QDaDragDropEventArgs)
        If Forward() Then
            RaiseEvent ItemDragOver(EventSender(iSender), iE)
        End If
    End Sub


    Private Sub ItemDragDropHandler(ByVal iSender As Object, ByVal iE As QDaDragDropEventArgs)
        If Forward() Then
            RaiseEvent ItemDragDrop(EventSender(iSender), iE)
        End If
    End Sub

    Private Sub ItemBeforeEditHandler(ByVal iSender As Object, ByVal iE As QDaItemEditEventArgs)
        If Forward() Then
            RaiseEvent ItemBeforeEdit(EventSender(iSender), iE)
        End If
    End Sub

    Private Sub ItemTextChangedHandler(ByVal iSender As Object, ByVal iE As QDaItemEditEventArgs)
        If Forward() Then
            RaiseEvent ItemTextChanged(EventSender(iSender), iE)
        End If
    End Sub

    Private Sub ItemTextValidateHandler(ByVal iSender As Object, ByVal iE As QDaItemEditEventArgs)
        If Forward() Then
            RaiseEvent ItemTextValidate(EventSender(iSender), iE)
        End If
    End Sub

    Private Sub ItemAfterEditHandler(ByVal iSender As Object, ByVal iE As QDaItemEditEventArgs)
        If Forward() Then
            RaiseEvent ItemAfterEdit(EventSender(iSender), iE)
        End If
    End Sub

    Private Sub AfterExpandHandler(ByVal sender As Object, ByVal e As TreeViewAdvNodeEventArgs)
        If Forward() Then
            RaiseEvent AfterExpand(EventSender(sender), e)
        End If
    End Sub

    Private Sub AfterCollapseHandler(ByVal sender As Object, ByVal e As TreeViewAdvNodeEventArgs)
        If Forward() Then
            RaiseEvent AfterCollapse(EventSender(sender), e)
        End If
    End Sub

    ''' <summary>
    ''' Menu clicks have an extra filter: items implementing IQDBarItem can decline forwarding
    ''' through EvaluateClick, while any other bar item counts as evaluable and is forwarded
    ''' whenever Forward allows it.
    ''' </summary>
    Private Sub MenuItemClickedHandler(ByVal iSender As Object, ByVal iE As Tools.XPMenus.BarItemClickedEventArgs)
        Dim vEvaluate As Boolean = True
        If TypeOf iE.ClickedBarItem Is IQDBarItem Then
            vEvaluate = CType(iE.ClickedBarItem, IQDBarItem).EvaluateClick
        End If
        vEvaluate = vEvaluate AndAlso Not MyClass.mIsDisposing
        If vEvaluate AndAlso Forward() Then
            RaiseEvent MenuItemClicked(EventSender(iSender), iE)
        End If
    End Sub

    Private Sub ExecuteCommandHandler(ByVal iSender As Object, ByVal iE As QDbCommandBase)
        If Forward() Then
            RaiseEvent ExecuteCommand(EventSender(iSender), iE)
        End If
    End Sub

#End Region

#Region "Control Registering"
    ''' <summary>
    ''' Exposes the flag set in Dispose, so other code can tell whether events from this dispatcher
    ''' are already being dropped.
    ''' </summary>
    Public ReadOnly Property IsDisposing() As Boolean
        Get
            Return mIsDisposing
        End Get
    End Property

    ''' <summary>
    ''' When set, every re-raised event reports this object as sender instead of the component that
    ''' raised it; when Nothing, the original sender passes through.
    ''' </summary>
    Private mReplaceSender As Object

    Public Property ReplaceSender() As Object
        Get
            Return mReplaceSender
        End Get
        Set(ByVal Value As Object)
            mReplaceSender = Value
        End Set
    End Property

    ''' <summary>
    ''' Number of this instance, taken from the shared counter when it is constructed.
    ''' </summary>
    Private mInstance As Int32

    ''' <summary>
    ''' Counts constructed dispatchers; it is incremented before being copied, so the first instance
    ''' gets 1, the second 2, and so on.
    ''' </summary>
    Private Shared msInstance As Int32

    Private Sub OnNew()
        msInstance += 1
        mInstance = msInstance
    End Sub

    ''' <summary>
    ''' Picks the sender for every re-raised event, giving ReplaceSender precedence whenever it is
    ''' not Nothing.
    ''' </summary>
    Private Function EventSender(ByVal iSender As Object) As Object
        If mReplaceSender Is Nothing Then
            Return iSender
        Else
            Return mReplaceSender
        End If
    End Function

#Region "Control (De-)Registration"

    ''' <summary>
    ''' Registered components; membership is the value GetDispatchEvents reports, and the Contains
    ''' checks keep a component from being wired twice, which would raise each of its events twice.
    ''' </summary>
    Private mDispatchControls As ArrayList = New ArrayList()
    Private mIsDisposing As Boolean

    ''' <summary>
    ''' Select Case True takes only the first case whose TypeOf test matches, so a component
    ''' matching several types is wired only by the earliest one; for example, something that is
    ''' both IQDEventDispatcher and IQDViewControl gets dispatcher wiring only. A component matching
    ''' no case is still added to the list but gets no handlers.
    ''' </summary>
    Private Sub Register(ByVal iComponent As Component)
        If Not mDispatchControls.Contains(iComponent) Then
            mDispatchControls.Add(iComponent)
            Select Case True
                Case TypeOf iComponent Is IQDEventDispatcher
                    RegisterDispatcher(iComponent)
                Case TypeOf iComponent Is QDiTree
                    RegisterTree(iComponent)
                Case TypeOf iComponent Is QDiGrid
                    RegisterGrid(iComponent)
                Case TypeOf iComponent Is QDuHeaderTree
                    RegisterTree(iComponent)
                Case TypeOf iComponent Is Tools.XPMenus.MainFrameBarManager
                    RegisterMenu(iComponent)
                Case TypeOf iComponent Is QDuAssistant
                    RegisterAssistent(iComponent)
                Case TypeOf iComponent Is QDuTaskBar
                    RegisterTaskbar(iComponent)
                Case TypeOf iComponent Is IQDViewControl
                    RegisterIQDViewControl(iComponent)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Uses the same case order as Register, so a component is unwired by the same branch that
    ''' wired it; changing the order in only one of the two would leave handlers attached after
    ''' unregistering.
    ''' </summary>
    Private Sub Unregister(ByVal iComponent As Component)
        If mDispatchControls.Contains(iComponent) Then
            mDispatchControls.Remove(iComponent)
            Select Case True
                Case TypeOf iComponent Is IQDEventDispatcher
                    UnregisterDispatcher(iComponent)
                Case TypeOf iComponent Is QDiTree
                    UnregisterTree(iComponent)
                Case TypeOf iComponent Is QDiGrid
                    UnregisterGrid(iComponent)
                Case TypeOf iComponent Is QDuHeaderTree
                    UnregisterTree(iComponent)
                Case TypeOf iComponent Is Tools.XPMenus.MainFrameBarManager
                    UnregisterMenu(iComponent)
                Case TypeOf iComponent Is QDuAssistant
                    UnregisterAssistent(iComponent)
                Case TypeOf iComponent Is QDuTaskBar
                    UnregisterTaskbar(iComponent)
                Case TypeOf iComponent Is IQDViewControl
                    UnregisterIQDViewControl(iComponent)
            End Select
        End If
    End Sub

#Region "Dispatcher"

    ''' <summary>
    ''' Subscribes to all thirteen events of the inner dispatcher reached through
    ''' IQDEventDispatcher.EventDispatcher, so events chained through it keep their kind. The lookup
    ''' is repeated in UnregisterDispatcher, so it must return the same instance then for
    ''' RemoveHandler to match.
    ''' </summary>
    Private Sub RegisterDispatcher(ByVal iComponent As Component)
        Dim vDispatcher As QDdEventDispatcher = CType(iComponent, IQDEventDispatcher).EventDispatcher
        AddHandler vDispatcher.ItemDoubleClick, AddressOf ItemDoubleClickHandler
        AddHandler vDispatcher.ItemSelectionChanged, AddressOf ItemSelectionChangedHandler
        AddHandler vDispatcher.ItemDrag, AddressOf ItemDragHandler
        AddHandler vDispatcher.ItemDragOver, AddressOf ItemDragOverHandler
        AddHandler vDispatcher.ItemDragDrop, AddressOf ItemDragDropHandler
        AddHandler vDispatcher.ItemBeforeEdit, AddressOf ItemBeforeEditHandler
        AddHandler vDispatcher.ItemTextChanged, AddressOf ItemTextChangedHandler
        AddHandler vDispatcher.ItemTextValidate, AddressOf ItemTextValidateHandler
        AddHandler vDispatcher.ItemAfterEdit, AddressOf ItemAfterEditHandler
        AddHandler vDispatcher.AfterExpand, AddressOf AfterExpandHandler
        AddHandler vDispatcher.AfterCollapse, AddressOf AfterCollapseHandler
        AddHandler vDispatcher.MenuItemClicked, AddressOf MenuItemClickedHandler
        AddHandler vDispatcher.ExecuteCommand, AddressOf ExecuteCommandHandler
    End Sub

    ''' <summary>
    ''' Removes the thirteen handlers added by RegisterDispatcher; RemoveHandler matches by target
    ''' and method, so the dispatcher found here must be the one they were attached to.
    ''' </summary>
    Private Sub UnregisterDispatcher(ByVal iComponent As Component)
        Dim vDispatcher As QDdEventDispatcher = CType(iComponent, IQDEventDispatcher).EventDispatcher
        RemoveHandler vDispatcher.ItemDoubleClick, AddressOf ItemDoubleClickHandler
        RemoveHandler vDispatcher.ItemSelectionChanged, AddressOf ItemSelectionChangedHandler
        RemoveHandler vDispatcher.ItemDrag, AddressOf ItemDragHandler
        RemoveHandler vDispatcher.ItemDragOver, AddressOf ItemDragOverHandler
        RemoveHandler vDispatcher.ItemDragDrop, AddressOf ItemDragDropHandler
        RemoveHandler vDispatcher.ItemBeforeEdit, AddressOf ItemBeforeEditHandler
        RemoveHandler vDispatcher.ItemTextChanged, AddressOf ItemTextChangedHandler
        RemoveHandler vDispatcher.ItemTextValidate, AddressOf ItemTextValidateHandler
        RemoveHandler vDispatcher.ItemAfterEdit, AddressOf ItemAfterEditHandler
        RemoveHandler vDispatcher.AfterExpand, AddressOf AfterExpandHandler
        RemoveHandler vDispatcher.AfterCollapse, AddressOf AfterCollapseHandler
        RemoveHandler vDispatcher.MenuItemClicked, AddressOf MenuItemClickedHandler
        RemoveHandler vDispatcher.ExecuteCommand, AddressOf ExecuteCommandHandler
    End Sub

#End Region

#Region "View Control"

    ''' <summary>
    ''' View controls supply only the nine item events; expand/collapse, menu clicks and commands
    ''' are not wired for them.
    ''' </summary>
    Private Sub RegisterIQDViewControl(ByVal iComponent As Component)
        Dim vIQDViewControl As IQDViewControl = CType(iComponent, IQDViewControl)
        AddHandler vIQDViewControl.ItemDoubleClick, AddressOf ItemDoubleClickHandler
        AddHandler vIQDViewControl.ItemSelectionChanged, AddressOf ItemSelectionChangedHandler
        AddHandler vIQDViewControl.ItemDrag, AddressOf ItemDragHandler
        AddHandler vIQDViewControl.ItemDragOver, AddressOf ItemDragOverHandler
        AddHandler vIQDViewControl.ItemDragDrop, AddressOf ItemDragDropHandler
        AddHandler vIQDViewControl.ItemBeforeEdit, AddressOf ItemBeforeEditHandler
        AddHandler vIQDViewControl.ItemTextChanged, AddressOf ItemTextChangedHandler
        AddHandler vIQDViewControl.ItemTextValidate, AddressOf ItemTextValidateHandler
        AddHandler vIQDViewControl.ItemAfterEdit, AddressOf ItemAfterEditHandler
    End Sub

    ''' <summary>
    ''' Mirrors RegisterIQDViewControl, removing the same nine item-event handlers.
    ''' </summary>
    Private Sub UnregisterIQDViewControl(ByVal iComponent As Component)
        Dim vIQDViewControl As IQDViewControl = CType(iComponent, IQDViewControl)
        RemoveHandler vIQDViewControl.ItemDoubleClick, AddressOf ItemDoubleClickHandler
        RemoveHandler vIQDViewControl.ItemSelectionChanged, AddressOf ItemSelectionChangedHandler
        RemoveHandler vIQDViewControl.ItemDrag, AddressOf ItemDragHandler
        RemoveHandler vIQDViewControl.ItemDragOver, AddressOf ItemDragOverHandler
        RemoveHandler vIQDViewControl.ItemDragDrop, AddressOf ItemDragDropHandler
        RemoveHandler vIQDViewControl.ItemBeforeEdit, AddressOf ItemBeforeEditHandler
        RemoveHandler vIQDViewControl.ItemTextChanged, AddressOf ItemTextChangedHandler
        RemoveHandler vIQDViewControl.ItemTextValidate, AddressOf ItemTextValidateHandler
        RemoveHandler vIQDViewControl.ItemAfterEdit, AddressOf ItemAfterEditHandler
    End Sub

#End Region

#Region "HeaderTree (incl. Properties)"
    ''' <summary>
    ''' Both the QDiTree and the QDuHeaderTree case of Register end here; the component is cast to
    ''' QDuHeaderTree and wired for the nine item events plus AfterExpand and AfterCollapse.
    ''' </summary>
    Private Sub RegisterTree(ByVal iComponent As Component)
        Dim vTree As QDuHeaderTree = CType(iComponent, QDuHeaderTree)
        AddHandler vTree.ItemDoubleClick, AddressOf ItemDoubleClickHandler
        AddHandler vTree.ItemSelectionChanged, AddressOf ItemSelectionChangedHandler
        AddHandler vTree.ItemDrag, AddressOf ItemDragHandler
        AddHandler vTree.ItemDragOver, AddressOf ItemDragOverHandler
        AddHandler vTree.ItemDragDrop, AddressOf ItemDragDropHandler
        AddHandler vTree.ItemBeforeEdit, AddressOf ItemBeforeEditHandler
        AddHandler vTree.ItemTextChanged, AddressOf ItemTextChangedHandler
        AddHandler vTree.ItemTextValidate, AddressOf ItemTextValidateHandler
        AddHandler vTree.ItemAfterEdit, AddressOf ItemAfterEditHandler
        AddHandler vTree.AfterExpand, AddressOf AfterExpandHandler
        AddHandler vTree.AfterCollapse, AddressOf AfterCollapseHandler
    End Sub

    ''' <summary>
    ''' Reached by the same two Unregister cases that reach RegisterTree, and removes the same
    ''' eleven handlers.
    ''' </summary>
    Private Sub UnregisterTree(ByVal iComponent As Component)
        Dim vTree As QDuHeaderTree = CType(iComponent, QDuHeaderTree)
        RemoveHandler vTree.ItemDoubleClick, AddressOf ItemDoubleClickHandler
        RemoveHandler vTree.ItemSelectionChanged, AddressOf ItemSelectionChangedHandler
        RemoveHandler vTree.ItemDrag, AddressOf ItemDragHandler
        RemoveHandler vTree.ItemDragOver, AddressOf ItemDragOverHandler
        RemoveHandler vTree.ItemDragDrop, AddressOf ItemDragDropHandler
        RemoveHandler vTree.ItemBeforeEdit, AddressOf ItemBeforeEditHandler
        RemoveHandler vTree.ItemTextChanged, AddressOf ItemTextChangedHandler
        RemoveHandler vTree.ItemTextValidate, AddressOf ItemTextValidateHandler
        RemoveHandler vTree.ItemAfterEdit, AddressOf ItemAfterEditHandler
        RemoveHandler vTree.AfterExpand, AddressOf AfterExpandHandler
        RemoveHandler vTree.AfterCollapse, AddressOf AfterCollapseHandler
    End Sub

#End Region

#Region "Grid"

    ''' <summary>
    ''' Grids forward the same nine item events as view controls, with no expand or collapse.
    ''' </summary>
    Private Sub RegisterGrid(ByVal iComponent As Component)
        Dim vTree As QDiGrid = CType(iComponent, QDiGrid)
        AddHandler vTree.ItemDoubleClick, AddressOf ItemDoubleClickHandler
        AddHandler vTree.ItemSelectionChanged, AddressOf ItemSelectionChangedHandler
        AddHandler vTree.ItemDrag, AddressOf ItemDragHandler
        AddHandler vTree.ItemDragOver, AddressOf ItemDragOverHandler
        AddHandler vTree.ItemDragDrop, AddressOf ItemDragDropHandler
        AddHandler vTree.ItemBeforeEdit, AddressOf ItemBeforeEditHandler
        AddHandler vTree.ItemTextChanged, AddressOf ItemTextChangedHandler
        AddHandler vTree.ItemTextValidate, AddressOf ItemTextValidateHandler
        AddHandler vTree.ItemAfterEdit, AddressOf ItemAfterEditHandler
    End Sub

    ''' <summary>
    ''' Mirrors RegisterGrid, removing the same nine item-event handlers.
    ''' </summary>
    Private Sub UnregisterGrid(ByVal iComponent As Component)
        Dim vTree As QDiGrid = CType(iComponent, QDiGrid)
        RemoveHandler vTree.ItemDoubleClick, AddressOf ItemDoubleClickHandler
        RemoveHandler vTree.ItemSelectionChanged, AddressOf ItemSelectionChangedHandler
        RemoveHandler vTree.ItemDrag, AddressOf ItemDragHandler
        RemoveHandler vTree.ItemDragOver, AddressOf ItemDragOverHandler
        RemoveHandler vTree.ItemDragDrop, AddressOf ItemDragDropHandler
        RemoveHandler vTree.ItemBeforeEdit, AddressOf ItemBeforeEditHandler
        RemoveHandler vTree.ItemTextChanged, AddressOf ItemTextChangedHandler
        RemoveHandler vTree.ItemTextValidate, AddressOf ItemTextValidateHandler
        RemoveHandler vTree.ItemAfterEdit, AddressOf ItemAfterEditHandler
    End Sub

#End Region

#Region "MenuBar"
    ''' <summary>
    ''' Only the bar manager's ItemClicked is wired, and it goes through MenuItemClickedHandler with
    ''' its extra EvaluateClick filter.
    ''' </summary>
    Private Sub RegisterMenu(ByVal iComponent As Component)
        AddHandler CType(iComponent, MainFrameBarManager).ItemClicked, AddressOf MenuItemClickedHandler
    End Sub
    Private Sub UnregisterMenu(ByVal iComponent As Component)
        RemoveHandler CType(iComponent, MainFrameBarManager).ItemClicked, AddressOf MenuItemClickedHandler
    End Sub
#End Region

#Region "Assistent"
    ''' <summary>
    ''' The assistant contributes only ExecuteCommand, forwarded with its command object as the
    ''' event args.
    ''' </summary>
    Private Sub RegisterAssistent(ByVal iComponent As Component)
        AddHandler CType(iComponent, QDuAssistant).ExecuteCommand, AddressOf ExecuteCommandHandler
    End Sub

    Private Sub UnregisterAssistent(ByVal iComponent As Component)
        RemoveHandler CType(iComponent, QDuAssistant).ExecuteCommand, AddressOf ExecuteCommandHandler
    End Sub
#End Region

#Region "TaskBar"

    ''' <summary>
    ''' The task bar, like the assistant, contributes only ExecuteCommand.
    ''' </summary>
    Private Sub RegisterTaskbar(ByVal iComponent As Component)
        AddHandler CType(iComponent, QDuTaskBar).ExecuteCommand, AddressOf ExecuteCommandHandler
    End Sub

    Private Sub UnregisterTaskbar(ByVal iComponent As Component)
        RemoveHandler CType(iComponent, QDuTaskBar).ExecuteCommand, AddressOf ExecuteCommandHandler
    End Sub

#End Region

#End Region

#Region "Extender Provider"
    ''' <summary>
    ''' Accepts the same set of types that Register handles, so the designer offers DispatchEvents
    ''' only where a wiring branch exists; any object that is not a Component is refused outright.
    ''' </summary>
    Public Function CanExtend(ByVal iExtendee As Object) As Boolean Implements IExtenderProvider.CanExtend
        Dim vCanExtend As Boolean = False
        If TypeOf iExtendee Is Component Then
            vCanExtend = TypeOf iExtendee Is IQDEventDispatcher OrElse _
                TypeOf iExtendee Is IQDViewControl OrElse _
                TypeOf iExtendee Is QDiTree OrElse _
                TypeOf iExtendee Is QDiGrid OrElse _
                TypeOf iExtendee Is QDuHeaderTree OrElse _
                TypeOf iExtendee Is Tools.XPMenus.MainFrameBarManager OrElse _
                TypeOf iExtendee Is QDuAssistant OrElse _
                TypeOf iExtendee Is QDuTaskBar
        End If
        Return vCanExtend
    End Function

    ''' <summary>
    ''' The property value is not stored separately; it is read from list membership. With
    ''' DefaultValue False, the designer persists only components set to True, and EditorBrowsable
    ''' Never keeps this accessor out of code completion.
    ''' </summary>
    <System.ComponentModel.DefaultValue(False), System.ComponentModel.Category("QDExtension"), _
    System.ComponentModel.Description("Use default event dispatcher for this component"), _
    System.ComponentModel.EditorBrowsable(EditorBrowsableState.Never)> _
    Public Function GetDispatchEvents(ByVal iComponent As Component) As Boolean
        Return mDispatchControls.Contains(iComponent)
    End Function

    <System.ComponentModel.DefaultValue(False), System.ComponentModel.Category("QDExtension"), _
    System.ComponentModel.Description("Use default event dispatcher for this component"), _
    System.ComponentModel.EditorBrowsable(EditorBrowsableState.Never)> _
    Public Sub SetDispatchEvents(ByVal iComponent As Component, ByVal value As Boolean)
        If value Then
            If Not mDispatchControls.Contains(iComponent) Then
                Register(iComponent)
            End If
        Else
            If mDispatchControls.Contains(iComponent) Then
                Unregister(iComponent)
            End If
        End If
    End Sub

#End Region

#End Region

End Class
