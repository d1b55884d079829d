''' <summary>
''' What holds property pages: it takes their commands and their changes.
''' </summary>
Friend Interface IQDPropPageContainer

    Sub InitCommands()
    Sub InitCommandManager(ByVal iCommandManager As QDbCommandManager)
    Sub BeginInitCommand()
    Sub EndInitCommand()
    Sub PropertyItemChangedHandler(ByVal iSource As Object, ByVal iE As QDaPropertyItemChangedEventArgs)
    Sub ToolbarClickedHandler(ByRef iCancel As Boolean)

End Interface
