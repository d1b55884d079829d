''' <summary>
''' Property whose value is an IQDNamedObject, with typed Value, ValueDefault and ValueResolved
''' wrappers that cast through CType. IsDefault is true when the base reports no stored value. When
''' a named object is stored, IsDefault is true only if its LowHighFlag equals QDeLowHighFlag.Nil.
''' Any other stored value also counts as default.
''' </summary>
Friend Class QDpNamedObject
    Inherits QDpPropertyBase
    Sub New(ByVal iOwner As IQDCollectionEntry, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)
    End Sub

    Overrides Property IsDefault() As Boolean
        Get
            If MyBase.IsDefault Then
                Return True
            ElseIf pValue IsNot Nothing AndAlso TypeOf pValue Is IQDNamedObject Then
                Return CType(pValue, IQDNamedObject).LowHighFlag = QDeLowHighFlag.Nil
            End If
            Return True
        End Get
        Set(ByVal Value As Boolean)
            MyBase.IsDefault = Value
        End Set
    End Property

    Overloads Property Value() As IQDNamedObject
        Get
            Return CType(MyBase.Value, IQDNamedObject)
        End Get
        Set(ByVal Value As IQDNamedObject)
            MyBase.Value = Value
        End Set
    End Property

    Overloads Function ValueDefault() As IQDNamedObject
        Return CType(MyBase.ValueDefault, IQDNamedObject)
    End Function

    Overloads Function ValueResolved() As IQDNamedObject
        Return CType(MyBase.ValueResolved, IQDNamedObject)
    End Function

End Class
