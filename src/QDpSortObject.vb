''' <summary>
''' Class sort object
''' </summary>
Friend Class QDpSortObject
    Inherits QDpEnumeratorBase


#Region "member variables"

    Public Const Nil As String = ""
    ''' <summary>
    ''' Sort-type and sort-direction properties linked to this one report Nil while it holds this
    ''' value or Nil.
    ''' </summary>
    Public Const AsInQuery As String = "AS_IN_QUERY"

    Private Const cPropertyName As String = "SortObject"

#End Region

#Region "init"


    Protected Overrides Sub Init()
        pValuesAllowedRestricted = True
        pCharacteristic = QDmMetaBase.MetaSortObject

        pDisplayText = QDgGlobal.TextPool("342", "Sort object")
    End Sub

#End Region

#Region "constructor"

    Public Sub New(ByVal iOwner As IQDNamedObject)
        MyBase.New(iOwner, cPropertyName)

        ' Init is called explicitly once base construction has finished.
        Init()
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)

        Init()
    End Sub

#End Region

#Region "Values"

    Public Overrides Function ValuesAllowed() As QDcValue
        Dim aSortObject As QDmSortObject = QDmMetaBase.MetaSortObject

        ' For a drilldown owner, the drilldown is assigned to the meta object before GetValues, so
        ' the loaded values belong to that drilldown.
        If TypeOf pOwner Is QDbDrilldown Then
            aSortObject.Drilldown = DirectCast(pOwner, QDbDrilldown)
            aSortObject.GetValues(False)
        End If

        ' For other owners, the meta object's Values are returned as they are, without a reload.
        Return aSortObject.Values
    End Function

#End Region

#Region "checks"

    Public Overrides Function IsCheckAllowed() As Boolean
        Return QDgGlobal.TypeChecks.IsDrilldown(pOwner)
    End Function

#End Region
End Class
