''' <summary>
''' Something that takes pasted or dropped objects.
''' </summary>
Friend Interface IQDPasteTarget

    Sub PrepareUndo(ByVal iView As IQDView)
    Function PasteAllowed(ByVal cPasteInfo As QDbPasteInfo) As QDeRelativePositions
    Function Paste(ByVal iPasteInfo As QDbPasteInfo, ByVal iRelativePosition As QDeRelativePositions, ByRef eUndoBuffer As QDbUndoRedoBuffer) As Boolean

End Interface
