''' <summary>
''' What gives the properties of a key figure: a key figure, or a selection or formula on key
''' figures. It is the parent that a key figure property at default takes its value from.
''' </summary>
Friend Interface IQDPropertiesKeyfigure
    Inherits IQDProperties

End Interface
