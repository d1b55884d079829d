' Performs a paste whose source is the command manager's drag board instead of the clipboard.
' ExecuteCommand stores a clone of the drag board in the inherited pClipboard field, initialises
' the paste info, and then hands off to the inherited ExecuteInteral. RelativePosition gives
' callers read and write access to the inherited pRelativePosition value.
Option Explicit On
Option Strict On


'-------------------------------------------------------------------------------
Friend Class QDbCommandDrop
  Inherits QDbCommandPaste

  '================================================================================
  '= Managed Data
  '================================================================================

  '================================================================================
  '= Private/Protected methods and properties
  '================================================================================
  Protected Overrides Sub Init()
    ' Reuses the paste icon. Only the three-argument Init is overridden, so the inherited
    ' four-argument Init does the setup.
    Init("Drop", QDgConstants.IconId.Paste, "", "Drop")
  End Sub

  Sub New(ByVal iApplicationData As QDbApplicationData)
    MyBase.New(iApplicationData)
  End Sub

  Sub New(ByVal iCommand As QDbCommandBase)
    MyBase.New(iCommand)
  End Sub

  ''' <summary>
  ''' Reads and writes the inherited pRelativePosition field directly, with no checks.
  ''' </summary>
  Public Overridable Property RelativePosition() As QDeRelativePositions
    Get
      Return pRelativePosition
    End Get
    Set(ByVal Value As QDeRelativePositions)
      pRelativePosition = Value
    End Set
  End Property
  '================================================================================
  '= Overridable Methods/Properties
  '================================================================================
  Protected Overrides Function ExecuteCommand() As Boolean

    'create the dragbord
    pClipboard = CType(CurrentCommandManager.Dragboard.Clone(), QDbCommandContext)

    'initialize the paste info
    InitPasteInfo()

    'execute
    Return ExecuteInteral()

  End Function

  '================================================================================
  '= Methods which can be customized
  '================================================================================

  '================================================================================
  '= Standard Implementation
  '================================================================================
End Class
