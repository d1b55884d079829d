''' <summary>
''' A cell of a two-structure sheet: the element that defines the value where a member of the
''' first structure (Coordinate1) meets a member of the second (Coordinate2).
''' </summary>
Friend Interface IQDCell

    Property Coordinate1() As IQDStructureMember
    Property Coordinate2() As IQDStructureMember
    ReadOnly Property CellType() As QDeCellType
    ReadOnly Property TextDefault() As String
    ReadOnly Property InputModeDefault() As String
    ReadOnly Property DisaggregationDefault() As String
    ReadOnly Property DisaggregationFunctionDefault() As String

End Interface
