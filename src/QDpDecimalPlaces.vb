''' <summary>
''' Decimal-places enumerator whose named values run from "0" to "9". Because
''' pValuesAllowedRestricted is False, it also accepts values outside that list. Setting AbapValue
''' to text that normalizes to empty stores the text unchanged as Value and skips the base AbapValue
''' setter. Any other text is read by Val and converted by CInt before going to the base as a
''' string: "2abc" becomes "2", "abc" becomes "0" and "3.6" becomes "4". Checks apply only to
''' structure members, cells, and restricted or calculated key figures. For IQDPropertyPrio, Element
''' returns the owner when it is a QDbElement and Nothing otherwise.
''' </summary>
Friend Class QDpDecimalPlaces
    Inherits QDpEnumeratorBase
    Implements IQDPropertyPrio

    Private Const cPropertyName As String = "DecimalPlaces"

    Public Const No As String = "0"
    Public Const One As String = "1"
    Public Const Two As String = "2"
    Public Const Three As String = "3"
    Public Const Four As String = "4"
    Public Const Five As String = "5"
    Public Const Six As String = "6"
    Public Const Seven As String = "7"
    Public Const Eight As String = "8"
    Public Const Nine As String = "9"

    Protected Overrides Sub Init()
        pValuesAllowedRestricted = False
        pCharacteristic = QDmMetaBase.MetaDecimalPlaces
        pDisplayText = QDgGlobal.TextPool("307", "Precision")
    End Sub

    Sub New(ByVal iOwner As IQDNamedObject)
        MyBase.New(iOwner, cPropertyName)
    End Sub

    Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)
    End Sub

    Overrides Property AbapValue() As String
        Get
            Return MyBase.AbapValue
        End Get
        Set(ByVal Value As String)
            Dim lValue As Integer = -1
            If QDgGlobal.Normalize(Value) = "" Then

                MyBase.Value = Value
                Exit Property

            Else
                lValue = CInt(Val(Value))
            End If

            MyBase.AbapValue = lValue.ToString()
        End Set
    End Property

    Public Overrides Function IsCheckAllowed() As Boolean
        Return QDgGlobal.TypeChecks.IsStructureMember(pOwner) OrElse _
               QDgGlobal.TypeChecks.IsCell(pOwner) OrElse _
               QDgGlobal.TypeChecks.IsRestrictedKeyfigure(pOwner) OrElse _
               QDgGlobal.TypeChecks.IsCalculatedKeyfigure(pOwner)
    End Function

    Public ReadOnly Property PrioIndex() As Integer Implements IQDPropertyPrio.PrioIndex
        Get
            Return QDePrioProperties.DecimalPlaces
        End Get
    End Property

    Public ReadOnly Property Element() As QDbElement Implements IQDPropertyPrio.Element
        Get
            Dim lElement As QDbElement = Nothing
            If TypeOf pOwner Is QDbElement Then
                lElement = CType(pOwner, QDbElement)
            End If
            Return lElement
        End Get
    End Property

End Class
