' Lists three input modes under "1INPUT_MODE": "N" forbids data change, "F" allows it only by
' planning function, and "U" allows it by user entry or planning function. Create reuses or
' constructs the instance, and LoadValues fills the three values when the base call returns False.
Imports com.sap.ip.bi.base.framework
Imports com.sap.ip.bi.offlinecube.groupset

Friend Class QDmInputMode
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "1INPUT_MODE"

    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub

    Public Shared Function Create() As QDmInputMode

        Dim lOfflineCube As QDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lOfflineCube Is Nothing Then
            lOfflineCube = New QDmInputMode
        End If

        QDbInfoObject.CreateTypeCheck(lOfflineCube, GetType(QDmInputMode))

        Return CType(lOfflineCube, QDmInputMode)

    End Function

    Public Overrides Function LoadValues() As Boolean

        If Not MyBase.LoadValues() Then
            CreateValue("N", QDgGlobal.TextPool("229", "Do not allow data change"))

            CreateValue("F", QDgGlobal.TextPool("230", "Allow data change by planning function"))

            CreateValue("U", QDgGlobal.TextPool("231", "Allow data change by user entry or by planning function"))

            ' Setting the flag makes this call return True.
            Values.Loaded = True

        End If

        Return Values.Loaded

    End Function

End Class
