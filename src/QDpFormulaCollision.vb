''' <summary>
''' Formula-collision choice for structure members. A new property starts as "3" (use the OLAP
''' default), with "1" and "2" meaning own or concurrent formula. IsDefault is also true when the
''' stored value is the empty Nil string, not only when it is Nothing. Because CStr(Nothing) gives
''' "", both cases count as default. IsCheckAllowed permits checks only when the owner is an
''' IQDStructureMember. PrioIndex and Element expose the property to priority handling, and Element
''' is Nothing unless the owner is a QDbElement.
''' </summary>
Friend Class QDpFormulaCollision
    Inherits QDpEnumeratorBase
    Implements IQDPropertyPrio

    Private Const cPropertyName As String = "FormulaCollision"

    Public Const Nil As String = ""
    Public Const UseOlapDefault As String = "3"
    Public Const UseOwnFormula As String = "1"
    Public Const UseConcurrentFomula As String = "2"

    Protected Overrides Sub Init()
        pValuesAllowedRestricted = False
        pCharacteristic = QDmMetaBase.MetaFormulaCollision
        pDisplayText = QDgGlobal.TextPool("334", "Solve formula collision")
    End Sub

    Sub New(ByVal iOwner As IQDCollectionEntry)
        MyBase.New(iOwner, cPropertyName)
    End Sub

    Sub New(ByVal iOwner As IQDCollectionEntry, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)
    End Sub

    Public Overrides Function IsCheckAllowed() As Boolean
        Return TypeOf pOwner Is IQDStructureMember
    End Function

    Protected Overrides Function ValueInitial() As String
        Return UseOlapDefault
    End Function

    Public Overrides Property IsDefault() As Boolean
        Get
            Return MyBase.IsDefault OrElse CStr(pValue) = Nil
        End Get
        Set(ByVal Value As Boolean)
            MyBase.IsDefault = Value
        End Set
    End Property

    Public ReadOnly Property PrioIndex() As Integer Implements IQDPropertyPrio.PrioIndex
        Get
            Return QDePrioProperties.FmlCollsn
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
