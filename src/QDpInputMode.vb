''' <summary>
''' Class for a single property
''' </summary>
Friend Class QDpInputMode
    Inherits QDpEnumeratorBaseNewDefault
    Implements IQDPropertyPrio

#Region "Member Variables"

    ''' <summary>
    ''' The empty string is the default code, and ValueInitial returns it.
    ''' </summary>
    Public Const [Default] As String = ""
    Public Const No As String = "N"
    Public Const PlanningFunction As String = "F"
    Public Const PlanningUser As String = "U"
    Private Const cPropertyName As String = "InputMode"

#End Region 'Member Variables

#Region "Constructor"
    Public Sub New(ByVal iOwner As IQDNamedObject)
        MyBase.New(iOwner, cPropertyName)
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)
    End Sub

#End Region 'Constructor

#Region "init"
    Protected Overrides Sub Init()
        ' The value set is not restricted.
        pValuesAllowedRestricted = False
        pCharacteristic = QDmMetaBase.MetaInputMode

        pDisplayText = QDgGlobal.TextPool("328", "Data change")
    End Sub

#End Region

#Region "Initial Values"

    Protected Overrides Function ValueInitial() As String
        Return [Default]
    End Function

#End Region 'Initial Values

#Region "Checks"

    '''<summary>QDpInputMode.IsCheckAllowed: Override to allow for do-check</summary>
    Public Overrides Function IsCheckAllowed() As Boolean
        ' Checks apply to structure members, cells, and restricted or calculated key figures.
        Return QDgGlobal.TypeChecks.IsStructureMember(pOwner) _
            OrElse QDgGlobal.TypeChecks.IsCell(pOwner) _
            OrElse QDgGlobal.TypeChecks.IsRestrictedKeyfigure(pOwner) _
            OrElse QDgGlobal.TypeChecks.IsCalculatedKeyfigure(pOwner)
    End Function
#End Region 'Checks

#Region "Values"

    ''' <summary>
    ''' Starts from the base class list and removes PlanningFunction ("F") when the owner is a
    ''' formula. Other owners keep the base list unchanged.
    ''' </summary>
    Public Overrides Function ValuesAllowed() As QDcValue
        Dim aValues As QDcValue = MyBase.ValuesAllowed()
        If TypeOf pOwner Is QDbFormula Then
            aValues.Remove(QDpInputMode.PlanningFunction)
        End If
        Return aValues
    End Function
#End Region

#Region "Property Interface Implementations"
    ''' <summary>
    ''' Fixed priority of 10 reported through IQDPropertyPrio.
    ''' </summary>
    Public ReadOnly Property PrioIndex() As Integer Implements IQDPropertyPrio.PrioIndex
        Get
            Return 10
        End Get
    End Property

    ''' <summary>
    ''' Returns the owner as a QDbElement when it is one, otherwise Nothing.
    ''' </summary>
    Public ReadOnly Property Element() As QDbElement Implements IQDPropertyPrio.Element
        Get
            Element = Nothing
            If TypeOf pOwner Is QDbElement Then
                Element = CType(pOwner, QDbElement)
            End If
        End Get
    End Property
#End Region

End Class
