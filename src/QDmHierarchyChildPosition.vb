' Offers two child positions in a hierarchy, "1" for above and "2" for below, under the name
' "1HIERARCHY_CHILD_POSITION". Create reuses or constructs the instance, and LoadValues adds both
' values only when the base call returns False.
Imports com.sap.ip.bi.base.framework
Imports com.sap.ip.bi.offlinecube.groupset

Friend Class QDmHierarchyChildPosition
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "1HIERARCHY_CHILD_POSITION"

    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub

    Public Shared Function Create() As QDmHierarchyChildPosition

        Dim lOfflineCube As QDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lOfflineCube Is Nothing Then
            lOfflineCube = New QDmHierarchyChildPosition
        End If

        QDbInfoObject.CreateTypeCheck(lOfflineCube, GetType(QDmHierarchyChildPosition))

        Return CType(lOfflineCube, QDmHierarchyChildPosition)

    End Function

    Public Overrides Function LoadValues() As Boolean

        If Not MyBase.LoadValues() Then
            CreateValue("1", QDgGlobal.TextPool("414", "Above"))
            CreateValue("2", QDgGlobal.TextPool("415", "Below"))


            ' Setting the flag makes this call return True.
            Values.Loaded = True
        End If

        Return Values.Loaded
    End Function

End Class
