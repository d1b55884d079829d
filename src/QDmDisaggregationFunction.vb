''' <summary>
''' Disaggregation functions, keyed by the QDpDisaggregationFunction codes.
''' </summary>
Friend Class QDmDisaggregationFunction
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "1DISAGGREGATION_FUNCTION"

    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    ''' <summary>
    ''' The constructor is protected, so outside code goes through Create.
    ''' </summary>
    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub

    ''' <summary>
    ''' Create returns the registered object of this name if there is one, otherwise a new one,
    ''' after CreateTypeCheck.
    ''' </summary>
    Public Shared Function Create() As QDmDisaggregationFunction
        Dim lInfoObject As QDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lInfoObject Is Nothing Then
            lInfoObject = New QDmDisaggregationFunction
        End If
        QDbInfoObject.CreateTypeCheck(lInfoObject, GetType(QDmDisaggregationFunction))
        Return CType(lInfoObject, QDmDisaggregationFunction)
    End Function

    Public Overrides Function LoadValues() As Boolean
        ' On a failed base load, three fixed functions are created with literal texts, the
        ' structure-member cases keyed THIS and FOLLOWING.
        If Not MyBase.LoadValues() Then
            CreateValue("0000000000000000000000000", "Equal distribution")
            CreateValue("THIS", "Analogous to this structure member")
            CreateValue("FOLLOWING", "Analogous to another structure member")
            Values.Loaded = True
        End If
        ' The result reports whether Values ended up loaded.
        Return Values.Loaded
    End Function

End Class
