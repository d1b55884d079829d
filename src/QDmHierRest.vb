''' <summary>
''' Metadata object for "1HIER_REST"; nothing reads values from it.
''' </summary>
Friend Class QDmHierRest
    Inherits QDmMetaBase

    ''' <summary>
    ''' Lookup key in QDgGlobal.InfoObjects, also passed to the base constructor.
    ''' </summary>
    Private Const cInfoObjectName As String = "1HIER_REST"

    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
        ' Set after the base constructor has run, marking this object as one without values; the
        ' class has no LoadValues override.
        pValuesExist = False
    End Sub

    ''' <summary>
    ''' Reuses the registered object or builds one, then calls CreateTypeCheck with this type before
    ''' the cast.
    ''' </summary>
    Public Shared Function Create() As QDmHierRest
        Dim lInfoObject As QDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lInfoObject Is Nothing Then
            lInfoObject = New QDmHierRest
        End If
        QDbInfoObject.CreateTypeCheck(lInfoObject, GetType(QDmHierRest))
        Return CType(lInfoObject, QDmHierRest)
    End Function

End Class
