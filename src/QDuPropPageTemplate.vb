Friend Class QDuPropPageTemplate
  Inherits QDuPropPageBase


  Public Sub New()

    ' This call is required by the Windows Form Designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.

  End Sub

#Region " UI initialization "

  Protected Overrides Sub InitTexts()
    ' ... from localization table: "Last Changed On/By"
    Me.oGroupLastChanged.Text = QDgGlobal.TextPool("440", "Last Changed On/By")
    MyBase.InitTexts()
  End Sub

  Protected Overrides Sub InitUI()
    MyBase.InitUI()
  End Sub

#End Region

#Region " ToDialog "

  Protected Overrides Sub ToDialog()

    Dim tReadOnly As Boolean
    Dim tElement As QDbElement
    Dim tDescriptionMulti As New QDpPropertyMulti
    Dim tNameMulti As New QDpPropertyMulti
    If Not CommandContext Is Nothing Then
      'New PM with properties of the selected elements.
      For Each oneView As IQDView In CommandContext.Views
        tElement = CType(oneView.ModelObject, QDbElement)
        ' OrElse makes one element without change permission enough to lock the whole page.
        tReadOnly = tReadOnly OrElse Not tElement.IsChangeGranted 'All read only -> Dialog is read only.
        tDescriptionMulti.Add(tElement.Text)
      Next

      BeginInit()

      ' With several elements selected tNameMulti stays empty, so no single technical name is
      ' shown.
      If CommandContext.ViewsCount = 1 Then 'Only only one item selected.
        tElement = CType(CommandContext.FirstView.ModelObject, QDbElement)
        tNameMulti.Add(tElement.Name)

        oTextBoxTechnicalName.ReadOnly = False
        ' Last-changed details come only from a single selection; with several, the label and
        ' group keep their previous state.
        oLastChanged.Text = tElement.Description(QDeDescriptionType.LastChanged)
        oGroupLastChanged.Visible = tElement.Reusable
      Else 'More than one element selected
        oTextBoxTechnicalName.ReadOnly = True
      End If

      oTextBoxDescription.FromPropertyMulti(tDescriptionMulti)
      oTextBoxTechnicalName.FromPropertyMulti(tNameMulti)
      EndInit()
    End If

    ' Set outside the context check, so without a context tReadOnly stays False and the page is
    ' editable.
    [ReadOnly] = tReadOnly

    MyBase.ToDialog()

  End Sub

#End Region

#Region " Page visibility "
  Public Overrides Function CanDisplay(ByVal iModelObject As IQDDisplayable) As Boolean
    Dim tDisplay As Boolean
    If MyBase.CanDisplay(iModelObject) = True Then
      tDisplay = False
    End If
    Return tDisplay
  End Function
#End Region

#Region " Properties "
  Public Overrides ReadOnly Property TabControl() As System.Windows.Forms.TabControl
    Get
      Return oTabControl
    End Get
  End Property
#End Region

End Class
