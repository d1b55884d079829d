''' <summary>
''' The "default" check box of a property item: checked while the property is at its default.
''' </summary>
Friend Interface IQDPropItemDefault

    Event DefaultChanged(ByVal iSender As Object, ByVal iEventArgs As QDaCheckedStateEventArgs)

    Property Checked() As Boolean
    Property CheckState() As CheckState
    Property ThreeState() As Boolean
    Property DefaultReadOnly() As Boolean
    Function DefaultControl() As QDuPropItemDefault

End Interface
