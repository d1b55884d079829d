''' <summary>
''' An object that owns others and clears them.
''' </summary>
Friend Interface IQDOwner

    Sub Clear()

End Interface
