''' <summary>
''' Visibility of a structure member, keyed by the QDpHidden codes.
''' </summary>
Friend Class QDmHidden
    Inherits QDmMetaBase

    ''' <summary>
    ''' Lookup key in QDgGlobal.InfoObjects and the name handed to the base constructor.
    ''' </summary>
    Private Const cInfoObjectName As String = "1HIDDEN"

    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub

    ''' <summary>
    ''' Returns the registered object or a newly constructed one, after CreateTypeCheck is called
    ''' with this type.
    ''' </summary>
    Public Shared Function Create() As QDmHidden
        Dim lInfoObject As QDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lInfoObject Is Nothing Then
            lInfoObject = New QDmHidden
        End If
        QDbInfoObject.CreateTypeCheck(lInfoObject, GetType(QDmHidden))
        Return CType(lInfoObject, QDmHidden)
    End Function

    Public Overrides Function LoadValues() As Boolean
        ' Runs only when the base load returns False; the empty key stands for Show, Y takes its
        ' text from the pool, and X carries a fixed English text only.
        If Not MyBase.LoadValues() Then
            CreateValue("", QDgGlobal.TextPool("295", "Show"))
            CreateValue("Y", QDgGlobal.TextPool("ZZH", "Hide"))
            CreateValue("X", "Always hide")
            Values.Loaded = True
        End If
        Return Values.Loaded
    End Function

End Class
