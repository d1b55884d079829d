' Property page for row and column area models. ToDialog gathers each selected view's hierarchy
' flag and expand level into multi-value properties. It loads them into the two controls between
' BeginInit and EndInit, and locks the page if any model denies change. The checkbox's Changed
' handler lets the expand level be edited only while the box is checked.
Option Explicit On 

Friend Class QDuPropPageRowsCols
#Region "Constructor"
  Public Sub New()
    MyBase.New()

    'This call is required by the Windows Form Designer.
    InitializeComponent()

  End Sub
#End Region

  Protected Overloads Overrides Sub InitTexts()
    MyBase.InitTexts()
    oPageGeneral.Text = QDgGlobal.TextPool("300", "General")
    oDisplayAsHierarchy.Text = QDgGlobal.TextPool("255", "Active")
    oHierarchyExpandLevel.TextLabel = QDgGlobal.TextPool("424", "Expand to")
    oDefaultHierarchy.Text = QDgGlobal.TextPool("423", "Display as a Hierarchy")
  End Sub
  Protected Overloads Overrides Sub InitUI()
    oHierarchyExpandLevel.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text
    MyBase.InitUI()
  End Sub
  Protected Overloads Overrides Sub ToDialog()
    Dim lbReadOnly As Boolean
    Dim lModel As QDbAreaRowsCols

    Dim lDisplayAsHierarchy As New QDpPropertyMulti
    Dim lHierarchyExpandLevel As New QDpPropertyMulti

    If CommandContext IsNot Nothing Then
      For Each iView As IQDView In CommandContext.Views
        lModel = CType(iView.ModelObject, QDbAreaRowsCols)
        ' OrElse makes one model without change rights enough to lock the whole page.
        lbReadOnly = lbReadOnly OrElse Not lModel.IsChangeGranted

        lDisplayAsHierarchy.Add(lModel.DisplayAsHierarchy)
        lHierarchyExpandLevel.Add(lModel.UniversalPresentationHierarchyExpandLevel)
      Next
      BeginInit()
      oHierarchyExpandLevel.DataProvider = QDmMetaBase.MetaCharacteristicRowsCols
      oDisplayAsHierarchy.FromPropertyMulti(lDisplayAsHierarchy)
      ' Called directly so the expand level's read-only state follows the loaded flag before that
      ' level's own value is set.
      DisplayAsHierarchyValueChangedHandler(Me.oDisplayAsHierarchy, QDaEventArgs.Empty)
      oHierarchyExpandLevel.FromPropertyMulti(lHierarchyExpandLevel)
      ' With no expand levels from the data provider, the hierarchy checkbox cannot be edited.
      oDisplayAsHierarchy.ReadOnly = oHierarchyExpandLevel.Items.Count <= 0
      EndInit()
    End If
    Me.ReadOnly = lbReadOnly

    MyBase.ToDialog()
  End Sub
  Public Overloads Overrides Function CanDisplay(ByVal iModelObject As IQDDisplayable) As Boolean
    If MyBase.CanDisplay(iModelObject) Then
      ' When the base check fails, the function returns its default False.
      Return TypeOf iModelObject Is QDbAreaRowsCols
    End If
  End Function
  Public Overloads Overrides ReadOnly Property TabControl() As System.Windows.Forms.TabControl
    Get
      Return oTabControl
    End Get
  End Property
  Private Sub DisplayAsHierarchyValueChangedHandler(ByVal iSender As Object, ByVal e As QDaEventArgs) Handles oDisplayAsHierarchy.Changed
    oHierarchyExpandLevel.EmptyValue = QDuPropItemBase.QDeEmptyValue.Empty
    oHierarchyExpandLevel.ReadOnly = Not oDisplayAsHierarchy.Value = CheckState.Checked
  End Sub

End Class
