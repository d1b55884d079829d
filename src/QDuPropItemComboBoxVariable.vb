' A combo box property editor that fills its list from a characteristic data provider. Depending
' on the variable button's state, the list holds the provider's values, its variables, or nothing.
' While pIsLoading is set, the control reports read-only, and writes to pValue are parked in
' pValueDeferred. LoadValues loads the provider values, then uses Invoke to run UpdateDropDown on
' the control's thread. UpdateDropDown rebuilds the list and applies the parked value inside a
' BeginInit/EndInit block. A value that is not in the list is inserted at the top so it can still
' be shown. The empty entry is removed while the list is open and restored on close if nothing was
' picked.
Imports System.ComponentModel
Imports Syncfusion.Windows.Forms.Tools

''' <summary>
''' Extended ComboBox to support a variable
''' </summary>
Friend Class QDuPropItemComboBoxVariable
    Inherits QDuPropItemComboBox
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Goes through the property setter so that VariableResize runs. Variable mode stays off
        ' until a QDbVariable value is assigned through pValue.
        WithVariables = False
        'Add any initialization after the InitializeComponent() call
    End Sub

#Region " Member variables "
    Protected pDataProvider As QDbCharacteristic
    ''' <summary>
    ''' While True, pValue reads and writes go to pValueDeferred and ReadOnly reports True.
    ''' UpdateDropDown clears it once pIsLoaded is set.
    ''' </summary>
    Protected pIsLoading As Boolean
    ''' <summary>
    ''' Set by LoadValues after the provider load. UpdateDropDown uses it to finish the deferred
    ''' load and then resets it to False.
    ''' </summary>
    Protected pIsLoaded As Boolean
    Protected pLoadThread As Threading.Thread
    ''' <summary>
    ''' Holds the value assigned during loading. UpdateDropDown writes it back through pValue when
    ''' the load completes.
    ''' </summary>
    Protected pValueDeferred As Object
#End Region

#Region " Property handling "
    Protected Overrides Property pValue() As Object
        Get
            ' During loading the list is not yet filled, so the parked value is returned instead
            ' of the selection.
            If pIsLoading Then
                Return pValueDeferred
            Else
                Return oDropDown.SelectedItem
            End If
        End Get
        Set(ByVal Value As Object)
            If pIsLoading Then
                pValueDeferred = Value
            Else
                ' --> Switch to variable mode if required
                If TypeOf Value Is QDbVariable Then
                    WithVariables = True
                    oButtonVariable.Checked = True
                End If
                ' --> Handle multiple values
                If QDgConstants.Values.IsMultiple(Value) Then
                    WithMultipleValue = True
                    ' For multiple values the first entry is selected by index rather than looked
                    ' up by value.
                    oDropDown.SelectedIndex = 0
                Else
                    ' If Value is not among the items, SelectedItem stays Nothing, and the
                    ' branches below then insert an entry so the value is still shown.
                    oDropDown.SelectedItem = Value
                    If WithDefault Then
                        If oDropDown.SelectedItem Is Nothing Then
                            ' Nothing, a value whose text is empty, or either empty marker all
                            ' count as empty. The shared empty entry is inserted at index 0 only
                            ' if absent, selected, and the default is switched off.
                            If (Value Is Nothing) OrElse (Value.ToString = "") OrElse (Value Is GetEmptyValue()) OrElse (Value Is QDbValue.Empty) Then
                                If Not oDropDown.Items.Contains(GetEmptyValue()) Then
                                    oDropDown.Items.Insert(0, GetEmptyValue())
                                End If
                                oDropDown.SelectedItem = GetEmptyValue()
                                DefaultEnabled = False
                            Else
                                ' Any other missing value is shown by inserting it at index 0. A
                                ' non-QDbValue is wrapped using Value.ToString for both
                                ' constructor arguments, e.g. 42 becomes New QDbValue("42", "42").
                                Dim tDefaultValue As QDbValue = Nothing
                                If TypeOf Value Is QDbValue Then
                                    tDefaultValue = CType(Value, QDbValue)
                                Else
                                    tDefaultValue = New QDbValue(Value.ToString, Value.ToString)
                                End If
                                oDropDown.Items.Insert(0, tDefaultValue)
                                oDropDown.SelectedItem = tDefaultValue
                            End If
                        Else
                            ' The value was found in the list, so the default is enabled. The
                            ' DefaultEnabled override may still store False.
                            DefaultEnabled = True
                        End If
                    Else
                        ' Without default support, Nothing simply leaves the selection empty,
                        ' while any other missing value is inserted at the top as above.
                        If oDropDown.SelectedItem Is Nothing AndAlso Value IsNot Nothing Then
                            Dim tDefaultValue As QDbValue = Nothing
                            If TypeOf Value Is QDbValue Then
                                tDefaultValue = CType(Value, QDbValue)
                            Else
                                tDefaultValue = New QDbValue(Value.ToString, Value.ToString)
                            End If
                            oDropDown.Items.Insert(0, tDefaultValue)
                            oDropDown.SelectedItem = tDefaultValue
                        End If
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Runs before the base handler so the variable button already reflects the new selection. A
    ''' multiple marker in variable mode shows as indeterminate. In checked mode, the button's
    ''' Variable follows the selected QDbVariable, or is cleared for any other item.
    ''' </summary>
    Protected Overrides Sub DataControlChanged(ByVal iIsInternalChange As Boolean)
        '=== Keep variable in sync with SelectedItem in ControlMode ===
        If QDgConstants.Values.IsMultiple(oDropDown.SelectedItem) AndAlso WithVariables Then
            oButtonVariable.CheckState = System.Windows.Forms.CheckState.Indeterminate
        End If
        If oButtonVariable.Checked Then
            If TypeOf oDropDown.SelectedItem Is QDbVariable Then
                oButtonVariable.Variable = CType(oDropDown.SelectedItem, QDbVariable)
            Else
                oButtonVariable.Variable = Nothing
            End If
        End If
        MyBase.DataControlChanged(iIsInternalChange)
    End Sub

    Public Overrides Property [ReadOnly]() As Boolean
        Get
            ' Stays read-only while a load is pending so the user cannot edit a list that is about
            ' to be rebuilt.
            Return MyBase.ReadOnly OrElse pIsLoading
        End Get
        Set(ByVal Value As Boolean)
            MyBase.ReadOnly = Value
        End Set
    End Property
    Protected Overrides Function DoNothing() As Object
        ' Avoid the setting of the pValue
        Return Nothing
    End Function
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), Description("Sets or gets the value of the control")> _
     Public Overloads Property Value() As IQDNamedObject
        Get
            Return CType(pValue, IQDNamedObject)
        End Get
        Set(ByVal Value As IQDNamedObject)
            pValue = Value
        End Set
    End Property
    <DefaultValue(False), Description("This edit field supports variable entry")> _
     Public Overloads Property WithVariables() As Boolean
        Get
            Return pWithVariables
        End Get
        Set(ByVal Value As Boolean)
            ' VariableResize runs on every assignment, even an unchanged one, so the layout always
            ' matches the flag.
            pWithVariables = Value
            VariableResize()
        End Set
    End Property
    Public Overrides Property WithMultipleValue() As Boolean
        Get
            Return MyBase.WithMultipleValue
        End Get
        Set(ByVal Value As Boolean)
            ' The button shows indeterminate only for multiple values in variable mode. Every
            ' other assignment unchecks it, which also leaves variable mode.
            If Value AndAlso WithVariables Then
                oButtonVariable.CheckState = System.Windows.Forms.CheckState.Indeterminate
            Else
                oButtonVariable.CheckState = System.Windows.Forms.CheckState.Unchecked
            End If
            MyBase.WithMultipleValue = Value
        End Set
    End Property
#End Region

#Region " Property functions "
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
     Public Overridable Property DataProvider() As QDbCharacteristic
        Get
            Return pDataProvider
        End Get
        Set(ByVal Value As QDbCharacteristic)
            ' --> Check if handling update is implemented
            Dim tValue As Object = pValue
            '############### avoid double load of valuehelp ##################
            'if the valuehelp is not called, drop down is empty
            'after leaving the field, this field is called twice
            pDataProvider = Value
            '###################################################################

            ' --> Test if the values have changed
            Dim tValuesChanged As Boolean = True
            Dim tResultValues As IList
            Dim i As Integer
            ' GetValues(False) loads the values and reports success. Its result decides below
            ' whether the cleared list may be refilled.
            Dim tGetValuesCalledWithSuccess As Boolean = pDataProvider.GetValues(False)
            tResultValues = pDataProvider.Values
            ' The list is rebuilt only when the counts differ or some position holds a different
            ' instance, compared by reference with Is. E.g. the same three value objects in the
            ' same order leave Items untouched.
            If tResultValues.Count = Items.Count Then
                tValuesChanged = False
                For i = 0 To tResultValues.Count - 1
                    If Not tResultValues(i) Is Items(i) Then
                        tValuesChanged = True
                        Exit For
                    End If
                Next
            End If
            If tValuesChanged Then
                ' --> Clear the list before adding new elements
                Items.Clear()
                ' Only add values when the load was success with the given "THREAD status " -> Not while LOADING ED
                If tGetValuesCalledWithSuccess Then
                    ' On a failed load, Items stays cleared. UpdateDropDown, called next unless
                    ' loading, clears and refills the list from the provider again.
                    oDropDown.Items.AddRange(pDataProvider.Values.ToArray)
                End If
            End If
            If Not pIsLoading Then
                UpdateDropDown()
            End If
        End Set
    End Property
    <DefaultValue(""), Description("Characteristic name for new Variables or ValueHelp")> _
     Public Overridable Property VariableCharacteristicName() As String
        Get
            ' Returns an empty string when the button has no characteristic.
            Dim ttCharacteristic As QDbCharacteristic = oButtonVariable.VariableCharacteristic
            If Not ttCharacteristic Is Nothing Then
                Return ttCharacteristic.Name.Value
            Else
                Return ""
            End If
        End Get
        Set(ByVal Value As String)
            ' Looks the name up in the global info-object table and casts the result. That
            ' characteristic is then used for new variables.
            oButtonVariable.VariableCharacteristic = CType(QDgGlobal.InfoObjects(Value), QDbCharacteristic)
        End Set
    End Property
#End Region

#Region " Load thread control "
    Private Sub LoadValues()
        ' Runs off the control's thread: loads the values, waits two seconds, flags the load as
        ' finished, then marshals UpdateDropDown through Invoke, because the list may only be
        ' changed on the UI thread.
        Call pDataProvider.GetValues(False) 'Force load
        System.Threading.Thread.Sleep(2000)
        pIsLoaded = True
        Dim tUpdateDropdownOnMainthread As New QDgGlobal.DelegateForMethodCall(AddressOf UpdateDropDown)
        Me.Invoke(tUpdateDropdownOnMainthread)
    End Sub
    Protected Overrides Sub UpdateDropDown()
        If pIsLoaded Then
            ' Finishing a load: a handle must exist before list work and BeginInit. The BeginInit
            ' block opened here is closed by EndInit at the end of this method, and loading ends
            ' so pValue writes reach the list again.
            If Not IsHandleCreated Then CreateHandle()
            BeginInit()
            pIsLoading = False
        End If
        If pIsLoading Then
        Else
            ' --> Update the drop down with current input property state
            oDropDown.Items.Clear()
            ' The list is rebuilt from scratch. A checked button loads variables, indeterminate
            ' (multiple) loads nothing, and otherwise the values are loaded with their
            ' technical-name presentation set to this control's.
            pMultipleValueEnabled = False
            If Not pDataProvider Is Nothing Then
                If oButtonVariable.CheckState = CheckState.Checked Then
                    ' --> Add variables
                    If pDataProvider.GetVariables(False) Then
                        oDropDown.Items.AddRange(pDataProvider.Variables.ToArray)
                    End If
                ElseIf oButtonVariable.CheckState = CheckState.Indeterminate Then
                    ' --> Multiple values -> Variables not allowed
                ElseIf pDataProvider.GetValues(False) Then
                    ' --> Add values
                    For Each tOneValue As QDbValue In pDataProvider.Values
                        tOneValue.TechnicalNamePresentation = TechnicalNamePresentation
                    Next
                    oDropDown.Items.AddRange(pDataProvider.Values.ToArray)
                End If
            End If
            MyBase.UpdateDropDown()
            ' --> Skip setting the select index
            If oButtonVariable.CheckState = CheckState.Indeterminate Then
                ' The list was cleared above, so the multiple marker must be selected again after
                ' the base update.
                oDropDown.SelectedItem = QDgConstants.Values.Multiple
            End If
            If pIsLoaded Then
                ' Reapplies ReadOnly now that pIsLoading is False, then pushes the parked value
                ' through pValue, which now writes to the list. It then resets pIsLoaded and
                ' closes the init block.
                MyBase.UpdateReadOnly([ReadOnly])
                pValue = pValueDeferred
                pIsLoaded = False
                EndInit()
            End If
        End If
    End Sub
#End Region

#Region " Removal of the top empty value "
    'Why ?
    'if all entries of the dropdown sould be visible in the same size
    Protected Overridable Sub OnDropDownHandler(ByVal iSender As Object, ByVal iE As EventArgs) Handles oDropDown.DropDown
        Dim tEmptyValue As QDbValue = GetEmptyValue()
        ' The shared empty entry is found with Contains and dropped while the list is open.
        If oDropDown.Items.Contains(tEmptyValue) Then
            oDropDown.Items.Remove(tEmptyValue)
        End If
    End Sub

    'If the first value has been removed before the call of dropdown, 
    're-insert that value
    Protected Overridable Sub OnDropDownCloseHandler(ByVal iSender As Object) Handles oDropDown.QDDropDownClose
        ' Acts only when the list closed with nothing selected. The empty entry is then put back
        ' at the top and selected, but only if it is not already present.
        If oDropDown.SelectedItem Is Nothing Then
            '------ don't fire unnecessary PropChange event ------
            pIsInitializing = True
            Dim tEmptyValue As QDbValue = GetEmptyValue()
            If Not oDropDown.Items.Contains(tEmptyValue) Then
                oDropDown.Items.Insert(0, tEmptyValue)
                oDropDown.SelectedItem = tEmptyValue
            End If
            pIsInitializing = False
        End If
    End Sub

    Public Overrides Property DefaultEnabled() As Boolean
        Get
            Return MyBase.DefaultEnabled
        End Get
        Set(ByVal Value As Boolean)
            ' With IsDefault checked, enabling is refused when the selection is Nothing or the
            ' empty entry. E.g. DefaultEnabled = True with the empty entry selected stores False.
            If Value AndAlso IsDefault = CheckState.Checked Then
                '============ default is Empty: change state only if selcted value is not empty =====
                If oDropDown.SelectedItem Is Nothing OrElse oDropDown.SelectedItem Is GetEmptyValue() Then
                    Value = False
                End If
            End If
            MyBase.DefaultEnabled = Value
        End Set
    End Property
#End Region

End Class
