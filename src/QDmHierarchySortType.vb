''' <summary>
''' Sort types of a hierarchy: H (QDpHierarchySortType.AsSelectedInHierarchy) beside the key and
''' text of QDmSortType.
''' </summary>
Friend Class QDmHierarchySortType
    Inherits QDmMetaBase

    ''' <summary>
    ''' Lookup key in QDgGlobal.InfoObjects, also handed to the base constructor.
    ''' </summary>
    Private Const cInfoObjectName As String = "1HIERARCHY_SORT_TYPE"

    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub

    ''' <summary>
    ''' Reuses a registered object when there is one, else constructs it; CreateTypeCheck runs with
    ''' this type before CType.
    ''' </summary>
    Public Shared Function Create() As QDmHierarchySortType
        Dim lInfoObject As QDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lInfoObject Is Nothing Then
            lInfoObject = New QDmHierarchySortType
        End If
        QDbInfoObject.CreateTypeCheck(lInfoObject, GetType(QDmHierarchySortType))
        Return CType(lInfoObject, QDmHierarchySortType)
    End Function

    Public Overrides Function LoadValues() As Boolean
        ' Runs only when the base load returns False; H is created before K and T.
        If Not MyBase.LoadValues() Then
            CreateValue("H", QDgGlobal.TextPool("422", "As in Hierarchy"))
            ' Pool id 214 is the same id QDmReplaceAttribute uses for its key entry.
            CreateValue("K", QDgGlobal.TextPool("214", "Key"))
            CreateValue("T", QDgGlobal.TextPool("121", "Text"))
            Values.Loaded = True
        End If
        Return Values.Loaded
    End Function

End Class
