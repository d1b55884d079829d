' Provides the meta object under "0HIER_NODE" through Create, which reuses the instance in
' QDgGlobal.InfoObjects or constructs one.
Imports com.sap.ip.bi.base.framework
Imports com.sap.ip.bi.offlinecube.groupset

Friend Class QDmHierarchyNode
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "0HIER_NODE"

    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
        ' The constructor clears the inherited pValuesExist flag, and this class adds no
        ' LoadValues override.
        pValuesExist = False
    End Sub

    Public Shared Function Create() As QDmHierarchyNode

        Dim lOfflineCube As QDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lOfflineCube Is Nothing Then
            lOfflineCube = New QDmHierarchyNode
        End If

        QDbInfoObject.CreateTypeCheck(lOfflineCube, GetType(QDmHierarchyNode))

        Return CType(lOfflineCube, QDmHierarchyNode)

    End Function

End Class
