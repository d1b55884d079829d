' Shows a tree inside the popup of a combo drop-down, so the user picks a model object from the
' tree while the combo shows its description. The command manager passed to InitCommandManager
' drives the combo text: on each context change with exactly one view, the matching tree node is
' looked up. Clicking a tree item closes the popup unless the main window reports that it cannot
' display the chosen object. Opening the popup reselects the node whose text equals the combo
' text. Init must run after InitializeComponent because it reads the inner tree.
Option Explicit On 
Option Strict On
Friend Class QDuDropDownTree
  Implements IQDControl, IQDEventDispatcher

#Region "Constructor and Destructor"
  Public Sub New()

    'This call is required by the Windows Form Designer.
    InitializeComponent()

    'Add any initialization after the InitializeComponent() call
    Init()

  End Sub 'New
#End Region

#Region "Private Members"
  ''' <summary>
  ''' The ContextChanged handler only fires once InitCommandManager assigns this field, because
  ''' WithEvents attaches handlers on assignment.
  ''' </summary>
  Dim WithEvents mCommandManager As QDbCommandManager
  Private WithEvents mToolTipControl As Syncfusion.Windows.Forms.ToolTipAdv
  Private WithEvents mHelpTextControl As Syncfusion.Windows.Forms.ToolTipAdv
  ''' <summary>
  ''' These are WithEvents fields so that the ItemClick and BeforePopup handlers below attach to the
  ''' inner tree and its tip controls.
  ''' </summary>
  Private WithEvents mTree As QDiTree

#End Region

#Region "Construction and destruction"
  Private Sub Init()
    ' The tree takes the control's width and a fixed height of 300, and SetTreeSize can change
    ' this later.
    Me.oTree.Size = New System.Drawing.Size(Me.Width, 300)
    mTree = oTree.trvTree
    mToolTipControl = oTree.trvTree.ToolTipControl
    mHelpTextControl = oTree.trvTree.HelpTextControl
  End Sub
#End Region

#Region "Public Methods"
  Public Sub InitCommandManager(ByVal iCommandManager As QDbCommandManager)
    mCommandManager = iCommandManager
  End Sub

  Public Overridable Sub InitTexts() Implements IQDControl.InitTexts
  End Sub

  Public Overridable Sub InitContextMenu(ByVal iPopupMenuManager As Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenusManager, ByVal iPopupMenu As Syncfusion.Windows.Forms.Tools.XPMenus.PopupMenu) Implements IQDControl.InitContextMenu
  End Sub

  Protected Overridable Sub InitImageLists() Implements IQDControl.InitImageLists
    Dim lImageList As System.Windows.Forms.ImageList = QDgGlobal.ImageList
  End Sub

  Public Sub InitCommands() Implements IQDControl.InitCommands

  End Sub

  Public Overridable Property TechnicalNamePresentation() As QDeTechnicalNamePresentation Implements IQDControl.TechnicalNamePresentation
    Get
      Return CType(oTree.TechnicalNamePresentation, QDeTechnicalNamePresentation)
    End Get
    Set(ByVal Value As QDeTechnicalNamePresentation)
      oTree.TechnicalNamePresentation = Value
    End Set
  End Property

#End Region

#Region " --- Overrides --- "
  Public Overrides Property Cursor() As System.Windows.Forms.Cursor Implements IQDControl.Cursor
    Get
      Return MyBase.Cursor
    End Get
    Set(ByVal Value As System.Windows.Forms.Cursor)
      MyBase.Cursor = Value
      Me.oTree.Cursor = Value
    End Set
  End Property

#End Region

#Region " --- Other Eventhandler --- "
  Public ReadOnly Property EventDispatcher() As QDdEventDispatcher Implements IQDEventDispatcher.EventDispatcher
    Get
      Return Me.oEventDispatcher
    End Get
  End Property

#End Region

#Region " --- Helper methods --- "
  Public Sub SetTreeSize(ByVal iSize As Size)
    oTree.Size = iSize
  End Sub
#End Region

#Region "ComboDropdown related"
  Private Sub oTree_SelectionChanged(ByVal iSender As Object, ByVal iCommandContext As QDbCommandContext) Handles mCommandManager.ContextChanged
    Dim lFound As Boolean = False
    ' Only a single-view context can be mirrored in the combo, so zero or several views fall
    ' through and clear the text.
    If iCommandContext.ViewsCount = 1 Then
      Dim lAllView As QDcView = oTree.trvTree.GetAllNodesFlatList
      Dim lDDNode As QDbViewNode
      For Each lDDNode In lAllView
        If Not lDDNode.ModelObject Is Nothing Then
          ' Nodes are matched by object identity, not equality. The loop does not stop at a match,
          ' so if several nodes hold the object, the last one sets the text.
          If lDDNode.ModelObject Is iCommandContext.View.ModelObject Then
            oComboDropDown.Text = lDDNode.ModelObject.Description(QDeDescriptionType.PropertySelector)
            lFound = True
          End If
        End If
      Next
    End If
    If Not lFound Then
      oComboDropDown.Text = ""
    End If
  End Sub

  Private Sub oTree_ItemClick(ByVal sender As Object, ByVal e As EventArgs) Handles mTree.ItemClick
    ' The popup closes by default, which covers multiple selections, non-view nodes, nodes without
    ' a model object and a missing manager or main window.
    Dim lCloseDropDown As Boolean = True
    Dim lView As IQDView = Nothing
    Dim lCommandManager As QDbCommandManager = Nothing
    Dim lMainWindow As QDfMain = Nothing
    If mTree.SelectedNodes.Count = 1 Then
      If TypeOf mTree.SelectedNodes(0) Is QDbViewNode Then
        lView = CType(mTree.SelectedNodes(0), IQDView)
        If Not (lView.ModelObject Is Nothing) Then
          lCommandManager = QDgGlobal.CommandManager(Me)
          If Not lCommandManager Is Nothing Then
            lMainWindow = CType(lCommandManager.ApplicationData.MainWindow, QDfMain)
            If Not lMainWindow Is Nothing Then
              ' The popup stays open only when the main window says it cannot display this object,
              ' so the user can pick another item.
              lCloseDropDown = lMainWindow.CanDisplayProperty(lView.ModelObject)
            End If
          End If
        End If
      End If
    End If
    If lCloseDropDown Then
      oComboDropDown.PopupContainer.HidePopup(Syncfusion.Windows.Forms.PopupCloseType.Deactivated)
    End If
  End Sub

  Private Sub Tooltip_BeforePopup(ByVal sender As Object, ByVal args As System.ComponentModel.CancelEventArgs) Handles mToolTipControl.BeforePopup, mHelpTextControl.BeforePopup
    ' Every tooltip and help text of the inner tree is suppressed while it sits in the popup.
    args.Cancel = True
  End Sub

  Private Sub comboDropDown1_DropDown(ByVal sender As Object, ByVal e As System.EventArgs) Handles oComboDropDown.DropDown
    ' On opening, the first node whose text exactly equals the combo text is selected. An empty
    ' combo text leaves the selection unchanged.
    If oComboDropDown.Text <> String.Empty Then
      Dim lAllView As QDcView = oTree.trvTree.GetAllNodesFlatList
      Dim lDDNode As QDbViewNode
      For Each lDDNode In lAllView
        If lDDNode.Text = oComboDropDown.Text Then
          oTree.SelectedNode = lDDNode
          Exit For
        End If
      Next
    End If
  End Sub

  Private Sub oComboDropDown_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles oComboDropDown.PreviewKeyDown
    ' Alt+Down opens the popup from the keyboard.
    If e.Alt AndAlso e.KeyCode = Keys.Down Then
      oComboDropDown.DroppedDown = True
    End If
  End Sub

#End Region

End Class
