' Lists six dimension signs (amount, quantity, price, number, date, time) as single-letter codes
' with texts from QDgGlobal.TextPool, under the name "1DIMENSION_SIGN". Create reuses or
' constructs the instance, and LoadValues fills the six codes when the base call returns False.
Imports com.sap.ip.bi.base.framework
Imports com.sap.ip.bi.offlinecube.groupset

Friend Class QDmDimensionSign
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "1DIMENSION_SIGN"

    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub

    Public Shared Function Create() As QDmDimensionSign

        Dim lOfflineCube As QDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lOfflineCube Is Nothing Then
            lOfflineCube = New QDmDimensionSign
        End If

        QDbInfoObject.CreateTypeCheck(lOfflineCube, GetType(QDmDimensionSign))

        Return CType(lOfflineCube, QDmDimensionSign)

    End Function

    Public Overrides Function LoadValues() As Boolean
        ' The letters are the keys and the TextPool texts their descriptions, for example "W" for
        ' amount and "M" for quantity. When the base call returns True, no value is added.
        If Not MyBase.LoadValues() Then
            CreateValue("W", QDgGlobal.TextPool("ZYD", "Amount"))
            CreateValue("M", QDgGlobal.TextPool("ZXY", "Quantity"))
            CreateValue("P", QDgGlobal.TextPool("ZYC", "Price"))
            CreateValue("F", QDgGlobal.TextPool("ZYB", "Number"))
            CreateValue("D", QDgGlobal.TextPool("ZYA", "Date"))
            CreateValue("T", QDgGlobal.TextPool("ZXZ", "Time"))
            Values.Loaded = True
        End If

        Return Values.Loaded
    End Function

End Class
