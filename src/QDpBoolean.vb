''' <summary>
''' Boolean view of a base property: Value, ValueDefault and ValueResolved convert the stored object
''' with CBool, so a default with no value reads as False. AbapValue turns True into "X" and False
''' into a single space, and on assignment yields True only when the normalized text equals "X".
''' </summary>
Friend Class QDpBoolean
    Inherits QDpPropertyBase

    Sub New(ByVal iOwner As IQDCollectionEntry, ByVal iPropertyName As String)
        MyBase.New(iOwner, iPropertyName)
    End Sub

    Overloads Property Value() As Boolean
        Get
            Return CBool(MyBase.Value)
        End Get
        Set(ByVal Value As Boolean)
            MyBase.Value = Value
        End Set
    End Property

    Overloads Function ValueDefault() As Boolean
        Return CBool(MyBase.ValueDefault)
    End Function

    Overloads Function ValueResolved() As Boolean
        Return CBool(MyBase.ValueResolved)
    End Function

    Overridable Property AbapValue() As String
        Get
            If Value Then
                Return "X"
            Else
                Return " "
            End If
        End Get
        Set(ByVal Value As String)
            Me.Value = (QDgGlobal.Normalize(Value) = "X")
        End Set
    End Property

End Class
