' Property page shown when there are no properties to display for the current selection. It hides
' the debug tab from non-debug users and titles the General tab. It then explains the empty page
' with one of two messages: an authority message when the first view's model element grants too
' little access, otherwise a generic no-selection hint.
Imports System
Imports System.Windows.Forms


Partial Friend Class QDuPropPageEmpty
    Inherits com.sap.bi.et.QueryDesigner.QDuPropPageBase

#Region "Constructor"
    Public Sub New()
        MyBase.New()

        'This call is required by Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub
#End Region

#Region "BaseClass implementation"
    Protected Overrides Sub InitUI()
        ' The Contains check means the removal happens at most once, even if InitUI runs again.
        If Not QDgDebug.IsDebugUser() AndAlso oTabControl.Controls.Contains(oPageDebug) Then
            oTabControl.Controls.Remove(oPageDebug)
        End If
        MyBase.InitUI()
    End Sub

    Protected Overrides Sub InitTexts()
        MyBase.InitTexts()
        oPageGeneral.Text = TextPool("300", "General")
    End Sub

    Protected Overrides Sub ToDialog()
        Dim oView As IQDView = Nothing
        If Not CommandContext Is Nothing Then
            oView = CommandContext.FirstView
        End If
        Dim bNoAccess As Boolean
        ' With no command context, no view, or a model object that is not a QDbElement, the
        ' generic message is used.
        If Not oView Is Nothing AndAlso TypeOf oView.ModelObject Is QDbElement Then
            ' Access below the minimum required level means the element may not even be displayed.
            bNoAccess = CType(oView.ModelObject, QDbElement).AccessAllowed() < QDeAccess.MinimumRequired_Comp
        Else
            bNoAccess = False
        End If
        If bNoAccess Then
            oLabelEmpty.Text = TextPool("ZWC", "System authority settings prevent even the display of this element.")
            oLabelDescription.Text = TextPool("ZWB", "Contact your system administrator to get appropriate authority to see properties of this object.")
        Else
            oLabelEmpty.Text = TextPool("335", "No properties available for the current selection.")
            oLabelDescription.Text = TextPool("336", "To see properties, please select one or more objects of the same type.")
        End If
    End Sub

    Public Overrides Function CanDisplay(ByVal iModelObject As com.sap.bi.et.QueryDesigner.IQDDisplayable) As Boolean
        ' Returns False for every argument, Nothing included.
        Return False
    End Function

    Public Overrides ReadOnly Property TabControl() As System.Windows.Forms.TabControl
        Get
            Return oTabControl
        End Get
    End Property

    Protected Overrides Sub OnVisibleChanged(ByVal e As System.EventArgs)
        MyBase.OnVisibleChanged(e)
        If Visible Then
            ' Repaint only on becoming visible, not on hiding.
            Invalidate()
        End If
    End Sub

#End Region

End Class
