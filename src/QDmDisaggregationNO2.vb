' Supplies the fixed value list for the disaggregation setting under the registry name
' "1DISAGGREGATIONNO2". Create reuses the registered instance or builds one.
Option Strict On
Option Explicit On

Friend Class QDmDisaggregationNO2
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "1DISAGGREGATIONNO2"
    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub

    Public Shared Function Create() As QDmDisaggregationNO2
        Dim lDbInfoObject As QDbInfoObject
        lDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lDbInfoObject Is Nothing Then
            lDbInfoObject = New QDmDisaggregationNO2()
        End If
        QDbInfoObject.CreateTypeCheck(lDbInfoObject, GetType(QDmDisaggregationNO2))
        Return CType(lDbInfoObject, QDmDisaggregationNO2)
    End Function

    Public Overrides Function LoadValues() As Boolean
        ' These are used only when the base load fails: "0" means no disaggregation and "3"
        ' disaggregate copy, and no other code is offered. Setting Loaded stops a rebuild.
        If Not MyBase.LoadValues Then
            CreateValue("0", QDgGlobal.TextPool("571", "No Disaggregation"))
            CreateValue("3", QDgGlobal.TextPool("608", "Disaggregate copy"))
            Values.Loaded = True
        End If

        Return Values.Loaded
    End Function
End Class
