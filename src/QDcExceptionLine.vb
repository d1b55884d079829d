''' <summary>
''' Typed collection of QDbExceptionValue entries whose members forward to QDcCollectionBase. It is
''' marked as holding query elements and lets each value add its elements to a shared result.
''' </summary>
Friend Class QDcExceptionLine
    Inherits QDcCollectionBase
    ''' <summary>
    ''' Run from the constructor once the base exists.
    ''' </summary>
    Private Sub Init()
        Me.IsContainingQueryElements = True
    End Sub
    Public Sub New(ByVal iDebugId As String)
        MyBase.New(iDebugId)
        Init()
    End Sub
    ''' <summary>
    ''' Duplicates are always refused, and Insert likewise passes False.
    ''' </summary>
    Public Function Add(ByVal iValue As QDbExceptionValue) As Integer
        Return MyBase.Add(iValue, False)
    End Function
    Public Sub Remove(ByVal iValue As QDbExceptionValue)
        MyBase.Remove(iValue)
    End Sub
    Public Overloads Function Contains(ByVal iValue As QDbExceptionValue) As Boolean
        Return MyBase.Contains(iValue)
    End Function
    Public Sub Insert(ByVal iIndex As Integer, ByVal iValue As QDbExceptionValue)
        MyBase.Insert(iIndex, iValue, False)
    End Sub
    ''' <summary>
    ''' The string indexer looks up by key in the base; the cast fails if the stored entry is of
    ''' another type.
    ''' </summary>
    Default Public Overloads Property Item(ByVal iIndex As Integer) As QDbExceptionValue
        Get
            Return DirectCast(MyBase.Item(iIndex), QDbExceptionValue)
        End Get
        Set(ByVal Value As QDbExceptionValue)
            MyBase.Item(iIndex) = Value
        End Set
    End Property
    Default Public Overloads Property Item(ByVal iKey As String) As QDbExceptionValue
        Get
            Return DirectCast(MyBase.Item(iKey), QDbExceptionValue)
        End Get
        Set(ByVal Value As QDbExceptionValue)
            MyBase.Item(iKey) = Value
        End Set
    End Property
    Public Overloads Property IndexOf(ByVal iValue As QDbExceptionValue) As Integer
        Get
            Return MyBase.IndexOf(iValue)
        End Get
        Set(ByVal Value As Integer)
            MyBase.IndexOf(iValue) = Value
        End Set
    End Property
    ''' <summary>
    ''' cElements collects across all values in collection order; iType goes unchanged to each
    ''' value's own ElementsGet.
    ''' </summary>
    Public Sub ElementsGet(ByVal cElements As QDcElement, Optional ByVal iType As System.Type = Nothing)
        Dim vValue As QDbExceptionValue
        For Each vValue In Me
            vValue.ElementsGet(cElements, iType)
        Next
    End Sub
End Class
