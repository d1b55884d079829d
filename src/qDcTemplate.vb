' Collection of QDbValueTemplate entries, a nested entry type that satisfies the collection entry
' interface with a fixed key and no-op members. The constructor marks the collection as not
' containing query elements, and every typed accessor forwards directly to the base collection.
#Region "Imports"
#End Region

Friend Class QDcTemplate
    Inherits QDcCollectionBase

    ''' <summary>
    ''' Minimal IQDCollectionEntry that holds no data. Its Dispose does nothing, and neither of its
    ''' declared events is raised anywhere in this class.
    ''' </summary>
    Public Class QDbValueTemplate
        Implements IQDCollectionEntry

        Public Property Key() As String Implements IQDCollectionEntry.Key
            Get
                ' The key is a constant and the setter discards the assigned value, so every
                ' template reports the same key.
                Return ""
            End Get
            Set(ByVal Value As String)
            End Set
        End Property


        Public Event KeyChanged As IQDCollectionEntry.KeyChangedEventHandler Implements IQDCollectionEntry.KeyChanged
        Public Event IsDisposing As IQDDisposable.IsDisposingEventHandler Implements IQDDisposable.IsDisposing

        Public Sub Dispose() Implements System.IDisposable.Dispose
        End Sub
    End Class

#Region "Initialization"
    Private Sub Init()
        ' The opposite of QDcRange, which sets this flag to True.
        IsContainingQueryElements = False
    End Sub

    Public Sub New(ByVal iDebugId As String)
        MyBase.New(iDebugId)

        Init()
    End Sub
#End Region

#Region "Collection access"
    ''' <summary>
    ''' Unlike the single-argument Add of the other typed collections here, the duplicates flag is
    ''' exposed and defaults to False.
    ''' </summary>
    Public Overloads Function Add(ByVal iValue As QDbValueTemplate, Optional ByVal iWithDuplicates As Boolean = False) As Integer
        Return MyBase.Add(iValue, iWithDuplicates)
    End Function

    Public Overloads Sub Remove(ByVal iValue As QDbValueTemplate)
        MyBase.Remove(iValue)
    End Sub

    Public Overloads Function Contains(ByVal iValue As QDbValueTemplate) As Boolean
        Return MyBase.Contains(iValue)
    End Function

    Public Overloads Sub Insert(ByVal iIndex As Integer, ByVal iValue As QDbValueTemplate, Optional ByVal iWithDuplicates As Boolean = False)
        'the additional par iWithDuplicates was added in order to maintain the function signature
        MyBase.Insert(iIndex, iValue, iWithDuplicates)

    End Sub

    ''' <summary>
    ''' Index access is forwarded to the base unchanged.
    ''' </summary>
    Default Public Overloads Property Item(ByVal iIndex As Integer) As QDbValueTemplate
        Get
            Return MyBase.Item(iIndex)
        End Get
        Set(ByVal Value As QDbValueTemplate)
            MyBase.Item(iIndex) = Value
        End Set
    End Property

    Default Public Overloads Property Item(ByVal iKey As String) As QDbValueTemplate
        Get
            Return MyBase.Item(iKey)
        End Get
        Set(ByVal Value As QDbValueTemplate)
            MyBase.Item(iKey) = Value
        End Set
    End Property

    Public Overloads Property IndexOf(ByVal iValue As QDbValueTemplate) As Integer
        Get
            Return MyBase.IndexOf(iValue)
        End Get
        Set(ByVal Value As Integer)
            MyBase.IndexOf(iValue) = Value
        End Set
    End Property
#End Region

End Class
