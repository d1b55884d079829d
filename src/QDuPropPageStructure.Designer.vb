Partial Class QDuPropPageStructure
    Inherits com.sap.bi.et.QueryDesigner.QDuPropPageBase

    'UserControl overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents oPageGeneral As QDiTabPage
    Protected WithEvents oTabControl As System.Windows.Forms.TabControl
    Friend WithEvents oLayoutGeneral As QDdLayoutProperty
    Friend WithEvents oTextBoxDescription As QDuPropItemTextBoxEdit
    Friend WithEvents oTextBoxTechnicalName As QDuPropItemTextBoxEdit

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.oTabControl = New System.Windows.Forms.TabControl
        Me.oPageGeneral = New com.sap.bi.et.QueryDesigner.QDiTabPage
        Me.oTextBoxDescription = New com.sap.bi.et.QueryDesigner.QDuPropItemTextBoxEdit
        Me.oTextBoxTechnicalName = New com.sap.bi.et.QueryDesigner.QDuPropItemTextBoxEdit
        Me.oLastChangedSpacer = New System.Windows.Forms.Panel
        Me.oGroupLastChanged = New com.sap.bi.et.QueryDesigner.QDiGroupBox
        Me.oLastChanged = New com.sap.bi.et.QueryDesigner.QDiLabel
        Me.oPageDisplay = New com.sap.bi.et.QueryDesigner.QDiTabPage
        Me.oLabelZeroSuppression = New com.sap.bi.et.QueryDesigner.QDiLabel
        Me.oDefaultZeroSuppression = New com.sap.bi.et.QueryDesigner.QDuPropItemDefaultGroup
        Me.oGroupZeroSuppression = New com.sap.bi.et.QueryDesigner.QDiGroupBox
        Me.oZeroSuppression = New com.sap.bi.et.QueryDesigner.QDuPropItemCheckBox
        Me.oDefaultGroupWithVariable = New com.sap.bi.et.QueryDesigner.QDuPropItemDefaultGroup
        Me.oGroupWithVariable = New com.sap.bi.et.QueryDesigner.QDiGroupBox
        Me.oWithVariable = New com.sap.bi.et.QueryDesigner.QDuPropItemRadioButtonKeyed
        Me.oPageSpecial = New com.sap.bi.et.QueryDesigner.QDiTabPage
        Me.oUID = New com.sap.bi.et.QueryDesigner.QDuPropItemTextBoxEdit
        Me.oLayoutGeneral = New com.sap.bi.et.QueryDesigner.QDdLayoutProperty(Me.components)
        Me.oLayoutSpecial = New com.sap.bi.et.QueryDesigner.QDdLayoutProperty(Me.components)
        Me.oLayoutDisplay = New com.sap.bi.et.QueryDesigner.QDdLayoutProperty(Me.components)
        CType(Me.mErrorProvider, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.oTabControl.SuspendLayout()
        Me.oPageGeneral.SuspendLayout()
        CType(Me.oTextBoxDescription, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.oTextBoxTechnicalName, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.oGroupLastChanged.GroupLayout, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.oGroupLastChanged.SuspendLayout()
        Me.oPageDisplay.SuspendLayout()
        CType(Me.oDefaultZeroSuppression, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.oDefaultZeroSuppression.SuspendLayout()
        CType(Me.oGroupZeroSuppression.GroupLayout, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.oGroupZeroSuppression.SuspendLayout()
        CType(Me.oZeroSuppression, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.oDefaultGroupWithVariable, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.oDefaultGroupWithVariable.SuspendLayout()
        CType(Me.oGroupWithVariable.GroupLayout, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.oGroupWithVariable.SuspendLayout()
        CType(Me.oWithVariable, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.oPageSpecial.SuspendLayout()
        CType(Me.oUID, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.oLayoutGeneral, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.oLayoutSpecial, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.oLayoutDisplay, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'oTabControl
        '
        Me.oTabControl.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.oTabControl.Controls.Add(Me.oPageGeneral)
        Me.oTabControl.Controls.Add(Me.oPageDisplay)
        Me.oTabControl.Controls.Add(Me.oPageSpecial)
        Me.oTabControl.HotTrack = True
        Me.oTabControl.Location = New System.Drawing.Point(0, 0)
        Me.oTabControl.Multiline = True
        Me.oTabControl.Name = "oTabControl"
        Me.oTabControl.Padding = New System.Drawing.Point(0, 0)
        Me.oTabControl.SelectedIndex = 0
        Me.oTabControl.Size = New System.Drawing.Size(213, 347)
        Me.oTabControl.TabIndex = 0
        '
        'oPageGeneral
        '
        Me.oPageGeneral.Controls.Add(Me.oTextBoxDescription)
        Me.oPageGeneral.Controls.Add(Me.oTextBoxTechnicalName)
        Me.oPageGeneral.Controls.Add(Me.oLastChangedSpacer)
        Me.oPageGeneral.Controls.Add(Me.oGroupLastChanged)
        Me.oPageGeneral.Location = New System.Drawing.Point(4, 22)
        Me.oPageGeneral.Name = "oPageGeneral"
        Me.oPageGeneral.Padding = New System.Windows.Forms.Padding(5)
        Me.oPageGeneral.Size = New System.Drawing.Size(205, 321)
        Me.oPageGeneral.TabIndex = 0
        Me.oPageGeneral.Text = "General"
        '
        'oTextBoxDescription
        '
        Me.oTextBoxDescription.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.oTextBoxDescription.CheckInteger = False
        Me.oTextBoxDescription.CheckTechnicalName = False
        Me.oTextBoxDescription.EditBoxReadOnly = QDeEditBoxReadOnly.AsControl
        Me.oTextBoxDescription.EditText = ""
        Me.oTextBoxDescription.ErrorProvider = Nothing
        Me.oTextBoxDescription.GlobalDefault = Nothing
        Me.oTextBoxDescription.GroupRendering = True
        Me.oTextBoxDescription.IsNumber = False
        Me.oTextBoxDescription.Location = New System.Drawing.Point(5, 5)
        Me.oTextBoxDescription.Name = "oTextBoxDescription"
        Me.oTextBoxDescription.Padding = New System.Windows.Forms.Padding(1, 0, 0, 0)
        Me.oTextBoxDescription.PreventChangedEvent = False
        Me.oTextBoxDescription.Size = New System.Drawing.Size(195, 55)
        Me.oTextBoxDescription.TabIndex = 0
        Me.oTextBoxDescription.Text = "Description"
        Me.oTextBoxDescription.TextDefault = "Use precalculated default text"
        Me.oTextBoxDescription.WithVariables = False
        '
        'oTextBoxTechnicalName
        '
        Me.oTextBoxTechnicalName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.oTextBoxTechnicalName.CheckInteger = False
        Me.oTextBoxTechnicalName.CheckTechnicalName = False
        Me.oTextBoxTechnicalName.EditBoxReadOnly = QDeEditBoxReadOnly.AsControl
        Me.oTextBoxTechnicalName.EditText = ""
        Me.oTextBoxTechnicalName.ErrorProvider = Nothing
        Me.oTextBoxTechnicalName.GlobalDefault = Nothing
        Me.oTextBoxTechnicalName.GroupRendering = True
        Me.oTextBoxTechnicalName.IsNumber = False
        Me.oTextBoxTechnicalName.Location = New System.Drawing.Point(5, 65)
        Me.oTextBoxTechnicalName.Name = "oTextBoxTechnicalName"
        Me.oTextBoxTechnicalName.Padding = New System.Windows.Forms.Padding(1, 0, 0, 0)
        Me.oTextBoxTechnicalName.PreventChangedEvent = False
        Me.oTextBoxTechnicalName.Size = New System.Drawing.Size(195, 38)
        Me.oTextBoxTechnicalName.TabIndex = 1
        Me.oTextBoxTechnicalName.Text = "Technical name"
        Me.oTextBoxTechnicalName.ToUpper = True
        Me.oTextBoxTechnicalName.WithDefault = False
        Me.oTextBoxTechnicalName.WithVariables = False
        '
        'oLastChangedSpacer
        '
        Me.oLastChangedSpacer.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.oLastChangedSpacer.Location = New System.Drawing.Point(5, 267)
        Me.oLastChangedSpacer.Name = "oLastChangedSpacer"
        Me.oLastChangedSpacer.Size = New System.Drawing.Size(195, 8)
        Me.oLastChangedSpacer.TabIndex = 5
        '
        'oGroupLastChanged
        '
        Me.oGroupLastChanged.Controls.Add(Me.oLastChanged)
        Me.oGroupLastChanged.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.oGroupLastChanged.GroupLabelDisplay = True
        Me.oGroupLastChanged.GroupLayout.LayoutDirection = QDeLayoutDirection.Horizontal
        Me.oGroupLastChanged.GroupLayout.MinimumItemWidth = 200
        Me.oGroupLastChanged.GroupTextColor = System.Drawing.Color.Transparent
        Me.oGroupLastChanged.Location = New System.Drawing.Point(5, 275)
        Me.oGroupLastChanged.Name = "oGroupLastChanged"
        Me.oGroupLastChanged.Padding = New System.Windows.Forms.Padding(5, 1, 1, 1)
        Me.oGroupLastChanged.Size = New System.Drawing.Size(195, 41)
        Me.oGroupLastChanged.TabIndex = 4
        Me.oGroupLastChanged.Text = "Last Changed On/By"
        '
        'oLastChanged
        '
        Me.oLastChanged.Location = New System.Drawing.Point(5, 14)
        Me.oLastChanged.Name = "oLastChanged"
        Me.oLastChanged.Size = New System.Drawing.Size(189, 26)
        Me.oLastChanged.TabIndex = 0
        Me.oLastChanged.Text = "owner, lastchangedby, lastchangedon"
        '
        'oPageDisplay
        '
        Me.oPageDisplay.Controls.Add(Me.oLabelZeroSuppression)
        Me.oPageDisplay.Controls.Add(Me.oDefaultZeroSuppression)
        Me.oPageDisplay.Controls.Add(Me.oDefaultGroupWithVariable)
        Me.oPageDisplay.Location = New System.Drawing.Point(4, 22)
        Me.oPageDisplay.Name = "oPageDisplay"
        Me.oPageDisplay.Padding = New System.Windows.Forms.Padding(5)
        Me.oPageDisplay.Size = New System.Drawing.Size(205, 321)
        Me.oPageDisplay.TabIndex = 6
        Me.oPageDisplay.Text = "Display"
        '
        'oLabelZeroSuppression
        '
        Me.oLabelZeroSuppression.AutoHeight = True
        Me.oLabelZeroSuppression.Location = New System.Drawing.Point(5, 5)
        Me.oLabelZeroSuppression.Name = "oLabelZeroSuppression"
        Me.oLabelZeroSuppression.Size = New System.Drawing.Size(195, 13)
        Me.oLabelZeroSuppression.TabIndex = 2
        Me.oLabelZeroSuppression.Text = "My testing"
        '
        'oDefaultZeroSuppression
        '
        Me.oDefaultZeroSuppression.Checked = False
        Me.oDefaultZeroSuppression.CheckState = System.Windows.Forms.CheckState.Unchecked
        Me.oDefaultZeroSuppression.Controls.Add(Me.oGroupZeroSuppression)
        Me.oDefaultZeroSuppression.ErrorProvider = Nothing
        Me.oDefaultZeroSuppression.GlobalDefault = Nothing
        Me.oDefaultZeroSuppression.GroupRendering = True
        Me.oDefaultZeroSuppression.Location = New System.Drawing.Point(5, 23)
        Me.oDefaultZeroSuppression.Name = "oDefaultZeroSuppression"
        Me.oDefaultZeroSuppression.Padding = New System.Windows.Forms.Padding(1, 0, 0, 0)
        Me.oDefaultZeroSuppression.PreventChangedEvent = False
        Me.oDefaultZeroSuppression.Size = New System.Drawing.Size(195, 56)
        Me.oDefaultZeroSuppression.TabIndex = 15
        Me.oDefaultZeroSuppression.Text = "Zero Suppression"
        Me.oDefaultZeroSuppression.ThreeState = False
        Me.oDefaultZeroSuppression.WithDefault = False
        '
        'oGroupZeroSuppression
        '
        Me.oGroupZeroSuppression.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.oGroupZeroSuppression.BackColor = System.Drawing.SystemColors.Window
        Me.oGroupZeroSuppression.Controls.Add(Me.oZeroSuppression)
        Me.oGroupZeroSuppression.GroupLayout.LayoutDirection = QDeLayoutDirection.Vertical
        Me.oGroupZeroSuppression.GroupTextColor = System.Drawing.Color.Blue
        Me.oGroupZeroSuppression.Location = New System.Drawing.Point(2, 15)
        Me.oGroupZeroSuppression.Name = "oGroupZeroSuppression"
        Me.oGroupZeroSuppression.Padding = New System.Windows.Forms.Padding(5, 5, 5, 0)
        Me.oGroupZeroSuppression.Size = New System.Drawing.Size(193, 39)
        Me.oGroupZeroSuppression.TabIndex = 2
        Me.oGroupZeroSuppression.Text = "Display options"
        '
        'oZeroSuppression
        '
        Me.oZeroSuppression.Checked = False
        Me.oZeroSuppression.ErrorProvider = Nothing
        Me.oZeroSuppression.GlobalDefault = Nothing
        Me.oZeroSuppression.Location = New System.Drawing.Point(5, 5)
        Me.oZeroSuppression.Name = "oZeroSuppression"
        Me.oZeroSuppression.PreventChangedEvent = False
        Me.oZeroSuppression.Size = New System.Drawing.Size(183, 34)
        Me.oZeroSuppression.TabIndex = 2
        Me.oZeroSuppression.Text = "Apply Zero Suppression (as set for Query) to this Structure as well"
        Me.oZeroSuppression.WithDefault = False
        '
        'oDefaultGroupWithVariable
        '
        Me.oDefaultGroupWithVariable.Checked = False
        Me.oDefaultGroupWithVariable.CheckState = System.Windows.Forms.CheckState.Unchecked
        Me.oDefaultGroupWithVariable.Controls.Add(Me.oGroupWithVariable)
        Me.oDefaultGroupWithVariable.ErrorProvider = Nothing
        Me.oDefaultGroupWithVariable.GlobalDefault = Nothing
        Me.oDefaultGroupWithVariable.GroupRendering = True
        Me.oDefaultGroupWithVariable.Location = New System.Drawing.Point(5, 84)
        Me.oDefaultGroupWithVariable.Name = "oDefaultGroupWithVariable"
        Me.oDefaultGroupWithVariable.Padding = New System.Windows.Forms.Padding(1, 0, 0, 0)
        Me.oDefaultGroupWithVariable.PreventChangedEvent = False
        Me.oDefaultGroupWithVariable.Size = New System.Drawing.Size(195, 31)
        Me.oDefaultGroupWithVariable.TabIndex = 3
        Me.oDefaultGroupWithVariable.Text = "Visibilty of Structure Members"
        Me.oDefaultGroupWithVariable.TextDefault = "Use default"
        Me.oDefaultGroupWithVariable.ThreeState = False
        Me.oDefaultGroupWithVariable.WithDefault = False
        '
        'oGroupWithVariable
        '
        Me.oGroupWithVariable.BackColor = System.Drawing.SystemColors.Window
        Me.oGroupWithVariable.Controls.Add(Me.oWithVariable)
        Me.oGroupWithVariable.GroupLayout.LayoutDirection = QDeLayoutDirection.Vertical
        Me.oGroupWithVariable.GroupLayout.MinimumItemWidth = 100
        Me.oGroupWithVariable.GroupTextColor = System.Drawing.Color.Transparent
        Me.oGroupWithVariable.Location = New System.Drawing.Point(2, 15)
        Me.oGroupWithVariable.Name = "oGroupWithVariable"
        Me.oGroupWithVariable.Size = New System.Drawing.Size(193, 14)
        Me.oGroupWithVariable.TabIndex = 3
        Me.oGroupWithVariable.Text = ""
        '
        'oWithVariable
        '
        Me.oWithVariable.ErrorProvider = Nothing
        Me.oWithVariable.GlobalDefault = Nothing
        Me.oWithVariable.Location = New System.Drawing.Point(0, 0)
        Me.oWithVariable.Name = "oWithVariable"
        Me.oWithVariable.PreventChangedEvent = False
        Me.oWithVariable.Size = New System.Drawing.Size(193, 14)
        Me.oWithVariable.TabIndex = 3
        Me.oWithVariable.TextLabel = ""
        Me.oWithVariable.TextDefault = "Use variable setting"
        Me.oWithVariable.WithDefault = False
        '
        'oPageSpecial
        '
        Me.oPageSpecial.Controls.Add(Me.oUID)
        Me.oPageSpecial.Location = New System.Drawing.Point(4, 22)
        Me.oPageSpecial.Name = "oPageSpecial"
        Me.oPageSpecial.Padding = New System.Windows.Forms.Padding(5)
        Me.oPageSpecial.Size = New System.Drawing.Size(205, 321)
        Me.oPageSpecial.TabIndex = 5
        Me.oPageSpecial.Text = "Special"
        '
        'oUID
        '
        Me.oUID.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.oUID.CheckInteger = False
        Me.oUID.CheckTechnicalName = False
        Me.oUID.EditBoxReadOnly = QDeEditBoxReadOnly.AsControl
        Me.oUID.EditText = ""
        Me.oUID.Enabled = False
        Me.oUID.ErrorProvider = Nothing
        Me.oUID.GlobalDefault = Nothing
        Me.oUID.GroupRendering = True
        Me.oUID.IsNumber = False
        Me.oUID.Location = New System.Drawing.Point(5, 5)
        Me.oUID.Name = "oUID"
        Me.oUID.Padding = New System.Windows.Forms.Padding(1, 0, 0, 0)
        Me.oUID.PreventChangedEvent = False
        Me.oUID.ReadOnly = True
        Me.oUID.Size = New System.Drawing.Size(178, 10)
        Me.oUID.TabIndex = 2
        Me.oUID.Text = "UID"
        Me.oUID.WithDefault = False
        Me.oUID.WithVariables = False
        '
        'oLayoutGeneral
        '
        Me.oLayoutGeneral.LayoutContainer = Me.oPageGeneral
        Me.oLayoutGeneral.LayoutDirection = QDeLayoutDirection.Vertical
        Me.oLayoutGeneral.ResizeContainer = False
        '
        'oLayoutSpecial
        '
        Me.oLayoutSpecial.LayoutContainer = Me.oPageSpecial
        Me.oLayoutSpecial.LayoutDirection = QDeLayoutDirection.Vertical
        '
        'oLayoutDisplay
        '
        Me.oLayoutDisplay.LayoutContainer = Me.oPageDisplay
        Me.oLayoutDisplay.LayoutDirection = QDeLayoutDirection.Vertical
        '
        'QDuPropPageStructure
        '
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.Controls.Add(Me.oTabControl)
        Me.Name = "QDuPropPageStructure"
        Me.Size = New System.Drawing.Size(213, 347)
        CType(Me.mErrorProvider, System.ComponentModel.ISupportInitialize).EndInit()
        Me.oTabControl.ResumeLayout(False)
        Me.oPageGeneral.ResumeLayout(False)
        CType(Me.oTextBoxDescription, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.oTextBoxTechnicalName, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.oGroupLastChanged.GroupLayout, System.ComponentModel.ISupportInitialize).EndInit()
        Me.oGroupLastChanged.ResumeLayout(False)
        Me.oPageDisplay.ResumeLayout(False)
        CType(Me.oDefaultZeroSuppression, System.ComponentModel.ISupportInitialize).EndInit()
        Me.oDefaultZeroSuppression.ResumeLayout(False)
        CType(Me.oGroupZeroSuppression.GroupLayout, System.ComponentModel.ISupportInitialize).EndInit()
        Me.oGroupZeroSuppression.ResumeLayout(False)
        CType(Me.oZeroSuppression, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.oDefaultGroupWithVariable, System.ComponentModel.ISupportInitialize).EndInit()
        Me.oDefaultGroupWithVariable.ResumeLayout(False)
        CType(Me.oGroupWithVariable.GroupLayout, System.ComponentModel.ISupportInitialize).EndInit()
        Me.oGroupWithVariable.ResumeLayout(False)
        CType(Me.oWithVariable, System.ComponentModel.ISupportInitialize).EndInit()
        Me.oPageSpecial.ResumeLayout(False)
        CType(Me.oUID, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.oLayoutGeneral, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.oLayoutSpecial, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.oLayoutDisplay, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents oPageSpecial As QDiTabPage
    Friend WithEvents oUID As QDuPropItemTextBoxEdit
    Friend WithEvents oLayoutSpecial As QDdLayoutProperty
    Friend WithEvents oPageDisplay As QDiTabPage
    Friend WithEvents oLayoutDisplay As QDdLayoutProperty
    Friend WithEvents oDefaultZeroSuppression As QDuPropItemDefaultGroup
    Friend WithEvents oGroupZeroSuppression As QDiGroupBox
    Friend WithEvents oZeroSuppression As QDuPropItemCheckBox
    Friend WithEvents oGroupLastChanged As QDiGroupBox
    Friend WithEvents oLastChanged As QDiLabel
    Friend WithEvents oLastChangedSpacer As System.Windows.Forms.Panel
    Friend WithEvents oLabelZeroSuppression As QDiLabel
    Friend WithEvents oWithVariable As QDuPropItemRadioButtonKeyed
    Friend WithEvents oGroupWithVariable As QDiGroupBox
    Friend WithEvents oDefaultGroupWithVariable As QDuPropItemDefaultGroup
End Class
