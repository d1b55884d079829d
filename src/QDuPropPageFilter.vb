' Property page for filter model objects, with a General tab for technical name and description
' and a Special tab for the UID. ToDialog walks every view in the command context, collects each
' filter's text, name and UID into multi-value holders, then loads the controls from them between
' BeginInit and EndInit. The page turns read-only when any filter lacks change permission.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System
Imports com.sap.bi.et.commoncontrols.util
Imports com.sap.bi.et.tools.xml
Imports Syncfusion.Windows.Forms.Grid
Imports Syncfusion.Windows.Forms
Imports Syncfusion.Windows.Forms.Tools
Imports Syncfusion.Drawing

Friend Class QDuPropPageFilter
    Inherits QDuPropPageBase

    Public Sub New()
        InitializeComponent()
    End Sub

    Protected Overrides Sub InitUI()
        MyBase.InitUI()
        oTextBoxTechnicalName.CheckTechnicalName = True
    End Sub

    Protected Overrides Sub InitTexts()
        MyBase.InitTexts()
        oPageGeneral.Text = QDgGlobal.TextPool("300", "General", New String() {})
        oTextBoxTechnicalName.Text = QDgGlobal.TextPool("269", "Technical name", New String() {})
        oTextBoxDescription.Text = QDgGlobal.TextPool("270", "Description", New String() {})
        oTextBoxDescription.TextDefault = QDgGlobal.TextPool("271", "Use precalculated default text", New String() {})
        oGroupLastChanged.Text = QDgGlobal.TextPool("440", "Last Changed On/By", New String() {})
        oPageSpecial.Text = QDgGlobal.TextPool("329", "Special", New String() {})
        oUID.Text = QDgGlobal.TextPool("439", "UID", New String() {})
    End Sub

    Protected Overrides Sub ToDialog()

        Dim myModelObject As QDbFilter
        Dim myText As New QDpPropertyMulti
        Dim myName As New QDpPropertyMulti
        Dim myUID As New QDpPropertyMulti
        Dim MyReadOnly As Boolean

        If (Not CommandContext Is Nothing) Then
            For Each MyView As IQDView In CommandContext.Views
                myModelObject = MyView.ModelObject
                If (Not myModelObject Is Nothing) Then
                    ' OrElse makes the flag sticky: once one filter is not change-granted, later
                    ' filters cannot reset it to False.
                    MyReadOnly = MyReadOnly OrElse (Not myModelObject.IsChangeGranted())
                    myText.Add(myModelObject.Text)
                    myName.Add(myModelObject.Name)
                    myUID.Add(myModelObject._UID)
                    ' These three settings are overwritten per view, so the last filter wins; for
                    ' a new filter followed by an existing one, the technical name ends up
                    ' read-only.
                    oTextBoxTechnicalName.ReadOnly = Not myModelObject.IsNew
                    oLastChanged.Text = myModelObject(QDeDescriptionType.LastChanged)
                    oGroupLastChanged.Visible = myModelObject.Reusable
                End If
            Next MyView

            BeginInit()

            oTextBoxTechnicalName.FromPropertyMulti(myName)
            oTextBoxDescription.FromPropertyMulti(myText)
            oUID.FromPropertyMulti(myUID)

            EndInit()

        End If

        ' Also runs when CommandContext is Nothing, leaving the page editable because MyReadOnly
        ' stays False.
        [ReadOnly] = MyReadOnly

        MyBase.ToDialog()

    End Sub

    Public Overrides Function CanDisplay(ByVal iModelObject As IQDDisplayable) As Boolean
        If (MyBase.CanDisplay(iModelObject) = True) Then
            ' When the base check fails this line is skipped and the function returns the default
            ' False.
            CanDisplay = (TypeOf iModelObject Is QDbFilter)
        End If
    End Function

    'bundle the tabpages into one tabcontrol
    Public Overrides ReadOnly Property TabControl() As System.Windows.Forms.TabControl
        Get
            TabControl = oTabControl
        End Get
    End Property

    '-----------------------------------------------------------------
    ' OnVisibleChanged (protected)
    '-----------------------------------------------------------------
    Protected Overrides Sub OnVisibleChanged(ByVal e As System.EventArgs)
        MyBase.OnVisibleChanged(e)
        ' Repaint only when the page becomes visible, not when it is hidden.
        If Me.Visible Then
            Me.Invalidate()
        End If
    End Sub
End Class
