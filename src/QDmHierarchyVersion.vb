' Provides the meta object under "0HIER_VERS" through Create, which reuses the instance in
' QDgGlobal.InfoObjects or constructs one.
Imports com.sap.ip.bi.base.framework
Imports com.sap.ip.bi.offlinecube.groupset

Friend Class QDmHierarchyVersion
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "0HIER_VERS"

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

    Public Shared Function Create() As QDmHierarchyVersion

        Dim lOfflineCube As QDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lOfflineCube Is Nothing Then
            lOfflineCube = New QDmHierarchyVersion
        End If

        QDbInfoObject.CreateTypeCheck(lOfflineCube, GetType(QDmHierarchyVersion))

        Return CType(lOfflineCube, QDmHierarchyVersion)

    End Function


End Class
