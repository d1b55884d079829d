''' <summary>
''' Cycles the technical-name presentation and keeps a group of menu entries checked to match it.
''' InitCommandRelations fills a shared array, indexed by presentation value, with the fixed-choice
''' subclasses. ExecuteCommand advances the presentation, and ChangeCheckState checks the entry at
''' the new index and unchecks the others. InitCommandRelations therefore must run before
''' ChangeCheckState is reached while a main window exists.
''' </summary>
Friend Class QDbCommandTechnicalNameToggle
    Inherits QDbCommandBase

    ''' <summary>
    ''' The array has five slots, indexes 0 to 4, and every instance shares it, so all entries
    ''' update together.
    ''' </summary>
    Private Shared sTechNameCommands(4) As QDbCommandTechnicalNameToggle

    Protected Overrides Sub Init()
        Init("TechnicalNameToggle", QDgConstants.IconId.TechicalNames, "039", "Technical names")
    End Sub

    Protected Overrides Sub Init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
        pIsChanging = False
        pIsUndoable = False
        pIsThreaded = False
        pContextChangedForce = True
    End Sub

    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub

    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub

    Public Shared Sub InitCommandRelations(ByVal iCommands As QDcCommand)
        sTechNameCommands(QDeTechnicalNamePresentation.Text) = DirectCast(iCommands("TechnicalNameText"), QDbCommandTechnicalNameToggle)
        sTechNameCommands(QDeTechnicalNamePresentation.TextKey) = DirectCast(iCommands("TechnicalNameTextKey"), QDbCommandTechnicalNameToggle)
        sTechNameCommands(QDeTechnicalNamePresentation.KeyText) = DirectCast(iCommands("TechnicalNameKeyText"), QDbCommandTechnicalNameToggle)
        sTechNameCommands(QDeTechnicalNamePresentation.Key) = DirectCast(iCommands("TechnicalNameKey"), QDbCommandTechnicalNameToggle)
        sTechNameCommands(QDeTechnicalNamePresentation.UID) = DirectCast(iCommands("TechnicalNameUID"), QDbCommandTechnicalNameToggle)
    End Sub

    Protected Overrides Function ExecuteCommand() As Boolean

        If QDgCapabilities.IsTechnicalNamePresentationUID Then
            ' Adding one and taking the remainder wraps the last value back to zero: for a last
            ' value L, (L + 1) Mod (L + 1) = 0. UID is part of the cycle only when that capability
            ' is on; otherwise the cycle ends at Key.
            ApplicationData.TechnicalNamePresentation = CType((ApplicationData.TechnicalNamePresentation + 1) Mod (CInt(QDeTechnicalNamePresentation.UID) + 1), QDeTechnicalNamePresentation)
        Else
            ApplicationData.TechnicalNamePresentation = CType((ApplicationData.TechnicalNamePresentation + 1) Mod (CInt(QDeTechnicalNamePresentation.Key) + 1), QDeTechnicalNamePresentation)
        End If
        ChangeCheckState()
    End Function

    Protected Sub ChangeCheckState()
        If Not MainWindow Is Nothing Then
            Dim lIndex As Integer
            If QDgCapabilities.IsTechnicalNamePresentationUID Then
                For lIndex = 0 To CInt(QDeTechnicalNamePresentation.UID)
                    ' The first = assigns and the second compares, so exactly the entry at the
                    ' current presentation index ends up checked.
                    sTechNameCommands(lIndex).Checked = lIndex = ApplicationData.TechnicalNamePresentation
                Next
            Else
                For lIndex = 0 To CInt(QDeTechnicalNamePresentation.Key)
                    sTechNameCommands(lIndex).Checked = lIndex = ApplicationData.TechnicalNamePresentation
                Next
            End If
        End If
    End Sub

    Public Overrides Sub UpdateVisibleState(Optional ByVal iForce As Boolean = False)
        SetVisibility(True, True, iForce)
        ' A forced update also brings the check marks back in line with the current presentation.
        If iForce Then
            ChangeCheckState()
        End If
    End Sub
End Class
