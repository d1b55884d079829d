''' <summary>
''' Drill states, keyed by the QDpDrillstate codes.
''' </summary>
Friend Class QDmDrillstate
    Inherits QDmMetaBase

    ''' <summary>
    ''' Key under which this object is looked up in QDgGlobal.InfoObjects; the base constructor
    ''' receives the same name.
    ''' </summary>
    Private Const cInfoObjectName As String = "1DRILL_STATE"

    Protected Overrides ReadOnly Property InfoObjectName() As String
        Get
            Return cInfoObjectName
        End Get
    End Property

    Protected Sub New()
        MyBase.New(cInfoObjectName)
    End Sub

    ''' <summary>
    ''' Returns the object already registered under cInfoObjectName, or constructs a new one when
    ''' the lookup yields Nothing; CreateTypeCheck receives the result and the expected type before
    ''' the CType cast.
    ''' </summary>
    Public Shared Function Create() As QDmDrillstate
        Dim lInfoObject As QDbInfoObject = QDgGlobal.InfoObjects.Item(cInfoObjectName)
        If lInfoObject Is Nothing Then
            lInfoObject = New QDmDrillstate
        End If
        QDbInfoObject.CreateTypeCheck(lInfoObject, GetType(QDmDrillstate))
        Return CType(lInfoObject, QDmDrillstate)
    End Function

    Public Overrides Function LoadValues() As Boolean
        ' The three one-letter codes are created only when the base load returns False; setting
        ' Values.Loaded afterwards makes the function return True on that path.
        If Not MyBase.LoadValues() Then
            CreateValue("E", "Expanded")
            CreateValue("C", "Collapsed")
            CreateValue("L", "Leaf")
            Values.Loaded = True
        End If
        Return Values.Loaded
    End Function

End Class
