''' <summary>
''' An element whose calculation may be deferred ("call late") for an aggregation.
''' </summary>
Friend Interface IQDCallLate

    Function CallLateAllowed(ByVal iAggregation As QDeAggregationType) As Boolean

End Interface
