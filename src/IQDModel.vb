''' <summary>
''' A model object that writes itself to an undo buffer.
''' </summary>
Friend Interface IQDModel

    Sub ToUndo(ByRef cUndoBuffer As QDbUndoRedoBuffer, Optional ByVal iCommandContext As QDbCommandContext = Nothing)

End Interface
