' Provides the currency meta object under "0CURRENCY" through Create, which reuses the instance
' held in QDgGlobal.InfoObjects or constructs one.
Imports com.sap.ip.bi.base.framework
Imports com.sap.ip.bi.offlinecube.groupset

Friend Class QDmCurrency
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "0CURRENCY"

    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
        ' The constructor only sets inherited flags: values are not local only, are loaded on
        ' demand, variables exist, and the object is not technical. How these flags act is decided
        ' in QDmMetaBase.
        pValuesLocalOnly = False
        pLoadOnDemand = True
        pVariablesExist = True
        pIsTechnical = False
    End Sub

    Public Shared Function Create() As QDmCurrency

        Dim lOfflineCube As QDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lOfflineCube Is Nothing Then
            lOfflineCube = New QDmCurrency
        End If

        QDbInfoObject.CreateTypeCheck(lOfflineCube, GetType(QDmCurrency))

        Return CType(lOfflineCube, QDmCurrency)

    End Function


End Class
