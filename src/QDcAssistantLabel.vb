''' <summary>
''' Typed collection of QDuAssistantLabel entries over QDcCollectionBase that raises AfterInsert
''' whenever the base reports a completed insertion. Add, Insert, Remove, Contains, the Item
''' indexers and IndexOf only cast and forward to the base, so storage, key lookup and duplicate
''' handling all live there. Subscribers to AfterInsert receive this collection as the source along
''' with the inserted label.
''' </summary>
Friend Class QDcAssistantLabel
    Inherits QDcCollectionBase
    Event AfterInsert(ByVal iSource As Object, ByVal iAssistantLabel As QDuAssistantLabel)
    Protected Overridable Sub OnAfterInsert(ByVal iAssistantLabel As QDuAssistantLabel)
        RaiseEvent AfterInsert(Me, iAssistantLabel)
    End Sub
    ''' <summary>
    ''' Runs after the base has stored the entry. The cast assumes only QDuAssistantLabel entries
    ''' reach this collection. Listeners hear of the insert before the base's own completion
    ''' handling runs.
    ''' </summary>
    Protected Overrides Sub OnInsertComplete(ByVal index As Integer, ByVal iAssistantLabel As IQDCollectionEntry)
        OnAfterInsert(CType(iAssistantLabel, QDuAssistantLabel))
        MyBase.OnInsertComplete(index, iAssistantLabel)
    End Sub

    Public Sub New(ByVal iDebugId As String)
        MyBase.New(iDebugId)
    End Sub
    ''' <summary>
    ''' Duplicates are refused unless the caller passes True, while Insert below always passes
    ''' False.
    ''' </summary>
    Public Function Add(ByVal iValue As QDuAssistantLabel, Optional ByVal iWithDuplicates As Boolean = False) As Integer
        Return MyBase.Add(iValue, iWithDuplicates)
    End Function
    Public Sub Remove(ByVal iValue As QDuAssistantLabel)
        MyBase.Remove(iValue)
    End Sub
    Public Function Contains(ByVal iValue As QDuAssistantLabel) As Boolean
        Return MyBase.Contains(iValue)
    End Function
    Public Sub Insert(ByVal iIndex As Integer, ByVal iValue As QDuAssistantLabel)
        MyBase.Insert(iIndex, iValue, False)
    End Sub
    Default Public Overloads Property Item(ByVal iIndex As Integer) As QDuAssistantLabel
        Get
            Return DirectCast(MyBase.Item(iIndex), QDuAssistantLabel)
        End Get
        Set(ByVal Value As QDuAssistantLabel)
            MyBase.Item(iIndex) = Value
        End Set
    End Property
    Default Public Overloads Property Item(ByVal iKey As String) As QDuAssistantLabel
        Get
            Return DirectCast(MyBase.Item(iKey), QDuAssistantLabel)
        End Get
        Set(ByVal Value As QDuAssistantLabel)
            MyBase.Item(iKey) = Value
        End Set
    End Property
    Public Overloads Property IndexOf(ByVal iValue As QDuAssistantLabel) As Integer
        Get
            Return MyBase.IndexOf(iValue)
        End Get
        Set(ByVal Value As Integer)
            MyBase.IndexOf(iValue) = Value
        End Set
    End Property
End Class
