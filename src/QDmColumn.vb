' Provides the meta object kept under "1COLUMN". Create reuses the instance held in
' QDgGlobal.InfoObjects under that name or constructs one, and no values are defined here beyond
' what QDmMetaBase supplies.
Imports com.sap.ip.bi.base.framework
Imports com.sap.ip.bi.offlinecube.groupset

Friend Class QDmColumn
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "1COLUMN"

    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub

    Public Shared Function Create() As QDmColumn

        Dim lOfflineCube As QDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lOfflineCube Is Nothing Then
            lOfflineCube = New QDmColumn
        End If

        QDbInfoObject.CreateTypeCheck(lOfflineCube, GetType(QDmColumn))

        ' CType throws if the object found under the name is of another type.
        Return CType(lOfflineCube, QDmColumn)

    End Function


End Class
