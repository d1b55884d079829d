' Lists the local calculation options for results under "1LOCAL_AGGREGATION_ON_RESULT", keyed by
' two-digit codes "00" to "13" with TextPool texts. Create reuses or constructs the instance, and
' LoadValues builds fourteen values when the base call returns False.
Imports com.sap.ip.bi.base.framework
Imports com.sap.ip.bi.offlinecube.groupset

Friend Class QDmLocalAggregationOnResult
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "1LOCAL_AGGREGATION_ON_RESULT"

    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub

    Public Shared Function Create() As QDmLocalAggregationOnResult

        Dim lOfflineCube As QDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lOfflineCube Is Nothing Then
            lOfflineCube = New QDmLocalAggregationOnResult
        End If

        QDbInfoObject.CreateTypeCheck(lOfflineCube, GetType(QDmLocalAggregationOnResult))

        Return CType(lOfflineCube, QDmLocalAggregationOnResult)

    End Function

    Public Overrides Function LoadValues() As Boolean
        If Not MyBase.LoadValues() Then

            ' "00" means nothing defined. These codes are two-digit strings, unlike the
            ' one-character keys of QDmLocalAggregationOnItems even where the texts match: minimum
            ' is "03" here and "3" there.
            CreateValue("00", QDgGlobal.TextPool("591", "(Nothing Defined)"))
            CreateValue("03", QDgGlobal.TextPool("375", "Minimum"))
            CreateValue("02", QDgGlobal.TextPool("374", "Maximum"))
            CreateValue("01", QDgGlobal.TextPool("373", "Summation"))

            ' "13" is created straight after "01", so the values are created in this order and not
            ' sorted by key.
            CreateValue("13", QDgGlobal.TextPool("404", "Summation of Rounded Values"))

            CreateValue("04", QDgGlobal.TextPool("402", "Counting all Values"))
            CreateValue("05", QDgGlobal.TextPool("403", "Count all Values <> 0"))
            CreateValue("11", QDgGlobal.TextPool("385", "First Value"))
            CreateValue("12", QDgGlobal.TextPool("386", "Last Value"))
            CreateValue("06", QDgGlobal.TextPool("379", "Average Of All Values"))
            CreateValue("07", QDgGlobal.TextPool("380", "Average of all Values <> 0"))
            CreateValue("08", QDgGlobal.TextPool("387", "Standard Deviation"))
            CreateValue("09", QDgGlobal.TextPool("388", "Variance"))
            ' "10" suppresses the result.
            CreateValue("10", QDgGlobal.TextPool("398", "Suppress Result"))

            Values.Loaded = True

        End If

        Return Values.Loaded
    End Function

End Class
