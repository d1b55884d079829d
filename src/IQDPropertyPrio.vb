''' <summary>
''' A property stored by priority: PrioIndex is its index in the element's priority table.
''' </summary>
Friend Interface IQDPropertyPrio

    ReadOnly Property PrioIndex() As Integer
    ReadOnly Property Element() As QDbElement

End Interface
