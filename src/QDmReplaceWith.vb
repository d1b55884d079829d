' Lists the sources a replacement can take under "1REPLACE_WITH": key, external key, text,
' attribute value, hierarchy attribute and query result. Create reuses or constructs the instance,
' and LoadValues adds the six values when the base call returns False.
Imports com.sap.ip.bi.base.framework
Imports com.sap.ip.bi.offlinecube.groupset

Friend Class QDmReplaceWith
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "1REPLACE_WITH"

    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub

    Public Shared Function Create() As QDmReplaceWith

        Dim lOfflineCube As QDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lOfflineCube Is Nothing Then
            lOfflineCube = New QDmReplaceWith
        End If

        QDbInfoObject.CreateTypeCheck(lOfflineCube, GetType(QDmReplaceWith))

        Return CType(lOfflineCube, QDmReplaceWith)

    End Function

    Public Overrides Function LoadValues() As Boolean


        If Not MyBase.LoadValues() Then
            CreateValue("1", QDgGlobal.TextPool("214", "Key"))
            CreateValue("2", QDgGlobal.TextPool("ZYK", "External Characteristic Value Key"))
            CreateValue("3", QDgGlobal.TextPool("ZYJ", "Name (Text)"))
            CreateValue("4", QDgGlobal.TextPool("ZYI", "Attribute Value"))
            ' "6" (hierarchy attribute) is created before "5" (query result), so the creation
            ' order does not follow the numeric keys.
            CreateValue("6", QDgGlobal.TextPool("ZYH", "Hierarchy Attribute"))
            CreateValue("5", QDgGlobal.TextPool("526", "Query Result"))
            Values.Loaded = True

        End If

        Return Values.Loaded

    End Function

End Class
