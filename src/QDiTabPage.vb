' Tab page that defaults to a window-colored background with scrolling on, and switches its
' horizontal scroll bar off again after each layout. BackColor and AutoScroll are hidden from
' designer serialization, so the designer writes no value for them and the constructor's values
' stand.
Imports System.ComponentModel


Friend Class QDiTabPage
    Inherits TabPage

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Overrides Property BackColor() As Color
        Get
            Return MyBase.BackColor
        End Get
        Set(ByVal Value As Color)
            MyBase.BackColor = Value
        End Set
    End Property

    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Overrides Property AutoScroll() As Boolean
        Get
            Return MyBase.AutoScroll
        End Get
        Set(ByVal Value As Boolean)
            MyBase.AutoScroll = Value
        End Set
    End Property

    ' 28 Mai 14 Fix IA_0083
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
    Public Property IsVisibleRequested() As Boolean
        Get
            Return mIsVisibleRequested
        End Get
        Set(ByVal Value As Boolean)
            mIsVisibleRequested = Value
        End Set
    End Property
    Private mIsVisibleRequested As Boolean

    Public Sub New()
        Me.BackColor = SystemColors.Window
        Me.AutoScroll = True
    End Sub


    ' Workaround for Microsoft Layout Code withom HScrollbar which succeeds only for Height (may due to two pass layout)
    Protected Overrides Sub OnLayout(ByVal e As LayoutEventArgs)
        MyBase.OnLayout(e)
        ' After the base pass, a shown horizontal scroll bar is turned off again.
        If Me.HScroll Then
            Me.HScroll = False
            Dim f As Form = Me.FindForm()
            If Not f Is Nothing Then
                If TypeOf (f) Is QDfEditElement Then
                    ' Growing then shrinking the form by 1 px makes it resize and lay out twice
                    ' with no net change in size; this happens only inside a QDfEditElement form.
                    f.Width += 1
                    f.Width -= 1
                End If
            End If
        End If
    End Sub


End Class
