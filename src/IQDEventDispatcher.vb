''' <summary>
''' A control or window that has an event dispatcher (QDdEventDispatcher) routing its controls'
''' events to the command manager.
''' </summary>
Friend Interface IQDEventDispatcher

    ReadOnly Property EventDispatcher() As QDdEventDispatcher

End Interface
