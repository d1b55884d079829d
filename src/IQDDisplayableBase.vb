''' <summary>
''' The detail view of an object and whether it may be selected together with others.
''' </summary>
Friend Interface IQDDisplayableBase

    Function ToDisplayDetail(ByVal cView As IQDView, ByVal iDisplayContext As QDbDisplayContext) As QDeToDisplayResult
    Function IsMultiSelectAllowed(ByVal iIQDDisplayable As IQDDisplayable, Optional ByVal iAreaType As QDeAreaType = QDeAreaType.Nil) As Boolean

End Interface
