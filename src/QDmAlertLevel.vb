''' <summary>
''' The nine alert levels of QDpAlertLevel, with the texts that QDpAlertLevel.Text shows for them.
''' </summary>
Friend Class QDmAlertLevel
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "1ALERT_LEVEL"

    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub

    ''' <summary>
    ''' Returns the object already held in QDgGlobal.InfoObjects under this name, and makes a new
    ''' one only when that lookup gives Nothing; either way the result passes CreateTypeCheck before
    ''' the cast.
    ''' </summary>
    Public Shared Function Create() As QDmAlertLevel
        Dim lInfoObject As QDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lInfoObject Is Nothing Then
            lInfoObject = New QDmAlertLevel
        End If
        QDbInfoObject.CreateTypeCheck(lInfoObject, GetType(QDmAlertLevel))
        Return CType(lInfoObject, QDmAlertLevel)
    End Function

    Public Overrides Function LoadValues() As Boolean
        ' The fixed list is built only when the base load fails; keys 01 to 09 run Good 1 to 3,
        ' Critical 1 to 3, then Bad 1 to 3, each text coming from the text pool with the English
        ' text as default.
        If Not MyBase.LoadValues() Then
            CreateValue("01", QDgGlobal.TextPool("480", "Good 1"))
            CreateValue("02", QDgGlobal.TextPool("481", "Good 2"))
            CreateValue("03", QDgGlobal.TextPool("482", "Good 3"))
            CreateValue("04", QDgGlobal.TextPool("486", "Critical 1"))
            CreateValue("05", QDgGlobal.TextPool("487", "Critical 2"))
            CreateValue("06", QDgGlobal.TextPool("488", "Critical 3"))
            CreateValue("07", QDgGlobal.TextPool("483", "Bad 1"))
            CreateValue("08", QDgGlobal.TextPool("484", "Bad 2"))
            CreateValue("09", QDgGlobal.TextPool("485", "Bad 3"))
            Values.Loaded = True
        End If
        Return Values.Loaded
    End Function

End Class
