' Hosts two trees side by side under a splitter: the left one is labelled as the static filter and
' the right one as the dynamic filter. Context menu, technical-name presentation and cursor
' settings are pushed to both trees so they stay in step. On load the splitter is centred before
' the base load runs.
Option Explicit On
Option Strict On
Friend Class QDuDoubleTree
  Implements IQDControl, IQDEventDispatcher

#Region "Constructor and Destructor"
  Public Sub New()

    'This call is required by the Windows Form Designer.
    InitializeComponent()

  End Sub 'New

#End Region

#Region "Texts and Resources"
  ''' <summary>
  ''' Both headers and drop hints are looked up in the shared text pool by key, and the background
  ''' text is switched on so each tree shows its drop hint.
  ''' </summary>
  Public Overridable Sub InitTexts() Implements IQDControl.InitTexts
    LeftTree.HeaderText = QDgGlobal.TextPool("053", "Static filter")
    LeftTree.BackgroundText = QDgGlobal.TextPool("237", "Drop filter values here")
    LeftTree.DisplayBackgroundText = True
    RightTree.HeaderText = QDgGlobal.TextPool("054", "Dynamic filter")
    RightTree.BackgroundText = QDgGlobal.TextPool("238", "Drop start values here")
    RightTree.DisplayBackgroundText = True
  End Sub

  ''' <summary>
  ''' Both trees share the same popup menu and manager.
  ''' </summary>
  Public Overridable Sub InitContextMenu(ByVal iPopupMenuManager As Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenusManager, ByVal iPopupMenu As Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenu) Implements IQDControl.InitContextMenu
    LeftTree.InitContextMenu(iPopupMenuManager, iPopupMenu)
    RightTree.InitContextMenu(iPopupMenuManager, iPopupMenu)
  End Sub


  Protected Overridable Sub InitImageLists() Implements IQDControl.InitImageLists
    Dim lImageList As System.Windows.Forms.ImageList = QDgGlobal.ImageList
  End Sub

  Public Sub InitCommands() Implements IQDControl.InitCommands

  End Sub

  Public Overridable Property TechnicalNamePresentation() As QDeTechnicalNamePresentation Implements IQDControl.TechnicalNamePresentation
    Get
      ' Only the left tree is read, because the setter always writes the same value to both trees.
      Return CType(LeftTree.TechnicalNamePresentation, QDeTechnicalNamePresentation)
    End Get
    Set(ByVal Value As QDeTechnicalNamePresentation)
      LeftTree.TechnicalNamePresentation = Value
      RightTree.TechnicalNamePresentation = Value
    End Set
  End Property

#End Region

#Region " --- OverRides --- "
  Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
    ' Integer division centres the splitter, so a width of 401 with a 5-pixel splitter gives (401
    ' - 5) \ 2 = 198.
    oSplitter.SplitPosition = (Me.Width - oSplitter.Width) \ 2
    ' The relative position is stored as 0.5 to match the centred split just set.
    mSplitterRelativePosition = 0.5
    MyBase.OnLoad(e)
  End Sub

#End Region


  Public Overrides Property Cursor() As System.Windows.Forms.Cursor Implements IQDControl.Cursor
    Get
      Return MyBase.Cursor
    End Get
    Set
      MyBase.Cursor = Value
      ' The cursor is copied to both child trees, because otherwise it would apply only to the
      ' uncovered area of this control.
      LeftTree.Cursor = Value
      RightTree.Cursor = Value
    End Set
  End Property

#Region "Private Members"
  Private mSplitterRelativePosition As Single
  Private mSplitterMovedByProgram As Boolean
#End Region

#Region "Properties"
  Public ReadOnly Property EventDispatcher() As QDdEventDispatcher Implements IQDEventDispatcher.EventDispatcher
    Get
      Return oEventDispatcher
    End Get
  End Property

#End Region

End Class
