''' <summary>
''' Base class for Exception Aggregation and Calculation direction
''' </summary>
Friend Class QDpLocalAggregationAxis
    Inherits QDpEnumeratorBase

#Region "member variables"

    ''' <summary>
    ''' Nil and Default are different strings here, but the AbapValue setter folds Default into Nil.
    ''' </summary>
    Public Const Nil As String = ""
    Public Const [Default] As String = "0"
    Public Const Rows As String = "1"
    Public Const Cols As String = "2"

    Private Const cPropertyName As String = "LocalAggregationAxis"

#End Region

#Region "init"

    Protected Overrides Sub Init()
        ' The value set is not restricted.
        pValuesAllowedRestricted = False
        pCharacteristic = QDmMetaBase.MetaLocalAggregationAxis
        pDisplayText = QDgGlobal.TextPool("315", "Calculation direction")
    End Sub

#End Region

#Region "constructor"

    Public Sub New(ByVal iOwner As IQDNamedObject)
        MyBase.New(iOwner, cPropertyName)
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)
    End Sub

#End Region

#Region " Values "

    ''' <summary>
    ''' The setter rewrites "0" (Default) to Nil before storing, so "0" and "" end up identical in
    ''' the base. The getter returns the base value unchanged, so setting "0" does not read back as
    ''' "0" from this layer.
    ''' </summary>
    Public Overrides Property AbapValue() As String
        Get
            Return MyBase.AbapValue
        End Get
        Set(ByVal Value As String)
            If (Value = [Default]) Then
                Value = Nil
            End If

            MyBase.AbapValue = Value
        End Set
    End Property

#End Region

#Region "Checks"

    Public Overrides Function IsCheckAllowed() As Boolean
        ' Checks apply to structure members, cells, and restricted or calculated key figures.
        Return QDgGlobal.TypeChecks.IsStructureMember(pOwner) _
            OrElse QDgGlobal.TypeChecks.IsCell(pOwner) _
            OrElse QDgGlobal.TypeChecks.IsRestrictedKeyfigure(pOwner) _
            OrElse QDgGlobal.TypeChecks.IsCalculatedKeyfigure(pOwner)
    End Function

#End Region
End Class
