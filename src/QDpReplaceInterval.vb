Option Strict Off

''' <summary>
''' Setting for which part of an interval replaces the variable: low field, high field or
''' difference. Its allowed values are not restricted by ValuesAllowed.
''' </summary>
Friend Class QDpReplaceInterval
    Inherits QDpEnumeratorBase

    Public Const Nil As String = "" '******* only identifier following pointer, allows UI value
    Public Const LowField As String = "1" '******* only identifier following pointer, allows UI value
    Public Const HighField As String = "2" '******* only identifier following pointer, allows UI value
    Public Const Difference As String = "4" '******* only identifier following pointer, allows UI value

    Private Const cPropertyName As String = "ReplaceInterval"

    '------------------------------------------------------------------
    ' Sub: InitMember
    '
    ' Remarks: Only initializes the class members, but does not signal
    '          a change to the owner
    '
    '------------------------------------------------------------------
    Protected Overrides Sub Init()
        pValuesAllowedRestricted = False
        pCharacteristic = QDmMetaBase.MetaReplaceInterval
        pDisplayText = QDgGlobal.TextPool("ZWY", "Interval usage") ' table column heading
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
        Dim lrReturn As String
        Dim lrVariable As QDbVariable = Nothing

        If TypeOf pOwner Is QDbVariable Then
            lrVariable = CType(pOwner, QDbVariable)
            If Not lrVariable Is Nothing Then
                ' Only types "4" and "3" with replacement path start at LowField. For example,
                ' type "3" with manual entry starts at Nil, as does every other type or owner.
                Select Case lrVariable.VariableType.Value
                    Case "4"
                        If lrVariable.ProcessingType.Value = QDpProcessingType.ReplacementPath Then
                            lrReturn = LowField
                        Else
                            lrReturn = Nil
                        End If
                    Case "3"
                        If lrVariable.ProcessingType.Value = QDpProcessingType.ReplacementPath Then
                            lrReturn = LowField
                        Else
                            lrReturn = Nil
                        End If
                    Case Else
                        lrReturn = Nil
                End Select
            Else
                lrReturn = Nil
            End If
        Else
            lrReturn = Nil
        End If

        Return lrReturn
    End Function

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

            ' Backend "0" means no interval usage and is stored as Nil through Value,
            ' bypassing the base conversion. Any other code goes through the base AbapValue.
            If Value = "0" Then
                MyBase.Value = Nil
            Else
                MyBase.AbapValue = Value
            End If

        End Set
    End Property

End Class
