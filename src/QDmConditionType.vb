''' <summary>
''' Condition types, keyed by the QDpConditionType codes.
''' </summary>
Friend Class QDmConditionType
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "1CONDITION_TYPE"

    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    ''' <summary>
    ''' The constructor is protected, so outside code constructs through Create.
    ''' </summary>
    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub

    ''' <summary>
    ''' Create reuses the registered object of this name when there is one, so callers get that
    ''' instance rather than a new one.
    ''' </summary>
    Public Shared Function Create() As QDmConditionType
        Dim lInfoObject As QDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lInfoObject Is Nothing Then
            lInfoObject = New QDmConditionType
        End If
        QDbInfoObject.CreateTypeCheck(lInfoObject, GetType(QDmConditionType))
        Return CType(lInfoObject, QDmConditionType)
    End Function

    Public Overrides Function LoadValues() As Boolean
        ' The fallback codes 0, 1 and 2 stand for Ranking, Threshold and both together; their
        ' texts are literal, with no text pool lookup.
        If Not MyBase.LoadValues() Then
            CreateValue("0", "Ranking")
            CreateValue("1", "Threshold")
            CreateValue("2", "Ranking and threshold")
            Values.Loaded = True
        End If
        Return Values.Loaded
    End Function

End Class
