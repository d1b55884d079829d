''' <summary>
''' Metadata object for "1CUDIM"; nothing reads values from it.
''' </summary>
Friend Class QDmCuDim
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "1CUDIM"

    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
        ' pValuesExist is set to False here, and the class overrides no LoadValues, so no fixed
        ' list of values backs it.
        pValuesExist = False
    End Sub

    ''' <summary>
    ''' Create follows the same lookup-then-create pattern as the other metadata classes, checked by
    ''' CreateTypeCheck before the cast.
    ''' </summary>
    Public Shared Function Create() As QDmCuDim
        Dim lInfoObject As QDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lInfoObject Is Nothing Then
            lInfoObject = New QDmCuDim
        End If
        QDbInfoObject.CreateTypeCheck(lInfoObject, GetType(QDmCuDim))
        Return CType(lInfoObject, QDmCuDim)
    End Function

End Class
