''' <summary>
''' Planning on hierarchy nodes, keyed by the QDpHierarchyDisaggregation codes.
''' </summary>
Friend Class QDmHierarchyDisaggregation
    Inherits QDmMetaBase

    ''' <summary>
    ''' Lookup key in QDgGlobal.InfoObjects and the name given to the base constructor.
    ''' </summary>
    Private Const cInfoObjectName As String = "1HIERARCHY_DISAGGREGATION"

    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub

    ''' <summary>
    ''' Gives back the registered object if the lookup finds one, otherwise a new one, after
    ''' CreateTypeCheck is called with this type.
    ''' </summary>
    Public Shared Function Create() As QDmHierarchyDisaggregation
        Dim lInfoObject As QDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lInfoObject Is Nothing Then
            lInfoObject = New QDmHierarchyDisaggregation
        End If
        QDbInfoObject.CreateTypeCheck(lInfoObject, GetType(QDmHierarchyDisaggregation))
        Return CType(lInfoObject, QDmHierarchyDisaggregation)
    End Function

    Public Overrides Function LoadValues() As Boolean
        ' Entries are created only when the base load returns False, and Values.Loaded is set
        ' afterwards so this path returns True.
        If Not MyBase.LoadValues() Then
            ' Only key 0 takes its text from the pool; keys 1 to 3 carry fixed English texts.
            CreateValue("0", QDgGlobal.TextPool("571", "No Disaggregation"))
            CreateValue("1", "Bottom up")
            CreateValue("2", "Top down, nearest level")
            CreateValue("3", "Top down, all levels")
            Values.Loaded = True
        End If
        Return Values.Loaded
    End Function

End Class
