''' <summary>
''' Help command for a message, registered as "MessageHelp" with text key "099" and default text
''' "Error help". IconId follows the current message: it returns pMessage's icon id, and when no
''' message is set the getter yields the Integer default 0.
''' </summary>
Friend Class QDbCommandMessageHelp

    Inherits QDbCommandMessageBase


    Protected Overrides Sub Init()
        Init("MessageHelp", -1, "099", "Error help")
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

    Public Overrides ReadOnly Property IconId() As Integer
        Get
            If Not pMessage Is Nothing Then
                Return pMessage.IconId
            End If
        End Get
    End Property

End Class
