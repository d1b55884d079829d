' Stores the side on which result columns appear, as Left "0" or Right "1". One ABAP code from "1"
' to "4" holds both sides at once: AbapValue here keeps only its column half, QDpResultRows keeps
' the row half, and ToAbap joins the two halves back into one code. For each pair of set values,
' this class and QDpResultRows give the same code from ToAbap.
Option Strict Off

Friend Class QDpResultCols
    Inherits QDpEnumeratorBase

    Public Const Nil As String = ""
    Public Const Left As String = "0"
    Public Const Right As String = "1"

    Private Const cPropertyName As String = "ResultCols"

    '------------------------------------------------------------------
    ' Sub: InitMember
    '
    ' Remarks: Only initializes the class members, but does not signal
    '          a change to the owner
    '------------------------------------------------------------------
    Protected Overrides Sub Init()
        pValuesAllowedRestricted = False
        pCharacteristic = QDmMetaBase.MetaResultCols
        pDisplayText = QDgGlobal.TextPool("056", "Columns") ' table column heading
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

    ''' <summary>
    ''' Keeps the same code mapping but stores it under a property name chosen by the caller.
    ''' </summary>
    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)
    End Sub

    '------------------------------------------------------------------
    ' Property: AbapValue
    '
    ' Remarks: 2,3 -> left 
    '          1,4 -> right
    '------------------------------------------------------------------
    Public Overrides Property AbapValue() As String
        Get
            ' Returns the stored native value ("0" or "1"), not an ABAP code; call ToAbap to get
            ' the code.
            Return MyBase.Value
        End Get
        Set(ByVal Value As String)
            Dim lrReturn As String

            ' Codes "2" and "3" map to Left, and "1" and "4" map to Right; for example, "3" stores
            ' "0". Any other input, including empty, falls back to Right, which matches the "1"
            ' that ToAbap returns by default.
            Select Case Value
                Case "2", "3"
                    lrReturn = Left
                Case "1", "4"
                    lrReturn = Right
                Case Else
                    lrReturn = Right
            End Select

            MyBase.Value = lrReturn
        End Set
    End Property

    '------------------------------------------------------------------
    ' Function: ToAbap
    '
    ' Remarks: 
    '------------------------------------------------------------------
    Public Overridable Function ToAbap(ByVal iResultRows As QDpResultRows) As String
        ' iResultRows.AbapValue returns the rows' stored Top or Bottom value, not a code, so both
        ' inputs here are native values.
        Dim lResultCols As String = Value
        Dim lResultRows As String = iResultRows.AbapValue
        Dim lResultAbap As String = ""

        '********** confusing logic, look at it as a map and recheck when changed.
        Select Case lResultRows
            ' Map: Top and Left gives "2", Top and Right gives "4", Bottom and Left gives "3",
            ' Bottom and Right gives "1". Each code that AbapValue splits comes back unchanged.
            Case QDpResultRows.Top
                Select Case lResultCols
                    Case Left
                        lResultAbap = "2"
                    Case Right
                        lResultAbap = "4"
                    Case Else
                        lResultAbap = "4"
                End Select
            Case QDpResultRows.Bottom
                Select Case lResultCols
                    Case Left
                        lResultAbap = "3"
                    Case Right
                        lResultAbap = "1"
                    Case Else
                        lResultAbap = "1"
                End Select
            ' Rows that are neither Top nor Bottom give "1" whatever the column side is.
            Case Else
                lResultAbap = "1"
        End Select

        Return lResultAbap
    End Function

    '------------------------------------------------------------------
    ' Function: IsCheckAllowed
    '
    ' Remarks: No dissallowing for on rows
    '------------------------------------------------------------------
    Public Overrides Function IsCheckAllowed() As Boolean
        ' Checking is allowed only when the owner is a QDbQuery.
        Return TypeOf pOwner Is QDbQuery
    End Function

End Class
