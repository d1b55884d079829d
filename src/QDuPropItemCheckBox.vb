' Wraps a check box inside the property-item base so that a "Multiple" value appears as the
' indeterminate state. Values move in both directions through pValue: the base reads the box's
' CheckState, or the Multiple sentinel, and writes back Booleans, CheckStates, Nothing or
' Multiple. The typed Value and Checked properties go through the base Value. Setting
' WithMultipleValue turns ThreeState on or off, and an Indeterminate Value turns it on by itself.
Option Strict On
Option Explicit On

Friend Class QDuPropItemCheckBox

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        OnNew()
    End Sub

    Private Sub OnNew()
        ' Moving oDefault to the last child index puts it at the back of the z-order, behind the
        ' check box.
        MyBase.Controls.SetChildIndex(oDefault, MyBase.Controls.Count)

    End Sub

#Region "translation to the inner control"

    Protected Overrides Function ClientControl() As System.Windows.Forms.Control
        ClientControl = oCheckbox
    End Function

    Private Sub CheckedChangedHandler(ByVal sender As Object, ByVal e As System.EventArgs) Handles oCheckbox.CheckedChanged
        DataControlChanged(False)
    End Sub

    ''' <summary>
    ''' Returning True tells the base that the check box shows the label text itself, as its
    ''' caption.
    ''' </summary>
    Protected Overrides Function ClientRendersLabel(ByVal iText As String) As Boolean
        oCheckbox.Text = iText
        Return True
    End Function

    Protected Overrides Property pValue() As Object
        Get
            ' Indeterminate is reported as the shared Multiple sentinel, not as a CheckState, so
            ' callers can tell mixed values apart from real states.
            If oCheckbox.CheckState = Windows.Forms.CheckState.Indeterminate Then
                pValue = QDgConstants.Values.Multiple
            Else
                pValue = oCheckbox.CheckState
            End If

        End Get
        Set(ByVal iValue As Object)
            If QDgConstants.Values.IsMultiple(iValue) Then
                oCheckbox.CheckState = CheckState.Indeterminate
            Else
                ' True maps to Checked and False to Unchecked. Any other type except CheckState,
                ' Nothing or Multiple leaves the current state unchanged.
                If TypeOf iValue Is Boolean Then
                    If CBool(iValue) Then
                        oCheckbox.CheckState = CheckState.Checked
                    Else
                        oCheckbox.CheckState = CheckState.Unchecked
                    End If
                End If
                If TypeOf iValue Is CheckState Then
                    oCheckbox.CheckState = CType(iValue, System.Windows.Forms.CheckState)
                ElseIf iValue Is Nothing Then
                    oCheckbox.CheckState = CheckState.Unchecked
                End If
            End If
        End Set
    End Property
    <System.ComponentModel.Description("Sets or gets the value of the control"), _
    System.ComponentModel.DefaultValue(0), _
   System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Visible)> _
    Overloads Property Value() As System.Windows.Forms.CheckState
        Get
            If QDgConstants.Values.IsMultiple(MyBase.Value) Then
                Value = CheckState.Indeterminate
            Else
                Value = CType(MyBase.Value, CheckState)
            End If
        End Get
        Set(ByVal Value As System.Windows.Forms.CheckState)
            ' Storing Indeterminate also enables WithMultipleValue, which switches the box to
            ' ThreeState so that it can show that state.
            If Value = CheckState.Indeterminate Then
                MyBase.Value = QDgConstants.Values.Multiple
                WithMultipleValue = True
            Else
                MyBase.Value = Value
            End If
        End Set
    End Property

    Public Property [Checked]() As Boolean
        Get
            ' Indeterminate reads as False here, because only an explicit Checked state counts.
            Return (Value = CheckState.Checked)
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                Me.Value = CheckState.Checked
            Else
                Me.Value = CheckState.Unchecked
            End If
        End Set
    End Property

#End Region

    Public Overrides Property WithMultipleValue() As Boolean
        Get
            Return MyBase.WithMultipleValue

        End Get
        Set(ByVal Value As Boolean)
            MyBase.WithMultipleValue() = Value
            UpdateItems()
        End Set
    End Property
    ''' <summary>
    ''' ThreeState follows WithMultipleValue, so the user can pick the indeterminate state only
    ''' while a mixed value is allowed.
    ''' </summary>
    Protected Overridable Sub UpdateItems()
        oCheckbox.ThreeState = MyBase.WithMultipleValue
    End Sub

End Class
