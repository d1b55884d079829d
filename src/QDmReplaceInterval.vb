' Lists the interval parts a replacement can use under "1REPLACE_INTERVAL": "1" from value, "2" to
' value, and "4" difference. Create reuses or constructs the instance, and LoadValues adds the
' three values when the base call returns False.
Imports com.sap.ip.bi.base.framework
Imports com.sap.ip.bi.offlinecube.groupset

Friend Class QDmReplaceInterval
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "1REPLACE_INTERVAL"

    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub

    Public Shared Function Create() As QDmReplaceInterval

        Dim lOfflineCube As QDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lOfflineCube Is Nothing Then
            lOfflineCube = New QDmReplaceInterval
        End If

        QDbInfoObject.CreateTypeCheck(lOfflineCube, GetType(QDmReplaceInterval))

        Return CType(lOfflineCube, QDmReplaceInterval)

    End Function

    Public Overrides Function LoadValues() As Boolean


        If Not MyBase.LoadValues() Then
            ' The keys are not contiguous. "3" is never created, so the difference entry is "4".
            CreateValue("1", QDgGlobal.TextPool("ZYG", "From Value"))
            CreateValue("2", QDgGlobal.TextPool("ZYF", "To Value"))
            CreateValue("4", QDgGlobal.TextPool("ZYE", "Difference"))
            Values.Loaded = True
        End If

        Return Values.Loaded
    End Function

End Class
