''' <summary>
''' Class for exception aggregation
''' </summary>
Friend Class QDpAggregationException
    Inherits QDpEnumeratorBase


#Region "member variables"

    Public Const Nil As String = ""

    Public Const Summation As String = "SUM"
    Public Const Maximum As String = "MAX"
    Public Const Minimum As String = "MIN"
    Public Const ExceptionMoreRecords As String = "NO1" ' Exception aggregation if more records
    Public Const ExceptionMoreValues As String = "NO2" ' Exception aggregation if more values
    Public Const ExceptionMoreNonZeros As String = "NOP" ' Exception aggregation if more nonzero values
    Public Const Average As String = "AVG" ' Exception aggregation as average
    Public Const AverageAllNonZeros As String = "AV0" ' Exception aggregation as average over all nonzero values
    Public Const AverageWeightedCalendarDays As String = "AV1" ' Exception aggregation weighted by calendarday
    Public Const AverageWeightedWorkingDays As String = "AV2" ' Exception aggregation weighted by workingday
    Public Const Count As String = "CNT"
    Public Const CountNonZeros As String = "CN0" ' Exception aggregation counts all nonzero values
    Public Const FirstValue As String = "FIR" ' Exception aggregation takes first value
    Public Const LastValue As String = "LAS" ' Exception aggregation takes last value
    Public Const StandardDeviation As String = "STD" ' Exception aggregation calculates standard deviation
    Public Const Variance As String = "VAR" ' Exception aggregation calculates variance
    Public Const NoAggrHier As String = "NHA" ' Exception aggregation no aggregation on hierarchy nodes
    Public Const NoAggrNodesHier As String = "NGA" ' aggregation of hierarchy nodes is not allowed
    Public Const Median As String = "MED" ' Exception aggregation calculates median
    Public Const Slope As String = "SLS" ' slope of the regression line
    Public Const YIntercept As String = "SLI" ' vertical intercept of the regression line
    Public Const CorrelationCoefficient As String = "SLC" ' correlation Coefficient

    Private Const cPropertyName As String = "AggregationException"


#Region "Private variables"

    ''' <summary>
    ''' Set only by the constructor that takes a reference; with the other constructors it stays
    ''' Nothing.
    ''' </summary>
    Public mAggregationReference As QDpAggregationReference

#End Region

#End Region

#Region "init"

    Protected Overrides Sub Init()
        pValuesAllowedRestricted = False
        pCharacteristic = QDmMetaBase.MetaAggregationException

        pDisplayText = QDgGlobal.TextPool("407", "Exception Aggregation")
    End Sub

#End Region

#Region "constructor"
    Public Sub New(ByVal iOwner As IQDNamedObject)
        MyBase.New(iOwner, cPropertyName)
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iAggregationReference As QDpAggregationReference)
        MyBase.New(iOwner, cPropertyName)

        mAggregationReference = iAggregationReference
    End Sub

    Public Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)
    End Sub

#End Region

#Region " Values "

    ''' <summary>
    ''' Shadows the base Value with a String type. Serialization visibility is Hidden, so
    ''' designer-generated code never writes it.
    ''' </summary>
    <System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> _
    <System.ComponentModel.Description("Sets or gets the value of the control")> _
    Public Shadows Property Value() As String
        Get
            Return CStr(pValue)
        End Get
        Set(ByVal Value As String)
            pValue = Value
        End Set
    End Property

    ''' <summary>
    ''' Pass-through override; all reads and writes go to the base storage.
    ''' </summary>
    Protected Overrides Property pValue() As Object
        Get
            Return MyBase.pValue
        End Get
        Set(ByVal Value As Object)
            MyBase.pValue = Value
        End Set
    End Property
#End Region

#Region "checks"

    ''' <summary>
    ''' Formula owners are matched by exact type here, not by IsStructureMember/IsCell, so
    ''' non-formula structure members and cells are not checked.
    ''' </summary>
    Public Overrides Function IsCheckAllowed() As Boolean
        Return TypeOf pOwner Is QDbStructureMemberFormula _
               OrElse TypeOf pOwner Is QDbCellFormula _
               OrElse QDgGlobal.TypeChecks.IsRestrictedKeyfigure(pOwner) _
               OrElse QDgGlobal.TypeChecks.IsCalculatedKeyfigure(pOwner)
    End Function

#End Region

    ''' <summary>
    ''' This section handles the multi first/last values
    ''' </summary>
    Public Shared Function IsMultiFAGGRAllow(ByVal iAggregationException As String) As Boolean
        ' Returns False for first/last value, both hierarchy-node modes, the three regression
        ' values (slope, intercept, correlation) and Nil. Any other string returns True,
        ' including unknown codes. A Nothing argument equals "" in VB string comparison, so it
        ' counts as Nil and gives False.
        Dim aValue As String = iAggregationException
        IsMultiFAGGRAllow = Not (aValue = QDpAggregationException.LastValue OrElse _
            aValue = QDpAggregationException.FirstValue OrElse _
            aValue = QDpAggregationException.NoAggrHier OrElse _
            aValue = QDpAggregationException.NoAggrNodesHier OrElse _
            aValue = QDpAggregationException.Slope OrElse _
            aValue = QDpAggregationException.YIntercept OrElse _
            aValue = QDpAggregationException.CorrelationCoefficient OrElse _
             aValue = QDpAggregationException.Nil)
    End Function

End Class
