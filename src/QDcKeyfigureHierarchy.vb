''' <summary>
''' Typed wrapper over QDcCollectionBase for QDbKeyfigureHierarchy entries. Every member only casts
''' and forwards to the base, so ordering and key lookup are handled by the base.
''' </summary>
Friend Class QDcKeyfigureHierarchy
    Inherits QDcCollectionBase
    Public Sub New(ByVal iDebugId As String)
        MyBase.New(iDebugId)
    End Sub
    ''' <summary>
    ''' Duplicates are refused by default; passing True lets the same node be added again, while
    ''' Insert always passes False.
    ''' </summary>
    Public Function Add(ByVal iValue As QDbKeyfigureHierarchy, Optional ByVal iWithDuplicates As Boolean = False) As Integer
        Return MyBase.Add(iValue, iWithDuplicates)
    End Function
    Public Sub Remove(ByVal iValue As QDbKeyfigureHierarchy)
        MyBase.Remove(iValue)
    End Sub
    Public Function Contains(ByVal iValue As QDbKeyfigureHierarchy) As Boolean
        Return MyBase.Contains(iValue)
    End Function
    Public Sub Insert(ByVal iIndex As Integer, ByVal iValue As QDbKeyfigureHierarchy)
        MyBase.Insert(iIndex, iValue, False)
    End Sub
    ''' <summary>
    ''' DirectCast throws if the stored entry is not a QDbKeyfigureHierarchy.
    ''' </summary>
    Default Public Overloads Property Item(ByVal iIndex As Integer) As QDbKeyfigureHierarchy
        Get
            Return DirectCast(MyBase.Item(iIndex), QDbKeyfigureHierarchy)
        End Get
        Set(ByVal Value As QDbKeyfigureHierarchy)
            MyBase.Item(iIndex) = Value
        End Set
    End Property
    Default Public Overloads Property Item(ByVal iKey As String) As QDbKeyfigureHierarchy
        Get
            Return DirectCast(MyBase.Item(iKey), QDbKeyfigureHierarchy)
        End Get
        Set(ByVal Value As QDbKeyfigureHierarchy)
            MyBase.Item(iKey) = Value
        End Set
    End Property
    ''' <summary>
    ''' Getter and setter both forward to the base for the given node.
    ''' </summary>
    Public Overloads Property IndexOf(ByVal iValue As QDbKeyfigureHierarchy) As Integer
        Get
            Return MyBase.IndexOf(iValue)
        End Get
        Set(ByVal Value As Integer)
            MyBase.IndexOf(iValue) = Value
        End Set
    End Property
End Class
