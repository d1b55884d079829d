''' <summary>
''' Something shown with an icon of the image lists.
''' </summary>
Friend Interface IQDHasIconId

    Property IconId() As Integer

End Interface
