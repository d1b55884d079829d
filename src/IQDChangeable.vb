''' <summary>
''' A model object that takes pastes and can be undone and redone.
''' </summary>
Friend Interface IQDChangeable
    Inherits IQDPasteTarget

    Function Undo(ByVal cUndoBuffer As QDbUndoRedoBuffer, ByRef cRedoBuffer As QDbUndoRedoBuffer) As Boolean
    Function Redo(ByVal cRedoBuffer As QDbUndoRedoBuffer) As Boolean

End Interface
