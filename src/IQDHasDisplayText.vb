''' <summary>
''' Something shown as a text, with the message that belongs to it.
''' </summary>
Friend Interface IQDHasDisplayText

    Property Text() As String
    Property Message() As QDbMessage

End Interface
