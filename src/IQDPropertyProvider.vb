''' <summary>
''' An element that gives its properties a parent, from which a property at default takes its value.
''' </summary>
Friend Interface IQDPropertyProvider

    Function PropertyParent(ByVal iProperty As QDpPropertyBase) As Object

End Interface
