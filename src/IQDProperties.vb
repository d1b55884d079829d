''' <summary>
''' An object with a technical name.
''' </summary>
Friend Interface IQDProperties

    Property Name() As String

End Interface
