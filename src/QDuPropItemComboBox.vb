''' <summary>
''' Wraps a drop-down list in a client panel and maps its selected index to the property-item value.
''' When a mixed value is allowed, UpdateDropDown inserts a Multiple entry at index 0, and pValue
''' shifts every index by one, so the stored value stays the position among the real items. A
''' variable button can sit beside the list. VariableResize sets its visibility and the list width,
''' and its events resync the Multiple entry and copy the chosen variable into Value.
''' FilterRestrictedValues removes entries that a property does not allow. Long selected texts are
''' also shown as a tooltip.
''' </summary>
Friend Class QDuPropItemComboBox

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        OnNew()
    End Sub

    Private Sub OnNew()
        VariableResize()
        ' This places oDefault at the back of the z-order, behind the client panel.
        MyBase.Controls.SetChildIndex(oDefault, MyBase.Controls.Count)
        oDropDown.DisplayMember = mDisplayMember
    End Sub
#Region "translation to the inner control"
    Protected Overrides Function ClientControl() As System.Windows.Forms.Control
        ClientControl = oClientPanel
    End Function

    Private Sub SelectedIndexChangedHandler(ByVal sender As Object, ByVal e As System.EventArgs) Handles oDropDown.SelectedIndexChanged
        DataControlChanged(False)
        Dim lControlGraphics As Graphics = Graphics.FromHwnd(oDropDown.Handle)
        ' The text is measured wrapped to the list width. A height above 1.4 font heights means
        ' the text needs more than one line: with a 13 px font the limit is 18.2 px, so one line
        ' passes and two lines (about 26 px) get the tooltip.
        Dim lTextControl As SizeF = lControlGraphics.MeasureString(oDropDown.Text, oDropDown.Font, oDropDown.Width)
        If lTextControl.Height > (oDropDown.Font.Height * 1.4) Then
            ' The tooltip is turned off and on again around SetToolTip so that the new text takes
            ' effect.
            pToolTip.Active = False
            pToolTip.SetToolTip(oDropDown, oDropDown.Text)
            pToolTip.Active = True
        Else
            pToolTip.SetToolTip(oDropDown, "")
        End If
        lControlGraphics.Dispose()

    End Sub

    Protected Overrides Property pValue() As Object
        Get
            If WithMultipleValue Then
                ' Index 0 is the inserted Multiple entry, so real items are shifted: SelectedIndex
                ' 3 is returned as value 2.
                If oDropDown.SelectedIndex = 0 Then
                    pValue = QDgConstants.Values.Multiple
                Else
                    pValue = oDropDown.SelectedIndex - 1
                End If
            Else
                pValue = oDropDown.SelectedIndex
            End If
        End Get
        Set(ByVal iValue As Object)
            Dim lIndex As Integer
            If QDgConstants.Values.IsMultiple(iValue) Then
                WithMultipleValue = True
                ' -1 plus the offset of 1 below selects index 0, the Multiple entry.
                lIndex = -1
            Else
                If TypeOf iValue Is Boolean Then
                    lIndex = -CInt(Val(iValue))
                ElseIf IsNumeric(iValue) Then
                    lIndex = CInt(Val(iValue))
                Else
                    ' Values that are neither Boolean nor numeric fall back to the first real
                    ' item.
                    lIndex = 0
                End If
            End If
            If WithMultipleValue Then
                ' The +1 skips the Multiple entry: value 2 selects index 3.
                oDropDown.SelectedIndex = lIndex + 1
            Else
                oDropDown.SelectedIndex = lIndex
            End If
        End Set
    End Property
    <System.ComponentModel.Description("Sets or gets the value of the control"), _
    System.ComponentModel.DefaultValue(-1), _
    System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Overloads Property Value() As Object
        Get
            Value = MyBase.Value
        End Get
        Set(ByVal Value As Object)
            MyBase.Value = Value
        End Set
    End Property

    ''' <summary>
    ''' These are the list's own items, so while a mixed value is allowed they include the Multiple
    ''' entry at index 0.
    ''' </summary>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> Overridable Overloads ReadOnly Property Items() As System.Collections.IList
        Get
            Return oDropDown.Items
        End Get
    End Property

#End Region

    Public Overrides Property WithMultipleValue() As Boolean
        Get
            Return MyBase.WithMultipleValue()
        End Get
        Set(ByVal Value As Boolean)
            MyBase.WithMultipleValue() = Value
            UpdateDropDown()
        End Set
    End Property


    Public Function AddItem(ByVal iKey As Object, ByVal iText As String) As Integer
        Return oDropDown.AddItem(iKey, iText)

    End Function

    Protected Sub VariableResize()

        ' With variables on, the list ends at the button's left edge. Otherwise it fills the whole
        ' client panel.
        oButtonVariable.Visible = pWithVariables
        If pWithVariables Then
            oDropDown.Width = oButtonVariable.Left
        Else
            oDropDown.Width = oClientPanel.Width
        End If
    End Sub

    Private Sub VariableClickHandler(ByVal sender As Object, ByVal e As System.EventArgs) Handles oButtonVariable.Click
        UpdateDropDown()
    End Sub


    Protected Overridable Sub UpdateDropDown()
        ' pMultipleValueEnabled records whether the Multiple entry is currently in the list.
        ' Acting only on a mismatch keeps repeated calls from inserting it twice or removing a
        ' real item at index 0.
        If Not (WithMultipleValue = pMultipleValueEnabled) Then
            pMultipleValueEnabled = WithMultipleValue
            If pMultipleValueEnabled Then
                oDropDown.Items.Insert(0, QDgConstants.Values.Multiple)
            Else
                oDropDown.Items.RemoveAt(0)
            End If
        End If
    End Sub

    Protected Overridable Sub FilterRestrictedValues(ByVal iProperty As QDpPropertyMulti)
        ' The loop walks a copy of the items so that removing entries from the list does not shift
        ' the indexes still to be visited.
        Dim lList As ArrayList = New ArrayList(oDropDown.Items)
        Dim lIter As Integer
        Dim lValue As Object

        For lIter = 0 To lList.Count - 1
            lValue = lList(lIter)
            ' The empty value and the Multiple entry always stay. A disallowed QDbValue is kept
            ' only if its Name equals the current value's text in upper case, so the current
            ' selection is not removed.
            If lValue IsNot Me.GetEmptyValue AndAlso lValue IsNot QDgConstants.Values.Multiple AndAlso TypeOf lValue Is QDbValue AndAlso Not iProperty.ValuesAllowed().Contains(CType(lValue, QDbValue)) Then
                If Me.Value Is Nothing Then
                    oDropDown.Items.Remove(lValue)
                ElseIf TypeOf lValue Is QDbValue Then
                    If CType(lValue, QDbValue).Name <> Me.Value.ToString.ToUpper Then
                        oDropDown.Items.Remove(lValue)
                    End If
                ElseIf lValue.ToString.ToUpper <> Me.Value.ToString.ToUpper Then
                    oDropDown.Items.Remove(lValue)
                End If
            End If
        Next
    End Sub


    ''' <summary>
    ''' Name of the item member that the list shows as its text.
    ''' </summary>
    Private Const mDisplayMember As String = "TextComboBox"
    Protected pWithVariables As Boolean = False
    Protected pMultipleValueEnabled As Boolean


    Private Sub ButtonVariableChangedHandler(ByVal iSender As Object, ByVal e As QDaEventArgs) Handles oButtonVariable.VariableChanged
        UpdateDropDown()
        ' The list is resynced first, then the variable from the button becomes the control's
        ' value.
        Value = oButtonVariable.Variable
    End Sub
End Class
