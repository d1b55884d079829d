Option Strict Off

''' <summary>
''' Setting for what replaces a variable on replacement path: key, external key, text, attribute
''' value, query, hierarchy attribute, current member or variable.
''' </summary>
Friend Class QDpReplaceWith
    Inherits QDpEnumeratorBase

    Public Const Nil As String = "" '******* only identifier following pointer, allows UI value

    Public Const Key As String = "1" '******* only identifier following pointer, allows UI value
    Public Const ExternalKey As String = "2" '******* only identifier following pointer, allows UI value
    Public Const Text As String = "3" '******* only identifier following pointer, allows UI value
    Public Const AttributeValue As String = "4" '******* only identifier following pointer, allows UI value
    Public Const Query As String = "5" '******* only identifier following pointer, allows UI value
    Public Const HierarchyAttributeValue As String = "6" '******* only identifier following pointer, allows UI value
    Public Const Variable As String = "8" '******* only identifier to suppress select check
    Public Const CurrentMember As String = "7" '******* only identifier to suppress select check

    Private Const cPropertyName As String = "ReplaceWith"

    '------------------------------------------------------------------
    ' Sub: InitMember
    '
    ' Remarks: Only initializes the class members, but does not signal
    '          a change to the owner
    '
    '------------------------------------------------------------------
    Protected Overrides Sub Init()
        pValuesAllowedRestricted = True
        pCharacteristic = QDmMetaBase.MetaReplaceWith
        pDisplayText = QDgGlobal.TextPool("ZXB", "Replace with") ' table column heading
    End Sub

    '------------------------------------------------------------------
    ' Sub: Constructor
    '
    ' Remarks: Only calls the constructor of the base class
    '
    '------------------------------------------------------------------
    Public Sub New(ByVal iOwner As IQDNamedObject)
        MyBase.New(iOwner, cPropertyName)
    End Sub

    '------------------------------------------------------------------
    ' Function: ValueInitial
    '
    ' Remarks:
    '------------------------------------------------------------------
    Protected Overrides Function ValueInitial() As String
        Dim lrVariable As QDbVariable = Nothing
        Dim lrReturn As String = Nil

        If TypeOf pOwner Is QDbVariable Then
            lrVariable = CType(pOwner, QDbVariable)
            ' Defaults are given only to new variables. A loaded variable starts at Nil.
            If lrVariable.IsNew Then

                Select Case lrVariable.VariableType.Value
                    Case "1"
                        ' Default value for user-processing is Query
                        If lrVariable.ReplaceObject.Value = "Q" Then
                            lrReturn = Query
                        ElseIf lrVariable.ReplaceObject.Value = "V" Then
                            lrReturn = Key
                        End If

                    Case Else
                        ' else, default value is key
                        lrReturn = Key
                End Select

                ' Overrides any default chosen above. For example, a new type "3" variable
                ' with manual entry gets Nil, not Key.
                If lrVariable.ProcessingType.Value <> QDpProcessingType.ReplacementPath Then
                    ' For other than replacement path the property has no meaning
                    lrReturn = Nil
                End If
            End If
        End If
        Return lrReturn
    End Function

    '------------------------------------------------------------------
    ' Function: ValuesAllowed
    '
    ' Remarks: returns the allowed values if depending objects exist
    '------------------------------------------------------------------
    Public Overrides Function ValuesAllowed() As QDcValue
        Dim lrMeta As QDmReplaceWith = QDmMetaBase.MetaReplaceWith
        Dim lrReturn As New QDcValue(lrMeta, QDgGlobal.DisplayClassAndMethod())
        Dim lrVariable As QDbVariable = Nothing

        lrMeta.GetValues(False)
        ' Replace with "row" exit can be combined with other metadata;
        ' Add complete list and then remove some elements dependent on the metadata
        lrReturn.AddRange(lrMeta.Values, False)
        If TypeOf pOwner Is QDbVariable Then
            lrVariable = CType(pOwner, QDbVariable)
            lrMeta.GetValues(False)
            Select Case lrVariable.VariableType.Value
                Case "1"
                    ' Type "1" without replacement path keeps the full list, Query included.
                    If lrVariable.ProcessingType.Value = QDpProcessingType.ReplacementPath Then
                        If lrVariable.ReplaceObject.Value = "V" Then
                            ' Replacing with row exit not supported for variables replaced with field 
                            lrReturn.Remove(HierarchyAttributeValue)
                            lrReturn.Remove(Query)
                        ElseIf lrVariable.ReplaceObject.Value = "Q" Then
                            lrReturn.Remove(Key)
                            lrReturn.Remove(ExternalKey)
                            lrReturn.Remove(Text)
                            lrReturn.Remove(AttributeValue)
                            lrReturn.Remove(HierarchyAttributeValue)
                        Else
                            ' Replace with query is not supported
                            lrReturn.Remove(Query)
                        End If
                    End If
                Case Else
                    ' Replace with query is not supported
                    lrReturn.Remove(Query)
            End Select

        End If

        Return lrReturn
    End Function

    '------------------------------------------------------------------
    ' Property: pValue
    '
    ' Remarks:  later on respect other values to set
    '------------------------------------------------------------------
    Protected Overrides Property pValue() As Object
        Get
            Return MyBase.pValue
        End Get
        Set(ByVal Value As Object)
            Dim lrVariable As QDbVariable = Nothing
            Dim lrMetaReplaceAttribute As QDmReplaceAttribute = QDmMetaBase.MetaReplaceAttribute

            ' Dependents are touched only on a real change that is not Nothing.
            If Value <> MyBase.pValue AndAlso Not Value Is Nothing Then
                '***** Value really needs to change
                If TypeOf pOwner Is QDbVariable Then
                    '******** get true owner

                    lrVariable = CType(pOwner, QDbVariable)
                    ''************* update dependent properties which are non-transient 

                    ''******** variable type SingleValueInterval, Multiple Selections: characteristic is dependent on replace with info object
                    ''******** ReplacementPath is a dependent property, default is the value 
                    ''******** This is probably also a good place for doing some text properties
                    With lrVariable
                        If .ProcessingType.Value = QDpProcessingType.ReplacementPath Then
                            ' Only replacement from an info object ("I") presets the source
                            ' attribute, and only for attribute or hierarchy attribute value.
                            ' Other choices leave it unchanged.
                            If .ReplaceObject.Value = "I" Then
                                Select Case Value.ToString
                                    Case QDpReplaceWith.AttributeValue
                                        .ReplaceSourceAttribute.Value = "1ATTRREF"
                                    Case QDpReplaceWith.HierarchyAttributeValue
                                        .ReplaceSourceAttribute.Value = "0SIGNCH"
                                End Select
                            End If
                        End If
                    End With
                End If
            End If
            ' Stored on every call, even when unchanged or Nothing, unlike ProcessingType.
            MyBase.pValue = Value
        End Set
    End Property

    '------------------------------------------------------------------
    ' Property: AbapValue
    '
    ' Remarks:
    '------------------------------------------------------------------
    Public Overrides Property AbapValue() As String
        Get
            Return MyBase.AbapValue
        End Get
        Set(ByVal Value As String)
            ' Backend "0" is taken as Nil. Every other code goes to the base conversion
            ' unchanged.
            If Value = "0" Then
                MyBase.AbapValue = Nil
            Else
                MyBase.AbapValue = Value
            End If
        End Set
    End Property

End Class
