''' <summary>
''' Typed view over the base collection for QDcElementMeta entries, so each entry is itself a
''' collection. The constructor also sets Bold, and every accessor forwards to the base unchanged.
''' </summary>
Friend Class QDcNodeMeta
    Inherits QDcCollectionBase

#Region "Initialization"
    ''' <summary>
    ''' Creates a new object of QDcNodeMeta
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New(ByVal iDebugId As String)
        MyBase.New(iDebugId)
        ' Bold is set once at construction; nothing else in this class changes it.
        Bold = True

    End Sub
#End Region

#Region "Collection access"
    Public Overloads Function Add(ByVal iValue As QDcElementMeta) As Integer
        ' Passes False as the duplicates flag to the base Add.
        Return Add(iValue, False)
    End Function

    Public Shadows Sub Remove(ByVal iValue As QDcElementMeta)
        MyBase.Remove(iValue)
    End Sub

    Public Shadows Function Contains(ByVal iValue As QDcElementMeta) As Boolean
        Return MyBase.Contains(iValue)
    End Function

    Public Overloads Sub Insert(ByVal iIndex As Integer, ByVal iValue As QDcElementMeta)
        ' Uses the three-argument Insert with the duplicates flag off, like Add.
        Insert(iIndex, iValue, False)
    End Sub

    Default Public Shadows Property Item(ByVal iIndex As Integer) As QDcElementMeta
        Get
            Return MyBase.Item(iIndex)
        End Get
        Set(ByVal Value As QDcElementMeta)
            MyBase.Item(iIndex) = Value
        End Set
    End Property

    ''' <summary>
    ''' The key reaches the base as given, with no case folding.
    ''' </summary>
    Default Public Shadows Property Item(ByVal iKey As String) As QDcElementMeta
        Get
            Return MyBase.Item(iKey)
        End Get
        Set(ByVal Value As QDcElementMeta)
            MyBase.Item(iKey) = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting IndexOf passes the entry and its new index to the base collection.
    ''' </summary>
    Public Shadows Property IndexOf(ByVal iValue As QDcElementMeta) As Integer
        Get
            Return MyBase.IndexOf(iValue)
        End Get
        Set(ByVal Value As Integer)
            MyBase.IndexOf(iValue) = Value
        End Set
    End Property
#End Region

End Class
