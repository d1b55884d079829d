''' <summary>
''' Navigates from the message in pMessage to the view it refers to. ExecuteCommand finds that view
''' in the main window, makes it visible through EnsureVisible, and also makes the message's
''' property visible when there is one. UpdateVisibleState keeps the base class result and, while
''' visible, enables the command only if such a view exists.
''' </summary>
Friend Class QDbCommandMessageNavigate
    Inherits QDbCommandMessageBase

    ' ----------------------------------------------------------------------------
    ' ----------------------------------------------------------------------------

    Protected Overrides Sub Init()
        Me.Init("MessageNavigate", QDgConstants.IconId.ErrorNavigate, "100", "Navigate to the error")
    End Sub


    Protected Overrides Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
        Me.pIsThreaded = False
        ' always execute this command, as it may have to change contexts
        Me.pContextChangedForce = True
    End Sub


    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub


    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub
#Region "filePragma"
#End Region

    ' ----------------------------------------------------------------------------
    ' ----------------------------------------------------------------------------

    Protected Overrides Function ExecuteCommand() As Boolean
        If Me.pMessage IsNot Nothing Then
            ' EnsureVisible takes a view collection, so the single view is wrapped in a new
            ' QDcView.
            Dim lSelectedViews As New QDcView("QDbCommandMessageNavigate::ExecuteCommand-ErrorViewNodes")
            Dim lView As IQDView = Me.pMessage.View(Me.ApplicationData.MainWindow)
            If lView IsNot Nothing Then
                lSelectedViews.Add(lView, False)
                Me.pNewContextModel = Me.pMessage.ModelObject ' to avoid identify on Variable and to refresh the details PAnel
                Dim lIsVisible As Boolean = Me.MainWindow.EnsureVisible(lSelectedViews)
                If Me.pMessage.Property IsNot Nothing Then
                    Me.pMessage.Property.EnsureVisible()
                End If
                ' Returns what EnsureVisible reports. With no message or no view, the function
                ' ends without a Return and yields False.
                Return lIsVisible
            End If
        End If
    End Function

    ' ----------------------------------------------------------------------------
    ' ----------------------------------------------------------------------------

    Public Overrides Sub UpdateVisibleState(ByVal iCommandContext As QDbCommandContext)
        MyBase.UpdateVisibleState(iCommandContext)
        'Disable if no fitting view (will happen with predefined messages)
        If Me.Visible Then Me.Enabled = Me.pMessage.View(Me.ApplicationData.MainWindow) IsNot Nothing
    End Sub

End Class
