''' <summary>
''' A key figure: basic, restricted or calculated.
''' </summary>
Friend Interface IQDKeyfigure
    Inherits IQDValueType, IQDCallLate

    ReadOnly Property KeyFigureType() As QDeKeyFigureType
    ReadOnly Property AggregationGeneral() As QDeAggregationType
    ReadOnly Property Folder() As String

End Interface
