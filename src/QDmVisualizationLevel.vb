' Supplies the fixed three-level value list for the visualization level under the registry name
' "1VISUALIZATION_LEVEL". Create reuses the registered instance or builds one.
Option Strict On
Option Explicit On

Friend Class QDmVisualizationLevel
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "1VISUALIZATION_LEVEL"
    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub

    Public Shared Function Create() As QDmVisualizationLevel
        Dim lDbInfoObject As QDbInfoObject
        lDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lDbInfoObject Is Nothing Then
            lDbInfoObject = New QDmVisualizationLevel()
        End If
        QDbInfoObject.CreateTypeCheck(lDbInfoObject, GetType(QDmVisualizationLevel))
        Return CType(lDbInfoObject, QDmVisualizationLevel)
    End Function

    Public Overrides Function LoadValues() As Boolean
        ' This fallback runs when the base load fails: "01" also shows in the simplified overview,
        ' "02" in the normal overview and "03" only in the detail overview. Setting Loaded
        ' afterwards stops a rebuild.
        If Not MyBase.LoadValues Then
            CreateValue("01", QDgGlobal.TextPool("ZTZ", "also in simplified overview"))
            CreateValue("02", QDgGlobal.TextPool("ZTY", "in normal overview"))
            CreateValue("03", QDgGlobal.TextPool("ZTX", "only in detail overview"))
            Values.Loaded = True
        End If

        Return Values.Loaded
    End Function
End Class
