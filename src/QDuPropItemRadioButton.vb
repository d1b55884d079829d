' Presents a characteristic's values as a column of up to eight radio buttons, one per entry in an
' observed item list. Setting DataProvider reloads that list from the characteristic, and
' UpdateItems adds or removes the Multiple marker at position 0. Each list change relabels and
' shows or hides the buttons. The pValue property converts between a value and the checked button,
' shifting by one while the marker occupies the first slot.
Imports QD = com.sap.bi.et.QueryDesigner
Friend Class QDuPropItemRadioButton
    Inherits QDuPropItemBase

#Region "Properties & Member-Variables"

    ''' <summary>
    ''' Declared WithEvents so that every Add, Insert, Remove or Clear raises CollectionChanged,
    ''' which keeps the button captions and visibility in step with the list.
    ''' </summary>
    Private WithEvents mItems As Syncfusion.Collections.ArrayListExt = New Syncfusion.Collections.ArrayListExt()
    Private mButtons() As System.Windows.Forms.RadioButton
#End Region

#Region "Construction"
    Public Sub New()
        MyBase.New()
        Me.InitializeComponent()
        Me.OnNew()
    End Sub
#End Region

#Region "onNew"
    Private Sub OnNew()
        ' Moves the default control to the end of the child collection, placing it last in the
        ' z-order among the designer-created controls.
        Me.Controls.SetChildIndex(oDefault, Controls.Count)
    End Sub
#End Region

    Protected Overrides Function ClientControl() As System.Windows.Forms.Control
        Return oClientPanel
    End Function

#Region "Event Handlers"
    ''' <summary>
    ''' Guards against re-entry while DataControlChanged runs from inside the handler.
    ''' </summary>
    Private inChanged As Boolean
    ''' <summary>
    ''' Switching buttons fires this twice, once for the button being unchecked and once for the
    ''' button being checked. Only the newly checked button reports a change, so each user selection
    ''' is reported once.
    ''' </summary>
    Private Sub CheckedChangedHandler(ByVal sender As Object, ByVal e As System.EventArgs) Handles oRadioButton2.CheckedChanged, oRadioButton3.CheckedChanged, oRadioButton4.CheckedChanged, oRadioButton5.CheckedChanged, oRadioButton6.CheckedChanged, oRadioButton8.CheckedChanged, oRadioButton7.CheckedChanged, oRaidoButton1.CheckedChanged
        If Not inChanged Then
            inChanged = True
            If DirectCast(sender, System.Windows.Forms.RadioButton).Checked Then
                Me.DataControlChanged(False)
            End If
            inChanged = False
        End If
    End Sub

#End Region

#Region "Values"
    Protected Overrides Property pValue() As Object
        Set(ByVal value As Object)
            Dim lInternValue As Integer
            If QDgConstants.Values.IsMultiple(value) Then
                WithMultipleValue = True
                lInternValue = -1
            ElseIf TypeOf value Is Boolean Then
                ' The boolean is converted and negated rather than used as a raw index.
                lInternValue = -CInt(Val(value))
            Else
                lInternValue = CInt(Val(value))
            End If
            If WithMultipleValue Then
                ' The marker sits at index 0, so real values move down one slot. For example,
                ' Multiple gives index 0 and value 2 gives index 3. The first button is disabled
                ' so the marker cannot be picked by hand.
                SelectedIndex = lInternValue + 1
                Buttons()(0).Enabled = False
            Else
                SelectedIndex = lInternValue
            End If
        End Set
        Get
            Dim lSelectedIndex As Integer
            lSelectedIndex = SelectedIndex
            ' With the marker present, both index 0 and -1 (nothing checked) read back as
            ' Multiple. Index 3 reads back as 2.
            If WithMultipleValue AndAlso lSelectedIndex <= 0 Then
                Return QDgConstants.Values.Multiple
            ElseIf WithMultipleValue AndAlso lSelectedIndex >= 0 Then
                Return lSelectedIndex - 1
            Else
                Return lSelectedIndex
            End If
        End Get
    End Property

    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Overridable Property DataProvider() As QD.QDbCharacteristic
        Get
            Return pDataProvider
        End Get
        Set(ByVal Value As QD.QDbCharacteristic)
            If Value IsNot pDataProvider Then
                pDataProvider = Value
            End If
            Dim lChanged As Boolean
            Dim lIsValid As Boolean
            Dim lInd As Integer
            lChanged = True
            ' GetValues reports whether the loaded values are usable. When they are not, a change
            ' leaves the list empty.
            lIsValid = pDataProvider.GetValues(False)
            Dim lvalues As System.Collections.IList = pDataProvider.Values
            ' Items are compared by reference and position. The list is rebuilt only when the
            ' count differs or an entry is a different object, so reassigning the same
            ' characteristic keeps the list and its events quiet.
            If lvalues.Count = Items.Count Then
                lChanged = False
                For lInd = 0 To lvalues.Count - 1
                    If lvalues(lInd) IsNot Items(lInd) Then
                        lChanged = True
                        Exit For
                    End If
                Next lInd
            End If
            If lChanged Then
                Items.Clear()
                ' Resetting the flag makes the following UpdateItems re-insert the marker into the
                ' freshly cleared list whenever WithMultipleValue is set.
                pMultipleValueEnabled = False
                If lIsValid Then
                    mItems.AddRange(pDataProvider.Values)
                End If
            End If
            UpdateItems()
        End Set
    End Property
    Protected pDataProvider As QD.QDbCharacteristic

    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
        Public Overridable ReadOnly Property Items() As System.Collections.IList
        Get
            Return mItems
        End Get
    End Property

    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden), _
    System.ComponentModel.Description("Sets or gets the value of the control"), _
    System.ComponentModel.DefaultValue(-1)> _
    Public Shadows Property Value() As Integer
        Get
            Return CInt(MyBase.Value)
        End Get
        Set(ByVal Value As Integer)
            MyBase.Value = Value
        End Set
    End Property

    Public Overrides Property WithMultipleValue() As Boolean
        Get
            Return MyBase.WithMultipleValue
        End Get
        Set(ByVal Value As Boolean)
            MyBase.WithMultipleValue = Value
            UpdateItems()
        End Set
    End Property

    Protected Overridable Sub UpdateItems()
        ' Acts only when the requested mode differs from what the list currently holds, so
        ' repeated calls do not insert the marker twice.
        If WithMultipleValue <> pMultipleValueEnabled Then
            pMultipleValueEnabled = WithMultipleValue
            If pMultipleValueEnabled Then
                If Not Items.Contains(QDgConstants.Values.Multiple) Then
                    Items.Insert(0, QDgConstants.Values.Multiple)
                End If
            Else
                If Items.Contains(QDgConstants.Values.Multiple) Then
                    Items.Remove(QDgConstants.Values.Multiple)
                End If
            End If
        End If
    End Sub
    Protected pMultipleValueEnabled As Boolean
    Protected Property SelectedIndex() As Integer
        Get
            Dim lIndex As Integer = -1
            ' When there are more items than the eight buttons, no scan is made and the result is
            ' -1.
            If Buttons.Length >= Items.Count Then
                For lInd As Integer = 0 To Items.Count - 1
                    If Buttons(lInd).Checked Then
                        lIndex = lInd
                        Exit For
                    End If
                Next
            End If
            Return lIndex
        End Get
        Set(ByVal Value As Integer)
            ' An out-of-range value is ignored and leaves the current check marks as they are.
            ' Items beyond the eighth have no button to check.
            If Value >= 0 AndAlso Items.Count > Value Then
                For lInd As Integer = 0 To Math.Min(Items.Count, Buttons.Length) - 1
                    Buttons(lInd).Checked = lInd = Value
                Next
            End If
        End Set
    End Property

    Protected Function Buttons() As System.Windows.Forms.RadioButton()
        If mButtons Is Nothing Then
            ' Built lazily in display order, so index n of the item list always maps to the nth
            ' button here.
            mButtons = New System.Windows.Forms.RadioButton() {oRaidoButton1, oRadioButton2, oRadioButton3, oRadioButton4, oRadioButton5, oRadioButton6, oRadioButton7, oRadioButton8}
        End If
        Return mButtons
    End Function
    Private Sub CollectionChangedHandler(ByVal sender As Object, ByVal e As System.ComponentModel.CollectionChangeEventArgs) Handles mItems.CollectionChanged
        Dim lInd As Integer
        Dim lButton As System.Windows.Forms.RadioButton
        For lInd = 0 To Buttons.Length - 1
            If lInd < mItems.Count Then
                lButton = Buttons(lInd)
                ' QDbValue entries are captioned according to TechnicalNamePresentation, and any
                ' other entry uses its plain text. Buttons past the item count are hidden.
                If TypeOf mItems(lInd) Is QDbValue Then
                    lButton.Text = CType(Items(lInd), QDbValue).ToString(TechnicalNamePresentation)
                Else
                    lButton.Text = mItems(lInd).ToString
                End If
                lButton.Visible = True
            Else
                Buttons(lInd).Visible = False
            End If
        Next lInd
    End Sub
    Protected Overrides Sub OnLayout(ByVal levent As System.Windows.Forms.LayoutEventArgs)
        ' While hidden, the client panel is sized to end at the bottom of the last used button.
        ' For example, three items give the height of the third button's bottom edge.
        If Not Visible AndAlso mItems.Count > 0 Then
            ClientControl.Height = Buttons(mItems.Count - 1).Bottom
        End If
        MyBase.OnLayout(levent)
    End Sub
#End Region

End Class
