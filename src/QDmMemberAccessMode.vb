''' <summary>
''' Member access read modes, keyed by the QDpMemberAccessMode codes, with the texts of the
''' drilldown page.
''' </summary>
Friend Class QDmMemberAccessMode
    Inherits QDmMetaBase

    ''' <summary>
    ''' Lookup key in QDgGlobal.InfoObjects, also given to the base constructor.
    ''' </summary>
    Private Const cInfoObjectName As String = "1MEMBER_ACCESS_MODE"

    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub

    ''' <summary>
    ''' Reuses the registered object if the lookup finds one, otherwise constructs it;
    ''' CreateTypeCheck sees it before the cast.
    ''' </summary>
    Public Shared Function Create() As QDmMemberAccessMode
        Dim lInfoObject As QDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lInfoObject Is Nothing Then
            lInfoObject = New QDmMemberAccessMode
        End If
        QDbInfoObject.CreateTypeCheck(lInfoObject, GetType(QDmMemberAccessMode))
        Return CType(lInfoObject, QDmMemberAccessMode)
    End Function

    Public Overrides Function LoadValues() As Boolean
        ' Entries are added only when the base load returns False; each asks TextPool for a pool
        ' id with an English text beside it.
        If Not MyBase.LoadValues() Then
            CreateValue("Q", QDgGlobal.TextPool("553", "Only posted values for navigation"))
            CreateValue("D", QDgGlobal.TextPool("554", "Only values in InfoProvider"))
            CreateValue("M", QDgGlobal.TextPool("555", "Values in master data table"))
            ' Reuses pool id 549 from key 1 of QDmIsEmpty, so the two entries share one text.
            CreateValue("P", QDgGlobal.TextPool("549", "Characteristic relationships"))
            Values.Loaded = True
        End If
        Return Values.Loaded
    End Function

End Class
