''' <summary>
''' Result set access modes, keyed by the QDpIsEmpty codes, with the texts of the drilldown page.
''' </summary>
Friend Class QDmIsEmpty
    Inherits QDmMetaBase

    ''' <summary>
    ''' Lookup key in QDgGlobal.InfoObjects and the name passed to the base constructor.
    ''' </summary>
    Private Const cInfoObjectName As String = "1IS_EMPTY"

    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub

    ''' <summary>
    ''' Returns the registered object or a newly built one, after CreateTypeCheck is called with
    ''' this type.
    ''' </summary>
    Public Shared Function Create() As QDmIsEmpty
        Dim lInfoObject As QDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lInfoObject Is Nothing Then
            lInfoObject = New QDmIsEmpty
        End If
        QDbInfoObject.CreateTypeCheck(lInfoObject, GetType(QDmIsEmpty))
        Return CType(lInfoObject, QDmIsEmpty)
    End Function

    Public Overrides Function LoadValues() As Boolean
        ' The digit keys 0 to 2 are created only when the base load returns False; Values.Loaded
        ' is set afterwards, so the result is True.
        If Not MyBase.LoadValues() Then
            CreateValue("0", QDgGlobal.TextPool("548", "Booked values"))
            ' Pool id 549 is also used by key P of QDmMemberAccessMode, so both entries show the
            ' same pool text.
            CreateValue("1", QDgGlobal.TextPool("549", "Characteristic relationships"))
            CreateValue("2", QDgGlobal.TextPool("550", "Master data"))
            Values.Loaded = True
        End If
        Return Values.Loaded
    End Function

End Class
