''' --------------------------------------------------------------------------------------
''' <summary>
''' Class to define property for the key- or textpresentation of enumerators in RFC (SetJoinComponent and SetEnumofValType)
''' </summary>
''' <remarks>The ABAP presentation of enumeratores is more flexible than the corresponding CP presentation.
''' Therefore this property facilitates the computation of both presenations (depended on each other) 
''' </remarks>
Friend Class QDpValuePresentation
    Inherits QDpEnumeratorBase

#Region " Constants "
    '--------------------------------------------------------------------------------------
    Private Const cPropertyName As String = "ValuePresentation"
    '
    Public Const Nil As String = ""
    ''' <summary>
    ''' These codes are what Value holds; AbapValue and ToAbap translate between them and the wider
    ''' set of presentation codes.
    ''' </summary>
    Public Const DefaultValue As String = "0"
    Public Const NoDisplay As String = "1"
    Public Const KeyText As String = "2"
    Public Const Text As String = "3"
    Public Const Key As String = "4"
    Public Const TextKey As String = "5"
#End Region

#Region " Member-Variables "
    '----------------------------------------------------------------------------------------------
    Private mValuePresentationText As QDpValuePresentationText = Nothing
#End Region

#Region " Methods "
    '--------------------------------------------------------------------------------------
    Protected Overrides Sub Init()
        ' Initialises the meta-information of this property
        pValuesAllowedRestricted = True
        ' Restriction is on, so only entries from ValuesAllowed below are accepted as values.
        pCharacteristic = QDmMetaBase.MetaValuePresentation
        ' The label comes from the text pool under key "339", with "Display as..." given as the
        ' second argument.
        pDisplayText = QDgGlobal.TextPool("339", "Display as...")
    End Sub

    '--------------------------------------------------------------------------------------
    Public Sub New(ByVal iOwner As IQDCollectionEntry)
        MyBase.New(iOwner, cPropertyName)
    End Sub

    '--------------------------------------------------------------------------------------
    Public Sub New(ByVal iOwner As IQDCollectionEntry, ByVal iValuePresentationText As QDpValuePresentationText)
        MyBase.New(iOwner, cPropertyName)
        ' The companion text-presentation property is stored here; ToAbap takes its own argument
        ' instead of reading this field.
        Me.mValuePresentationText = iValuePresentationText
    End Sub

    '------------------------------------------------------------------------------------------
    Public Overrides Overloads Property AbapValue() As String
        Get
            ' The getter returns the internal code unchanged; no reverse translation is done on
            ' reads.
            Return MyBase.Value
        End Get
        Set(ByVal Value As String)
            ' Several incoming codes fold into one internal code, and these cases reverse ToAbap:
            ' "6" becomes NoDisplay ("1"), "2" becomes Key ("4"), "0", "E", "F" and "G" become
            ' KeyText ("2"), "1", "4", "5" and "7" become Text ("3"), and "B", "C", "D" and "3"
            ' become TextKey ("5").
            Select Case Value
                Case "6"
                    Value = "1"
                Case "2"
                    Value = "4"
                Case "0", "E", "F", "G"
                    Value = "2"
                Case "1", "4", "5", "7"
                    Value = "3"
                Case "B", "C", "D", "3"
                    Value = "5"
                Case Else
                    ' Any other code, for example "8", is stored unchanged.
                    Value = Value
            End Select
            ' The translated code is stored through the base Value, so the AbapValue handling of
            ' the base is not applied to it.
            MyBase.Value = Value
        End Set
    End Property
    '--------------------------------------------------------------------------------------
    Public Overridable Function ToAbap(ByVal iValuePresentationText As QDpValuePresentationText) As String
        ' The result depends on two inputs: this property's internal code and the AbapValue of the
        ' text-presentation property passed in.
        Dim lValuePresentation As String = Value
        Dim lValuePresentationText As String = iValuePresentationText.AbapValue
        Dim lPresentation As String = ""

        ' NoDisplay and Key map to one code each, whatever the text setting is.
        If lValuePresentation = "1" Then
            lPresentation = "6"
        ElseIf lValuePresentation = "4" Then
            lPresentation = "2"
        ElseIf lValuePresentation = "3" Then
            If lValuePresentationText = "0" Then
                lPresentation = "7"
            ElseIf lValuePresentationText = "1" Then
                lPresentation = "5"
            ElseIf lValuePresentationText = "2" Then
                lPresentation = "4"
            Else
                lPresentation = "1"
            End If
        ElseIf lValuePresentation = "2" Then
            If lValuePresentationText = "0" Then
                lPresentation = "E"
            ElseIf lValuePresentationText = "1" Then
                lPresentation = "F"
            ElseIf lValuePresentationText = "2" Then
                lPresentation = "G"
            Else
                lPresentation = "0"
            End If
        ElseIf lValuePresentation = "5" Then
            If lValuePresentationText = "0" Then
                lPresentation = "B"
            ElseIf lValuePresentationText = "1" Then
                lPresentation = "C"
            ElseIf lValuePresentationText = "2" Then
                lPresentation = "D"
            Else
                lPresentation = "3"
            End If
        End If
        Return (lPresentation)
    End Function

    '--------------------------------------------------------------------------------------
    Public Overrides Function ValuesAllowed() As QDcValue
        Dim lValuesAllowed As New QDcValue(pCharacteristic, QDgGlobal.DisplayClassAndMethod)
        Dim lDrilldownCharacteristic As QDbCharacteristic = Nothing, lAttributeDisplay As QDbCharacteristic = Nothing
        Dim lAttributeMeta As QDbAttributeMeta = Nothing, lHasText As Boolean = False

        ' The characteristic's values are loaded before they are looked up by code below.
        pCharacteristic.GetValues(False)
        ' NoDisplay and Key are always offered; DefaultValue is never added to this list.
        lValuesAllowed.Add(Me.pCharacteristic.Values(NoDisplay), False)
        lValuesAllowed.Add(Me.pCharacteristic.Values(Key), False)

        ' Is the owner of the property a drilldown or an attribute?
        ' (owner = the object which has this property. It does not refer to parents in this case)
        If TypeOf (pOwner) Is QDbDrilldown Then
            ' A drilldown counts as having text only when its characteristic is present and has a
            ' short, medium or long text.
            lDrilldownCharacteristic = CType(pOwner, QDbDrilldown).Characteristic
            If Not lDrilldownCharacteristic Is Nothing Then
                If lDrilldownCharacteristic.ShortTextExist OrElse lDrilldownCharacteristic.MediumTextExist OrElse lDrilldownCharacteristic.LongTextExist Then
                    lHasText = True
                End If
            End If
        ElseIf TypeOf (pOwner) Is QDbAttribute Then
            With CType(pOwner, QDbAttribute)
                lAttributeMeta = .AttributeMeta
                lAttributeDisplay = .DisplayCharacteristic
                If Not lAttributeDisplay Is Nothing Then
                    ' Attributes of the display characteristic are requested only when one exists;
                    ' the text check below uses the attribute meta.
                    lAttributeDisplay.GetAttributes(False)
                End If
            End With
            If lAttributeMeta.ShortTextExist OrElse lAttributeMeta.MediumTextExist OrElse lAttributeMeta.LongTextExist Then
                lHasText = True
            End If
        End If

        ' The three text-based presentations are offered only when the owner has some text, so an
        ' owner of another type gets just NoDisplay and Key.
        If lHasText Then
            lValuesAllowed.Add(Me.pCharacteristic.Values(Text), False)
            lValuesAllowed.Add(Me.pCharacteristic.Values(KeyText), False)
            lValuesAllowed.Add(Me.pCharacteristic.Values(TextKey), False)
        End If

        ' A new list is built on every call, so it reflects the owner's current state.
        Return (lValuesAllowed)
    End Function

    '--------------------------------------------------------------------------------------
    Public Overrides Function IsCheckAllowed() As Boolean
        ' Visibility-Check for this property
        Return (QDgGlobal.TypeChecks.IsDrilldown(pOwner) OrElse QDgGlobal.TypeChecks.IsAttribute(pOwner))
    End Function
#End Region

End Class
