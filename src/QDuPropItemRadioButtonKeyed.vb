Option Explicit On
Option Strict On

Partial Friend Class QDuPropItemRadioButtonKeyed
    Inherits QDuPropItemRadioButton

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    <System.ComponentModel.Description("Sets or gets the value of the control"), _
     System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    Public Overloads Property Value() As String
        Get
            ' This is the selected entry's key, as returned by pValue.
            Return CStr(Me.pValue)
        End Get
        Set(ByVal Value As String)
            ' Setting selects the entry with this key, or adds the value when none matches.
            Me.pValue = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the selected entry's key rather than the entry itself, so callers compare keys.
    ''' Nothing and the Multiple marker pass through unchanged. Any other selected item must
    ''' implement IQDNamedObject, or the cast below throws.
    ''' </summary>
    Protected Overrides Property pValue() As Object
        Get
            'IZ 240672 [UI/GUI] In XLBEx, the variable can not be added in the retrictions in Query Designer
            'Return keys instead of the complete objects
            Dim oValue As Object
            Dim oItem As Object = Nothing

            ' With no selection or an index past the end, oItem stays Nothing, so the getter
            ' returns Nothing.
            If (Me.SelectedIndex <> -1) AndAlso Me.Items.Count > 0 AndAlso Me.Items.Count > Me.SelectedIndex Then
                oItem = Me.Items(Me.SelectedIndex)
                If oItem Is Nothing OrElse QDgConstants.Values.IsMultiple(oItem) Then
                    oValue = oItem
                Else
                    oValue = CType(oItem, IQDNamedObject).Key
                End If
            Else
                oValue = oItem
            End If
            Return oValue
        End Get

        Set(ByVal value As Object)
            'IZ73985: [DNG] - In a KeyFigure Value range, the status could not be changed due to missing Default.
            'if with default is not allowed and we have no items, the value is set -> disable the button
            'the buttons will be re-activated in the fromPropertyMulti method  if (value.Equals(Multiple) = False) 
            'AndAlso (possibllities.count>0)
            com.sap.bi.et.common.appl.Log.Debug.Assert(pDataProvider IsNot Nothing, _
                 QDgGlobal.DisplayClassAndMethod & "- DataProvider is missing", "")
            Dim oValue As IQDNamedObject = Nothing
            '[IZ 287207] TIR: [Picklist] - TIR: list does not display any item
            Dim oQDbValue As QDbValue = Nothing
            Dim isValueFound As Boolean = False
            ' Without a data provider, the setter changes nothing.
            If pDataProvider IsNot Nothing Then
                'END IZ73985
                If QDgConstants.Values.IsMultiple(value) OrElse value Is Nothing Then
                    ' Multiple and Nothing go straight to the base without selecting or
                    ' inserting, so the current selection is left as it is.
                    MyBase.pValue = value
                    Exit Property
                End If
                '[IZ 73896] TIR: [SELECTORS] - No value is selected in the selector manager popup
                'select the right index
                Me.SelectedIndex = -1
                isValueFound = False
                '[IZ 287207] TIR: [Picklist] - TIR: list does not display any item
                '[IZ98499]: [SELECTORS] - The selectors search option with Multiple Valid Selection (16__7ER) does not work fine
                '[IZ112565]: [SELECTORS] - The display value in the selctor manager is not set correctly
                'Can't use method Contains(QDnamedobject=trueQDbvalue) for objects of the instance
                'Use CompareString is not an option for keys in BW, because in the selector manager, 
                'the key of a value is a complex string (#########DIMENSION#########KEYVALUE#########COMPONENT#########)
                'add comapre of the name for now
                '[AP100598] This is a side effect for #188 , that contains name for the selector header, here the key should be used
                'modified from the revision 99679
                For t As Integer = 0 To Items.Count - 1
                    If TypeOf Items(t) Is IQDNamedObject Then
                        oValue = CType(Items(t), IQDNamedObject)
                        ' Entries are matched on Key against value.ToString, and the first
                        ' match wins. Items that are not IQDNamedObject are never matched.
                        If oValue.Key = value.ToString Then
                            Me.SelectedIndex = Items.IndexOf(oValue)
                            isValueFound = True
                            Exit For
                        End If
                    End If
                Next t
                '[IZ 29191] TIR: [FILTERS] - Filter values are not displayed in UI
                'value is not available in setup but available to select, so we make it available when it is selected.
                '[IZ 32059],[IZ 29734] [MOT DESIGN COMMON] - FILTER IN REPORTING VIEW
                'Part 2: older fix to handle values moved to start of the list.
                If WithDefault Then
                    If Not isValueFound Then
                        ' An empty value selects the DefaultNotDeterminable entry at index 0.
                        ' The Contains check keeps it from being inserted twice, and Default
                        ' is switched off for it.
                        If value Is Nothing OrElse value.ToString = "" Then
                            If Not Me.Items.Contains(QDgConstants.Values.DefaultNotDeterminable) Then
                                Me.Items.Insert(0, QDgConstants.Values.DefaultNotDeterminable)
                            End If
                            Me.Buttons(0).Enabled = False
                            Me.SelectedIndex = 0
                            DefaultEnabled = False
                        Else
                            If TypeOf value Is QDbValue Then
                                oQDbValue = CType(value, QDbValue)
                            Else
                                oQDbValue = New QDbValue(value.ToString, value.ToString)
                            End If
                            ' An unmatched value is inserted at the top and selected so it
                            ' still shows. Its button is disabled so it cannot be picked
                            ' again. For example, with value "X" and items [A, B], the items
                            ' become [X, A, B] and SelectedIndex is 0.
                            Me.Items.Insert(0, oQDbValue)
                            Me.Buttons(0).Enabled = False
                            Me.SelectedIndex = 0
                        End If
                    Else
                        ' A matched value no longer needs the DefaultNotDeterminable entry.
                        ' The Contains check avoids removing an entry that is not there.
                        If Me.Items.Contains(QDgConstants.Values.DefaultNotDeterminable) Then
                            Me.Items.Remove(QDgConstants.Values.DefaultNotDeterminable)
                            Me.SelectedIndex = Items.IndexOf(oValue)
                        End If
                        'When removing the default with setvalue, it throws the exception 'list index out of range' in case Items is not contains QDdefaultnotdeterminable
                        Me.Buttons(0).Enabled = True
                        DefaultEnabled = True
                    End If
                Else
                    '[IZ 36235] TIR: [SELECTORS] - exception while adding in the restrictions
                    '[IZ 269238] TIR: [Filters] - The entry 'Type Undeterminable' is not displayed after setting filter value to undeterminable. 
                    If (Not isValueFound) AndAlso (Not value Is Nothing) Then
                        If TypeOf value Is QDbValue Then
                            oQDbValue = CType(value, QDbValue)
                        Else
                            oQDbValue = New QDbValue(value.ToString, value.ToString)
                        End If
                        Me.Items.Insert(0, oQDbValue)
                        Me.Buttons(0).Enabled = False
                        Me.SelectedIndex = 0
                    Else
                        Me.Buttons(0).Enabled = True
                    End If

                End If
            End If
        End Set
    End Property

    Public Overrides Sub FromPropertyMulti(ByVal iProperty As QDpPropertyMulti)
        '[IZ 265657] Query (Front End Rules) crashes for every variable / [IZ 273579] TIR: [FAQ IPS] - Default Value restsort can not be opened
        If iProperty.ValuesAllowedRestricted Then
            ' Restricted allowed values replace the whole list, which also drops values
            ' inserted earlier by the pValue setter.
            Me.Items.Clear()

            Dim oValues As Object() = iProperty.ValuesAllowed.ToArray
            Dim oValue As Object
            For t As Integer = 0 To oValues.Length - 1
                oValue = oValues(t)
                Me.Items.Add(oValue)
            Next t
        End If

        'Call base class method after
        'the possible items have been read
        MyBase.FromPropertyMulti(iProperty)

        If iProperty.ValuesAllowedRestricted Then
        End If

    End Sub

    Private Sub FilterRestrictedValues(ByVal iProperty As QDpPropertyMulti)
        'If using a selector, possiblities should always be computed 
        'regardless of allowed restriction values
        'It is too strict to filter the result here
        '-> only add direct choices here!
        Dim oItem As Object = Nothing
        Dim i As Integer = 0
        Do While i < Me.Items.Count
            oItem = Me.Items(i)
            If oItem IsNot QDgConstants.Values.Multiple _
                AndAlso TypeOf oItem Is QDbValue _
                AndAlso Not iProperty.ValuesAllowed.Contains(CType(oItem, QDbValue)) Then

                'Value is not in List -> remove it
                Me.Items.Remove(oItem)
                ' Removal shifts the next item into index i. Stepping back keeps that item
                ' from being skipped. Multiple and items that are not QDbValue are always
                ' kept.
                i -= 1
            End If
            i += 1
        Loop

    End Sub

    Public Overrides Property DefaultEnabled() As Boolean
        Get
            Return MyBase.DefaultEnabled
        End Get
        Set(ByVal value As Boolean)
            ' Enabling Default is refused while IsDefault is checked and there is no value or
            ' only the DefaultNotDeterminable entry.
            If (value) AndAlso (IsDefault = CheckState.Checked) Then
                If pValue Is Nothing OrElse pValue Is QDgConstants.Values.DefaultNotDeterminable Then
                    value = False
                End If
            End If
            MyBase.DefaultEnabled = value
        End Set
    End Property

    Private mDefaultUndeterminable As Boolean = False

End Class
