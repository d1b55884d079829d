''' <summary>
''' Something that shows a model object.
''' </summary>
Friend Interface IQDHasSourceObject

    Property SourceObject() As IQDDisplayable

End Interface
