''' <summary>
''' Typed collection of QDbConditionLine entries whose members forward to QDcCollectionBase. It is
''' marked as holding query elements. Its two loops hand element gathering and element exchange to
''' every contained line in collection order.
''' </summary>
Friend Class QDcConditionLine
    Inherits QDcCollectionBase
    ''' <summary>
    ''' Called by the constructor after the base is built, so the flag is set before any line is
    ''' added.
    ''' </summary>
    Private Sub Init()
        Me.IsContainingQueryElements = True
    End Sub
    Public Sub New(ByVal iDebugId As String)
        MyBase.New(iDebugId)
        Init()
    End Sub
    ''' <summary>
    ''' Duplicates are always refused here; there is no overload to allow them.
    ''' </summary>
    Public Function Add(ByVal iValue As QDbConditionLine) As Integer
        Return MyBase.Add(iValue, False)
    End Function
    Public Sub Remove(ByVal iValue As QDbConditionLine)
        MyBase.Remove(iValue)
    End Sub
    Public Overloads Function Contains(ByVal iValue As QDbConditionLine) As Boolean
        Return MyBase.Contains(iValue)
    End Function
    Public Sub Insert(ByVal iIndex As Integer, ByVal iValue As QDbConditionLine)
        MyBase.Insert(iIndex, iValue, False)
    End Sub
    Default Public Overloads Property Item(ByVal iIndex As Integer) As QDbConditionLine
        Get
            Return DirectCast(MyBase.Item(iIndex), QDbConditionLine)
        End Get
        Set(ByVal Value As QDbConditionLine)
            MyBase.Item(iIndex) = Value
        End Set
    End Property
    Default Public Overloads Property Item(ByVal iKey As String) As QDbConditionLine
        Get
            Return DirectCast(MyBase.Item(iKey), QDbConditionLine)
        End Get
        Set(ByVal Value As QDbConditionLine)
            MyBase.Item(iKey) = Value
        End Set
    End Property
    Public Overloads Property IndexOf(ByVal iValue As QDbConditionLine) As Integer
        Get
            Return MyBase.IndexOf(iValue)
        End Get
        Set(ByVal Value As Integer)
            MyBase.IndexOf(iValue) = Value
        End Set
    End Property
    ''' <summary>
    ''' cElements is one accumulator shared by all lines, so each line adds to what earlier lines
    ''' put in. iType is passed through unchanged to each line.
    ''' </summary>
    Public Sub ElementsGet(ByVal cElements As QDcElement, Optional ByVal iType As System.Type = Nothing)
        Dim vValue As QDbConditionLine
        For Each vValue In Me
            vValue.ElementsGet(cElements, iType)
        Next
    End Sub
    ''' <summary>
    ''' Each line receives the same source, target and copy info, so the exchange is applied across
    ''' every condition line of the collection.
    ''' </summary>
    Public Sub ExchangeElementDetail(ByVal iElementSource As QDbElement, ByVal iElementTarget As QDbElement, ByVal iCopyInfo As QDbCopyInfo)
        Dim vValue As QDbConditionLine
        For Each vValue In Me
            vValue.ExchangeElementDetail(iElementSource, iElementTarget, iCopyInfo)
        Next
    End Sub

End Class
