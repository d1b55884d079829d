Imports com.sap.ip.bi.base.framework
Imports com.sap.ip.bi.offlinecube.groupset

''' <summary>
''' Calculation direction for local aggregation.
''' </summary>
Friend Class QDmLocalAggregationAxis
    Inherits QDmMetaBase

    ''' <summary>
    ''' Feeds both the InfoObjects lookup in Create and the base constructor, so both use one name.
    ''' </summary>
    Private Const cInfoObjectName As String = "1LOCAL_AGGREGATION_AXIS"

    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property
    ''' <summary>
    ''' Protected, so code outside the class hierarchy gets instances only through Create.
    ''' </summary>
    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub
    Public Shared Function Create() As QDmLocalAggregationAxis

        ' Any object already held under the name is reused; a new one is built only when the
        ' lookup yields Nothing.
        Dim lOfflineCube As QDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lOfflineCube Is Nothing Then
            lOfflineCube = New QDmLocalAggregationAxis
        End If

        QDbInfoObject.CreateTypeCheck(lOfflineCube, GetType(QDmLocalAggregationAxis))

        ' The cast throws InvalidCastException if the object held under this name is of another
        ' type.
        Return CType(lOfflineCube, QDmLocalAggregationAxis)

    End Function

    ''' <summary>
    ''' "0" keeps the standard direction. "1" and "2" force calculation along rows or columns.
    ''' No other key is offered.
    ''' </summary>
    Public Overrides Function LoadValues() As Boolean

        ' The three keys are added only when the base LoadValues returns False; when the base
        ' returns True, its values are left as they are.
        If Not MyBase.LoadValues() Then
            CreateValue("0", QDgGlobal.TextPool("ZXQ", "Use standard direction"))
            CreateValue("1", QDgGlobal.TextPool("ZXP", "Calculate along rows"))
            CreateValue("2", QDgGlobal.TextPool("ZXO", "Calculate along columns"))

            Values.Loaded = True
        End If

        ' True after the fallback path, because Loaded is set right after the fixed keys are
        ' created; otherwise it is whatever Loaded holds after the base call.
        Return Values.Loaded
    End Function

End Class
