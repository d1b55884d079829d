''' <summary>
''' Visibility property with a restricted set of values. "#" marks the default, "" shows, "Y" hides
''' and "X" hides strongly. The pValue setter returns early when the new object is the same
''' reference as the current one. Otherwise it stores the value through the base and, if the owner
''' is a QDbElement, asks that element to redisplay its text only. ValueInitial gives "#" when the
''' new-default capability is on and "" otherwise. ValuesAllowed loads the metadata values first,
''' then always offers Show and VeryHidden, and offers Hidden only when the owner is not an IQDCell.
''' Checks apply to structure members, cells, and restricted or calculated key figures.
''' </summary>
Friend Class QDpHidden
    Inherits QDpEnumeratorBaseNewDefault

    Private Const cPropertyName As String = "Hidden"

    Public Const [Default] As String = "#"
    Public Const Show As String = ""
    Public Const Hidden As String = "Y"
    Public Const VeryHidden As String = "X"

    Protected Overrides Sub Init()
        pValuesAllowedRestricted = True
        pCharacteristic = QDmMetaBase.MetaHidden
        pDisplayText = QDgGlobal.TextPool("304", cPropertyName)
    End Sub

    Sub New(ByVal iOwner As IQDNamedObject)
        MyBase.New(iOwner, cPropertyName)
    End Sub

    Sub New(ByVal iOwner As IQDNamedObject, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)
    End Sub

    'the OLAP text needs to be updated in case of an element
    Protected Overloads Overrides Property pValue() As Object
        Get
            Return MyBase.pValue
        End Get
        Set(ByVal Value As Object)
            If Value Is MyBase.pValue Then
                Return
            End If
            MyBase.pValue = Value
            If TypeOf pOwner Is QDbElement Then
                CType(pOwner, QDbElement).OnRedisplayNecessary(QDaChangeDetailEventArgs.TextOnly)
            End If
        End Set
    End Property

    Protected Overrides Function ValueInitial() As String
        If Not QDgCapabilities.IsNewPropertyDefaultValue() Then
            Return Show
        Else
            Return [Default]
        End If
    End Function

    Public Overrides Function ValuesAllowed() As QDcValue
        Dim lMeta As QDmHidden = QDmMetaBase.MetaHidden
        Dim lValue As New QDcValue(lMeta, "QDpHidden::ValuesAllowed")
        lMeta.GetValues(False)
        lValue.Add(lMeta.Values.Item(Show), True)
        lValue.Add(lMeta.Values.Item(VeryHidden), True)
        If Not TypeOf pOwner Is IQDCell Then
            lValue.Add(lMeta.Values.Item(Hidden), True)
        End If
        Return lValue
    End Function

    Public Overrides Function IsCheckAllowed() As Boolean
        Return QDgGlobal.TypeChecks.IsStructureMember(pOwner) OrElse _
               QDgGlobal.TypeChecks.IsCell(pOwner) OrElse _
               QDgGlobal.TypeChecks.IsRestrictedKeyfigure(pOwner) OrElse _
               QDgGlobal.TypeChecks.IsCalculatedKeyfigure(pOwner)
    End Function

End Class
