''' <summary>
''' The properties of a characteristic that others read.
''' </summary>
Friend Interface IQDPropertiesCharacteristic

    ReadOnly Property IsHidden() As Boolean
    ReadOnly Property F4QueryDesign() As QDpMemberAccessMode
    ReadOnly Property F4QueryDesignDefault() As String
    ReadOnly Property F4QueryExec() As QDpMemberAccessMode
    ReadOnly Property F4QueryExecDefault() As String
    Property ValuePresentation() As QDpValuePresentation

End Interface
