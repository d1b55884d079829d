' Lists the local calculation options for single items under "1LOCAL_AGGREGATION_ON_ITEMS", each a
' one-character key with a TextPool text. Create reuses or constructs the instance. LoadValues
' builds thirteen values when the base call returns False, starting with an empty key for nothing
' defined.
Imports com.sap.ip.bi.base.framework
Imports com.sap.ip.bi.offlinecube.groupset

Friend Class QDmLocalAggregationOnItems
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "1LOCAL_AGGREGATION_ON_ITEMS"

    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub

    Public Shared Function Create() As QDmLocalAggregationOnItems

        ' This lookup goes through the collection's default member rather than Item. A found
        ' object is reused, and Nothing leads to a new instance.
        Dim lOfflineCube As QDbInfoObject = QDgGlobal.InfoObjects(cInfoObjectName)
        If lOfflineCube Is Nothing Then
            lOfflineCube = New QDmLocalAggregationOnItems
        End If

        QDbInfoObject.CreateTypeCheck(lOfflineCube, GetType(QDmLocalAggregationOnItems))

        Return CType(lOfflineCube, QDmLocalAggregationOnItems)

    End Function

    Public Overrides Function LoadValues() As Boolean
        If Not MyBase.LoadValues() Then

            ' The empty key means nothing is defined. The other keys are not created in key order,
            ' for example "3" (minimum) comes before "2" (maximum), and the letters mark the
            ' normalization and ranked-list options.
            CreateValue("", QDgGlobal.TextPool("591", "(Nothing Defined)"))
            CreateValue("3", QDgGlobal.TextPool("375", "Minimum"))
            CreateValue("2", QDgGlobal.TextPool("374", "Maximum"))
            CreateValue("4", QDgGlobal.TextPool("383", "Counting All Values"))
            CreateValue("5", QDgGlobal.TextPool("384", "Counting All Values <> 0"))
            CreateValue("6", QDgGlobal.TextPool("396", "Average of all Values"))
            CreateValue("7", QDgGlobal.TextPool("397", "Average of all Values <> 0"))
            CreateValue("C", QDgGlobal.TextPool("391", "Normalize Sub-Totals"))
            CreateValue("G", QDgGlobal.TextPool("392", "Normalize Result (Incl. Filter)"))
            CreateValue("R", QDgGlobal.TextPool("393", "Normalize Overall Result (Excl. Filter)"))
            CreateValue("S", QDgGlobal.TextPool("394", "Ranked List"))
            CreateValue("O", QDgGlobal.TextPool("395", "Ranked List (Olympic)"))
            ' "0" suppresses the result and is distinct from the empty key above, which means
            ' nothing defined.
            CreateValue("0", QDgGlobal.TextPool("398", "Suppress Result"))
            Values.Loaded = True

        End If

        Return Values.Loaded
    End Function

End Class
