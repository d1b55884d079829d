' Provides the technical meta InfoObject registered under "0ACTUALDATA". Create reuses the
' registry entry or builds one. GetValues records whether the current InfoProvider contains this
' object before the base loads values.
Option Strict On
Option Explicit On

Friend Class QDmActualData
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "0ACTUALDATA"
    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)

        ' Values are not local-only and load on demand, and the object is flagged technical.
        pValuesLocalOnly = False
        pLoadOnDemand = True
        pIsTechnical = True
    End Sub

    Public Shared Function Create() As QDmActualData
        Dim lDbInfoObject As QDbInfoObject
        lDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lDbInfoObject Is Nothing Then
            lDbInfoObject = New QDmActualData()
        End If
        QDbInfoObject.CreateTypeCheck(lDbInfoObject, GetType(QDmActualData))
        Return CType(lDbInfoObject, QDmActualData)
    End Function

    Public Overrides Function GetValues(Optional ByVal iReload As Boolean = False) As Boolean
        pValuesExist = QDbInfoProvider.CurrentInfoProvider.InfoObjects.Contains(cInfoObjectName)
        Return MyBase.GetValues(iReload)
    End Function
End Class
