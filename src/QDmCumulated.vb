' Supplies the fixed value list for cumulated versus non-cumulated display under the registry name
' "1CUMULATED". Create reuses the registered instance or builds one.
Option Strict On
Option Explicit On

Friend Class QDmCumulated
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "1CUMULATED"
    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub

    Public Shared Function Create() As QDmCumulated
        Dim lDbInfoObject As QDbInfoObject
        lDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lDbInfoObject Is Nothing Then
            lDbInfoObject = New QDmCumulated()
        End If
        QDbInfoObject.CreateTypeCheck(lDbInfoObject, GetType(QDmCumulated))
        Return CType(lDbInfoObject, QDmCumulated)
    End Function

    Public Overrides Function LoadValues() As Boolean
        ' The fixed values are added only when the base load fails: "0" is non-cumulated and "1"
        ' cumulated, with texts from the text pool. Setting Loaded afterwards stops a rebuild.
        If Not MyBase.LoadValues Then
            CreateValue("0", QDgGlobal.TextPool("ZTF", "Non-cumulated display of values"))
            CreateValue("1", QDgGlobal.TextPool("ZTE", "Cumulated display of values"))
            Values.Loaded = True
        End If

        Return Values.Loaded
    End Function
End Class
