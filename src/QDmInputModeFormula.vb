' Supplies the fixed value list for a formula's input mode under the registry name
' "1INPUT_MODE_FORMULA". Create reuses the registered instance or builds one.
Option Strict On
Option Explicit On

Friend Class QDmInputModeFormula
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "1INPUT_MODE_FORMULA"
    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub

    Public Shared Function Create() As QDmInputModeFormula
        Dim lDbInfoObject As QDbInfoObject
        lDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lDbInfoObject Is Nothing Then
            lDbInfoObject = New QDmInputModeFormula()
        End If
        QDbInfoObject.CreateTypeCheck(lDbInfoObject, GetType(QDmInputModeFormula))
        Return CType(lDbInfoObject, QDmInputModeFormula)
    End Function

    Public Overrides Function LoadValues() As Boolean
        ' This fallback runs when the base load fails: "N" forbids data changes and "U" allows
        ' them by user entry or planning function. Setting Loaded afterwards stops the list being
        ' rebuilt on later calls.
        If Not MyBase.LoadValues Then
            CreateValue("N", QDgGlobal.TextPool("229", "Do not allow data change"))
            CreateValue("U", QDgGlobal.TextPool("231", "Allow data change by user entry or by planning function"))
            Values.Loaded = True
        End If
        Return Values.Loaded
    End Function
End Class
