#Region "Imports"
#End Region

''' <summary>
''' Typed collection of QDbPriority entries. All members forward to QDcCollectionBase.
''' </summary>
Friend Class QDcPriority
    Inherits QDcCollectionBase

#Region "Initialization"
    ''' <summary>
    ''' Creates a new object of QDcPriority
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(ByVal iDebugId As String)
        MyBase.New(iDebugId)

    End Sub
#End Region

#Region "Collection access"
    ''' <summary>
    ''' Adds a new node (QDbPriority), if not already added, to the collection
    ''' </summary>
    ''' <param name="iValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overloads Function Add(ByVal iValue As QDbPriority, Optional ByVal iWithDuplicates As Boolean = False) As Integer
        Return MyBase.Add(iValue, iWithDuplicates)
    End Function

    ''' <summary>
    ''' Removes a node (QDbPriority) from the collection
    ''' </summary>
    ''' <param name="iValue"></param>
    ''' <remarks></remarks>
    Public Overloads Sub Remove(ByVal iValue As QDbPriority)
        MyBase.Remove(iValue)
    End Sub

    Public Overloads Function Contains(ByVal iValue As QDbPriority) As Boolean
        Return MyBase.Contains(iValue)
    End Function

    Public Overloads Sub Insert(ByVal iIndex As Integer, ByVal iValue As QDbPriority)
        ' Insert takes no flag and always passes False. Call the three-argument overload to
        ' choose otherwise.
        Insert(iIndex, iValue, False)
    End Sub

    Default Public Overloads Property Item(ByVal iIndex As Integer) As QDbPriority
        Get
            Return MyBase.Item(iIndex)
        End Get
        Set(ByVal Value As QDbPriority)
            MyBase.Item(iIndex) = Value
        End Set
    End Property

    Default Public Overloads Property Item(ByVal iKey As String) As QDbPriority
        Get
            Return MyBase.Item(iKey)
        End Get
        Set(ByVal Value As QDbPriority)
            MyBase.Item(iKey) = Value
        End Set
    End Property

    Public Overloads Property IndexOf(ByVal iValue As QDbPriority) As Integer
        Get
            Return MyBase.IndexOf(iValue)
        End Get
        Set(ByVal Value As Integer)
            MyBase.IndexOf(iValue) = Value
        End Set
    End Property
#End Region

End Class
