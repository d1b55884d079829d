''' --------------------------------------------------------------------------------------
''' <summary>
''' Scaling factor of a structure elements of type key figure and cells
''' </summary>
Friend Class QDpScalingFactor
    Inherits QDpEnumeratorBase
    Implements IQDPropertyPrio

#Region " Constants "
    '--------------------------------------------------------------------------------------
    Private Const cPropertyName As String = "ScalingFactor"
    '
    Public Const Ones As String = "0"
    ''' <summary>
    ''' Each code is a digit string that goes up by one per step of the unit its name gives, from
    ''' Ones at "0" to Billions at "9", so Thousands is "3"; other code stores and compares these
    ''' strings, not numbers.
    ''' </summary>
    Public Const Tens As String = "1"
    Public Const Hundreds As String = "2"
    Public Const Thousands As String = "3"
    Public Const TenThousands As String = "4"
    Public Const HundredThousands As String = "5"
    Public Const Millions As String = "6"
    Public Const TenMillions As String = "7"
    Public Const HundredMillions As String = "8"
    Public Const Billions As String = "9"
#End Region

#Region " Methods "
    '--------------------------------------------------------------------------------------
    Protected Overrides Sub Init()
        ' Initialises the meta-information of this property
        pValuesAllowedRestricted = False
        ' Restriction is off, so a value outside the characteristic's value list is still
        ' accepted; the characteristic only supplies the list to choose from.
        pCharacteristic = QDmMetaBase.MetaScalingFactor
        ' The label comes from the text pool under key "308", with "Scale" given as the second
        ' argument.
        pDisplayText = QDgGlobal.TextPool("308", "Scale")
    End Sub

    '--------------------------------------------------------------------------------------
    Public Sub New(ByVal iOwner As IQDNamedObject)
        ' Default-Constructor
        MyBase.New(iOwner, cPropertyName)
    End Sub

    '--------------------------------------------------------------------------------------
    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
        ' This overload lets the caller choose the property name, while the single-argument
        ' constructor always uses "ScalingFactor".
        MyBase.New(iOwner, iPropertyName)
    End Sub

    '--------------------------------------------------------------------------------------
    Public Overrides Function IsCheckAllowed() As Boolean
        ' Visibility-Check for this property
        Return (QDgGlobal.TypeChecks.IsStructureMember(pOwner) OrElse _
        QDgGlobal.TypeChecks.IsCell(pOwner) OrElse _
        QDgGlobal.TypeChecks.IsRestrictedKeyfigure(pOwner) OrElse _
        QDgGlobal.TypeChecks.IsCalculatedKeyfigure(pOwner))
    End Function

    '------------------------------------------------------------------------------------------
    Protected Overrides Property pValue() As Object
        Get
            ' The getter and setter only pass through to the base, so storage and any base-side
            ' checks stay unchanged.
            Return MyBase.pValue
        End Get
        Set(ByVal Value As Object)
            MyBase.pValue = Value
        End Set
    End Property

    '------------------------------------------------------------------------------------------
    ''' <summary>Gets the prio index</summary>
    Public ReadOnly Property PrioIndex() As Integer Implements IQDPropertyPrio.PrioIndex
        Get
            ' Every scaling-factor property reports the same priority index of 0, whatever its
            ' owner.
            Return (0)
        End Get
    End Property

    ''' <summary>
    ''' Retrieves the selection element where this property belongs to.
    ''' Might return nothing if the property does not belong to an element 
    ''' </summary>
    Public ReadOnly Property Element() As QDbElement Implements IQDPropertyPrio.Element
        Get
            ' This stays Nothing for any owner that is not a QDbElement, and that includes a
            ' Nothing owner.
            Dim lElement As QDbElement = Nothing
            If TypeOf (pOwner) Is QDbElement Then
                ' The owner is returned as it is, so callers get the same element object that owns
                ' the property.
                lElement = CType(pOwner, QDbElement)
            End If
            Return lElement
        End Get
    End Property
#End Region

End Class
