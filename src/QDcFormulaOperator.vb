''' <summary>
''' Typed wrapper over QDcCollectionBase for QDbFormulaOperator entries; every member casts or
''' forwards to the base, and no query-element flag is set here.
''' </summary>
Friend Class QDcFormulaOperator
    Inherits QDcCollectionBase
    Public Sub New(ByVal iDebugId As String)
        MyBase.New(iDebugId)
    End Sub
    ''' <summary>
    ''' Duplicates are always refused, and Insert also passes False.
    ''' </summary>
    Public Function Add(ByVal iValue As QDbFormulaOperator) As Integer
        Return MyBase.Add(iValue, False)
    End Function
    Public Sub Remove(ByVal iValue As QDbFormulaOperator)
        MyBase.Remove(iValue)
    End Sub
    Public Overloads Function Contains(ByVal iValue As QDbFormulaOperator) As Boolean
        Return MyBase.Contains(iValue)
    End Function
    Public Sub Insert(ByVal iIndex As Integer, ByVal iValue As QDbFormulaOperator)
        MyBase.Insert(iIndex, iValue, False)
    End Sub
    ''' <summary>
    ''' DirectCast throws if the stored entry is not a QDbFormulaOperator.
    ''' </summary>
    Default Public Overloads Property Item(ByVal iIndex As Integer) As QDbFormulaOperator
        Get
            Return DirectCast(MyBase.Item(iIndex), QDbFormulaOperator)
        End Get
        Set(ByVal Value As QDbFormulaOperator)
            MyBase.Item(iIndex) = Value
        End Set
    End Property
    ''' <summary>
    ''' Key-based lookup is done entirely by the base.
    ''' </summary>
    Default Public Overloads Property Item(ByVal iKey As String) As QDbFormulaOperator
        Get
            Return DirectCast(MyBase.Item(iKey), QDbFormulaOperator)
        End Get
        Set(ByVal Value As QDbFormulaOperator)
            MyBase.Item(iKey) = Value
        End Set
    End Property
    ''' <summary>
    ''' Both getter and setter forward to the base's IndexOf for the given operator.
    ''' </summary>
    Public Overloads Property IndexOf(ByVal iValue As QDbFormulaOperator) As Integer
        Get
            Return MyBase.IndexOf(iValue)
        End Get
        Set(ByVal Value As Integer)
            MyBase.IndexOf(iValue) = Value
        End Set
    End Property
End Class
