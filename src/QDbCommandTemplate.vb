''' <summary>
''' Bare command with the placeholder name "CommandBase", icon -1, an empty text key and "?" as its
''' text. It adds no behaviour to the base command.
''' </summary>
Friend Class QDbCommandTemplate
    Inherits QDbCommandBase

    Protected Overrides Sub Init()
        Init("CommandBase", -1, "", "?")
    End Sub

    Protected Overrides Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
    End Sub

    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub

    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub

End Class
