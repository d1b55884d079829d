''' <summary>
''' Class for a single property
''' </summary>
Friend Class QDpEntryType
    Inherits QDpEnumeratorBase


#Region "member variables"
    Public Const Nil As String = ""
    ''' <summary>
    ''' Codes stored for the entry type: "0", "1", "2".
    ''' </summary>
    Public Const [Optional] As String = "0"
    Public Const Duty As String = "1"
    Public Const MegaDuty As String = "2"
    Private Const cPropertyName As String = "EntryType"
#End Region

#Region "Init"
    Protected Overrides Sub Init()
        pValuesAllowedRestricted = True
        pCharacteristic = QDmMetaBase.MetaEntryType

        pDisplayText = QDgGlobal.TextPool("ZXH", "Variable Is")

    End Sub
#End Region

#Region "constructor"
    Public Sub New(ByVal iOwner As IQDNamedObject)
        MyBase.New(iOwner, cPropertyName)
    End Sub
#End Region

#Region "initial values"
    ''' <summary>
    ''' Both paths yield Optional ("0"). The branch for a characteristic-value variable with
    ''' processing type "1" assigns the same value as the default, so every owner starts at "0".
    ''' </summary>
    Protected Overrides Function ValueInitial() As String
        Dim aVariable As QDbVariable = Nothing
        Dim aResult As String = [Optional]

        If TypeOf pOwner Is QDbVariable Then
            aVariable = DirectCast(pOwner, QDbVariable)
            If aVariable.VariableType.Value = QDpVariableType.CharacteristicValueVariable AndAlso aVariable.ProcessingType.Value = "1" Then
                aResult = [Optional]
            End If
        End If

        Return aResult
    End Function
#End Region

#Region "Values"

    ''' <summary>
    ''' Non-variable owners get an empty list. A characteristic-value variable with processing type
    ''' "1" is offered only Optional. Every other variable gets every meta value. GetValues(False)
    ''' runs first so the indexed lookup and AddRange see loaded values.
    ''' </summary>
    Public Overrides Function ValuesAllowed() As QDcValue
        Dim aCharacteristic As QDmEntryType = QDmMetaBase.MetaEntryType
        Dim aValues As New QDcValue(aCharacteristic, QDgGlobal.DisplayClassAndMethod)
        Dim aVariable As QDbVariable = Nothing
        Dim bRestricted As Boolean = False

        If (TypeOf pOwner Is QDbVariable) Then
            aVariable = DirectCast(pOwner, QDbVariable)
            aCharacteristic.GetValues(False)

            If aVariable.VariableType.Value = QDpVariableType.CharacteristicValueVariable AndAlso aVariable.ProcessingType.Value = "1" Then
                bRestricted = True
                aValues.Add(aCharacteristic.Values(QDpEntryType.Optional), False)
            End If
            ' bRestricted keeps the restricted case from also receiving the full list.
            If Not bRestricted Then
                aValues.AddRange(aCharacteristic.Values, False)
            End If
        End If

        Return aValues
    End Function
#End Region

End Class
