' Lists the selection types of a parameter under "1PARAMETER_SELECTION": single value, multiple
' single values, interval, selection option, precalculated value set and query, each keyed by one
' letter. Create reuses or constructs the instance, and LoadValues adds the six values when the
' base call returns False.
Imports com.sap.ip.bi.base.framework
Imports com.sap.ip.bi.offlinecube.groupset

Friend Class QDmParameterSelection
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "1PARAMETER_SELECTION"

    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub

    Public Shared Function Create() As QDmParameterSelection

        Dim lOfflineCube As QDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lOfflineCube Is Nothing Then
            lOfflineCube = New QDmParameterSelection
        End If

        QDbInfoObject.CreateTypeCheck(lOfflineCube, GetType(QDmParameterSelection))

        Return CType(lOfflineCube, QDmParameterSelection)

    End Function

    Public Overrides Function LoadValues() As Boolean
        If Not MyBase.LoadValues() Then
            ' The keys do not follow the texts' initials, for example "P" for single value and "T"
            ' for precalculated value set, so take them from this list rather than deriving them.
            CreateValue("P", QDgGlobal.TextPool("ZYS", "Singe Value"))
            CreateValue("M", QDgGlobal.TextPool("ZYR", "Multiple Single Values"))
            CreateValue("I", QDgGlobal.TextPool("ZYQ", "Interval"))
            CreateValue("S", QDgGlobal.TextPool("ZYP", "Selection Option"))
            CreateValue("T", QDgGlobal.TextPool("ZYO", "Precalculated Value Set"))
            CreateValue("Q", QDgGlobal.TextPool("049", "Query"))
            Values.Loaded = True
        End If

        Return Values.Loaded

    End Function


End Class
