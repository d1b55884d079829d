''' <summary>
''' Class for Reference Characteristic
''' </summary>
Friend Class QDpAggregationReference
    Inherits QDpEnumeratorBase

#Region "member variables"

    ''' <summary>
    ''' Shared flag, so setting it on one instance affects every instance of this class.
    ''' </summary>
    Public Shared ShowEmpty As Boolean = False
    Public Const Nil As String = ""
    Private Const cPropertyName As String = "AggregationReference"

#End Region

#Region "init"

    Protected Overrides Sub Init()
        ' Unlike the exception-aggregation property, which sets this flag False, this property
        ' marks its value set as restricted.
        pValuesAllowedRestricted = True
        pCharacteristic = QDmMetaBase.MetaCharacteristic

        pDisplayText = QDgGlobal.TextPool("408", "Reference Characteristic")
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
    ''' Builds a new list on each call from the characteristic-with-empty-value meta object.
    ''' GetValues(True) must run before ValuesNonTechnical is read so the meta values are loaded.
    ''' Only non-technical characteristics that pass the InDimensions filter are added.
    ''' </summary>
    Public Overrides Function ValuesAllowed() As QDcValue
        Dim lCharacteristic As QDmCharacteristicWithEmptyValue = QDmMetaBase.MetaCharacteristicWithEmptyValue
        Dim lValuesAllowed As New QDcValue(lCharacteristic, "QDpAggregationReference::ValuesAllowed")

        lCharacteristic.GetValues(True)
        lValuesAllowed.AddRange(lCharacteristic.ValuesNonTechnical(QDeInfoObjectFilter.InDimensions), False)

        Return lValuesAllowed
    End Function

#End Region

#Region "Checks"

    ''' <summary>
    ''' Same owner kinds as the exception-aggregation property: structure-member formulas, cell
    ''' formulas, and restricted or calculated key figures.
    ''' </summary>
    Public Overrides Function IsCheckAllowed() As Boolean
        Return TypeOf pOwner Is QDbStructureMemberFormula _
            OrElse TypeOf pOwner Is QDbCellFormula _
            OrElse QDgGlobal.TypeChecks.IsRestrictedKeyfigure(pOwner) _
            OrElse QDgGlobal.TypeChecks.IsCalculatedKeyfigure(pOwner)
    End Function

#End Region

    Public Overrides Property AbapValue As String
        Get
            Return MyBase.AbapValue
        End Get
        Set(Value As String)
            ' "0" is stored as Nil (the empty string), so setting "0" and setting "" leave the
            ' same stored value. The getter passes the base value through unchanged.
            Dim sValue As String = Value
            If (sValue = "0") Then
                sValue = Nil
            End If

            MyBase.AbapValue = sValue
        End Set
    End Property
End Class
