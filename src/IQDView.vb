''' <summary>
''' A view (tree node or grid cell) that shows a model object (IQDDisplayable) in a view control.
''' </summary>
Friend Interface IQDView
    Inherits IQDCollectionEntry, IQDHasIconId, IQDDebugSupport

    ''' <summary>Raised when the view must be redisplayed.</summary>
    Event RedisplayNecessary(ByVal iSender As IQDView, ByVal iChangeDetail As QDaChangeDetailEventArgs)

    Property ModelObject() As IQDDisplayable
    Property DisplayContext() As QDbDisplayContext
    Property Text() As String
    Property Name() As String
    Property Expanded() As Boolean
    Property IsInClipboard() As Boolean
    Sub OnRedisplayNecessary(ByVal iChangeDetail As QDaChangeDetailEventArgs)
    Sub ChangeModelObject(ByVal iModelObject As IQDDisplayable, ByVal iInheritSettings As Boolean)
    Property Message() As QDbMessage
    Property Bold() As Boolean
    Property [ReadOnly]() As Boolean
    Property IsInactive() As Boolean
    Property ExpandOnNextRefresh() As Boolean
    Property FocusOnNextRefresh() As Boolean
    Property EditOnNextRefresh() As Boolean
    ReadOnly Property Parent() As IQDView
    ReadOnly Property Previous() As IQDView
    ReadOnly Property IsDisposed() As Boolean
    ReadOnly Property RedisplayControl() As IQDViewControl
    Sub Redisplay()
    Sub RedisplayClearEvents(ByVal iDisplayable As IQDDisplayable)
    Sub RedisplayForwardEvents(ByVal iDisplayable As IQDDisplayable)
    Function CommandAllowed(ByVal iCommand As QDbCommandBase, ByVal iCommandContext As QDbCommandContext) As Boolean
    Function PopupMenu(ByVal iCommandContext As QDbCommandContext) As QDePopupMenu
    Sub PrepareUndo()
    Sub BeginInit()
    Sub EndInit()
    Sub Add(ByVal iView As IQDView, Optional ByVal iPosition As Integer = -1)
    Function Add(ByVal iText As String, ByVal iIconId As Integer, ByVal iBold As Boolean, ByVal iExpanded As Boolean, ByVal iExpander As Boolean, ByVal iDisplayContext As QDbDisplayContext, ByVal iModelObject As IQDDisplayable, ByVal iSuppressRefresh As Boolean, Optional ByVal iAlternateInstanceId As String = "", Optional ByVal iPosition As Integer = -1) As IQDView
    Function Deps() As IList
    Sub TextEditStart()
    Sub TextEditEnd()

End Interface
