''' <summary>
''' The characteristic assignments of a condition, keyed by the QDpCharacteristicAssignment codes.
''' </summary>
Friend Class QDmCharacteristicAssignment
    Inherits QDmMetaBase

    Private Const cInfoObjectName As String = "1CHARACTERISTIC_ASSIGNMENT"

    ''' <summary>
    ''' This is the same name the constructor hands to the base and Create uses for the registry
    ''' lookup.
    ''' </summary>
    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    ''' <summary>
    ''' The constructor is protected, so outside code gets instances through Create.
    ''' </summary>
    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub

    Public Shared Function Create() As QDmCharacteristicAssignment
        Dim lInfoObject As QDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lInfoObject Is Nothing Then
            lInfoObject = New QDmCharacteristicAssignment
        End If
        QDbInfoObject.CreateTypeCheck(lInfoObject, GetType(QDmCharacteristicAssignment))
        Return CType(lInfoObject, QDmCharacteristicAssignment)
    End Function

    Public Overrides Function LoadValues() As Boolean
        ' When the base load reports nothing loaded, four fixed entries are created with literal
        ' texts, not text pool lookups, and Values.Loaded is set so the function returns True.
        If Not MyBase.LoadValues() Then
            CreateValue("", "All characteristics in the drilldown, each on its own")
            CreateValue("1ROW", "Most detailed characteristic along the rows")
            CreateValue("1COLUMN", "Most detailed characteristic along the columns")
            CreateValue("CHARACTERISTIC_COMBINATION", "Single characteristics and characteristic combinations")
            Values.Loaded = True
        End If
        ' The result is True when the base load succeeded or after the fallback above filled the
        ' list.
        Return Values.Loaded
    End Function

End Class
