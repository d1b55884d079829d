' Provides the date meta object under "0DATE" through Create, which reuses the instance found in
' QDgGlobal.InfoObjects or constructs one marked non-technical.
Imports com.sap.ip.bi.base.framework
Imports com.sap.ip.bi.offlinecube.groupset

Friend Class QDmDate
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "0DATE"

    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
        pIsTechnical = False
    End Sub

    Public Shared Function Create() As QDmDate

        Dim lOfflineCube As QDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lOfflineCube Is Nothing Then
            lOfflineCube = New QDmDate
        End If

        QDbInfoObject.CreateTypeCheck(lOfflineCube, GetType(QDmDate))

        ' CType throws if the object found under the name is of another type.
        Return CType(lOfflineCube, QDmDate)

    End Function


End Class
