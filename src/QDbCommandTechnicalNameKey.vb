''' <summary>
''' Menu entry that sets the technical-name presentation directly to Key. It then refreshes the
''' shared check marks so that only the matching entry stays checked.
''' </summary>
Friend Class QDbCommandTechnicalNameKey
    Inherits QDbCommandTechnicalNameToggle

    Protected Overrides Sub Init()
        MyBase.Init("TechnicalNameKey", -1, "120", "[Key]")
    End Sub

    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub

    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)

    End Sub

    Protected Overrides Function ExecuteCommand() As Boolean

        ApplicationData.TechnicalNamePresentation = QDeTechnicalNamePresentation.Key
        ChangeCheckState()

    End Function
End Class
