''' <summary>
''' Cell restriction operators, with the texts that QDpExceptionCellRestrictionOperator.Text shows
''' for them.
''' </summary>
Friend Class QDmExceptionCellRestrictionOperator
    Inherits QDmMetaBase

    ''' <summary>
    ''' Lookup key in QDgGlobal.InfoObjects, also passed to the base constructor.
    ''' </summary>
    Private Const cInfoObjectName As String = "1EXCEPTION_CELL_RESTRICTION_OPERATOR"

    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub

    ''' <summary>
    ''' Reuses a registered object when the lookup finds one, otherwise builds it; either way
    ''' CreateTypeCheck is called with this type before the cast.
    ''' </summary>
    Public Shared Function Create() As QDmExceptionCellRestrictionOperator
        Dim lInfoObject As QDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lInfoObject Is Nothing Then
            lInfoObject = New QDmExceptionCellRestrictionOperator
        End If
        QDbInfoObject.CreateTypeCheck(lInfoObject, GetType(QDmExceptionCellRestrictionOperator))
        Return CType(lInfoObject, QDmExceptionCellRestrictionOperator)
    End Function

    Public Overrides Function LoadValues() As Boolean
        ' Entries are created only when the base load returns False; each text is asked of
        ' QDgGlobal.TextPool with a pool id and an English text beside it.
        If Not MyBase.LoadValues() Then
            ' Pool id 512 is also the one QDmStructureAll uses for its ALL entry, so both ask
            ' TextPool for the same text.
            CreateValue("AL", QDgGlobal.TextPool("512", "Everything"))
            CreateValue("AG", QDgGlobal.TextPool("513", "Totals only"))
            CreateValue("NA", QDgGlobal.TextPool("514", "Everything except totals"))
            CreateValue("EQ", QDgGlobal.TextPool("515", "Fixed value"))
            CreateValue("HL", QDgGlobal.TextPool("516", "Level"))
            Values.Loaded = True
        End If
        Return Values.Loaded
    End Function

End Class
