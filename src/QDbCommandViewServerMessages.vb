''' <summary>
''' View command for server messages, with an empty text key and text. It keeps the base rule, so it
''' is enabled only for a non-initial query.
''' </summary>
Friend Class QDbCommandViewServerMessages
    Inherits QDbCommandViewBase

    Protected Overrides Sub Init()
        Init("ViewServerMessages", QDgConstants.IconId.ServerError, "", "")
    End Sub

    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub

    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub

End Class
