''' <summary>
''' Where an exception shows on the characteristic cells, keyed by the
''' QDpExceptionPresentationOnTuple codes.
''' </summary>
Friend Class QDmExceptionPresentationOnTuple
    Inherits QDmMetaBase

    ''' <summary>
    ''' Lookup key in QDgGlobal.InfoObjects, also given to the base constructor.
    ''' </summary>
    Private Const cInfoObjectName As String = "1EXCEPTION_PRESENTATION_ON_TUPLE"

    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub

    ''' <summary>
    ''' Reuses a registered object when the lookup finds one, otherwise constructs it;
    ''' CreateTypeCheck is called with this type before CType.
    ''' </summary>
    Public Shared Function Create() As QDmExceptionPresentationOnTuple
        Dim lInfoObject As QDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lInfoObject Is Nothing Then
            lInfoObject = New QDmExceptionPresentationOnTuple
        End If
        QDbInfoObject.CreateTypeCheck(lInfoObject, GetType(QDmExceptionPresentationOnTuple))
        Return CType(lInfoObject, QDmExceptionPresentationOnTuple)
    End Function

    Public Overrides Function LoadValues() As Boolean
        ' The four digit keys are created only when the base load returns False; Values.Loaded is
        ' set afterwards, so this path returns True.
        If Not MyBase.LoadValues() Then
            CreateValue("0", QDgGlobal.TextPool("254", "None"))
            ' Key 3 combines 1 (Rows) and 2 (Columns); all four texts come from the pool.
            CreateValue("1", QDgGlobal.TextPool("057", "Rows"))
            CreateValue("2", QDgGlobal.TextPool("056", "Columns"))
            CreateValue("3", QDgGlobal.TextPool("257", "Rows and Columns"))
            Values.Loaded = True
        End If
        Return Values.Loaded
    End Function

End Class
