Option Strict Off

''' <summary>
''' Setting for which text kind a characteristic or attribute shows: standard, short, medium or
''' long. It can be tied to a value presentation that hides it.
''' </summary>
Friend Class QDpValuePresentationText
    Inherits QDpEnumeratorBase

    ''' <summary>
    ''' Standard is a word, while the text kinds are digit codes, so the two never collide.
    ''' </summary>
    Public Const Standard As String = "STANDARD" '******* only identifier in property value
    Public Const ShortText As String = "0" '******* only identifier following pointer
    Public Const MediumText As String = "1" '******* only identifier following pointer
    Public Const LongText As String = "2" '******* only identifier following pointer
    Public Const Nil As String = "" '******* only identifier following pointer

    Private Const cPropertyName As String = "ValuePresentationText"

    ''' <summary>
    ''' Set only by the second constructor. Otherwise DetermineValue passes every value through.
    ''' </summary>
    Private mValuePresentation As QDpValuePresentation = Nothing

    '------------------------------------------------------------------
    ' Sub: InitMember
    '
    ' Remarks: Only initializes the class members, but does not signal
    '          a change to the owner
    '
    ' Does not access the internal DOM, so that it may be called
    ' from constructor and within Initialize
    '------------------------------------------------------------------
    Protected Overrides Sub Init()
        pValuesAllowedRestricted = True
        pCharacteristic = QDmMetaBase.MetaValuePresentationText
        pDisplayText = QDgGlobal.TextPool("340", "Text kind") ' table column heading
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
    ' used in qdbdrilldown
    '------------------------------------------------------------------
    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iValuePresentation As QDpValuePresentation)
        MyBase.New(iOwner, cPropertyName)
        mValuePresentation = iValuePresentation
        Init()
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
    ' Property: AbapValue
    '
    ' Remarks: 7,B,E -> short text, 5,C,F -> medium text,
    '          4,D,G -> long text,  0,1,3 -> standard
    '------------------------------------------------------------------
    Public Overrides Property AbapValue() As String
        Get
            ' Returns the native code. There is no mapping back to the backend codes here.
            Return MyBase.Value

        End Get

        '********* from ABAP to Native

        Set(ByVal Value As String)
            Dim lrValue As String

            ' For example, "C" becomes MediumText "1" and "3" becomes Standard. Codes not
            ' listed, such as "2" or "A", become Nil.
            Select Case Value
                Case "7", "B", "E"
                    lrValue = ShortText
                Case "5", "C", "F"
                    lrValue = MediumText
                Case "4", "D", "G"
                    lrValue = LongText
                Case "0", "1", "3"
                    lrValue = Standard
                Case Else
                    lrValue = Nil
            End Select

            MyBase.Value = lrValue

        End Set

    End Property

    '------------------------------------------------------------------
    ' Function: ValuesAllowed
    '
    ' Remarks: Short, medium, long text depending on core data
    '------------------------------------------------------------------
    Public Overrides Function ValuesAllowed() As QDcValue
        Dim lrMeta As QDmValuePresentationText = QDmMetaBase.MetaValuePresentationText
        Dim lrReturn As New QDcValue(lrMeta, "QDpValuePresentationText::ValuesAllowed")

        lrMeta.GetValues(False)

        ' Standard is always offered. Other text kinds only when the characteristic or
        ' attribute has them. Any other owner gets only Standard.
        lrReturn.Add(lrMeta.Values.Item(Standard), False)


        If TypeOf pOwner Is QDbDrilldown Then
            With CType(pOwner, QDbDrilldown)
                If Not .Characteristic Is Nothing Then
                    With .Characteristic
                        If .ShortTextExist Then
                            lrReturn.Add(lrMeta.Values.Item(ShortText), False)
                        End If
                        If .MediumTextExist Then
                            lrReturn.Add(lrMeta.Values.Item(MediumText), False)
                        End If
                        If .LongTextExist Then
                            lrReturn.Add(lrMeta.Values.Item(LongText), False)
                        End If
                    End With
                End If
            End With
        End If
        If TypeOf pOwner Is QDbAttribute Then
            With CType(pOwner, QDbAttribute)
                ' AttributeMeta must be set for the lines below. The break only stops an
                ' attached debugger first.
                If .AttributeMeta Is Nothing AndAlso System.Diagnostics.Debugger.IsAttached Then
                    System.Diagnostics.Debugger.Break()
                End If
                If .AttributeMeta.ShortTextExist Then
                    lrReturn.Add(lrMeta.Values.Item(ShortText), False)
                End If
                If .AttributeMeta.MediumTextExist Then
                    lrReturn.Add(lrMeta.Values.Item(MediumText), False)
                End If
                If .AttributeMeta.LongTextExist Then
                    lrReturn.Add(lrMeta.Values.Item(LongText), False)
                End If
            End With
        End If

        Return lrReturn
    End Function

    '------------------------------------------------------------------
    ' Function: DetermineValue
    '
    ' Remarks: All the (non-initial) setters and getters are delegated
    '          to this function
    '------------------------------------------------------------------
    Private Function DetermineValue(ByVal iValue As Object) As Object
        If Not mValuePresentation Is Nothing Then
            ' With value presentation "1" or "4" the text kind reads as Nil, whatever is
            ' stored. This holds for the value, the default and the initial value.
            Select Case mValuePresentation.Value
                Case "1", "4"
                    Return Nil
            End Select
        End If

        Return iValue
    End Function

    '------------------------------------------------------------------
    ' Property: pValueDefault
    '
    ' Remarks:
    '------------------------------------------------------------------
    Protected Overrides Function pValueDefault() As Object
        Return DetermineValue(MyBase.pValueDefault)
    End Function

    '------------------------------------------------------------------
    ' Function: ValueInitial
    '
    ' Remarks: Is not called for 0OPERATOR
    '------------------------------------------------------------------
    Protected Overrides Function ValueInitial() As String
        ' DetermineValue returns either Nil or the base initial value, both text.
        Return DetermineValue(MyBase.ValueInitial).ToString
    End Function

    '------------------------------------------------------------------
    ' Property: pValue
    '
    ' Remarks:
    '------------------------------------------------------------------
    Protected Overrides Property pValue() As Object
        Get
            Return DetermineValue(MyBase.pValue)

        End Get
        Set(ByVal Value As Object)
            ' Stored unfiltered, so the stored kind reappears once the value presentation
            ' changes away from "1" or "4".
            MyBase.pValue = Value
        End Set
    End Property

    '------------------------------------------------------------------
    ' Function: IsCheckAllowed
    '
    ' Remarks: Only drilldowns and attributes are checkable
    '------------------------------------------------------------------
    Public Overrides Function IsCheckAllowed() As Boolean
        ' Checked only when the owner is a drilldown or an attribute.
        Return QDgGlobal.TypeChecks.IsDrilldown(pOwner) OrElse _
            QDgGlobal.TypeChecks.IsAttribute(pOwner)
    End Function

End Class
