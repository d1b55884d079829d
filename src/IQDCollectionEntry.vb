''' <summary>
''' An entry of a collection (QDcCollectionBase): it is held under its Key and tells the collection
''' when that key changes, so that the collection re-files it.
''' </summary>
Friend Interface IQDCollectionEntry
    Inherits IQDDisposable

    ''' <summary>The key the entry is held under.</summary>
    Property Key() As String

    ''' <summary>Raised after Key changed; the event arguments hold the old key.</summary>
    Event KeyChanged(ByVal iSender As IQDCollectionEntry, ByVal iEventArgs As QDaKeyChangedEventArgs)

End Interface
