''' <summary>
''' Wraps the base collection so it takes and returns IQDNamedObject entries. Each member forwards
''' straight to the base collection and adds no checks, ownership or refresh of its own.
''' </summary>
Friend Class QDcNamedObject
    Inherits QDcCollectionBase

#Region "Initialization"
    ''' <summary>
    ''' Creates a new object of QDcNamedObject
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(ByVal iDebugId As String)
        MyBase.New(iDebugId)
    End Sub
#End Region

#Region "Collection access"
    Public Overloads Function Add(ByVal iValue As IQDNamedObject) As Integer
        ' Passes False as the duplicates flag to the base Add.
        Return Add(iValue, False)
    End Function

    Public Shadows Sub Remove(ByVal iValue As IQDNamedObject)
        MyBase.Remove(iValue)
    End Sub

    Public Shadows Function Contains(ByVal iValue As IQDNamedObject) As Boolean
        Return MyBase.Contains(iValue)
    End Function

    Public Overloads Sub Insert(ByVal iIndex As Integer, ByVal iValue As IQDNamedObject)
        ' Routes through the three-argument Insert with the duplicates flag off, matching Add.
        Insert(iIndex, iValue, False)
    End Sub

    Default Public Shadows Property Item(ByVal iIndex As Integer) As IQDNamedObject
        Get
            Return MyBase.Item(iIndex)
        End Get
        Set(ByVal Value As IQDNamedObject)
            MyBase.Item(iIndex) = Value
        End Set
    End Property

    ''' <summary>
    ''' The key goes to the base unchanged, with no case folding.
    ''' </summary>
    Default Public Shadows Property Item(ByVal iKey As String) As IQDNamedObject
        Get
            Return MyBase.Item(iKey)
        End Get
        Set(ByVal Value As IQDNamedObject)
            MyBase.Item(iKey) = Value
        End Set
    End Property

    ''' <summary>
    ''' Assigning to IndexOf hands the entry and the new index to the base collection; the getter
    ''' simply reports the entry's position.
    ''' </summary>
    Public Shadows Property IndexOf(ByVal iValue As IQDNamedObject) As Integer
        Get
            Return MyBase.IndexOf(iValue)
        End Get
        Set(ByVal Value As Integer)
            MyBase.IndexOf(iValue) = Value
        End Set
    End Property
#End Region
End Class
