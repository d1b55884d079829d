''' <summary>
''' Sources of a replacement path, keyed by the QDpReplaceObject codes.
''' </summary>
Friend Class QDmReplaceObject
    Inherits QDmMetaBase

    ''' <summary>
    ''' Lookup key in QDgGlobal.InfoObjects, also passed to the base constructor.
    ''' </summary>
    Private Const cInfoObjectName As String = "1REPLACE_OBJECT"

    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub

    ''' <summary>
    ''' Reuses the registered object or builds one, then calls CreateTypeCheck with this type before
    ''' the cast.
    ''' </summary>
    Public Shared Function Create() As QDmReplaceObject
        Dim lInfoObject As QDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lInfoObject Is Nothing Then
            lInfoObject = New QDmReplaceObject
        End If
        QDbInfoObject.CreateTypeCheck(lInfoObject, GetType(QDmReplaceObject))
        Return CType(lInfoObject, QDmReplaceObject)
    End Function

    Public Overrides Function LoadValues() As Boolean
        ' Entries are created only when the base load returns False; Values.Loaded is set
        ' afterwards so this path returns True.
        If Not MyBase.LoadValues() Then
            CreateValue("I", QDgGlobal.TextPool("167", "InfoObject"))
            CreateValue("Q", QDgGlobal.TextPool("164", "Query"))
            CreateValue("V", QDgGlobal.TextPool("161", "Variable"))
            ' CM, the only two-letter key, has a fixed English text; the other three texts come
            ' from the pool.
            CreateValue("CM", "Current member")
            Values.Loaded = True
        End If
        Return Values.Loaded
    End Function

End Class
