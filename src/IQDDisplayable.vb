''' <summary>
''' A model object that shows itself in views (tree nodes, grid cells): it fills a view, names the
''' views that show it and tells them when they must be redisplayed.
''' </summary>
Friend Interface IQDDisplayable
    Inherits IQDDisposable

    ''' <summary>Raised when the views showing the object must be redisplayed.</summary>
    Event RedisplayNecessary(ByVal iSender As Object, ByVal iEventArgs As QDaChangeDetailEventArgs)
    ''' <summary>Raised to collect the views that show the object into cViewList.</summary>
    Event ViewsGet(ByVal iSender As IQDDisplayable, ByVal cViewList As QDcView)

    ReadOnly Property Key() As String
    ReadOnly Property Text() As String
    ReadOnly Property IconId() As Integer
    ReadOnly Property ActionSource() As IQDDisplayable
    ReadOnly Property Description(ByVal iDescriptionType As QDeDescriptionType) As String
    Property Expanded(ByVal iAreaType As QDeAreaType) As Boolean
    Property ExpandOnNextRefresh() As Boolean
    Property FocusOnNextRefresh() As QDeAreaType
    Property EditOnNextRefresh() As QDeAreaType
    ReadOnly Property ViewPoolId(ByVal iDisplayContext As QDbDisplayContext) As String
    Function ToDisplayHeader(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult
    Function ToDisplayDetail(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult
    Sub OnViewsGet(ByRef cViewList As QDcView)
    Function ToDisplay(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult
    Function ToDisplayViewGet(ByVal iDisplayContext As QDbDisplayContext, Optional ByVal iKeyExtension As String = "") As IQDView
    Sub CommandAllowed(ByVal iCommand As QDbCommandBase, ByVal iCommandContext As QDbCommandContext, ByRef cResult As QDeCommandAllowed)
    Sub ContextMenu(ByVal iCommandContext As QDbCommandContext, ByRef cPopupMenu As QDePopupMenu)
    Function IsMultiSelectAllowed(ByVal iIQDDisplayable As IQDDisplayable, Optional ByVal iAreaType As QDeAreaType = QDeAreaType.Nil) As Boolean

End Interface
