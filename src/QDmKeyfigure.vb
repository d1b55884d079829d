' Provides the meta object under "1KYFNM" through Create, which reuses the instance in
' QDgGlobal.InfoObjects or constructs one.
Imports com.sap.ip.bi.base.framework
Imports com.sap.ip.bi.offlinecube.groupset

Friend Class QDmKeyfigure
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "1KYFNM"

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

    Public Shared Function Create() As QDmKeyfigure

        Dim lOfflineCube As QDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lOfflineCube Is Nothing Then
            lOfflineCube = New QDmKeyfigure
        End If

        QDbInfoObject.CreateTypeCheck(lOfflineCube, GetType(QDmKeyfigure))

        Return CType(lOfflineCube, QDmKeyfigure)

    End Function

End Class
