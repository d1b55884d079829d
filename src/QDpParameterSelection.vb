Option Strict Off

''' <summary>
''' Setting for what a variable represents: single value, interval, selection option, query,
''' table or multiple single values. Which codes are offered depends on the variable type and
''' the processing type.
''' </summary>
Friend Class QDpParameterSelection
    Inherits QDpEnumeratorBase

    Public Const Nil As String = ""
    Public Const SingleValue As String = "P"
    Public Const Interval As String = "I"
    Public Const SelectOption As String = "S"
    Public Const Query As String = "Q"
    Public Const Table As String = "T"
    Public Const MultipleSingle As String = "M"

    Private Const cPropertyName As String = "ParameterSelection"

    ''' <summary>
    ''' Set only by the third constructor. With the other constructors it stays Nothing, so
    ''' ValueInitial returns Nil and ValuesAllowed offers nothing for variable type "1".
    ''' </summary>
    Private mProcessingType As QDpProcessingType = Nothing

    '------------------------------------------------------------------
    ' Sub: InitMember
    '
    ' Remarks: Only initializes the class members, but does not signal
    '          a change to the owner
    '
    '------------------------------------------------------------------
    Protected Overrides Sub Init()
        pValuesAllowedRestricted = True
        pCharacteristic = QDmMetaBase.MetaParameterSelection
        pDisplayText = QDgGlobal.TextPool("ZXI", "Variable Represents") ' table column heading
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
    ' Sub: Constructor
    '
    ' Remarks: Only calls the constructor of the base class
    '
    '------------------------------------------------------------------
    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)
    End Sub

    '------------------------------------------------------------------
    ' Sub: Constructor
    '
    ' Remarks: Only calls the constructor of the base class
    '
    '------------------------------------------------------------------
    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iProcessingType As QDpProcessingType)
        MyBase.New(iOwner, cPropertyName)
        mProcessingType = iProcessingType
        Init()
    End Sub

    '------------------------------------------------------------------
    ' Property: pValue
    '
    '
    ' Remarks: As long as the VarInput is supported by the use of single
    '           values, the value '' is transient it will never be saved
    '           As soon as the option is possible, the us er can set it
    '           and then it will be saved
    '------------------------------------------------------------------
    Protected Overrides Property pValue() As Object
        Get
            Return MyBase.pValue
        End Get
        Set(ByVal Value As Object)

            ' Both values are compared as text, so Value must not be Nothing.
            If MyBase.pValue.ToString <> Value.ToString Then
                '**** Something has changed
                If TypeOf pOwner Is QDbVariable Then
                    With CType(pOwner, QDbVariable)
                        ' A changed selection kind drops the ranges of the first selection
                        ' line, so ranges entered for the old kind are not kept. While the
                        ' variable is initializing, loaded ranges are left as they are.
                        If .SelectionLinesSpace.Count > 0 Then
                            If Not .Initializing Then
                                '******** clear step
                                .SelectionLinesSpace.Item(0).Ranges.Clear()
                            End If
                        End If
                    End With
                End If
            End If
            ' Stored on every call, even when the value is unchanged, and only after the
            ' ranges were cleared.
            MyBase.pValue = Value
        End Set
    End Property


    '------------------------------------------------------------------
    ' Function: ValueInitial
    '
    ' Remarks: depends of the process type
    '------------------------------------------------------------------
    Protected Overrides Function ValueInitial() As String
        Dim lrVariable As QDbVariable = Nothing
        Dim lrReturn As String = Nil

        If TypeOf pOwner Is QDbVariable Then
            lrVariable = CType(pOwner, QDbVariable)
            ' Only type "1" with replacement path gets a non-Nil default: ReplaceObject "Q"
            ' gives Query, "V" gives SingleValue. Everything else starts as Nil.
            If lrVariable.VariableType.Value = "1" Then
                ' Default value for user-processing is single values
                If Not mProcessingType Is Nothing Then
                    If mProcessingType.Value = QDpProcessingType.ReplacementPath Then
                        If lrVariable.ReplaceObject.Value = "Q" Then
                            lrReturn = Query
                        ElseIf lrVariable.ReplaceObject.Value = "V" Then
                            lrReturn = SingleValue
                        End If
                    End If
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
        Dim lrMeta As QDmParameterSelection = QDmMetaBase.MetaParameterSelection
        Dim lrReturn As New QDcValue(lrMeta, QDgGlobal.DisplayClassAndMethod())
        Dim lrVariable As QDbVariable = Nothing

        ' An owner that is not a variable gets an empty list.
        If TypeOf pOwner Is QDbVariable Then
            lrVariable = CType(pOwner, QDbVariable)
            lrMeta.GetValues(False)
            With lrVariable
                Select Case .VariableType.Value
                    Case "1"
                        If Not mProcessingType Is Nothing Then
                            Select Case mProcessingType.Value
                                ' A processing type of Nil offers no value at all.
                                Case Nil
                                    ' is set when UV is being created
                                Case QDpProcessingType.ReplacementPath
                                    ' default for new variables
                                    lrReturn.Add(lrMeta.Values.Item(Query), False)
                                    lrReturn.Add(lrMeta.Values.Item(SingleValue), False)
                                Case QDpProcessingType.Authority
                                    ' no selection object is created
                                    lrReturn.Add(lrMeta.Values.Item(SingleValue), False)
                                    ' The literals "M", "I" and "S" are the codes of
                                    ' MultipleSingle, Interval and SelectOption.
                                    lrReturn.Add(lrMeta.Values.Item("M"), False)
                                    lrReturn.Add(lrMeta.Values.Item("I"), False)
                                    lrReturn.Add(lrMeta.Values.Item("S"), False)
                                Case Else
                                    lrReturn.Add(lrMeta.Values.Item(SingleValue), False)
                                    lrReturn.Add(lrMeta.Values.Item("M"), False)
                                    lrReturn.Add(lrMeta.Values.Item("I"), False)
                                    lrReturn.Add(lrMeta.Values.Item("S"), False)
                                    ' Table is offered only for processing types other than
                                    ' Nil, replacement path and authority.
                                    lrReturn.Add(lrMeta.Values.Item(Table), False)
                            End Select
                        End If
                    Case "4"
                        lrReturn.Add(lrMeta.Values.Item(SingleValue), False)
                    Case "3"
                        lrReturn.Add(lrMeta.Values.Item(SingleValue), False)
                    Case "5"
                        lrReturn.Add(lrMeta.Values.Item(SingleValue), False)
                    ' For example, type "2" offers P and M, while types "3", "4" and "5" offer
                    ' only P.
                    Case "2"
                        lrReturn.Add(lrMeta.Values.Item(SingleValue), False)
                        lrReturn.Add(lrMeta.Values.Item(MultipleSingle), False)
                End Select
            End With
        End If
        Return lrReturn
    End Function

End Class
