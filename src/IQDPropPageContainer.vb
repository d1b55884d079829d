''' <summary>
''' What holds property pages: it takes their commands and their changes.
''' </summary>
Friend Interface IQDPropPageContainer

    Sub BeginInitCommand()
    Sub EndInitCommand()
    Sub PropertyItemChangedHandler(ByVal iSource As Object, ByVal iE As QDaPropertyItemChangedEventArgs)
    Sub ToolbarClickedHandler(ByRef iCancel As Boolean)

End Interface
