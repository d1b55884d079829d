Partial Class QDuPropPages
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If

        OnDispose()

        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents oPropQuery As QDuPropPageQuery
    Friend WithEvents oPropStructureMember As QDuPropPageStructureMember

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.oPropQuery = New QDuPropPageQuery()
        Me.oPropStructureMember = New QDuPropPageStructureMember()
        Me.oPropDrilldown = New QDuPropPageDrilldown()
        Me.oPropEmpty = New QDuPropPageEmpty()
        Me.oPropAttribute = New QDuPropPageAttribute()
        Me.oPropVariable = New QDuPropPageVariable()
        Me.oPropStructure = New QDuPropPageStructure()
        Me.oToolbar = New Syncfusion.Windows.Forms.Tools.XPMenus.XPToolBar()
        Me.oEventDispatcher = New QDdEventDispatcher(Me.components)
        Me.oPropFilter = New QDuPropPageFilter()
        Me.oPropFilterState = New QDuPropPageFilterState()
        Me.oPropFilterSpace = New QDuPropPageFilterSpace()
        Me.oPropRowsCols = New QDuPropPageRowsCols()
        Me.oPropCondition = New QDuPropPageCondition()
        Me.oPropException = New QDuPropPageException()
        CType(Me.oPropQuery, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.oPropStructureMember, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.oPropDrilldown, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.oPropEmpty, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.oPropAttribute, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.oPropVariable, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.oPropStructure, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.oPropFilter, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.oPropFilterState, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.oPropFilterSpace, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.oPropRowsCols, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.oPropCondition, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.oPropException, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'oPropQuery
        '
        Me.oPropQuery.BackColor = System.Drawing.SystemColors.Window
        Me.oEventDispatcher.SetDispatchEvents(Me.oPropQuery, CType(true, Boolean))
        Me.oPropQuery.Location = New System.Drawing.Point(372, 358)
        Me.oPropQuery.MultilineTabs = false
        Me.oPropQuery.Name = "oPropQuery"
        Me.oPropQuery.ReadOnly = false
        Me.oPropQuery.Size = New System.Drawing.Size(184, 297)
        Me.oPropQuery.TabIndex = 3
        Me.oPropQuery.TechnicalNamePresentation = com.sap.bi.et.QueryDesigner.QDeTechnicalNamePresentation.Nil
        Me.oPropQuery.Visible = false
        '
        'oPropStructureMember
        '
        Me.oPropStructureMember.BackColor = System.Drawing.SystemColors.Window
        Me.oPropStructureMember.DetailEditor = Nothing
        Me.oEventDispatcher.SetDispatchEvents(Me.oPropStructureMember, CType(true, Boolean))
        Me.oPropStructureMember.Location = New System.Drawing.Point(562, 40)
        Me.oPropStructureMember.MultilineTabs = false
        Me.oPropStructureMember.Name = "oPropStructureMember"
        Me.oPropStructureMember.ReadOnly = false
        Me.oPropStructureMember.Size = New System.Drawing.Size(176, 279)
        Me.oPropStructureMember.TabIndex = 0
        Me.oPropStructureMember.TechnicalNamePresentation = com.sap.bi.et.QueryDesigner.QDeTechnicalNamePresentation.Nil
        Me.oPropStructureMember.Visible = false
        Me.oPropStructureMember.WithTechnicalName = true
        '
        'oPropDrilldown
        '
        Me.oPropDrilldown.BackColor = System.Drawing.SystemColors.Window
        Me.oPropDrilldown.Location = New System.Drawing.Point(372, 215)
        Me.oPropDrilldown.MultilineTabs = false
        Me.oPropDrilldown.Name = "oPropDrilldown"
        Me.oPropDrilldown.ReadOnly = false
        Me.oPropDrilldown.Size = New System.Drawing.Size(184, 137)
        Me.oPropDrilldown.TabIndex = 1
        Me.oPropDrilldown.TechnicalNamePresentation = com.sap.bi.et.QueryDesigner.QDeTechnicalNamePresentation.Nil
        Me.oPropDrilldown.Visible = false
        Me.oPropDrilldown.WithTechnicalName = true
        '
        'oPropEmpty
        '
        Me.oPropEmpty.BackColor = System.Drawing.SystemColors.Window
        Me.oPropEmpty.Location = New System.Drawing.Point(0, 40)
        Me.oPropEmpty.MultilineTabs = false
        Me.oPropEmpty.Name = "oPropEmpty"
        Me.oPropEmpty.ReadOnly = false
        Me.oPropEmpty.Size = New System.Drawing.Size(176, 120)
        Me.oPropEmpty.TabIndex = 2
        Me.oPropEmpty.TechnicalNamePresentation = com.sap.bi.et.QueryDesigner.QDeTechnicalNamePresentation.Nil
        '
        'oPropAttribute
        '
        Me.oPropAttribute.BackColor = System.Drawing.SystemColors.Window
        Me.oPropAttribute.Location = New System.Drawing.Point(0, 327)
        Me.oPropAttribute.MultilineTabs = false
        Me.oPropAttribute.Name = "oPropAttribute"
        Me.oPropAttribute.ReadOnly = false
        Me.oPropAttribute.Size = New System.Drawing.Size(176, 132)
        Me.oPropAttribute.TabIndex = 1
        Me.oPropAttribute.TechnicalNamePresentation = com.sap.bi.et.QueryDesigner.QDeTechnicalNamePresentation.Nil
        Me.oPropAttribute.Visible = false
        Me.oPropAttribute.WithTechnicalName = true
        '
        'oPropVariable
        '
        Me.oPropVariable.BackColor = System.Drawing.SystemColors.Window
        Me.oPropVariable.Location = New System.Drawing.Point(562, 325)
        Me.oPropVariable.MultilineTabs = false
        Me.oPropVariable.Name = "oPropVariable"
        Me.oPropVariable.ReadOnly = false
        Me.oPropVariable.Size = New System.Drawing.Size(176, 378)
        Me.oPropVariable.TabIndex = 1
        Me.oPropVariable.TechnicalNamePresentation = com.sap.bi.et.QueryDesigner.QDeTechnicalNamePresentation.Nil
        Me.oPropVariable.Visible = false
        '
        'oPropStructure
        '
        Me.oPropStructure.BackColor = System.Drawing.SystemColors.Window
        Me.oPropStructure.Location = New System.Drawing.Point(182, 40)
        Me.oPropStructure.MultilineTabs = false
        Me.oPropStructure.Name = "oPropStructure"
        Me.oPropStructure.ReadOnly = false
        Me.oPropStructure.Size = New System.Drawing.Size(184, 199)
        Me.oPropStructure.TabIndex = 4
        Me.oPropStructure.TechnicalNamePresentation = com.sap.bi.et.QueryDesigner.QDeTechnicalNamePresentation.Nil
        Me.oPropStructure.Visible = false
        '
        'oToolbar
        '
        Me.oToolbar.BackgroundColor = New Syncfusion.Drawing.BrushInfo()
        Me.oToolbar.Dock = System.Windows.Forms.DockStyle.Top
        Me.oToolbar.Location = New System.Drawing.Point(0, 0)
        Me.oToolbar.Name = "oToolbar"
        Me.oToolbar.Size = New System.Drawing.Size(753, 23)
        Me.oToolbar.Style = Syncfusion.Windows.Forms.VisualStyle.Office2003
        Me.oToolbar.TabIndex = 5
        Me.oToolbar.Text = "XpToolBar1"
        '
        'oEventDispatcher
        '
        Me.oEventDispatcher.ReplaceSender = Nothing
        '
        'oPropFilter
        '
        Me.oPropFilter.BackColor = System.Drawing.SystemColors.Window
        Me.oPropFilter.Location = New System.Drawing.Point(372, 40)
        Me.oPropFilter.MultilineTabs = false
        Me.oPropFilter.Name = "oPropFilter"
        Me.oPropFilter.ReadOnly = false
        Me.oPropFilter.Size = New System.Drawing.Size(184, 169)
        Me.oPropFilter.TabIndex = 6
        Me.oPropFilter.TechnicalNamePresentation = com.sap.bi.et.QueryDesigner.QDeTechnicalNamePresentation.Nil
        Me.oPropFilter.Visible = false
        '
        'oPropFilterState
        '
        Me.oPropFilterState.BackColor = System.Drawing.SystemColors.Window
        Me.oPropFilterState.Location = New System.Drawing.Point(182, 245)
        Me.oPropFilterState.MultilineTabs = false
        Me.oPropFilterState.Name = "oPropFilterState"
        Me.oPropFilterState.ReadOnly = false
        Me.oPropFilterState.Size = New System.Drawing.Size(184, 249)
        Me.oPropFilterState.TabIndex = 6
        Me.oPropFilterState.TechnicalNamePresentation = com.sap.bi.et.QueryDesigner.QDeTechnicalNamePresentation.Nil
        Me.oPropFilterState.Visible = false
        '
        'oPropFilterSpace
        '
        Me.oPropFilterSpace.BackColor = System.Drawing.SystemColors.Window
        Me.oPropFilterSpace.Location = New System.Drawing.Point(182, 500)
        Me.oPropFilterSpace.MultilineTabs = false
        Me.oPropFilterSpace.Name = "oPropFilterSpace"
        Me.oPropFilterSpace.ReadOnly = false
        Me.oPropFilterSpace.Size = New System.Drawing.Size(184, 230)
        Me.oPropFilterSpace.TabIndex = 6
        Me.oPropFilterSpace.TechnicalNamePresentation = com.sap.bi.et.QueryDesigner.QDeTechnicalNamePresentation.Nil
        Me.oPropFilterSpace.Visible = false
        '
        'oPropRowsCols
        '
        Me.oPropRowsCols.BackColor = System.Drawing.SystemColors.Window
        Me.oPropRowsCols.Location = New System.Drawing.Point(0, 602)
        Me.oPropRowsCols.MultilineTabs = false
        Me.oPropRowsCols.Name = "oPropRowsCols"
        Me.oPropRowsCols.ReadOnly = false
        Me.oPropRowsCols.Size = New System.Drawing.Size(176, 138)
        Me.oPropRowsCols.TabIndex = 7
        Me.oPropRowsCols.TechnicalNamePresentation = com.sap.bi.et.QueryDesigner.QDeTechnicalNamePresentation.Nil
        Me.oPropRowsCols.Visible = false
        '
        'oPropCondition
        '
        Me.oPropCondition.BackColor = System.Drawing.SystemColors.Window
        Me.oPropCondition.DetailEditor = Nothing
        Me.oPropCondition.Location = New System.Drawing.Point(0, 166)
        Me.oPropCondition.MultilineTabs = false
        Me.oPropCondition.Name = "oPropCondition"
        Me.oPropCondition.ReadOnly = false
        Me.oPropCondition.Size = New System.Drawing.Size(176, 153)
        Me.oPropCondition.TabIndex = 8
        Me.oPropCondition.TechnicalNamePresentation = com.sap.bi.et.QueryDesigner.QDeTechnicalNamePresentation.Nil
        Me.oPropCondition.Visible = false
        '
        'oPropException
        '
        Me.oPropException.BackColor = System.Drawing.SystemColors.Window
        Me.oPropException.DetailEditor = Nothing
        Me.oPropException.DetailEditor2 = Nothing
        Me.oPropException.Location = New System.Drawing.Point(0, 465)
        Me.oPropException.MultilineTabs = false
        Me.oPropException.Name = "oPropException"
        Me.oPropException.ReadOnly = false
        Me.oPropException.Size = New System.Drawing.Size(176, 131)
        Me.oPropException.TabIndex = 9
        Me.oPropException.TechnicalNamePresentation = com.sap.bi.et.QueryDesigner.QDeTechnicalNamePresentation.Nil
        Me.oPropException.Visible = false
        '
        'QDuPropPages
        '
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.Controls.Add(Me.oPropException)
        Me.Controls.Add(Me.oPropCondition)
        Me.Controls.Add(Me.oPropRowsCols)
        Me.Controls.Add(Me.oPropFilter)
        Me.Controls.Add(Me.oPropFilterState)
        Me.Controls.Add(Me.oPropFilterSpace)
        Me.Controls.Add(Me.oToolbar)
        Me.Controls.Add(Me.oPropStructure)
        Me.Controls.Add(Me.oPropEmpty)
        Me.Controls.Add(Me.oPropDrilldown)
        Me.Controls.Add(Me.oPropStructureMember)
        Me.Controls.Add(Me.oPropQuery)
        Me.Controls.Add(Me.oPropAttribute)
        Me.Controls.Add(Me.oPropVariable)
        Me.Name = "QDuPropPages"
        Me.Size = New System.Drawing.Size(753, 743)
        CType(Me.oPropQuery, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.oPropStructureMember, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.oPropDrilldown, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.oPropEmpty, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.oPropAttribute, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.oPropVariable, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.oPropStructure, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.oPropFilter, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.oPropFilterState, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.oPropFilterSpace, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.oPropRowsCols, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.oPropCondition, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.oPropException, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(false)

End Sub
    Friend WithEvents oPropDrilldown As QDuPropPageDrilldown
    Friend WithEvents oPropEmpty As QDuPropPageEmpty
    Friend WithEvents oPropAttribute As QDuPropPageAttribute
    Friend WithEvents oPropVariable As QDuPropPageVariable
    Friend WithEvents oPropStructure As QDuPropPageStructure
    Friend WithEvents oToolbar As Syncfusion.Windows.Forms.Tools.XPMenus.XPToolBar
    Friend WithEvents oEventDispatcher As QDdEventDispatcher
    Friend WithEvents oPropFilter As QDuPropPageFilter
    Friend WithEvents oPropFilterState As QDuPropPageFilterState
    Friend WithEvents oPropFilterSpace As QDuPropPageFilterSpace
    Friend WithEvents oPropRowsCols As QDuPropPageRowsCols
    Friend WithEvents oPropCondition As QDuPropPageCondition
    Friend WithEvents oPropException As QDuPropPageException
End Class
