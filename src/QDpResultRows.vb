' Stores whether result rows appear at the Top "0" or Bottom "1". It is the row half of the same
' ABAP code that QDpResultCols splits for columns: AbapValue keeps the row part of a code from "1"
' to "4", and ToAbap merges it with a QDpResultCols value. Both classes must keep the same map, or
' a round trip through ABAP would change the code.
Option Strict Off

Friend Class QDpResultRows
    Inherits QDpEnumeratorBase

    Public Const Nil As String = ""
    Public Const Top As String = "0"
    Public Const Bottom As String = "1"

    Private Const cPropertyName As String = "ResultRows"

    '------------------------------------------------------------------
    ' Sub: InitMember
    '
    ' Remarks: Only initializes the class members, but does not signal
    '          a change to the owner
    '------------------------------------------------------------------
    Protected Overrides Sub Init()
        pValuesAllowedRestricted = False
        pCharacteristic = QDmMetaBase.MetaResultRows
        pDisplayText = QDgGlobal.TextPool("057", "Rows") ' table column heading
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
    ' Remarks: 2,4 -> top
    '          1,3 -> bottom
    '------------------------------------------------------------------
    Public Overrides Property AbapValue() As String
        Get
            ' Returns the stored native value ("0" or "1"), not an ABAP code; call ToAbap to get
            ' the code.
            Return MyBase.Value
        End Get
        Set(ByVal Value As String)
            Dim lrReturn As String

            ' Codes "2" and "4" map to Top, and "1" and "3" map to Bottom; for example, "4" stores
            ' "0". Any other input, including empty, falls back to Bottom.
            Select Case Value
                Case "2", "4"
                    lrReturn = Top
                Case "1", "3"
                    lrReturn = Bottom
                Case Else ' bottom
                    lrReturn = Bottom
            End Select
            MyBase.Value = lrReturn
        End Set
    End Property

    '------------------------------------------------------------------
    ' Function: ToAbap
    '
    ' Remarks: 
    '------------------------------------------------------------------
    Public Overridable Function ToAbap(ByVal iResultCols As QDpResultCols) As String
        Dim lResultRows As String = Value
        ' iResultCols.AbapValue returns the columns' stored Left or Right value, not a code.
        Dim lResultCols As String = iResultCols.AbapValue
        Dim lResultAbap As String = ""

        '********** confusing logic, look at it as a map and recheck when changed.
        Select Case lResultCols
            ' Left with Top gives "2" and Left with Bottom gives "3"; Right with Top gives "4" and
            ' Right with Bottom gives "1". These are the inverse of the AbapValue setters in both
            ' classes.
            Case QDpResultCols.Left
                Select Case lResultRows
                    Case Top
                        lResultAbap = "2"
                    Case Bottom
                        lResultAbap = "3"
                    Case Else
                        lResultAbap = "3"
                End Select
            Case QDpResultCols.Right
                Select Case lResultRows
                    Case Top
                        lResultAbap = "4"
                    Case Bottom
                        lResultAbap = "1"
                    Case Else
                        lResultAbap = "1"
                End Select
            ' A column side that is neither Left nor Right gives "1" whatever the rows are.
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
