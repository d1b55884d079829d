''' <summary>
''' Something that copies itself: it adds what a copy must take along and writes its rows to the
''' element tables.
''' </summary>
Friend Interface ICopySource

    Function CopyListAdd(ByVal iCopyMode As QDeMode, ByVal cCopyList As QDcElement) As Boolean
    Function ToTable(ByVal isEltProp As com.sap.bi.et.Communication.RZX0.RSZ_X_ELTPROP, ByVal iToTableInfo As QDbCopyInfo) As Boolean
    Function ToTable(ByVal iSource As QDbElement, ByVal isEltXRef As com.sap.bi.et.Communication.RZX0.RSZ_X_ELTXREF, ByVal iToTableInfo As QDbCopyInfo) As Boolean

End Interface
