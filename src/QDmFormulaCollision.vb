''' <summary>
''' Formula collision settings, keyed by the QDpFormulaCollision codes.
''' </summary>
Friend Class QDmFormulaCollision
    Inherits QDmMetaBase

    ''' <summary>
    ''' Lookup key in QDgGlobal.InfoObjects, also given to the base constructor.
    ''' </summary>
    Private Const cInfoObjectName As String = "1FORMULA_COLLISION"

    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub

    ''' <summary>
    ''' Reuses the registered object if found, else builds it; CreateTypeCheck runs on the result
    ''' before the cast.
    ''' </summary>
    Public Shared Function Create() As QDmFormulaCollision
        Dim lInfoObject As QDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lInfoObject Is Nothing Then
            lInfoObject = New QDmFormulaCollision
        End If
        QDbInfoObject.CreateTypeCheck(lInfoObject, GetType(QDmFormulaCollision))
        Return CType(lInfoObject, QDmFormulaCollision)
    End Function

    Public Overrides Function LoadValues() As Boolean
        ' Entries are added only when the base load returns False; Values.Loaded is then set so
        ' the function returns True.
        If Not MyBase.LoadValues() Then
            ' Key 3 (Standard) is created before 1 and 2, so the entries are not in key order.
            CreateValue("3", "Standard")
            CreateValue("1", "Result of this formula")
            CreateValue("2", "Result of the competing formula")
            Values.Loaded = True
        End If
        Return Values.Loaded
    End Function

End Class
