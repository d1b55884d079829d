''' <summary>
''' Something whose content is read from the back end only when it is first needed.
''' </summary>
Friend Interface IQDLoadOnDemand

    Property Loaded() As Boolean
    ReadOnly Property IsAllowed() As Boolean
    Function GetValues(Optional ByVal iReload As Boolean = False) As Boolean

End Interface
