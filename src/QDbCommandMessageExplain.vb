''' <summary>
''' Shows the documentation of the message chosen by the base class. The command is enabled only
''' when that message reports existing documentation. Executing it puts the message details into the
''' main window's HTML document and then opens the documentation view through the command manager.
''' It runs unthreaded.
''' </summary>
Friend Class QDbCommandMessageExplain
    Inherits QDbCommandMessageBase

    '***************************************************************************
    'Description: Init
    '***************************************************************************
    Protected Overrides Sub Init()
        Init("MessageExplain", QDgConstants.IconId.ErrorHelp, "098", "Explain this error")
    End Sub

    Protected Overrides Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
        pIsThreaded = False
    End Sub

    '***************************************************************************
    'Description: Initializes the object
    '***************************************************************************
    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub

    '***************************************************************************
    'Description: Initializes the object by copying another one
    '***************************************************************************
    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub

    '***************************************************************************
    'Description: ExecuteCommand
    '***************************************************************************
    Protected Overrides Function ExecuteCommand() As Boolean
        ' Without a message or documentation the function returns the default False and changes
        ' nothing.
        If Not pMessage Is Nothing AndAlso pMessage.DocuExistis Then
            ' The HTML is set before the view command runs, so the documentation view opens on
            ' this message's details.
            MainWindow.DocumentHTML = pMessage.Details()
            'Select the 'Documentation viewer'
            CurrentCommandManager.DoViewCommand("ViewDocumentation", QDeViewOpenMode.Open)
            Return True
        End If
    End Function

    '***************************************************************************
    'Description: UpdateVisibleState
    '***************************************************************************
    Public Overrides Sub UpdateVisibleState(ByVal iCommandContext As QDbCommandContext)

        MyBase.UpdateVisibleState(iCommandContext)
        If Visible Then
            ' Enabled is only updated while visible; visibility and pMessage come from the base
            ' call above.
            Enabled = pMessage.DocuExistis
        End If
    End Sub

End Class
