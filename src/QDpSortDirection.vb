''' <summary>
''' Class sort direction 
''' </summary>
Friend Class QDpSortDirection
    Inherits QDpEnumeratorBase


#Region "member variables"

    Public Const Nil As String = ""
    Public Const Ascending As String = "A"
    Public Const Descending As String = "D"
    Private Const cPropertyName As String = "SortDirection"

    ''' <summary>
    ''' Only the second constructor sets this link. Without it, the stored direction is always
    ''' returned as is.
    ''' </summary>
    Private mSortObject As QDpSortObject = Nothing

#End Region

#Region "init"

    Protected Overrides Sub Init()
        pValuesAllowedRestricted = False
        pCharacteristic = QDmMetaBase.MetaSortDirection

        pDisplayText = QDgGlobal.TextPool("344", "Sort direction")

    End Sub

#End Region

#Region "constructor"

    Public Sub New(ByVal iOwner As IQDNamedObject)
        MyBase.New(iOwner, cPropertyName)
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iSortObject As QDpSortObject)
        MyBase.New(iOwner, cPropertyName)

        mSortObject = iSortObject
    End Sub


    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)
    End Sub
#End Region

#Region "values"

    ''' <summary>
    ''' While the linked sort object is Nil or AS_IN_QUERY, reads return Nil whatever is stored. The
    ''' setter still stores the value, so it reappears once the sort object changes. Example: stored
    ''' "D" with sort object "AS_IN_QUERY" reads as "".
    ''' </summary>
    Protected Overrides Property pValue() As Object
        Get
            If Not mSortObject Is Nothing AndAlso _
                (mSortObject.Value = QDpSortObject.Nil OrElse _
                 mSortObject.Value = QDpSortObject.AsInQuery) Then

                Return (QDpSortDirection.Nil)
            Else
                Return MyBase.pValue
            End If
        End Get
        Set(ByVal Value As Object)
            MyBase.pValue = Value
        End Set
    End Property
#End Region

#Region "checks"

    Public Overrides Function IsCheckAllowed() As Boolean
        ' Checks run only for drilldown owners.
        Return QDgGlobal.TypeChecks.IsDrilldown(pOwner)
    End Function

#End Region

End Class
