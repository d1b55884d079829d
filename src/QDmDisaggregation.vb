''' <summary>
''' Disaggregation modes, keyed by the QDpDisaggregation codes.
''' </summary>
Friend Class QDmDisaggregation
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "1DISAGGREGATION"

    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub

    ''' <summary>
    ''' Create looks up QDgGlobal.InfoObjects first; a new object is made only when none is
    ''' registered under the name.
    ''' </summary>
    Public Shared Function Create() As QDmDisaggregation
        Dim lInfoObject As QDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lInfoObject Is Nothing Then
            lInfoObject = New QDmDisaggregation
        End If
        QDbInfoObject.CreateTypeCheck(lInfoObject, GetType(QDmDisaggregation))
        Return CType(lInfoObject, QDmDisaggregation)
    End Function

    Public Overrides Function LoadValues() As Boolean
        ' Only code 0 takes its text from the text pool; Absolute and Relative are literal. The
        ' list is created only when the base load fails.
        If Not MyBase.LoadValues() Then
            CreateValue("0", QDgGlobal.TextPool("571", "No Disaggregation"))
            CreateValue("1", "Absolute")
            CreateValue("2", "Relative")
            Values.Loaded = True
        End If
        ' The result is True once either the base load or this fallback has filled Values.
        Return Values.Loaded
    End Function

End Class
