' Pastes the clipboard context onto the selected model object. ExecuteCommand clones the command
' manager's clipboard and fills the shared QDbPasteInfo. ExecuteInteral then calls Paste on the
' target when it implements IQDChangeable, passing the relative position and the undo buffer.
' UpdateVisibleState fills the same shared paste info and may record an alternate target view,
' which the next execution prefers over the first view of the context. After a cut, the clipboard
' is cleared.
Imports System.ComponentModel
Imports System.Runtime.Serialization.Formatters.Soap

Imports com.sap.bi.et.BExSharedImageList
Imports com.sap.bi.et.common.appl

''' --------------------------------------------------------------------------------
''' <summary>
''' Command for paste
''' </summary>
''' --------------------------------------------------------------------------------
Friend Class QDbCommandPaste
    Inherits QDbCommandBase
#Region "Member Variables"
    Protected pUndoBuffer As QDbUndoRedoBuffer
    Protected pRedoBuffer As QDbUndoRedoBuffer
    Protected pClipboard As QDbCommandContext
    Protected pRelativePosition As QDeRelativePositions
    ''' <summary>
    ''' Shared by all instances and overwritten by both InitPasteInfo and UpdateVisibleState. It
    ''' therefore holds whatever the last of those calls put in.
    ''' </summary>
    Protected Shared psPasteInfo As New QDbPasteInfo
    ''' <summary>
    ''' Taken from psPasteInfo.NewTargetView during the last UpdateVisibleState. When set, it
    ''' replaces the context's first view as the paste target.
    ''' </summary>
    Private mAlternatePasteTarget As IQDView = Nothing
#End Region

#Region "Constructors/Destructors"

    Protected Overrides Sub Init()
        Init("Paste", QDgConstants.IconId.Paste, "024", "Paste")
    End Sub

    Protected Overloads Overrides Sub init(ByVal iName As String, ByVal iIconId As Integer, ByVal iTextKey As String, ByVal iDefaultText As String)
        MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
        pIsContextDependent = True
        ' Works on a single selection only. By default the content is pasted below the target.
        pMultiselectType = QDeMultiselect.Singleselect
        pRelativePosition = QDeRelativePositions.Below
        pContextChangedForce = False
    End Sub

#Region "Constructors"
    Public Sub New(ByVal iApplicationData As QDbApplicationData)
        MyBase.New(iApplicationData)
    End Sub

    Public Sub New(ByVal iCommand As QDbCommandBase)
        MyBase.New(iCommand)
    End Sub
#End Region
#End Region

#Region "Properties"
    Public Property RelativePosition() As QDeRelativePositions
        Get
            Return pRelativePosition
        End Get
        Set(ByVal Value As QDeRelativePositions)
            pRelativePosition = Value
        End Set
    End Property
#End Region

#Region "Methods"
    Protected Overrides Function ExecuteCommand() As Boolean
        ' Keeps its own clone of the clipboard context, read after the paste for IsCut.
        pClipboard = CType(CurrentCommandManager.Clipboard.Clone, QDbCommandContext)

        InitPasteInfo()

        Return ExecuteInteral()
    End Function

    Protected Overridable Sub InitPasteInfo()
        psPasteInfo.Init(CurrentCommandManager.ApplicationData, Me, pClipboard, CurrentCommandContext)
    End Sub

    Protected Overridable Function ExecuteInteral() As Boolean
        Dim lView As IQDView

        ' The alternate target from the last visibility update takes priority.
        If mAlternatePasteTarget IsNot Nothing Then
            lView = mAlternatePasteTarget
        Else
            lView = CurrentCommandContext.FirstView
        End If

        Dim lChangeable As IQDChangeable
        Dim lSuccess As Boolean
        ' When the target is not IQDChangeable, nothing is pasted and the result is False, but the
        ' cut handling below still runs.
        If TypeOf lView.ModelObject Is IQDChangeable Then
            lChangeable = CType(lView.ModelObject, IQDChangeable)
            lSuccess = lChangeable.Paste(psPasteInfo, pRelativePosition, pUndoBuffer)
        End If

        ' A cut can be pasted only once. The clipboard is cleared and the Paste command's state is
        ' refreshed with force. With no clipboard, that update leaves the command disabled.
        If pClipboard.IsCut Then
            CurrentCommandManager.Clipboard = Nothing
            QDbApplicationData.Commands.Item("Paste").UpdateVisibleState(True)
        End If

        Return lSuccess
    End Function

    Public Overrides Function Undo() As Boolean
        Return pUndoBuffer.RootElement.Undo(pUndoBuffer, pRedoBuffer)
    End Function

    Public Overrides Function Redo() As Boolean
        Return pRedoBuffer.RootElement.Redo(pRedoBuffer)
    End Function
#End Region

#Region "Properties"
    Default Public Overrides ReadOnly Property Description(ByVal iDescriptionType As QDeDescriptionType) As String
        Get
            Select Case iDescriptionType
                ' Builds text such as: Paste of "source" on "target". The source is the clipboard
                ' display text, or empty without a clipboard, and the target is the context
                ' display text. With no views, only the plain command text is returned.
                Case QDeDescriptionType.UndoRedoList
                    Dim lTargetText As String
                    Dim lSourceText As String = ""
                    If CurrentCommandContext.ViewsCount = 0 Then
                        Return Description(QDeDescriptionType.Text)
                    End If
                    lTargetText = CurrentCommandContext.DisplayText
                    If CurrentClipboard IsNot Nothing Then
                        lSourceText = CurrentClipboard.DisplayText
                    End If
                    Return String.Format("{0} of ""{2}"" on ""{1}""", Description(QDeDescriptionType.Text), lTargetText, lSourceText)
                Case Else
                    Return MyBase.Description(iDescriptionType)
            End Select
        End Get
    End Property

#End Region 'Properties - region

#Region "Methods"
    ''' <summary>
    ''' The command is enabled only when it is visible, a clipboard exists, the view's object is
    ''' IQDChangeable, the view allows the command, PasteAllowed agrees, and B4HanaMode is not 0.
    ''' With no view, the parameterless update runs and the command ends up disabled.
    ''' </summary>
    Public Overrides Sub UpdateVisibleState(ByVal iCommandContext As QDbCommandContext)
        Dim lPasteAllowed As Boolean
        If Me.Visible AndAlso CurrentClipboard IsNot Nothing Then
            Dim lView As IQDView = iCommandContext.View
            If lView Is Nothing Then
                UpdateVisibleState()
            ElseIf TypeOf lView.ModelObject Is IQDChangeable Then
                Dim lChangeable As IQDChangeable = CType(lView.ModelObject, IQDChangeable)
                psPasteInfo.Init(ApplicationData, Me, CurrentClipboard, iCommandContext)
                lPasteAllowed = lView.CommandAllowed(Me, iCommandContext)
                If lPasteAllowed Then
                    lPasteAllowed = lChangeable.PasteAllowed(psPasteInfo) And pRelativePosition
                End If
                ' The alternate target is recorded even when pasting is not allowed.
                mAlternatePasteTarget = psPasteInfo.NewTargetView

            End If
        End If
        Enabled = lPasteAllowed AndAlso Not (QDgCapabilities.B4HanaMode = 0)
    End Sub
#End Region 'Methods - region

End Class
