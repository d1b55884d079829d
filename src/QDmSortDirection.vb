' Provides the two sort directions under "1SORT_DIRECTION", "A" for ascending and "D" for
' descending, with TextPool texts. Create reuses or constructs the instance, and LoadValues adds
' both values when the base call returns False.
Imports com.sap.ip.bi.base.framework
Imports com.sap.ip.bi.offlinecube.groupset

Friend Class QDmSortDirection
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "1SORT_DIRECTION"

    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub

    Public Shared Function Create() As QDmSortDirection

        Dim lOfflineCube As QDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lOfflineCube Is Nothing Then
            lOfflineCube = New QDmSortDirection
        End If

        QDbInfoObject.CreateTypeCheck(lOfflineCube, GetType(QDmSortDirection))

        Return CType(lOfflineCube, QDmSortDirection)

    End Function

    Public Overrides Function LoadValues() As Boolean

        If Not MyBase.LoadValues() Then
            CreateValue("A", QDgGlobal.TextPool("410", "Ascending"))
            CreateValue("D", QDgGlobal.TextPool("411", "Descending"))
            ' Setting the flag makes this call return True.
            Values.Loaded = True
        End If

        Return Values.Loaded
    End Function

End Class
