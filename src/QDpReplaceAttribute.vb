' Holds the attribute used when a variable's value is replaced, choosing among the referenced
' characteristic's attributes and three fixed pseudo-attributes. The constructors hand in a
' replace-with property and a reference-characteristic property, which drive ValueInitial and
' ValuesAllowed. The pValue getter hides the stored value unless the owning variable replaces with
' "4" or "6". ValuesAllowed takes the characteristic from the reference property or from another
' variable, keeps the metadata values that are attributes of it, and adds the pseudo-attribute for
' the replace-with mode.
Imports BEx = com.sap.ip.bi.xml.generated
Imports BExIL = com.sap.ip.bi.xml.informationloader.generated
Imports System.Collections.Generic

''' -----------------------------------------------------------------------------
''' Project	 : com.sap.bi.et.QueryDesigner
''' Class	 : QDpReplaceAttribute
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' Query property for the replace attribute fixed constant.
''' </summary>
''' <remarks>
''' </remarks>
''' -----------------------------------------------------------------------------
Friend Class QDpReplaceAttribute

    Inherits QDpEnumeratorBase

    Private Const cPropertyName As String = "ReplaceAttribute"
    Public Const Nil As String = ""
    Public Const CharacteristicReference As String = "1ATTRREF"
    Public Const SignInversion As String = "0SIGNCH"
    Public Const AttrKey As String = "1ATTRKEY"

#Region "Members"

    ''' <summary>
    ''' Companion properties passed in by the caller. The one-argument constructor leaves both as
    ''' Nothing, so ValueInitial then returns "".
    ''' </summary>
    Private mReplaceWith As QDpReplaceWith = Nothing
    Private mReferenceCharacteristic As QDpCharacteristicReference = Nothing

#End Region

#Region "Construction"

    Protected Overloads Overrides Sub Init()
        pValuesAllowedRestricted = True
        pCharacteristic = QDmMetaBase.MetaReplaceAttribute
        pDisplayText = QDgGlobal.TextPool("177", "Attribute") '"Attribut""Attribute"
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject)
        MyBase.New(iOwner, cPropertyName)
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iReplaceWith As QDpReplaceWith, ByVal iReferenceCharacteristic As QDpCharacteristicReference)
        MyBase.New(iOwner, cPropertyName)

        mReplaceWith = iReplaceWith
        mReferenceCharacteristic = iReferenceCharacteristic

        Init()
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String, ByVal iReplaceWith As QDpReplaceWith, ByVal iReferenceCharacteristic As QDpCharacteristicReference)
        MyBase.New(iOwner, iPropertyName)

        mReplaceWith = iReplaceWith
        mReferenceCharacteristic = iReferenceCharacteristic

        Init()
    End Sub

#End Region

#Region "Read Operations"

    Protected Overrides Property pValue() As Object
        Get
            Dim v As QDbVariable = Nothing
            If TypeOf pOwner Is QDbVariable Then
                v = pOwner
                If v IsNot Nothing Then
                    ' Only replace-with "4" or "6" exposes the stored attribute, and any other
                    ' mode on an owning variable reads as Nothing. An owner that is not a variable
                    ' always sees the stored value.
                    If v.ReplaceWith.Value = "4" OrElse v.ReplaceWith.Value = "6" Then
                        Return MyBase.pValue
                    Else
                        Return Nothing
                    End If
                End If
            End If

            Return MyBase.pValue
        End Get
        Set(value As Object)
            MyBase.pValue = value
        End Set
    End Property

    '--------------------------------------------------------------------------------------------
    ' Purpose: Creates the initial value
    '--------------------------------------------------------------------------------------------
    Protected Overrides Function ValueInitial() As String
        ' Derives the default from the replace-with companion: "4" gives 1ATTRREF and "6" gives
        ' 0SIGNCH. Anything else, including an empty or missing companion, gives "".
        Dim sReturn As String = ""
        If mReplaceWith IsNot Nothing AndAlso mReplaceWith.Value <> "" Then
            If (mReplaceWith.Value = "4") Then
                sReturn = CharacteristicReference
            Else
                If (mReplaceWith.Value = "6") Then
                    sReturn = SignInversion
                End If
            End If
        End If
        Return sReturn
    End Function

    Public Overrides Function ValuesAllowed() As QDcValue

        Dim mTemp As QDmReplaceAttribute = QDmMetaBase.MetaReplaceAttribute
        Dim iReturn As New QDcValue(mTemp, QDgGlobal.DisplayClassAndMethod)
        Dim characteristic As QDbCharacteristic = Nothing
        Dim variable As QDbVariable = Nothing
        Dim value As QDbValue = Nothing
        Dim variableReplaceAttribute As QDbVariable = Nothing

        If TypeOf pOwner Is QDbVariable Then
            variable = pOwner
        End If

        If Not variable Is Nothing Then
            If variable.ReplaceWith.Value = "4" OrElse variable.ReplaceWith.Value = "6" Then
                ' "I" takes the characteristic from the reference-characteristic companion's
                ' value, but only when the owning variable's own reference value is non-empty. "V"
                ' takes the characteristic of the variable named by the replace source text.
                If variable.ReplaceObject.Value = "I" Then
                    If Not variable.CharacteristicReference.Value Is Nothing AndAlso variable.CharacteristicReference.Value <> "" Then
                        characteristic = QDbCharacteristic.Create(mReferenceCharacteristic.Value)
                    End If
                ElseIf variable.ReplaceObject.Value = "V" Then
                    variableReplaceAttribute = QDbVariable.GetVariableFromName(variable.ReplaceSourceText.Value, "0")

                    If Not variableReplaceAttribute Is Nothing Then
                        characteristic = variableReplaceAttribute.Characteristic
                    End If
                End If
            End If

            ' Assigned before GetValues, even when it is Nothing because no characteristic was
            ' found; in that case no attribute is kept below.
            mTemp.Characteristic = characteristic

            mTemp.GetValues(False)

            If Not characteristic Is Nothing Then
                For Each value In mTemp.Values
                    ' Keeps only the metadata values whose name is an attribute of the
                    ' characteristic.
                    If Not characteristic.Attributes.Item(value.Name) Is Nothing Then
                        iReturn.Add(value, False)
                    End If
                Next value
            End If

            If variable.ReplaceWith.Value = "4" Then
                ' Each Insert at index 0 goes in front, so for a formula variable ("4") the list
                ' starts with 1ATTRKEY, then 1ATTRREF, then the attributes. Mode "6" instead adds
                ' 0SIGNCH through Add.
                iReturn.Insert(0, mTemp.Values.Item(CharacteristicReference))

                If variable.VariableType.Value = "4" Then
                    iReturn.Insert(0, mTemp.Values.Item(AttrKey))
                End If
            ElseIf variable.ReplaceWith.Value = "6" Then
                iReturn.Add(mTemp.Values.Item(SignInversion), False)
            End If
        End If

        If TypeOf pOwner Is QDbVariable Then
            variable = pOwner

            ' A source attribute already set on the variable but missing from the list gets a
            ' value built with its name for both constructor arguments, so the current setting
            ' stays in the list. The two pseudo-attribute codes are excluded from this step.
            If variable.ReplaceSourceAttribute.Value <> "" AndAlso variable.ReplaceSourceAttribute.Value <> CharacteristicReference AndAlso variable.ReplaceSourceAttribute.Value <> SignInversion AndAlso iReturn.Contains(variable.ReplaceSourceAttribute.Value) = False Then
                'The replace source attribute is not available in the list for the replaced characteristics attributes. So a value must be created for it manually.
                Dim newValue As New QDbValue(variable.ReplaceSourceAttribute.Value, variable.ReplaceSourceAttribute.Value)
                iReturn.Add(newValue, False)
            End If
        End If

        Return iReturn
    End Function

    ''' <summary>
    ''' Always reports False for this property.
    ''' </summary>
    Public Overrides Function IsCheckAllowed() As Boolean
        Return False
    End Function

#End Region 'Read Operations

End Class
