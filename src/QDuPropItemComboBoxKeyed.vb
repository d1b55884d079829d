' Backs a keyed combo box whose public value is a string: the selected item's key, or a sentinel
' text for the multiple-values state. Reads take the dropdown's selected item. Writes resolve the
' value against the data provider's value collection and store a QDbValue through the base class.
' While loading, both reads and writes use a deferred value instead.
Imports System.ComponentModel

Partial Friend Class QDuPropItemComboBoxKeyed

#Region "Control Properties"

       <Description("Sets or gets the value of the control"), _
        DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)> _
       Public Shadows Property Value() As String
           Get
               ' The multiple-values state is returned as the string sentinel, so a caller can
               ' pass it straight back to the setter.
               If QDgConstants.Values.IsMultiple(pValue) Then
                   Return "!_#MULTIPLE"
               Else
                   Return CType(pValue, String)
               End If
           End Get
           Set(ByVal Value As String)
               ' The sentinel text is turned back into the shared Multiple constant rather than
               ' stored as text.
               If Value = "!_#MULTIPLE" Then
                   pValue = QDgConstants.Values.Multiple
               Else
                   pValue = Value
               End If
           End Set
       End Property

       Protected Overrides Property pValue() As Object
           Get
               ' During loading the deferred value is returned, so a value set before loading
               ' finishes reads back unchanged.
               If pIsLoading Then
                   Return pValueDeferred
               End If

               Dim oItem As Object = Nothing
               ' With an empty list no selection is read, so the getter returns Nothing.
               If Me.Items.Count > 0 Then
                   oItem = oDropDown.SelectedItem
               End If

               If oItem Is Nothing OrElse QDgConstants.Values.IsMultiple(oItem) Then
                   Return oItem
               Else
                   ' Any other selection is cast to IQDNamedObject, and its Key is returned
                   ' instead of the item itself.
                   Return CType(oItem, IQDNamedObject).Key
               End If
           End Get
           Set(ByVal oValue As Object)
               Dim oValVar As QDbValue = Nothing
               If pIsLoading Then
                   pValueDeferred = oValue
               Else
                   ' Without a data provider the assert fires and the value is not stored.
                   com.sap.bi.et.common.appl.Log.Debug.Assert(Not pDataProvider Is Nothing, QDgGlobal.DisplayClassAndMethod() & "- DataProvider is missing", "")
                   If Not pDataProvider Is Nothing Then
                       If oValue Is Nothing OrElse QDgConstants.Values.IsMultiple(oValue) Then
                           MyBase.pValue = oValue
                       Else
                           If TypeOf oValue Is QDbValue Then 'value is qdbvalue
                               oValVar = CType(oValue, QDbValue)
                               ' A QDbValue whose name is in the provider's collection is replaced
                               ' by the provider's instance; otherwise it is stored as passed.
                               If pDataProvider.Values.Contains(oValVar.Name) Then
                                   oValVar = pDataProvider.Values.Item(oValVar.Name)
                               End If
                               MyBase.pValue = oValVar
                           Else
                               ' Other values are matched by their string form; for example, an
                               ' unknown "A" becomes a new QDbValue built from "A" twice.
                               If pDataProvider.Values.Contains(oValue.tostring()) Then
                                   oValVar = pDataProvider.Values.Item(oValue.tostring)
                               Else
                                   oValVar = New QDbValue(oValue.tostring, oValue.tostring)
                               End If

                               MyBase.pValue = oValVar
                           End If
                       End If
                   End If
               End If
           End Set
       End Property
#End Region

#Region "Initialization of the List"

	Public Overrides Sub FromPropertyMulti(ByVal iProperty As QDpPropertyMulti)
		' WithVariables is cleared before the base class fills the list from the property.
		WithVariables = False
		MyBase.FromPropertyMulti(iProperty)
		' Restricted properties have their list filtered only after the base fill.
		If iProperty.ValuesAllowedRestricted Then
			FilterRestrictedValues(iProperty)
		End If
	End Sub

#End Region

   End Class
