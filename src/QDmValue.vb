''' <summary>
''' Stands for plain values: it has neither values nor variables of its own.
''' </summary>
Friend Class QDmValue
    Inherits QDmMetaBase

    ''' <summary>
    ''' Lookup key in QDgGlobal.InfoObjects, also handed to the base constructor.
    ''' </summary>
    Private Const cInfoObjectName As String = "1VALUE"

    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
        ' Assigned after the base constructor has run, so neither values nor variables exist and
        ' the object is not local, whatever the base set.
        pValuesExist = False
        pVariablesExist = False
        pIsLocal = False
    End Sub

    ''' <summary>
    ''' Reuses a registered object when found, else constructs it; CreateTypeCheck runs with this
    ''' type before the cast.
    ''' </summary>
    Public Shared Function Create() As QDmValue
        Dim lInfoObject As QDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lInfoObject Is Nothing Then
            lInfoObject = New QDmValue
        End If
        QDbInfoObject.CreateTypeCheck(lInfoObject, GetType(QDmValue))
        Return CType(lInfoObject, QDmValue)
    End Function

End Class
