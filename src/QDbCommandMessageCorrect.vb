''' <summary>
''' Offers the correction commands named by the selected message, reusing the base class for
''' visibility and pMessage. When the command is visible, it is enabled only if the message lists at
''' least one correction command and can find its own view in the main window. In that case each
''' named command has its visibility refreshed against a new context built around that view, and
''' OnAddBar(Nothing) is raised. CorrectionCommands exposes the list taken from the message, which
''' is refreshed only while the command is visible.
''' </summary>
Friend Class QDbCommandMessageCorrect
    Inherits QDbCommandMessageBase

    Protected pCorrectionCommands As ArrayList

    '***************************************************************************
    'Description: Init
    '***************************************************************************
    Protected Overrides Sub Init()
        Init("MessageCorrect", -1, "097", "Correct this error")
    End Sub

    Protected Overrides Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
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
    'Description: CorrectionCommands
    '***************************************************************************
    Public ReadOnly Property CorrectionCommands() As ArrayList
        Get
            CorrectionCommands = pCorrectionCommands
        End Get
    End Property

    '***************************************************************************
    'Description: UpdateVisibleState
    '***************************************************************************
    Public Overrides Sub UpdateVisibleState(ByVal iCommandContext As QDbCommandContext)
        Dim lCorrectionCommandName As String
        Dim lEnabled As Boolean
        Dim lView As IQDView
        Dim lCommandContext As QDbCommandContext

        MyBase.UpdateVisibleState(iCommandContext)
        If Visible Then
            ' The list is looked up by string name below, so its entries are command names; an
            ' empty list leaves the command disabled.
            pCorrectionCommands = pMessage.CorrectionCommands
            lEnabled = (pCorrectionCommands.Count > 0)
            If lEnabled Then
                'check if the view, which corresponds to the message, allows to correct the message
                lEnabled = False
                lView = pMessage.View(ApplicationData.MainWindow)
                If Not lView Is Nothing Then
                    ' The fresh context uses the message's own view and that view's area type
                    ' rather than the current selection, so the correction commands are judged
                    ' against the place the message belongs to.
                    lCommandContext = New QDbCommandContext
                    lCommandContext.AreaType = lView.DisplayContext.AreaType
                    lCommandContext.View = lView
                    For Each lCorrectionCommandName In pCorrectionCommands
                        QDbApplicationData.Commands()(lCorrectionCommandName).UpdateVisibleState(lCommandContext)
                    Next
                    OnAddBar(Nothing)
                    lEnabled = True
                End If
            End If
            ' Enabled is only written while the command is visible; a hidden command keeps its
            ' previous Enabled value.
            Enabled = lEnabled
        End If
    End Sub

End Class
