''' <summary>
''' Stands for text variables: it has variables and no values.
''' </summary>
Friend Class QDmText
    Inherits QDmMetaBase

    ''' <summary>
    ''' Lookup key in QDgGlobal.InfoObjects and the name given to the base constructor.
    ''' </summary>
    Private Const cInfoObjectName As String = "1TEXT"

    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
        ' Assigned after the base constructor, so these three flags hold whatever the base set: no
        ' values, variables present, not local.
        pValuesExist = False
        pVariablesExist = True
        pIsLocal = False
    End Sub

    ''' <summary>
    ''' Returns the registered object or a new one, after CreateTypeCheck is called with this type.
    ''' </summary>
    Public Shared Function Create() As QDmText
        Dim lInfoObject As QDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lInfoObject Is Nothing Then
            lInfoObject = New QDmText
        End If
        QDbInfoObject.CreateTypeCheck(lInfoObject, GetType(QDmText))
        Return CType(lInfoObject, QDmText)
    End Function

End Class
