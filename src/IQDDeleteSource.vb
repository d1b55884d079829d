''' <summary>
''' Something that can be deleted: it lists what goes with it and what stays, prepares and performs
''' the deletion.
''' </summary>
Friend Interface IQDDeleteSource

    Function DeleteListGet(ByVal iDeleteInfo As QDbDeleteInfo, ByVal cDeleteList As QDcElement) As Boolean
    Sub DeleteIgnoreListGet(ByVal iDeleteInfo As QDbDeleteInfo, ByVal cIgnoreList As QDcElement)
    Function DeletePrepare(ByVal iDeleteInfo As QDbDeleteInfo, ByRef cDeleteList As QDcElement, ByRef eWhereUsed As QDcWhereUsedInfo) As Boolean
    Function DeletePerform(ByVal iDeleteInfo As QDbDeleteInfo) As Boolean

End Interface
