''' <summary>
''' Typed collection of characteristics. Item uses DirectCast and throws for entries of another
''' type.
''' </summary>
Friend Class QDcCharacteristic
    Inherits QDcInfoObject
    ''' <summary>
    ''' The identifier is only handed to the base constructor; this class adds no fields of its own,
    ''' so all storage and lookup happen in the base collection.
    ''' </summary>
    Public Sub New(ByVal iDebugId As String)
        MyBase.New(iDebugId)
    End Sub
    Public Overloads Function Add(ByVal iValue As QDbCharacteristic) As Integer
        ' The one-argument Add rejects duplicates. Use the overload to allow them.
        Return MyBase.Add(iValue, False)
    End Function
    ''' <summary>
    ''' The duplicate flag is passed through unchanged, so both the duplicate check and the returned
    ''' integer come from the base Add.
    ''' </summary>
    Public Overloads Function Add(ByVal iValue As QDbCharacteristic, ByVal iWithDuplicates As Boolean) As Integer
        Return MyBase.Add(iValue, iWithDuplicates)
    End Function
    Public Sub Remove(ByVal iValue As QDbCharacteristic)
        MyBase.Remove(iValue)
    End Sub
    Public Overloads Function Contains(ByVal iValue As QDbCharacteristic) As Boolean
        Return MyBase.Contains(iValue)
    End Function
    Public Overloads Sub Insert(ByVal iIndex As Integer, ByVal iValue As QDbCharacteristic)
        MyBase.Insert(iIndex, iValue)
    End Sub
    ''' <summary>
    ''' The setter accepts only QDbCharacteristic, so values written through this class always pass
    ''' the getter's cast.
    ''' </summary>
    Default Public Overloads Property Item(ByVal iIndex As Integer) As QDbCharacteristic
        Get
            Return DirectCast(MyBase.Item(iIndex), QDbCharacteristic)
        End Get
        Set(ByVal Value As QDbCharacteristic)
            MyBase.Item(iIndex) = Value
        End Set
    End Property
    ''' <summary>
    ''' The base collection resolves the string key; this overload only narrows the parameter and
    ''' result types.
    ''' </summary>
    Default Public Overloads Property Item(ByVal iKey As String) As QDbCharacteristic
        Get
            Return DirectCast(MyBase.Item(iKey), QDbCharacteristic)
        End Get
        Set(ByVal Value As QDbCharacteristic)
            MyBase.Item(iKey) = Value
        End Set
    End Property
    ''' <summary>
    ''' Both the getter and the setter forward to the base IndexOf, keyed by the given value.
    ''' </summary>
    Public Overloads Property IndexOf(ByVal iValue As QDbCharacteristic) As Integer
        Get
            Return MyBase.IndexOf(iValue)
        End Get
        Set(ByVal Value As Integer)
            MyBase.IndexOf(iValue) = Value
        End Set
    End Property
End Class
