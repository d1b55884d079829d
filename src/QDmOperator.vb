''' <summary>
''' Operators of condition and exception values, keyed by the QDpConditionOperator and
''' QDpExceptionOperator codes.
''' </summary>
Friend Class QDmOperator
    Inherits QDmMetaBase

    ''' <summary>
    ''' Lookup key in QDgGlobal.InfoObjects and the name handed to the base constructor.
    ''' </summary>
    Private Const cInfoObjectName As String = "1OPERATOR"

    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub

    ''' <summary>
    ''' Returns the registered object, or a new one when the lookup gives Nothing, after
    ''' CreateTypeCheck is called with this type.
    ''' </summary>
    Public Shared Function Create() As QDmOperator
        Dim lInfoObject As QDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lInfoObject Is Nothing Then
            lInfoObject = New QDmOperator
        End If
        QDbInfoObject.CreateTypeCheck(lInfoObject, GetType(QDmOperator))
        Return CType(lInfoObject, QDmOperator)
    End Function

    Public Overrides Function LoadValues() As Boolean
        ' All fourteen codes are created only when the base load returns False, each with a fixed
        ' English text and none from the pool.
        If Not MyBase.LoadValues() Then
            CreateValue("EQ", "Equal to")
            CreateValue("NE", "Not equal to")
            CreateValue("LT", "Less than")
            CreateValue("GT", "Greater than")
            CreateValue("LE", "Less than or equal to")
            CreateValue("GE", "Greater than or equal to")
            ' BT and NB are the only codes whose texts name a range rather than a single value.
            CreateValue("BT", "Between")
            CreateValue("NB", "Not between")
            ' The last six codes pair a top and a bottom variant for a count, a percentage and a
            ' sum.
            CreateValue("TC", "Top N")
            CreateValue("BC", "Bottom N")
            CreateValue("TP", "Top %")
            CreateValue("BP", "Bottom %")
            CreateValue("TS", "Top sum")
            CreateValue("BS", "Bottom sum")
            Values.Loaded = True
        End If
        Return Values.Loaded
    End Function

End Class
