''' <summary>
''' Holds the level a hierarchy display expands to, with allowed values taken from the rows/columns
''' meta characteristic loaded for the owning area. When it is built with a display-as-hierarchy
''' flag, reads depend on that flag. Flag off returns empty. Flag on with no level, "00" or ""
''' stored returns "01", but only if at least one allowed value exists. Writes always store the
''' given value unchanged, and every constructor runs Init explicitly after base construction.
''' </summary>
Friend Class QDpUniversalPresentationHierarchyExpandLevel
    Inherits QDpEnumeratorBase
#Region "Member Variables"

    Public Const cNil As String = ""
    Private Const cPropertyName As String = "UniversalPresentationHierarchyExpandLevel"
    Private Const cFirstLevel As String = "01"

    ''' <summary>
    ''' Supplied only by the second constructor. While it is Nothing, pValue returns the stored
    ''' value as is.
    ''' </summary>
    Private mDisplayAsHierarchyActive As QDpBoolean

#End Region 'Member Variables

#Region "Init"

    Protected Overrides Sub Init()
        pValuesAllowedRestricted = True
        pCharacteristic = QDmMetaBase.MetaCharacteristicRowsCols

        pDisplayText = QDgGlobal.TextPool("424", "Expand to")    'Display hierarchy to level:
    End Sub

#End Region 'Init

#Region "Constructor"

    Public Sub New(ByVal iOwner As IQDNamedObject)
        MyBase.New(iOwner, cPropertyName)
        Init()
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iDisplayAsHierarchyActive As QDpBoolean)
        MyBase.New(iOwner, cPropertyName)
        mDisplayAsHierarchyActive = iDisplayAsHierarchyActive
        Init()
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)
        Init()
    End Sub

#End Region 'Constructor

#Region "Values"

    ''' <summary>
    ''' For an area owner, the area is assigned to the meta object before GetValues, so the values
    ''' match that area. For other owners, the meta object's current Values are returned without a
    ''' reload.
    ''' </summary>
    Public Overrides Function ValuesAllowed() As QDcValue
        Dim lCharacteristic As QDmCharacteristicRowsCols = QDmMetaBase.MetaCharacteristicRowsCols

        If TypeOf pOwner Is QDbAreaRowsCols Then
            lCharacteristic.AreaRowsCols = DirectCast(pOwner, QDbAreaRowsCols)
            lCharacteristic.GetValues(False)
        End If

        Return lCharacteristic.Values
    End Function

    Protected Overrides Property pValue() As Object
        Get
            If Not mDisplayAsHierarchyActive Is Nothing Then
                ' With the flag off, any stored level is hidden and reads as empty.
                If Not mDisplayAsHierarchyActive.Value Then
                    Return (cNil)
                Else
                    ' Example: flag on, stored "00", and three allowed values gives "01". Stored
                    ' "00" with no allowed values falls through and returns "00". Each such read
                    ' calls ValuesAllowed, which reloads the meta values for area owners.
                    Dim aLevel As Object = MyBase.pValue
                    'initialize with level(01), if
                    ' - no universal display hierarchy is used(no level is selected)  and
                    ' - values for expand to are available(characteristic name should be diaplayed if no hry exist)

                    If (aLevel Is Nothing OrElse aLevel.ToString() = "00" OrElse aLevel.ToString() = "") AndAlso Me.ValuesAllowed.Count > 0 Then
                        Return cFirstLevel
                    End If
                End If
            End If

            Return (MyBase.pValue)
        End Get
        Set(ByVal Value As Object)
            MyBase.pValue = Value
        End Set
    End Property

#End Region 'Values


End Class
