Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Windows.Forms.Design

Imports com.sap.bi.et.QueryDesigner.Base

Partial Friend Class QDuPropItemDefaultGroup     'not public, its only needed in this project

    Implements IQDPropItemDefault

    Public Event DefaultChanged(ByVal iSender As Object, ByVal e As QDaCheckedStateEventArgs) Implements IQDPropItemDefault.DefaultChanged

    Protected Sub OnDefaultChanged(ByVal e As QDaCheckedStateEventArgs)
        RaiseEvent DefaultChanged(Me, e)
    End Sub

    Private mFirstChecked As Boolean = True
    Private mFirstEnabled As Boolean = True
    Private mFirstVisible As Boolean = True
    Private mFirstCheckState As Boolean = True
    Private mFirstDefaultReadOnly As Boolean = True
    Private mClientPanel As QDiPanel

    ''' <summary>
    ''' Indexed by (current state, new state) in CheckState enum order: Unchecked, Checked,
    ''' Indeterminate. Only Checked combined with Checked stays Checked. Indeterminate survives only
    ''' if the current state is not Checked. For example, Checked then Indeterminate gives
    ''' Unchecked.
    ''' </summary>
    Private NewCheckState(,) As CheckState = {
            {CheckState.Unchecked, CheckState.Unchecked, CheckState.Indeterminate},
            {CheckState.Unchecked, CheckState.Checked, CheckState.Unchecked},
            {CheckState.Unchecked, CheckState.Unchecked, CheckState.Indeterminate}
                                              }

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        OnNew()

    End Sub

    Private Sub CheckChangedHandler(ByVal iSender As Object, ByVal e As System.EventArgs) Handles oDefault.CheckStateChanged
        ' Changes made while initializing are not reported as DefaultChanged.
        If pIsInitializing = False Then
            BeginInitCommand()
            OnDefaultChanged(New QDaCheckedStateEventArgs(Me.oDefault.Checked))
            EndInitCommand()
        End If
    End Sub

    Private Sub OnNew()

    End Sub

    Protected Overrides Function ClientControl() As Control
        Return mClientPanel
    End Function

    Public Overrides Property DefaultEnabled() As Boolean
        Get
            Return MyBase.DefaultEnabled
        End Get
        Set(ByVal Value As Boolean)
            ' The first set is taken as given. Later sets are also limited by the control's own
            ' Enabled.
            If mFirstEnabled = True Then
                MyBase.DefaultEnabled = Value
                mFirstEnabled = False
            Else
                MyBase.DefaultEnabled = Value AndAlso Enabled
            End If
        End Set
    End Property

    Public Property Checked() As Boolean Implements IQDPropItemDefault.Checked
        Get
            Return oDefault.Checked
        End Get
        Set(ByVal Value As Boolean)
            ' The first set since BeginInit takes the value as given. Later sets AND it with the
            ' current state, so the group stays checked only if every set was True.
            If mFirstChecked = True Then
                oDefault.Checked = Value
                mFirstChecked = False
            Else
                oDefault.Checked = Value AndAlso Checked
            End If
        End Set
    End Property

    Public Property CheckState() As CheckState Implements IQDPropItemDefault.CheckState
        Get
            Return oDefault.CheckState
        End Get
        Set(ByVal Value As CheckState)
            If mFirstCheckState = True Then
                oDefault.CheckState = Value
                mFirstCheckState = False
            Else
                ' After the first set, the new value is merged with the current state through the
                ' table, so one unchecked field unchecks the group.
                oDefault.CheckState = NewCheckState(CheckState, Value)
            End If
        End Set
    End Property

    Public Property ThreeState() As Boolean Implements IQDPropItemDefault.ThreeState
        Get
            Return oDefault.ThreeState
        End Get
        Set(ByVal Value As Boolean)
            oDefault.ThreeState = Value
        End Set
    End Property

    <Description("Layouters ResizeContainer property"), _
    DefaultValue(True), _
    DesignerSerializationVisibility(DesignerSerializationVisibility.Visible), _
    CategoryAttribute("QDExtension")> _
    Public Property ResizeContainer() As Boolean  'property pass-through
        Get
            Return oLayoutVertical.ResizeContainer
        End Get
        Set(ByVal value As Boolean)
            oLayoutVertical.ResizeContainer = value
        End Set
    End Property

    <Description("Layouters LayoutDirection property"), _
    DefaultValue(GetType(QDeLayoutDirection), "Vertical"), _
    DesignerSerializationVisibility(DesignerSerializationVisibility.Visible), _
    CategoryAttribute("QDExtension")> _
    Public Property LayoutDirection() As QDeLayoutDirection 'property pass-through
        Get
            Return oLayoutVertical.LayoutDirection
        End Get
        Set(ByVal value As QDeLayoutDirection)
            oLayoutVertical.LayoutDirection = value
        End Set
    End Property

    Public Overridable Overloads Sub BeginInit()
        MyBase.BeginInit()
        ' Re-arms the first-set rule, so the next round of sets starts from its first value
        ' instead of merging with old state.
        mFirstChecked = True
        mFirstEnabled = True
        mFirstVisible = True
        mFirstCheckState = True
        mFirstDefaultReadOnly = True
    End Sub

    Public Overridable Overloads Sub EndInit()
        MyBase.EndInit()
    End Sub

    Public Overloads Function DefaultControl() As QDuPropItemDefault Implements IQDPropItemDefault.DefaultControl
        Return oDefault
    End Function

    Public Overrides Property [ReadOnly]() As Boolean
        Get
            Return MyBase.ReadOnly
        End Get
        Set(ByVal value As Boolean)
            MyBase.ReadOnly = value
        End Set
    End Property

    <DefaultValue(False), Description("Sets or gets if changes are allowed to the value")> _
    Public Overridable Overloads Property DefaultReadOnly() As Boolean Implements IQDPropItemDefault.DefaultReadOnly
        Get
            Return DefaultControl.ReadOnly
        End Get
        Set(ByVal value As Boolean)

            ' Stays read-only only while no contained item has DefaultEnabled. Without a client
            ' panel the value is used unchanged.
            If Not ClientControl() Is Nothing Then
                Dim iChildControl As Control
                For Each iChildControl In ClientControl.Controls
                    If TypeOf (iChildControl) Is QDuPropItemBase Then
                        value = value AndAlso Not DirectCast(iChildControl, QDuPropItemBase).DefaultEnabled
                    End If
                Next
            End If

            DefaultControl.ReadOnly = value
        End Set
    End Property

    Protected Overrides Sub OnControlAdded(ByVal e As ControlEventArgs)
        If TypeOf (e.Control) Is QDiPanel Then
            mClientPanel = DirectCast(e.Control, QDiPanel)
            ' Moves the default checkbox to the last child index. An index past the end is taken
            ' as the last one.
            Me.Controls.SetChildIndex(oDefault, Me.Controls.Count)
        End If
        MyBase.OnControlAdded(e)
    End Sub

    Protected Overrides Sub OnControlRemoved(ByVal e As ControlEventArgs)
        If TypeOf (e.Control) Is QDiPanel Then
            ' ClientControl then returns Nothing, so DefaultReadOnly skips the child scan.
            mClientPanel = Nothing
        End If
        MyBase.OnControlRemoved(e)
    End Sub

    Protected Overrides Sub OnLayout(ByVal levent As LayoutEventArgs)
        MyBase.OnLayout(levent)
    End Sub

    Protected Overrides Sub OnVisibleChanged(ByVal e As EventArgs)
        MyBase.OnVisibleChanged(e)
    End Sub

#Region "IQDPropItemDefault"

    Public Sub Reset(ByVal iIsInternalChange As Boolean)
        oDefault.Reset(iIsInternalChange)
        ' The flags are cleared to False, not True, so later sets merge with the reset state
        ' instead of replacing it.
        mFirstChecked = False
        mFirstCheckState = False
    End Sub

#End Region

End Class

<Designer(GetType(com.sap.bi.et.QueryDesigner.QDuPropItemDefaultGroupPanelDesigner))> _
Partial Friend Class QDuPropItemDefaultGroupPanel     'not public, its only needed in this project

    Public Sub New()
    End Sub

End Class

Friend Class QDuPropItemDefaultGroupPanelDesigner
    Inherits ScrollableControlDesigner

    Public Sub New()
    End Sub

    Public Overrides ReadOnly Property SelectionRules() As System.Windows.Forms.Design.SelectionRules
        Get
            Dim rules As SelectionRules = MyBase.SelectionRules
            ' A panel nested inside another group panel cannot be resized by hand in the designer.
            If TypeOf (Me.Control.Parent) Is QDuPropItemDefaultGroupPanel Then
                rules = rules And Not SelectionRules.AllSizeable
            End If
            Return rules
        End Get
    End Property


    Public Overrides Function CanBeParentedTo(ByVal iParentDesigner As System.ComponentModel.Design.IDesigner) As Boolean
        ' Only container designers can take this panel as a child.
        Return TypeOf iParentDesigner Is ParentControlDesigner
    End Function

    Protected Overrides Sub OnPaintAdornments(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim iPanel As Panel = DirectCast(Component, Panel)
        ' A borderless panel gets a design-time border so that it stays visible on the design
        ' surface.
        If iPanel.BorderStyle = BorderStyle.None Then
            Syncfusion.Drawing.DrawingUtils.DrawDesignTimeBorder(e.Graphics, iPanel)
        End If
        MyBase.OnPaintAdornments(e)
    End Sub

End Class
