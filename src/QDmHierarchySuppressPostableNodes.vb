' Provides a show/hide choice under "1HIERARCHY_SUPPRESS_POSTABLE_NODES". Create reuses or
' constructs the instance, and LoadValues adds the two values when the base call returns False.
Imports com.sap.ip.bi.base.framework
Imports com.sap.ip.bi.offlinecube.groupset

Friend Class QDmHierarchySuppressPostableNodes
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "1HIERARCHY_SUPPRESS_POSTABLE_NODES"

    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub

    Public Shared Function Create() As QDmHierarchySuppressPostableNodes

        Dim lOfflineCube As QDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lOfflineCube Is Nothing Then
            lOfflineCube = New QDmHierarchySuppressPostableNodes
        End If

        QDbInfoObject.CreateTypeCheck(lOfflineCube, GetType(QDmHierarchySuppressPostableNodes))

        Return CType(lOfflineCube, QDmHierarchySuppressPostableNodes)

    End Function

    Public Overrides Function LoadValues() As Boolean
        If Not MyBase.LoadValues() Then
            ' Here "Y" carries the show text and "X" the hide text. The same text ids back the
            ' "0"/"1" keys of QDmHierarchySuppressParentsWithOneChild.
            CreateValue("Y", QDgGlobal.TextPool("295", "Show"))
            CreateValue("X", QDgGlobal.TextPool("ZZH", "Hide"))
            Values.Loaded = True
        End If

        Return Values.Loaded
    End Function
End Class
