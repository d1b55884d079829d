''' <summary>
''' A named object of the model: it has a technical name and a text, and tells when it must be
''' redisplayed.
''' </summary>
Friend Interface IQDNamedObject
    Inherits IQDCollectionEntry

    Event RedisplayNecessary(ByVal iSender As Object, ByVal iEventArgs As QDaChangeDetailEventArgs)

    Property Name() As String
    ReadOnly Property Text() As QDpText
    ReadOnly Property LowHighFlag() As QDeLowHighFlag

End Interface
