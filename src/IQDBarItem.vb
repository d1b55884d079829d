''' <summary>
''' A menu or toolbar item that runs a command of the command manager.
''' </summary>
Friend Interface IQDBarItem

    Property Command() As QDbCommandBase
    Property Tag() As Object
    ReadOnly Property EvaluateClick() As Boolean
    Property IsDoubleclick() As Boolean
    Property IsHighlighted() As Boolean
    Function ShouldBeHighlighted() As Boolean

End Interface
