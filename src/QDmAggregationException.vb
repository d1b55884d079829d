' Supplies the aggregation-exception choices as a list of key/text values kept under the name
' "1AGGREGATION_EXCEPTION". Create returns the object already held in QDgGlobal.InfoObjects under
' that name or builds a new one. LoadValues then fills the list with a fixed set of nineteen
' codes, plus up to four more that depend on QDgCapabilities flags read while the list is built.
Imports com.sap.ip.bi.base.framework
Imports com.sap.ip.bi.offlinecube.groupset

Friend Class QDmAggregationException
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "1AGGREGATION_EXCEPTION"

    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub

    ''' <summary>
    ''' Returns the object found under cInfoObjectName in QDgGlobal.InfoObjects and constructs one
    ''' only when the lookup gives Nothing. Because the constructor is protected, code outside the
    ''' class and its derived types gets instances only through this method.
    ''' </summary>
    Public Shared Function Create() As QDmAggregationException

        Dim lOfflineCube As QDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lOfflineCube Is Nothing Then
            lOfflineCube = New QDmAggregationException
        End If

        QDbInfoObject.CreateTypeCheck(lOfflineCube, GetType(QDmAggregationException))

        ' CType throws InvalidCastException if the object stored under the name is not a
        ' QDmAggregationException.
        Return CType(lOfflineCube, QDmAggregationException)

    End Function

    Public Overrides Function LoadValues() As Boolean

        ' The list is built only when the base call returns False. A True result skips every
        ' CreateValue below and just returns Values.Loaded.
        If Not MyBase.LoadValues() Then

            ' The empty key stands for standard aggregation. Each entry pairs a short code with a
            ' text looked up in QDgGlobal.TextPool by id, with the English text passed alongside.
            CreateValue("", QDgGlobal.TextPool("399", "Use Standard Aggregation"))
            CreateValue("SUM", QDgGlobal.TextPool("373", "Summation"))
            CreateValue("MAX", QDgGlobal.TextPool("374", "Maximum"))
            CreateValue("MIN", QDgGlobal.TextPool("375", "Minimum"))
            CreateValue("NO1", QDgGlobal.TextPool("376", "Exception If More Than One Record Occurs"))
            CreateValue("NO2", QDgGlobal.TextPool("377", "Exception If More Than One Value Occurs"))
            CreateValue("NOP", QDgGlobal.TextPool("378", "Exception If More Than One Value <> 0 Occurs"))
            CreateValue("AVG", QDgGlobal.TextPool("379", "Average Of All Values"))
            CreateValue("AV0", QDgGlobal.TextPool("380", "Average Of All Values <> 0"))
            CreateValue("AV1", QDgGlobal.TextPool("381", "Average Weighted With Calendar Days"))
            CreateValue("AV2", QDgGlobal.TextPool("382", "Average Weighted With Working Days"))
            CreateValue("CNT", QDgGlobal.TextPool("383", "Counting All Values"))
            CreateValue("CN0", QDgGlobal.TextPool("384", "Counting All Values <> 0"))
            CreateValue("FIR", QDgGlobal.TextPool("385", "First Value"))
            CreateValue("LAS", QDgGlobal.TextPool("386", "Last Value"))
            CreateValue("STD", QDgGlobal.TextPool("387", "Standard Deviation"))
            CreateValue("VAR", QDgGlobal.TextPool("388", "Variance"))
            CreateValue("NHA", QDgGlobal.TextPool("520", "No aggregation along hierarchy"))
            CreateValue("NGA", QDgGlobal.TextPool("521", "No aggregation of postable nodes along hierarchy"))

            ' The four optional entries are checked independently. The list therefore holds
            ' nineteen values when no capability is available and twenty-three when all four are.
            If QDgCapabilities.IsAggrExcMedianAvailable Then
                CreateValue("MED", QDgGlobal.TextPool("624", "Median"))
            End If

            If QDgCapabilities.IsAggrExcSlopeAvailable Then
                CreateValue("SLS", QDgGlobal.TextPool("625", "Simple Linear Regression: Slope"))
            End If

            If QDgCapabilities.IsAggrExcYInterceptAvailable Then
                CreateValue("SLI", QDgGlobal.TextPool("626", "Simple Linear Regression: Y-Intercept"))
            End If

            If QDgCapabilities.IsAggrExcCorrelationCoefficientAvailable Then
                CreateValue("SLC", QDgGlobal.TextPool("627", "Simple Linear Regression: Correlation Coefficient"))
            End If

            ' Setting the flag makes this call return True.
            Values.Loaded = True
        End If


        Return Values.Loaded
    End Function


End Class
