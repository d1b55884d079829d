Option Strict Off

''' <summary>
''' Setting for how a variable gets its value. Backend codes "0" to "6" are used, with "2"
''' unused. Setting it rewrites the dependent settings of the owning variable.
''' </summary>
Friend Class QDpProcessingType
    Inherits QDpEnumeratorBase

    ''' <summary>
    ''' Nil is "0" here, not an empty string as in the other settings, and it is the initial
    ''' value.
    ''' </summary>
    Public Const Nil As String = "0"
    Public Const ReplacementPath As String = "1"
    Public Const CustomerExit As String = "3"
    Public Const SapExit As String = "4"
    Public Const ManualEntry As String = "5"
    Public Const Authority As String = "6"

    Private Const cPropertyName As String = "ProcessingType"

    '------------------------------------------------------------------
    ' Sub: InitMember
    '
    ' Remarks: Only initializes the class members, but does not signal
    '          a change to the owner
    '
    '------------------------------------------------------------------
    Protected Overrides Sub Init()
        pValuesAllowedRestricted = True
        pCharacteristic = QDmMetaBase.MetaProcessingType
        pDisplayText = QDgGlobal.TextPool("ZXL", "Process As") ' table column heading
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
    ' Remarks: depends of the process type
    '------------------------------------------------------------------
    Protected Overrides Function ValueInitial() As String
        Return Nil
    End Function

    '------------------------------------------------------------------
    ' Function: ValuesAllowed
    '
    ' Remarks: returns the allowed values if depending objects exist
    '------------------------------------------------------------------
    Public Overrides Function ValuesAllowed() As QDcValue
        Dim lrMeta As QDmProcessingType = QDmMetaBase.MetaProcessingType
        Dim lrReturn As New QDcValue(lrMeta, QDgGlobal.DisplayClassAndMethod())
        Dim lrVariable As QDbVariable = Nothing

        ' The value list is loaded even when the owner is not a variable. Such an owner gets
        ' an empty list.
        lrMeta.GetValues(False)

        If TypeOf pOwner Is QDbVariable Then
            lrVariable = CType(pOwner, QDbVariable)
            With lrVariable
                Select Case .VariableType.Value
                    ' Type "1" is the only type offered all five codes. Types "4" and "3" lack
                    ' authority, type "5" lacks replacement path and authority, and type "2"
                    ' lacks replacement path. Any other type gets an empty list.
                    Case "1"
                        lrReturn.Add(lrMeta.Values.Item(ManualEntry), False) 'manual entry 
                        lrReturn.Add(lrMeta.Values.Item(ReplacementPath), False) ' replace with variable value
                        lrReturn.Add(lrMeta.Values.Item(CustomerExit), False) 'customer exit
                        lrReturn.Add(lrMeta.Values.Item(SapExit), False) 'sap exit
                        lrReturn.Add(lrMeta.Values.Item(Authority), False) 'authority
                    Case "4"
                        lrReturn.Add(lrMeta.Values.Item(ManualEntry), False) 'manual entry 
                        lrReturn.Add(lrMeta.Values.Item(ReplacementPath), False) ' replace with variable value
                        lrReturn.Add(lrMeta.Values.Item(CustomerExit), False) 'customer exit
                        lrReturn.Add(lrMeta.Values.Item(SapExit), False) 'sap exit
                    Case "3"
                        lrReturn.Add(lrMeta.Values.Item(ManualEntry), False) 'manual entry 
                        lrReturn.Add(lrMeta.Values.Item(ReplacementPath), False) ' replace with variable value
                        lrReturn.Add(lrMeta.Values.Item(CustomerExit), False) 'customer exit
                        lrReturn.Add(lrMeta.Values.Item(SapExit), False) 'sap exit
                    Case "5"
                        lrReturn.Add(lrMeta.Values.Item(ManualEntry), False) 'manual entry 
                        lrReturn.Add(lrMeta.Values.Item(CustomerExit), False) 'customer exit
                        lrReturn.Add(lrMeta.Values.Item(SapExit), False) 'sap exit
                    Case "2"
                        lrReturn.Add(lrMeta.Values.Item(ManualEntry), False) 'manual entry 
                        lrReturn.Add(lrMeta.Values.Item(CustomerExit), False) 'customer exit
                        lrReturn.Add(lrMeta.Values.Item(SapExit), False) 'sap exit
                        lrReturn.Add(lrMeta.Values.Item(Authority), False) 'authority
                End Select

                ' SAP exit is dropped only for new variables outside an SAP system. An
                ' existing variable keeps it, so a loaded SAP exit stays among the allowed
                ' values.
                If Not QDgGlobal.IsSAPSystem AndAlso lrVariable.IsNew AndAlso lrReturn.Contains(SapExit) Then
                    ' Remove sap exit for none SAP system
                    lrReturn.Remove(SapExit)
                End If
            End With

        End If

        Return lrReturn
    End Function

    '------------------------------------------------------------------
    ' Property: pValue
    '
    ' Remarks: 
    '------------------------------------------------------------------
    Protected Overrides Property pValue() As Object
        Get
            Return MyBase.pValue
        End Get
        Set(ByVal Value As Object)
            Dim lrVariable As QDbVariable = Nothing
            Dim lrBic As QDbCharacteristic = Nothing
            Dim lrBics As QDmCharacteristic = QDmMetaBase.MetaCharacteristic

            ' Dependent settings are rewritten only on a real change. Nothing is ignored and
            ' keeps the old value.
            If Value <> MyBase.pValue AndAlso Not Value Is Nothing Then
                '***** Value really needs to change
                MyBase.pValue = Value

                If TypeOf pOwner Is QDbVariable Then
                    '******** get true owner

                    lrVariable = CType(pOwner, QDbVariable)
                    ''************* update dependent properties which are non-transient 

                    ''******** variable type SingleValueInterval, Multiple Selections: characteristic is dependent on replace with info object
                    ''******** ReplacementPath is a dependent property, default is the value 
                    ''******** This is probably also a good place for doing some text properties
                    Select Case lrVariable.VariableType.Value
                        Case "1"
                            Select Case Value.ToString

                                Case ReplacementPath
                                    '******** the replace with variable value
                                    If lrVariable.CurrentMemberAllow AndAlso Not lrVariable.CreatedViaSelectorCalledFromFilterArea Then
                                        lrVariable.ReplaceObject.Value = "CM"

                                    Else
                                        lrVariable.ReplaceObject.Value = "Q" 'Query
                                    End If
                                    lrVariable.VarInput.Value = False

                                Case Else

                                    ' Leaving replacement path clears ReplaceObject. Query
                                    ' selection is offered only with replacement path, so it
                                    ' falls back to single value.
                                    lrVariable.ReplaceObject.Value = QDpParameterSelection.Nil
                                    If lrVariable.ParameterSelection.Value = QDpParameterSelection.Query Then
                                        lrVariable.ParameterSelection.Value = QDpParameterSelection.SingleValue
                                    End If
                            End Select

                        Case "4"
                            Select Case Value.ToString

                                Case ReplacementPath
                                    '******** the replace with variable value
                                    lrVariable.ReplaceObject.Value = "I"
                                    lrVariable.VarInput.Value = False

                                    ' The first characteristic of the All filter becomes the
                                    ' reference. With an empty list the previous reference
                                    ' stays.
                                    If lrBics(QDeInfoObjectFilter.All).Count > 0 Then
                                        lrVariable.CharacteristicReference.Value = lrBics(QDeInfoObjectFilter.All)(0).Name
                                    End If

                                    If Not lrVariable.CharacteristicReference.IsInitial Then
                                        'Reset the characteristic reference, so that it accepts the sapexit's variable characteristic reference.
                                        lrBic = CType(QDgGlobal.InfoObjects.Item(lrVariable.CharacteristicReference.Value), QDbCharacteristic)
                                        ' A reference name not found in InfoObjects leaves
                                        ' Characteristic unchanged.
                                        If Not lrBic Is Nothing Then
                                            lrVariable.Characteristic = lrBic
                                        End If
                                    End If

                                Case Else
                                    '******** query reference
                                    lrVariable.Characteristic = CType(QDgGlobal.InfoObjects.Item("1FORMULA"), QDbCharacteristic)
                                    lrVariable.CharacteristicReference.Value = "1FORMULA"

                            End Select
                            ' Type "4" always ends with single value selection, whatever the
                            ' processing type, which matches the only value ParameterSelection
                            ' offers for it.
                            lrVariable.ParameterSelection.Value = QDpParameterSelection.SingleValue

                        Case "3"
                            Select Case Value.ToString

                                Case ReplacementPath
                                    '******** the replace with variable value
                                    lrVariable.ReplaceObject.Value = "I"
                                    lrVariable.VarInput.Value = False

                                    If lrBics(QDeInfoObjectFilter.All).Count > 0 Then
                                        lrVariable.CharacteristicReference.Value = lrBics(QDeInfoObjectFilter.All)(0).Name
                                    End If

                                    If Not lrVariable.CharacteristicReference.IsInitial Then
                                        'Reset the characteristic reference, so that it accepts the customer exit's variable characteristic reference.
                                        lrBic = CType(QDgGlobal.InfoObjects.Item(lrVariable.CharacteristicReference.Value), QDbCharacteristic)
                                        If Not lrBic Is Nothing Then
                                            lrVariable.Characteristic = lrBic
                                        End If
                                    End If

                                Case Else
                                    '******** query reference
                                    lrVariable.Characteristic = CType(QDgGlobal.InfoObjects.Item("1TEXT"), QDbCharacteristic)
                                    lrVariable.CharacteristicReference.Value = "1TEXT"
                            End Select

                        ' Type "2" and any other type have no dependent settings to update.
                        Case "2"

                    End Select

                End If
            End If
        End Set
    End Property

End Class
