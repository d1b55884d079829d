' Edits the general, display and content settings of one or more selected attribute model objects.
' ToDialog gathers each attribute's text, value presentation, text kind and switch into
' multi-value containers. It then loads them into the controls inside a BeginInit/EndInit bracket,
' shows the content tab only when switches are visible, and makes the page read-only if any
' attribute is not change-granted. The value presentation control drives the text kind control
' through its Changed handler, which locks text kind for two presentation values. ToDialog calls
' the base version as its last step.
Option Strict On
Imports System.ComponentModel

Partial Friend Class QDuPropPageAttribute
    Inherits QDuPropPageBase

#Region "Declaration and Constructor"

    Public Sub New()

        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'End of user code
    End Sub

#End Region   '  Declaration and Constructor

#Region "Init"

    Protected Overrides Sub InitUI()
        ' Both presentation controls are set to show technical names as text before the base
        ' initialisation runs.
        Me.oValuePresentation.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text
        Me.oValuePresentationText.TechnicalNamePresentation = QDeTechnicalNamePresentation.Text
        MyBase.InitUI()
    End Sub

    Protected Overrides Sub InitTexts()
        MyBase.InitTexts()
        ' Each caption is looked up in the text pool by key, with the English string as the
        ' fallback.
        Me.oPageGeneral.Text = QDgGlobal.TextPool("300", "General") 'do not translate
        Me.oTextBoxTechnicalName.Text = QDgGlobal.TextPool("269", "Technical name") 'do not translate
        Me.oTextBoxDescription.Text = QDgGlobal.TextPool("270", "Description") 'do not translate
        Me.oTextBoxDescription.TextDefault = QDgGlobal.TextPool("271", "Use precalculated default text") 'do not translate
        Me.oPageDisplay.Text = QDgGlobal.TextPool("275", "Display") 'do not translate
        Me.oDefaultTextPresentation.Text = QDgGlobal.TextPool("337", "Text presentation") 'do not translate
        Me.oDefaultTextPresentation.TextDefault = QDgGlobal.TextPool("338", "Use characteristic setting") 'do not translate
        Me.oValuePresentation.Text = QDgGlobal.TextPool("339", "Display as...") 'do not translate
        Me.oValuePresentation.TextDefault = QDgGlobal.TextPool("287", "Use keyfigure setting") 'do not translate
        Me.oValuePresentationText.Text = QDgGlobal.TextPool("340", "Text kind") 'do not translate
        Me.oValuePresentationText.TextDefault = QDgGlobal.TextPool("287", "Use keyfigure setting") 'do not translate
        Me.oPageContent.Text = QDgGlobal.TextPool("ZTJ", "Content") 'do not translate
        Me.oSwitch.Text = QDgGlobal.TextPool("ZTK", "Switch") 'do not translate
        Me.oLabelSwitch.Text = QDgGlobal.TextPool("ZTI", "Entering a switch here makes the switch element dependent on this switch. It will only be available in the executed report if the switch is activated in the switch framework. Enter the name of the switch here.") 'do not translate
    End Sub

#End Region

#Region "Data Exchange from and to Dialog"


    Protected Overrides Sub ToDialog()
        ' Despite its name, this becomes True when at least one selected attribute is not
        ' change-granted, and it stays False when there is no command context.
        Dim iChangeGranted As Boolean
        Dim myAttribute As QDbAttribute


        ' Each multi container collects one property across all selected attributes, so one
        ' control can show either a shared value or a mixed state.
        Dim oCaption As QDpPropertyMulti = New QDpPropertyMulti
        Dim oValuePresentationMulti As QDpPropertyMulti = New QDpPropertyMulti
        Dim oValuePresentationTextMulti As QDpPropertyMulti = New QDpPropertyMulti
        Dim oSwitchMulti As QDpPropertyMulti = New QDpPropertyMulti

        If Not Me.CommandContext Is Nothing Then

            For Each myView As IQDView In Me.CommandContext.Views
                ' The cast expects every view to wrap a QDbAttribute, the only type CanDisplay
                ' accepts.
                myAttribute = CType(myView.ModelObject, QDbAttribute)
                iChangeGranted = iChangeGranted OrElse (Not myAttribute.IsChangeGranted)
                oCaption.Add(myAttribute.Text)
                oValuePresentationMulti.Add(myAttribute.ValuePresentation)
                oValuePresentationTextMulti.Add(myAttribute.ValuePresentationText)
                oSwitchMulti.Add(myAttribute.Switch)
            Next
            Me.BeginInit()
            ' A technical name only makes sense for a single selection, so it is shown read-only
            ' then and hidden for several attributes.
            If Me.CommandContext.ViewsCount = 1 Then
                myAttribute = CType(Me.CommandContext.FirstView.ModelObject, QDbAttribute)
                Me.oTextBoxTechnicalName.Value = myAttribute.Name.Value
                Me.oTextBoxTechnicalName.ReadOnly = True
                Me.WithTechnicalName = True
            Else
                Me.WithTechnicalName = False
            End If
            Me.oTextBoxDescription.FromPropertyMulti(oCaption)
            Me.oValuePresentation.DataProvider = QDmMetaBase.MetaValuePresentation
            Me.oValuePresentation.FromPropertyMulti(oValuePresentationMulti)
            ' Applies the text kind locking to the value just loaded, because that value was set
            ' from code rather than by the user.
            Me.ValuePresentationValueChangedHandler(Me.oValuePresentation, QDaEventArgs.Empty)
            Me.oValuePresentationText.DataProvider = QDmMetaBase.MetaValuePresentationText
            Me.oValuePresentationText.FromPropertyMulti(oValuePresentationTextMulti)
            Me.oSwitch.FromPropertyMulti(oSwitchMulti)
            ' The content tab holding the switch field is added or removed on every load to follow
            ' the current capability, and the Contains checks avoid adding it twice or removing a
            ' page that is not there.
            If QDgCapabilities.IsSwitchVisible() Then
                If Not Me.oTabControl.TabPages.Contains(Me.oPageContent) Then
                    Me.oTabControl.TabPages.Add(Me.oPageContent)
                End If
            Else
                If Me.oTabControl.TabPages.Contains(Me.oPageContent) Then
                    Me.oTabControl.TabPages.Remove(Me.oPageContent)
                End If
            End If
            ' On the first load the locking is applied again and the page is marked as
            ' initialised.
            If Not Me.pPropPageInitialized Then
                Me.ValuePresentationValueChangedHandler(Me.oValuePresentation, QDaEventArgs.Empty)
                Me.PropPageInitializedSet()
            End If
            Me.EndInit()
        End If
        ' This runs outside the context check, so a page with no command context is left editable.
        Me.ReadOnly = iChangeGranted

        MyBase.ToDialog()

    End Sub

    Public Property WithTechnicalName() As Boolean
        Get
            ' The visibility of the technical name box is the only storage for this flag.
            Return Me.oTextBoxTechnicalName.Visible
        End Get
        Set(ByVal Value As Boolean)
            Me.oTextBoxTechnicalName.Visible = value
        End Set
    End Property
    Public Overrides Function CanDisplay(ByVal iModelObject As IQDDisplayable) As Boolean
        ' When the base rejects the object, the function falls through and returns False by
        ' default.
        If MyBase.CanDisplay(iModelObject) Then
            Return (TypeOf iModelObject Is QDbAttribute)
        End If
    End Function
#End Region

#Region "Overrides"
    Public Overrides ReadOnly Property TabControl() As System.Windows.Forms.TabControl
        Get
            ' Gives the base page access to this page's tab control.
            Return Me.oTabControl
        End Get
    End Property
#End Region

#Region "Event Handler"

    Private Sub ValuePresentationValueChangedHandler(ByVal iSender As Object, ByVal e As QDaEventArgs) Handles oValuePresentation.Changed
        ' For "4" and "1" the text kind is shown empty and locked, while any other value makes it
        ' editable with no determinable default.
        If oValuePresentation.Value = "4" Then 'only key
            oValuePresentationText.EmptyValue = QDuPropItemBase.QDeEmptyValue.Empty
            oValuePresentationText.ReadOnly = True
        ElseIf oValuePresentation.Value = "1" Then 'only text
            oValuePresentationText.EmptyValue = QDuPropItemBase.QDeEmptyValue.Empty
            oValuePresentationText.ReadOnly = True
        Else
            oValuePresentationText.EmptyValue = QDuPropItemBase.QDeEmptyValue.NoDefaultDeterminable
            oValuePresentationText.ReadOnly = False
        End If
    End Sub

#End Region

#Region " Overrides "


    Protected Overrides Sub OnVisibleChanged(ByVal e As System.EventArgs)
        MyBase.OnVisibleChanged(e)
        ' Repaints when the page becomes visible so the controls show their current values.
        If (Me.Visible) Then
            Me.Invalidate()
        End If
    End Sub

#End Region
End Class
