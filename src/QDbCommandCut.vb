' Copy places a clone of the current command context on the command manager's clipboard, tagged
' with pIsCut. Cut inherits Copy and only sets pIsCut to True in its Init, so both share one
' ExecuteCommand. Copy disables itself when the selection already matches the main clipboard with
' the same cut flag, and otherwise defers to CommandAllowed. Cut's enabled state ignores the
' context and follows the capability-mode check alone.
Option Explicit On
Option Strict On


'-------------------------------------------------------------------------------
Friend Class QDbCommandCopy
  Inherits QDbCommandBase

  '================================================================================
  '= Managed Data
  '================================================================================
  Protected pIsCut As Boolean

  '================================================================================
  '= Private/Protected methods and properties
  '================================================================================

  '================================================================================
  '= Overridable Methods/Properties
  '================================================================================
  Protected Overrides Sub Init()
    Init("Copy", QDgConstants.IconId.Copy, "009", "Copy")
  End Sub

  Protected Overrides Sub Init(ByVal iName As String, _
                               ByVal iIconId As Integer, _
                               ByVal iTextKey As String, _
                               ByVal iDefaultText As String)

    MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
    ' Copying does not modify data, so the command is neither undoable nor changing.
    pIsUndoable = False
    pIsChanging = False
    pIsContextDependent = True
    pMultiselectType = QDeMultiselect.Multiselect
    pIsCut = False
    ContextChangedForce = True

  End Sub

  Sub New(ByVal iApplicationData As QDbApplicationData)
    MyBase.New(iApplicationData)
  End Sub

  Sub New(ByVal iCommand As QDbCommandBase)
    MyBase.New(iCommand)
  End Sub

  Protected Overrides Function ExecuteCommand() As Boolean
    Dim lClipboard As QDbCommandContext
    ' The clipboard receives a Clone of the context rather than the live context object, and the
    ' cut flag is set on that clone.
    lClipboard = CType(CurrentCommandContext.Clone, QDbCommandContext)
    lClipboard.IsCut = pIsCut
    CurrentCommandManager.Clipboard = lClipboard
    Return True
  End Function

  '================================================================================
  '= Methods which can be customized
  '================================================================================
  Public Overrides Sub UpdateVisibleState(ByVal iCommandContext As QDbCommandContext)

    ' Example: after Copy on a selection, the same selection equals MainClipboard with IsCut
    ' False, so Copy is disabled. If Cut was used instead, IsCut True differs from Copy's False,
    ' so Copy is evaluated again through CommandAllowed.
    If MainClipboard Is Nothing OrElse Not iCommandContext.IsEqualTo(MainClipboard) OrElse pIsCut <> MainClipboard.IsCut Then
      CommandAllowed(iCommandContext)
    Else
      Enabled = False
    End If

  End Sub

  '================================================================================
  '= Standard Implementation
  '================================================================================
End Class

'-------------------------------------------------------------------------------
Friend Class QDbCommandCut
  Inherits QDbCommandCopy

  Protected Overrides Sub Init()
    Init("Cut", QDgConstants.IconId.Cut, "010", "Cut")
  End Sub

  Protected Overrides Sub Init(ByVal iName As String, _
                               ByVal iIconId As Integer, _
                               ByVal iTextKey As String, _
                               ByVal iDefaultText As String)

    MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
    ' Must follow MyBase.Init, because the Copy Init resets pIsCut to False.
    pIsCut = True

  End Sub

  Sub New(ByVal iApplicationData As QDbApplicationData)
    MyBase.New(iApplicationData)
  End Sub

  Sub New(ByVal iCommand As QDbCommandBase)
    MyBase.New(iCommand)
  End Sub

  Protected Overrides Function ExecuteCommand() As Boolean
    Return MyBase.ExecuteCommand()
  End Function

  Public Overrides Sub UpdateVisibleState(ByVal iCommandContext As QDbCommandContext)
    ' The command context is not consulted. CBool turns the capability result into the enabled
    ' flag.
    Enabled = CBool(QDgCapabilities.B4HanaMode())
  End Sub

End Class
