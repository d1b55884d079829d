''' <summary>
''' Command to open the messages view
''' </summary>
''' <remarks></remarks>
Friend Class QDbCommandViewMessages
    Inherits QDbCommandViewBase

    Protected Overrides Sub Init()
        ' Ties this view command to the Message area type, so the inherited view logic opens the
        ' messages view.
        Init("ViewMessages", QDgConstants.IconId.Messages, "038", "Messages", QDeAreaType.Message)
    End Sub

    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub

    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub

    ''' <summary>
    ''' Passes True for both visibility flags whatever the selection is; only iForce is forwarded
    ''' from the caller.
    ''' </summary>
    Public Overrides Sub UpdateVisibleState(Optional ByVal iForce As Boolean = False)
        SetVisibility(True, True, iForce)
    End Sub
End Class
