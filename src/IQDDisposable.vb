''' <summary>
''' An object that tells its holders when it is being disposed, so that they drop it (collections
''' remove it, views stop showing it).
''' </summary>
Friend Interface IQDDisposable
    Inherits IDisposable

    ''' <summary>Raised while the object is disposed, before it is gone.</summary>
    Event IsDisposing(ByVal iSender As IQDCollectionEntry, ByVal iEventArgs As QDaDisposeEventArgs)

End Interface
