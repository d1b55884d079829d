''' <summary>
''' Typed collection of QDbWhereUsedInfo entries, marked as holding query elements. A convenience
''' Add wraps an element and a where-used type in a new entry.
''' </summary>
Friend Class QDcWhereUsedInfo
    Inherits QDcCollectionBase
    ''' <summary>
    ''' Set by the constructor right after the base is built.
    ''' </summary>
    Private Sub Init()
        Me.IsContainingQueryElements = True
    End Sub
    Public Sub New(ByVal iDebugId As String)
        MyBase.New(iDebugId)
        Init()
    End Sub
    ''' <summary>
    ''' Duplicates are refused by default, but the two-argument overload at the end always allows
    ''' them.
    ''' </summary>
    Public Function Add(ByVal iValue As QDbWhereUsedInfo, Optional ByVal iWithDuplicates As Boolean = False) As Integer
        Return MyBase.Add(iValue, iWithDuplicates)
    End Function
    Public Sub Remove(ByVal iValue As QDbWhereUsedInfo)
        MyBase.Remove(iValue)
    End Sub
    Public Function Contains(ByVal iValue As QDbWhereUsedInfo) As Boolean
        Return MyBase.Contains(iValue)
    End Function
    Public Sub Insert(ByVal iIndex As Integer, ByVal iValue As QDbWhereUsedInfo)
        MyBase.Insert(iIndex, iValue, False)
    End Sub
    Default Public Overloads Property Item(ByVal iIndex As Integer) As QDbWhereUsedInfo
        Get
            Return DirectCast(MyBase.Item(iIndex), QDbWhereUsedInfo)
        End Get
        Set(ByVal Value As QDbWhereUsedInfo)
            MyBase.Item(iIndex) = Value
        End Set
    End Property
    Default Public Overloads Property Item(ByVal iKey As String) As QDbWhereUsedInfo
        Get
            Return DirectCast(MyBase.Item(iKey), QDbWhereUsedInfo)
        End Get
        Set(ByVal Value As QDbWhereUsedInfo)
            MyBase.Item(iKey) = Value
        End Set
    End Property
    Public Overloads Property IndexOf(ByVal iValue As QDbWhereUsedInfo) As Integer
        Get
            Return MyBase.IndexOf(iValue)
        End Get
        Set(ByVal Value As Integer)
            MyBase.IndexOf(iValue) = Value
        End Set
    End Property
    ''' <summary>
    ''' Each call creates a fresh QDbWhereUsedInfo and adds it with duplicates allowed, so recording
    ''' the same element and type twice yields two entries. The base's return value is passed back.
    ''' </summary>
    Public Function Add(ByVal iElement As QDbElement, ByVal iWhereUsedType As QDeWhereUsedType) As Integer
        Dim vReturn As Integer
        vReturn = Me.Add(New QDbWhereUsedInfo(iWhereUsedType, iElement), True)
        Return vReturn
    End Function
End Class
