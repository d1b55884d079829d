' Abstract base for edit commands that act on a single selected, context-dependent view. It
' switches into display mode when the first view's element has achieved less than Change access.
' In that mode IconId returns the display icon and MenuText returns the display text.
' UpdateVisibleState recomputes the mode and raises CommandChanged only when the mode actually
' flips, so listeners refresh the icon and text.
Option Explicit On
Option Strict On


'-------------------------------------------------------------------------------
Friend MustInherit Class QDbCommandEdit
  Inherits QDbCommandBase

  '================================================================================
  '= Managed Data
  '================================================================================
  Private mDisplayMode As Boolean = False

  '================================================================================
  '= Private/Protected methods and properties
  '================================================================================


  '================================================================================
  '= Overridable Methods/Properties
  '================================================================================
  Protected Overrides Sub Init(ByVal iName As String, _
                               ByVal iIconId As Integer, _
                               ByVal iTextKey As String, _
                               ByVal iDefaultText As String)
    MyBase.Init(iName, iIconId, iTextKey, iDefaultText)
    pIsContextDependent = True
    pMultiselectType = QDeMultiselect.Singleselect
  End Sub

  Sub New(ByVal iApplicationData As QDbApplicationData)
    MyBase.New(iApplicationData)
  End Sub

  Sub New(ByVal iCommand As QDbCommandBase)
    MyBase.New(iCommand)
  End Sub

  Protected ReadOnly Property DisplayMode() As Boolean
    Get
      Return mDisplayMode
    End Get
  End Property


  Public Overrides ReadOnly Property IconId() As Integer
    Get
      Dim lIconId As Integer = MyBase.IconId
      If Me.DisplayMode Then
        ' In display mode the base icon id is replaced regardless of the subclass's own icon.
        lIconId = QDgConstants.IconId.Display
      End If
      Return lIconId
    End Get
  End Property

  Public Overrides ReadOnly Property MenuText() As String
    Get
      Dim lText As String = MyBase.MenuText

      If DisplayMode Then
        lText = QDgGlobal.TextPool("589", "Display...")
      End If

      Return lText
    End Get
  End Property

  Public Overrides Sub UpdateVisibleState(ByVal iCommandContext As QDbCommandContext)
    Dim lNewDisplayMode As Boolean

    If Visible Then
      ' The base class decides Enabled first, and the check below can only narrow it to exactly
      ' one selected view.
      MyBase.UpdateVisibleState(iCommandContext)
      If Enabled Then
        Enabled = iCommandContext.ViewsCount = 1
      End If
      lNewDisplayMode = False

      Dim lFirstView As IQDView = iCommandContext.FirstView
      ' Example: an element whose achieved access is below Change puts the command into display
      ' mode, while a missing view or a non-element model object leaves it in edit mode.
      If (Not lFirstView Is Nothing) AndAlso TypeOf lFirstView.ModelObject Is QDbElement AndAlso CType(lFirstView.ModelObject, QDbElement).AccessAchieved < QDeAccess.Change Then
        lNewDisplayMode = True
      End If
      ' The event is raised only on a change of mode, so repeated updates with the same selection
      ' stay silent.
      If mDisplayMode <> lNewDisplayMode Then
        mDisplayMode = lNewDisplayMode
        OnCommandChanged(QDaEventArgs.Empty)
      End If
    End If

  End Sub

  '================================================================================
  '= Methods which can be customized
  '================================================================================

  '================================================================================
  '= Standard Implementation
  '================================================================================
End Class
