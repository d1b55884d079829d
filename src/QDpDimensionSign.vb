''' <summary>
''' Class for a single property
''' </summary>
Friend Class QDpDimensionSign
    Inherits QDpEnumeratorBase


#Region "member variables"

    Public Const Nil As String = ""
    Public Const Number As String = "F"
    Public Const Amount As String = "W"
    Public Const Quantity As String = "M"
    Public Const Price As String = "P"
    Public Const Ratio As String = "Q"
    Public Const [Date] As String = "D"
    Public Const Time As String = "T"

    Private Const cPropertyName As String = "DimensionSign"

#End Region

#Region "Private variables"

    ''' <summary>
    ''' Only the second constructor sets this. While it is Nothing, ValuesAllowed returns an empty
    ''' list even for formula variables.
    ''' </summary>
    Private mProcessingType As QDpProcessingType = Nothing

#End Region

#Region "Init"
    Protected Overrides Sub Init()
        pValuesAllowedRestricted = True
        pCharacteristic = QDmMetaBase.MetaDimensionSign

        pDisplayText = QDgGlobal.TextPool("071", "Dimensions")
    End Sub
#End Region

#Region "constructor"
    Public Sub New(ByVal iOwner As IQDNamedObject)
        MyBase.New(iOwner, cPropertyName)

        mProcessingType = Nothing
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iProcessingType As QDpProcessingType)
        MyBase.New(iOwner, cPropertyName)

        mProcessingType = iProcessingType
    End Sub
#End Region

#Region "Initial Values"
    Protected Overrides Function ValueInitial() As String
        ' A formula variable starts with Number ("F"). Every other owner starts empty.
        If TypeOf pOwner Is QDbVariable AndAlso DirectCast(pOwner, QDbVariable).VariableType.Value = QDpVariableType.FormulaVariable Then
            Return (QDpDimensionSign.Number)
        Else
            Return (QDpDimensionSign.Nil)
        End If
    End Function
#End Region

#Region "Values"
    ''' <summary>
    ''' Non-variable owners get an empty list. For a formula variable with a processing type, "1",
    ''' "3", "4" and "5" each offer Amount, Quantity, Price and Number. Date and Time are added for
    ''' "3", "4" and "5", and for "1" only when ReplaceWith is a characteristic-value or formula
    ''' variable. Example: type "1" with ReplaceWith "1" gives W, M, P, F, D, T; type "1" with
    ''' ReplaceWith "3" gives W, M, P, F. Any other processing type gives an empty list.
    ''' </summary>
    Public Overrides Function ValuesAllowed() As QDcValue
        Dim aCharacteristic As QDmDimensionSign = QDmMetaBase.MetaDimensionSign
        Dim aValues As New QDcValue(aCharacteristic, QDgGlobal.DisplayClassAndMethod)
        Dim aVariable As QDbVariable = Nothing
        Dim bTimeDateAllowed As Boolean = False

        If TypeOf pOwner Is QDbVariable Then
            aVariable = DirectCast(pOwner, QDbVariable)
            ' Loads the meta values before the lookups by key below.
            aCharacteristic.GetValues(False)

            If aVariable.VariableType.Value = QDpVariableType.FormulaVariable AndAlso Not mProcessingType Is Nothing Then
                If mProcessingType.Value = "5" Then
                    bTimeDateAllowed = True
                End If

                If mProcessingType.Value = "5" OrElse mProcessingType.Value = "1" Then
                    aValues.Add(aCharacteristic.Values(QDpDimensionSign.Amount), False)
                    aValues.Add(aCharacteristic.Values(QDpDimensionSign.Quantity), False)
                    aValues.Add(aCharacteristic.Values(QDpDimensionSign.Price), False)
                    aValues.Add(aCharacteristic.Values(QDpDimensionSign.Number), False)

                    If mProcessingType.Value = "1" Then
                        ' ReplaceWith is compared against variable-type codes, not processing-type
                        ' codes.
                        If aVariable.ReplaceWith.Value = QDpVariableType.CharacteristicValueVariable Then
                            bTimeDateAllowed = True
                        End If

                        If Not bTimeDateAllowed AndAlso aVariable.ReplaceWith.Value = QDpVariableType.FormulaVariable Then
                            bTimeDateAllowed = True
                        End If
                    End If
                ElseIf mProcessingType.Value = "3" OrElse mProcessingType.Value = "4" Then
                    aValues.Add(aCharacteristic.Values(QDpDimensionSign.Amount), False)
                    aValues.Add(aCharacteristic.Values(QDpDimensionSign.Quantity), False)
                    aValues.Add(aCharacteristic.Values(QDpDimensionSign.Price), False)
                    aValues.Add(aCharacteristic.Values(QDpDimensionSign.Number), False)
                    bTimeDateAllowed = True
                End If

                ' This is reached for every processing type, but the flag is set only in the
                ' branches above.
                If bTimeDateAllowed Then
                    aValues.Add(aCharacteristic.Values(QDpDimensionSign.Date), False)
                    aValues.Add(aCharacteristic.Values(QDpDimensionSign.Time), False)
                End If
            End If
        End If

        Return aValues
    End Function
#End Region

End Class
