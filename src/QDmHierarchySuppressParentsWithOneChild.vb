' Provides a show/hide choice under "1HIERARCHY_SUPPRESS_PARENTS_WITH_ONE_CHILD", with "0" for
' show and "1" for hide. Create reuses or constructs the instance, and LoadValues adds both values
' when the base call returns False.
Imports com.sap.ip.bi.base.framework
Imports com.sap.ip.bi.offlinecube.groupset

Friend Class QDmHierarchySuppressParentsWithOneChild
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "1HIERARCHY_SUPPRESS_PARENTS_WITH_ONE_CHILD"

    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub

    Public Shared Function Create() As QDmHierarchySuppressParentsWithOneChild

        Dim lOfflineCube As QDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lOfflineCube Is Nothing Then
            lOfflineCube = New QDmHierarchySuppressParentsWithOneChild
        End If

        QDbInfoObject.CreateTypeCheck(lOfflineCube, GetType(QDmHierarchySuppressParentsWithOneChild))

        Return CType(lOfflineCube, QDmHierarchySuppressParentsWithOneChild)

    End Function

    Public Overrides Function LoadValues() As Boolean
        If Not MyBase.LoadValues() Then
            ' The texts use the same TextPool ids as QDmHierarchySuppressPostableNodes, but the
            ' keys differ: "0"/"1" here against "Y"/"X" there. A key therefore cannot be carried
            ' from one list to the other.
            CreateValue("0", QDgGlobal.TextPool("295", "Show"))
            CreateValue("1", QDgGlobal.TextPool("ZZH", "Hide"))
            Values.Loaded = True
        End If

        Return Values.Loaded
    End Function
End Class
