' Supplies the expand levels 00 to 99 as values under "1HIERARCHY_EXPAND_LEVEL". Create reuses or
' constructs the instance, and LoadValues generates the levels.
Imports com.sap.ip.bi.base.framework
Imports com.sap.ip.bi.offlinecube.groupset

Friend Class QDmHierarchyExpandLevel
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "1HIERARCHY_EXPAND_LEVEL"

    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub

    Public Shared Function Create() As QDmHierarchyExpandLevel

        Dim lOfflineCube As QDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lOfflineCube Is Nothing Then
            lOfflineCube = New QDmHierarchyExpandLevel
        End If

        QDbInfoObject.CreateTypeCheck(lOfflineCube, GetType(QDmHierarchyExpandLevel))

        Return CType(lOfflineCube, QDmHierarchyExpandLevel)

    End Function

    Public Overrides Function LoadValues() As Boolean
        If Not MyBase.LoadValues() Then
            ' Creates 100 values, each with a two-digit zero-padded key and the plain number as
            ' text. For example, i = 7 gives key "07" with text "7", and i = 42 gives "42" with
            ' "42".
            For i As Integer = 0 To 99
                CreateValue(i.ToString("00"), i.ToString)
            Next

            Values.Loaded = True
        End If

        Return Values.Loaded
    End Function
End Class
