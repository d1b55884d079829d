''' <summary>
''' Exception types, keyed by the QDpExceptionType codes.
''' </summary>
Friend Class QDmExceptionType
    Inherits QDmMetaBase

    ''' <summary>
    ''' Lookup key in QDgGlobal.InfoObjects and the name passed to the base constructor.
    ''' </summary>
    Private Const cInfoObjectName As String = "1EXCEPTION_TYPE"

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
    ''' CreateTypeCheck sees it with this type.
    ''' </summary>
    Public Shared Function Create() As QDmExceptionType
        Dim lInfoObject As QDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lInfoObject Is Nothing Then
            lInfoObject = New QDmExceptionType
        End If
        QDbInfoObject.CreateTypeCheck(lInfoObject, GetType(QDmExceptionType))
        Return CType(lInfoObject, QDmExceptionType)
    End Function

    Public Overrides Function LoadValues() As Boolean
        ' Only two keys, 1 and 2, each with a fixed English text; they are added only when the
        ' base load returns False.
        If Not MyBase.LoadValues() Then
            CreateValue("1", "Status")
            CreateValue("2", "Trend")
            Values.Loaded = True
        End If
        Return Values.Loaded
    End Function

End Class
