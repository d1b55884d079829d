''' <summary>
''' Menu entry that sets the technical-name presentation directly to KeyText. It then refreshes the
''' shared check marks so that only the matching entry stays checked.
''' </summary>
Friend Class QDbCommandTechnicalNameKeyText
    Inherits QDbCommandTechnicalNameToggle

    Protected Overrides Sub Init()
        MyBase.Init("TechnicalNameKeyText", -1, "122", "[Key] Text")
    End Sub

    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub

    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)

    End Sub

    Protected Overrides Function ExecuteCommand() As Boolean

        ApplicationData.TechnicalNamePresentation = QDeTechnicalNamePresentation.KeyText
        ChangeCheckState()

    End Function
End Class
