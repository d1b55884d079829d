''' <summary>
''' A property page: it shows the properties of the model object it can display.
''' </summary>
Friend Interface IQDPropertyPage

    Event PropertyItemChanged(ByVal iSource As Object, ByVal iE As QDaPropertyItemChangedEventArgs)

    Property CommandContext() As QDbCommandContext
    Property Visible() As Boolean
    Function CanDisplay(ByVal iModelObject As IQDDisplayable) As Boolean

End Interface
