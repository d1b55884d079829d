Option Strict Off

'------------------------------------------------------------------
' Class: QDpSignPresentation
'
' Base: QDpEnumeratorBase
'
'------------------------------------------------------------------
Friend Class QDpSignPresentation
    Inherits QDpEnumeratorBase

    Public Const Nil As String = "" '******* only identifier following pointer
    Public Const Pre As String = "1" '*******
    Public Const Post As String = "2" '*******
    Public Const Brackets As String = "3" '*******
    ''' <summary>
    ''' Same code as Pre, so the initial value and the mapped empty backend value agree.
    ''' </summary>
    Public Const [Default] As String = "1" '******* only used as initial value, to be consistent we use the mapped value

    Private Const cPropertyName As String = "SignPresentation"

    '------------------------------------------------------------------
    ' Sub: InitMember
    '
    ' Remarks: Only initializes the class members, but does not signal
    '          a change to the owner
    '------------------------------------------------------------------
    Protected Overrides Sub Init()
        pValuesAllowedRestricted = False
        pCharacteristic = QDmMetaBase.MetaSignPresentation
        pDisplayText = QDgGlobal.TextPool("291", "Sign presentation") ' table column heading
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

    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)
    End Sub

    '------------------------------------------------------------------
    ' Property: AbapValue
    '
    ' Remarks: Default value is Pre
    '------------------------------------------------------------------
    Public Overrides Property AbapValue() As String
        Get
            Return MyBase.Value
        End Get
        Set(ByVal iValue As String)
            ' An empty backend value becomes Pre. Any other code is stored as it is through
            ' Value, and the getter returns Value, so backend and native codes are the same.
            ' For example, "3" reads back as Brackets.
            If QDgGlobal.Normalize(iValue) = Nil Then
                ' set to default value
                MyBase.AbapValue = Pre
            Else
                MyBase.Value = iValue
            End If
        End Set
    End Property

    '------------------------------------------------------------------
    ' Function: IsCheckAllowed
    '
    ' Remarks: Only Query is checkable.
    '------------------------------------------------------------------
    Public Overrides Function IsCheckAllowed() As Boolean
        ' Checked only when the owner is a query.
        Return TypeOf pOwner Is QDbQuery
    End Function
End Class
