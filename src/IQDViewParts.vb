''' <summary>
''' The part of a view that binds it to the model object it shows.
''' </summary>
Friend Interface IQDViewParts

    Property ModelObject() As IQDDisplayable

End Interface
