''' <summary>
''' Generic command registered under the name "New" with icon id -1, an empty text key and "?" as
''' default text; its Init override only forwards to the base class, so every other behaviour comes
''' from QDbCommandBase.
''' </summary>
Friend Class QDbCommandNewBase

    Inherits QDbCommandBase


    '*****************************************************
    '* Name: Init
    '*****************************************************

    Protected Overrides Sub Init()
        Init("New", -1, "", "?")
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
